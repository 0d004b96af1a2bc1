Imports System.ComponentModel
Imports GalveTo.DBs

Namespace ACLs
''' <summary>
''' An operation an ACL entry grants or denies (table ACLOperation). The name is the member name of
''' ACLOperationType, which is what ACLController compares.
''' </summary>
<Serializable()>
Public Class ACLOperation
    Inherits BaseClassData

    ''' <summary>
    ''' translateOperation gives Any, Read, Edit and Delete a German caption; Select Case matches by
    ''' value, so NOTHING and any number cast to ACLOperationType that no member has fall to
    ''' "Keine".
    ''' </summary>
    Public Enum ACLOperationType As Integer
        [NOTHING] = 0
        Any = 1
        Read = 2
        Edit = 3
        Delete = 4
    End Enum

    Private _aclOperationID As Integer?
    Private _name As String
    Private _description As String

    Public Overrides ReadOnly Property tableName As String
        Get
            Return GalveToDB.TAB.ACLOperation
        End Get
    End Property

    Public Overrides ReadOnly Property ID As Integer?
        Get
            Return _aclOperationID
        End Get
    End Property

    Public Sub New()
    End Sub

    Public Sub New(aclOperationRow As DataRow)
        MyBase.New(aclOperationRow)
        Try
            With aclOperationRow
                ' DBNull gives Nothing for the ID and an empty string for name and description; an
                ' exception is caught and passed to LogManager.logError, leaving fields not yet
                ' read at their defaults.
                _aclOperationID = If(IsDBNull(.Item("ACLOperationID")), Nothing, .Item("ACLOperationID"))
                _name = If(IsDBNull(.Item("Name")), String.Empty, CStr(.Item("Name")))
                _description = If(IsDBNull(.Item("Description")), String.Empty, CStr(.Item("Description")))
            End With
        Catch ex As Exception
            LogManager.logError(ex, "Error creating ACLOperation Object. ", True, True)
        End Try
    End Sub

    ''' <summary>
    ''' German caption of an operation, used as description of new operations.
    ''' </summary>
    Public Shared Function translateOperation(operationType As ACLOperationType) As String
        Select Case operationType
            Case ACLOperationType.Any
                Return "Alle Operationen"
            Case ACLOperationType.Read
                Return "Lesen"
            Case ACLOperationType.Edit
                Return "Bearbeiten"
            Case ACLOperationType.Delete
                Return "Löschen"
            Case Else
                Return "Keine"
        End Select
    End Function

    Public Overrides Function Save() As Integer?
        Return Save(Me)
    End Function

    Public Overrides Function saveMyObject(Optional useCurrentConn As Boolean = False) As Integer?
        Return DirectCast(DataBaseManager.DataBase(RootNameSpace), BaseDB).writeThatObject(Me, useCurrentConn)
    End Function

    Public Overrides Sub CreateNewGUIObject(Optional resetAll As Boolean = True)
        ' Clearing the ID marks the operation as unsaved; both timestamps take the current time.
        _isModified = True
        aclOperationID = Nothing
        createTime = Date.Now
        modifyTime = Date.Now
    End Sub

    Public Overrides ReadOnly Property [Error] As String
        Get
            ' An empty or Nothing name is the only error; PropertyChanged is raised on name, and
            ' an empty message means valid.
            Dim tmpErrorMessage As String = ""
            If String.IsNullOrEmpty(name) Then
                OnPropertyChanged(Me, New PropertyChangedEventArgs("name"))
                tmpErrorMessage &= "Der Name darf nicht leer sein." & Environment.NewLine
            End If
            Return tmpErrorMessage
        End Get
    End Property

    ''' <summary>
    ''' Shown in the operation combo boxes.
    ''' </summary>
    Public Overrides Function ToString() As String
        ' Example: name "Edit" with no description shows "Edit"; with description "Bearbeiten" it
        ' shows that. ACL.generateDescription uses this text too.
        Return If(String.IsNullOrEmpty(description), name, description)
    End Function

#Region "GUI Properties"
    Public Property aclOperationID As Integer?
        Get
            Return _aclOperationID
        End Get
        Set(value As Integer?)
            ' Setting an equal value, including Nothing over Nothing, raises no events; a change
            ' also raises translatedDocumentName.
            If Not Object.Equals(_aclOperationID, value) Then
                _aclOperationID = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("aclOperationID"))
                OnPropertyChanged(Me, New PropertyChangedEventArgs("translatedDocumentName"))
            End If
        End Set
    End Property

    Public Property name As String
        Get
            Return _name
        End Get
        Set(value As String)
            ' Object.Equals on strings compares characters ordinally and case-sensitively, so
            ' "edit" replaces "Edit" and raises the event.
            If Not Object.Equals(_name, value) Then
                _name = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("name"))
            End If
        End Set
    End Property

    Public Property description As String
        Get
            Return _description
        End Get
        Set(value As String)
            If Not Object.Equals(_description, value) Then
                _description = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("description"))
            End If
        End Set
    End Property
#End Region

End Class
End Namespace
