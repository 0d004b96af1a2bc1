Imports System.ComponentModel
Imports GalveTo.DBs

Namespace ACLs
''' <summary>
''' A resource an ACL entry refers to (table ACLResource). The name is a TagResource or
''' ACLFunctionalResource member name, or a table name; ACLController compares it.
''' </summary>
<Serializable()>
Public Class ACLResource
    Inherits BaseClassData

    ''' <summary>
    ''' Resources named after tabs and their tags.
    ''' </summary>
    Public Enum TagResource As Integer
        ''' <summary>
        ''' Members have no explicit values, so they are numbered 0 to 9 in declaration order and
        ''' inserting one renumbers those after it.
        ''' </summary>
        AutoUpdater
        ManualUpdater
        Plate
        PlateList
        Production
        Statistics
        MaterialType
        Transport
        StockLocation
        Dashboard_Extensive
    End Enum

    ''' <summary>
    ''' Resources that stand for a function rather than a table or tab. ANY matches every resource.
    ''' </summary>
    Public Enum ACLFunctionalResource As Integer
        ANY
        Cost
    End Enum

    Private _aclResourceID As Integer?
    Private _name As String
    Private _description As String

    Public Overrides ReadOnly Property tableName As String
        Get
            Return GalveToDB.TAB.ACLResource
        End Get
    End Property

    Public Overrides ReadOnly Property ID As Integer?
        Get
            Return _aclResourceID
        End Get
    End Property

    Public Sub New()
    End Sub

    Public Sub New(aclResourceRow As DataRow)
        MyBase.New(aclResourceRow)
        Try
            With aclResourceRow
                ' DBNull gives Nothing for the ID and an empty string for name and description; an
                ' exception is caught and passed to LogManager.logError, leaving fields not yet
                ' read at their defaults.
                _aclResourceID = If(IsDBNull(.Item("ACLResourceID")), Nothing, .Item("ACLResourceID"))
                _name = If(IsDBNull(.Item("Name")), String.Empty, CStr(.Item("Name")))
                _description = If(IsDBNull(.Item("Description")), String.Empty, CStr(.Item("Description")))
            End With
        Catch ex As Exception
            LogManager.logError(ex, "Error creating ACLResource Object. ", True, True)
        End Try
    End Sub

    ''' <summary>
    ''' Caption of the resource: its description, else the German translation of its name.
    ''' </summary>
    Public ReadOnly Property translatedResource As String
        Get
            ' A description is returned as is, untranslated. Example: empty description and name
            ' "Plate" returns GermanDictionary.translate("Plate"); an empty name returns an empty
            ' string without calling translate.
            If Not String.IsNullOrEmpty(description) Then Return description
            If String.IsNullOrEmpty(name) Then Return String.Empty
            Return GermanDictionary.translate(name)
        End Get
    End Property

    Public Overrides Function Save() As Integer?
        Return Save(Me)
    End Function

    Public Overrides Function saveMyObject(Optional useCurrentConn As Boolean = False) As Integer?
        Return DirectCast(DataBaseManager.DataBase(RootNameSpace), BaseDB).writeThatObject(Me, useCurrentConn)
    End Function

    Public Overrides Sub CreateNewGUIObject(Optional resetAll As Boolean = True)
        ' Clearing the ID marks the resource as unsaved; both timestamps take the current time.
        _isModified = True
        aclResourceID = Nothing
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
    ''' Shown in the resource combo boxes.
    ''' </summary>
    Public Overrides Function ToString() As String
        ' ACL.generateDescription also uses translatedResource, so combo boxes and generated
        ' descriptions show the same text.
        Return translatedResource
    End Function

#Region "GUI Properties"
    Public Property aclResourceID As Integer?
        Get
            Return _aclResourceID
        End Get
        Set(value As Integer?)
            ' An equal value, Nothing over Nothing included, raises no events; a change also
            ' raises translatedDocumentName.
            If Not Object.Equals(_aclResourceID, value) Then
                _aclResourceID = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("aclResourceID"))
                OnPropertyChanged(Me, New PropertyChangedEventArgs("translatedDocumentName"))
            End If
        End Set
    End Property

    Public Property name As String
        Get
            Return _name
        End Get
        Set(value As String)
            ' Compared ordinally and case-sensitively, so a change of case alone counts as a
            ' change.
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
