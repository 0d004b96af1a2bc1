' Holds one site record with an ID and a required name, loaded from a DataRow or created as a new
' GUI object and written through the database registered for RootNameSpace.
Imports System.ComponentModel

<Serializable()>
Public Class Site : Inherits BaseClassData
    Public Overrides ReadOnly Property tableName As String
        Get
            Return "Site"
        End Get
    End Property

    Public Overrides ReadOnly Property ID As Integer?
        Get
            Return _siteID
        End Get
    End Property

    Public Sub New(createNewGuiObject As Boolean)
        If createNewGuiObject Then
            Try
                Me.CreateNewGUIObject(True)
            Catch ex As Exception
                LogManager.logError(ex, "Error creating new GUI object. ", True, True)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Leaves _name as Nothing, which Error reports as missing.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' The row goes to the base constructor first; then SiteID and Name are read, DBNull giving
    ''' Nothing and an empty string. An exception is logged and leaves the later field unset.
    ''' </summary>
    Public Sub New(ByVal siteRow As DataRow)
        MyBase.New(siteRow)

        Try
            With siteRow
                _siteID = If(IsDBNull(.Item("SiteID")), Nothing, .Item("SiteID"))

                _name = If(IsDBNull(.Item("Name")), String.Empty, .Item("Name"))
            End With
        Catch ex As Exception
            LogManager.logError(ex, "Error creating stockLocationObject. ", True, True)
        End Try
    End Sub


    ''' <summary>
    ''' Each instance starts with its own dictionary holding the single entry name to Name.
    ''' </summary>
    Public Overrides Property filterColumns As Dictionary(Of String, String) = New Dictionary(Of String, String) From {{"name", "Name"}}


    Public Overrides Function Save() As Integer?
        Return Save(Me)
    End Function

    Public Overrides Function saveMyObject(Optional useCurrentConn As Boolean = False) As Integer?
        Dim myDB As BaseDB = DBs.DataBaseManager.DataBase(RootNameSpace)
        Return myDB.writeThatObject(Me, useCurrentConn)
    End Function

    ''' <summary>
    ''' Unlike the siteID setter, _siteID is cleared directly, so no PropertyChanged is raised for
    ''' siteID or translatedDocumentName.
    ''' </summary>
    Public Overrides Sub CreateNewGUIObject(Optional resetAll As Boolean = True)
        _isModified = True
        _siteID = Nothing
        createTime = Date.Now()
        modifyTime = Date.Now()
    End Sub

    ''' <summary>
    ''' A null or empty name yields one German message ending in a newline and also raises
    ''' PropertyChanged for name from inside this getter; a valid site returns an empty string.
    ''' </summary>
    Public Overrides ReadOnly Property [Error] As String
        Get
            Dim _Error = ""

            If String.IsNullOrEmpty(_name) Then
                OnPropertyChanged(Me, New PropertyChangedEventArgs("name"))
                _Error &= "Die Bezeichnung darf nicht leer sein." & System.Environment.NewLine
            End If

            Return _Error
        End Get
    End Property

    Private _siteID As Integer?
    Private _name As String

    Public Property siteID As Integer?
        Get
            Return _siteID
        End Get
        Set(value As Integer?)
            If Not Object.Equals(_siteID, value) Then
                _siteID = value

                OnPropertyChanged(Me, New PropertyChangedEventArgs("siteID"))
                OnPropertyChanged(Me, New PropertyChangedEventArgs("translatedDocumentName"))
            End If
        End Set
    End Property

    Public Property name As String
        Get
            Return _name
        End Get
        Set(value As String)
            If Not Object.Equals(_name, value) Then
                _name = value

                OnPropertyChanged(Me, New PropertyChangedEventArgs("name"))
            End If
        End Set
    End Property
End Class
