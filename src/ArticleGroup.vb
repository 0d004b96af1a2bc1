' ArticleGroup holds one article group row with two descriptions and an inactive flag. It is built
' from a DataRow or as a blank GUI object, and it raises change notifications only on real
' changes. It saves through the database object chosen by RootNameSpace. Reading Error checks that
' the description is filled.
Imports System.ComponentModel

<Serializable()>
Public Class ArticleGroup
    Inherits BaseClassData

    Private _articleGroupID As Integer?
    Private _description As String
    Private _description2 As String
    Private _isInactive As Boolean

    Public Overrides ReadOnly Property tableName As String
        Get
            ' The table name is a fixed literal here.
            Return "ArticleGroup"
        End Get
    End Property

    Public Overrides ReadOnly Property ID As Integer?
        Get
            Return _articleGroupID
        End Get
    End Property

    ''' <summary>
    ''' Passing True prepares a new object through CreateNewGUIObject; any exception is logged, not
    ''' thrown.
    ''' </summary>
    Sub New(createNewGuiObject As Boolean)
        If createNewGuiObject Then
            Try
                Me.CreateNewGUIObject()
            Catch ex As Exception
                LogManager.logError(ex, "Error creating new GUI object. ", True, True)
            End Try
        End If
    End Sub

    Sub New()

    End Sub

    Sub New(articleGroupRow As DataRow)
        MyBase.New(articleGroupRow)
        ' Fields are read in order inside one Try, so a missing column logs the error and leaves
        ' the later fields at their defaults.
        Try
            With articleGroupRow
                _articleGroupID = If(IsDBNull(.Item("ArticleGroupID")), Nothing, .Item("ArticleGroupID"))
                _description = If(IsDBNull(.Item("Description")), String.Empty, CStr(.Item("Description")))
                _description2 = If(IsDBNull(.Item("Description2")), String.Empty, CStr(.Item("Description2")))
                ' A null IsInactive column counts as active.
                _isInactive = If(IsDBNull(.Item("IsInactive")), False, CBool(.Item("IsInactive")))
            End With
        Catch ex As Exception
            LogManager.logError(ex, "Error creating articleGroupObject. ", True, True)
        End Try
    End Sub

    ''' <summary>
    ''' Maps the three filterable properties to their display labels.
    ''' </summary>
    Public Overrides Property filterColumns As New Dictionary(Of String, String) From {{"description", "Beschreibung"}, {"description2", "Beschreibung 2"}, {"isInactive", "Inaktiv"}}

    Public Overrides Function Save() As Integer?
        ' Passes itself as BaseClassData, so the base Save overload does the work.
        Return Save(CType(Me, BaseClassData))
    End Function

    Public Overrides Function saveMyObject(Optional useCurrentConn As Boolean = False) As Integer?
        Dim db As BaseDB = GalveTo.DBs.DataBaseManager.DataBase(RootNameSpace)
        Return db.writeThatObject(Me, useCurrentConn)
    End Function

    Public Overrides Sub CreateNewGUIObject(Optional resetAll As Boolean = True)
        ' New objects are marked modified and lose their ID through the property so listeners are
        ' notified; they get the current time as both timestamps and start active.
        _isModified = True
        articleGroupID = Nothing

        createTime = Date.Now
        modifyTime = Date.Now

        isInactive = False
    End Sub

    Public Overrides ReadOnly Property [Error] As String
        Get
            Dim tmp As String = ""
            ' Each read with an empty description also raises a change notification for
            ' description; an empty result string means the group is valid.
            If String.IsNullOrEmpty(description) Then
                OnPropertyChanged(Me, New PropertyChangedEventArgs("description"))
                tmp = tmp & "Die Bezeichnung darf nicht leer sein." & Environment.NewLine
            End If
            Return tmp
        End Get
    End Property

    Public Property articleGroupID As Integer?
        Get
            Return _articleGroupID
        End Get
        Set(value As Integer?)
            If Not Equals(_articleGroupID, value) Then
                _articleGroupID = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("articleGroupID"))
                ' A changed ID is also announced as a change of translatedDocumentName.
                OnPropertyChanged(Me, New PropertyChangedEventArgs("translatedDocumentName"))
            End If
        End Set
    End Property

	Public Property description As String
		Get
			Return _description
		End Get
		Set(value As String)
			' The Equals check keeps repeated assignments of the same text from raising
			' notifications.
			If Not Equals(_description, value) Then
				_description = value
				OnPropertyChanged(Me, New PropertyChangedEventArgs("description"))
			End If
		End Set
	End Property

    Public Property description2 As String
        Get
            Return _description2
        End Get
        Set(value As String)
            If Not Equals(_description2, value) Then
                _description2 = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("description2"))
            End If
        End Set
    End Property

    Public Property isInactive As Boolean
        Get
            Return _isInactive
        End Get
        Set(value As Boolean)
            If Not Equals(_isInactive, value) Then
                _isInactive = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("isInactive"))
            End If
        End Set
    End Property

End Class
