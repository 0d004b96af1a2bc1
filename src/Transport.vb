' Holds one transport record that moves a plate from an origin site to a target site, with a
' completion flag. Rows fill only the IDs and the flag; the Plate and Site objects are loaded
' lazily by their getters, while the site ID setters also look the site up eagerly and the plate
' ID setter only drops the cached plate. Object and ID setters keep each pair in step, Error
' requires both site IDs, and originAndCurrentSite compares the origin with the configured current
' site.
Imports System.ComponentModel

<Serializable()>
Public Class Transport : Inherits BaseClassData
    Public Overrides ReadOnly Property tableName As String
        Get
            Return "Transport"
        End Get
    End Property

    Public Overrides ReadOnly Property ID As Integer?
        Get
            Return _transportID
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
    Public Sub New()

    End Sub
    ''' <summary>
    ''' The base constructor receives the row first; the transport columns are then copied straight
    ''' into the fields, without change events or object loading. DBNull gives Nothing for the IDs
    ''' and False for Complete; an exception is logged and fields after the failing column keep
    ''' their defaults.
    ''' </summary>
    Public Sub New(ByVal therow As DataRow)
        MyBase.New(therow)

        Try
            With therow
                _transportID = If(IsDBNull(.Item("TransportID")), Nothing, .Item("TransportID"))
                _plateID = If(IsDBNull(.Item("PlateID")), Nothing, .Item("PlateID"))
                _originSiteID = If(IsDBNull(.Item("OriginSiteID")), Nothing, .Item("OriginSiteID"))
                _targetSiteID = If(IsDBNull(.Item("TargetSiteID")), Nothing, .Item("TargetSiteID"))
                _complete = If(IsDBNull(.Item("Complete")), False, .Item("Complete"))
            End With
        Catch ex As Exception
            LogManager.logError(ex, "Error creating transport. ", True, True)
        End Try
    End Sub


    ''' <summary>
    ''' Each instance starts with its own dictionary of two entries, description and complete, each
    ''' paired with a German text.
    ''' </summary>
    Public Overrides Property filterColumns As Dictionary(Of String, String) = New Dictionary(Of String, String) From {{"description", "Beschreibung"}, {"complete", "Abgeschlossen"}}


    Public Overrides Function Save() As Integer?
        Return Save(Me)
    End Function

    Public Overrides Function saveMyObject(Optional useCurrentConn As Boolean = False) As Integer?
        Dim myDB As BaseDB = DBs.DataBaseManager.DataBase(RootNameSpace)

        Return myDB.writeThatObject(Me, useCurrentConn)
    End Function

    ''' <summary>
    ''' Clears the ID and the complete flag through their setters, so listeners are notified when
    ''' those values actually change, and stamps both times with the current local time.
    ''' </summary>
    Public Overrides Sub CreateNewGUIObject(Optional resetAll As Boolean = True)
        _isModified = True
        transportID = Nothing
        createTime = Date.Now()
        modifyTime = Date.Now()

        complete = False
    End Sub

    ''' <summary>
    ''' The two site IDs are checked independently, so a transport missing both returns two
    ''' newline-terminated German messages; each failing check also raises PropertyChanged for its
    ''' property. An empty string means valid.
    ''' </summary>
    Public Overrides ReadOnly Property [Error] As String
        Get
            Dim _Error = ""

            If IsNothing(originSiteID) Then
                OnPropertyChanged(Me, New PropertyChangedEventArgs("originSiteID"))
                _Error &= "Der Ursprungs-Standort darf nicht leer sein." & System.Environment.NewLine
            End If

            If IsNothing(targetSiteID) Then
                OnPropertyChanged(Me, New PropertyChangedEventArgs("targetSiteID"))
                _Error &= "Der Ziel-Standort darf nicht leer sein." & System.Environment.NewLine
            End If

            Return _Error
        End Get
    End Property

    Private _transportID As Integer?
    Private _plateID As Integer?
    Private _plate As Plate
    Private _originSiteID As Integer?
    Private _originSite As Site
    Private _targetSiteID As Integer?
    Private _targetSite As Site
    Private _complete As Boolean

    Public Property transportID As Integer?
        Get
            Return _transportID
        End Get
        Set(value As Integer?)
            If Not Object.Equals(_transportID, value) Then
                _transportID = value

                OnPropertyChanged(Me, New PropertyChangedEventArgs("transportID"))
                OnPropertyChanged(Me, New PropertyChangedEventArgs("translatedDocumentName"))
            End If
        End Set
    End Property

    Public Property plateID As Integer?
        Get
            Return _plateID
        End Get
        Set(value As Integer?)
            If Not Object.Equals(_plateID, value) Then
                _plateID = value
                ' Only the cache is dropped; the plate is loaded on the next read of plate, not
                ' here.
                _plate = Nothing

                OnPropertyChanged(Me, New PropertyChangedEventArgs("plate"))
                OnPropertyChanged(Me, New PropertyChangedEventArgs("plateID"))
            End If
        End Set
    End Property


    Public Property plate As Plate
        Get
            ' Reloads when nothing is cached or the cached plate has no ID, provided _plateID is
            ' set.
            If (IsNothing(_plate) OrElse Not _plate.ID.HasValue) And _plateID.HasValue Then
                _plate = DirectCast(ObjectCreationManager.getObjectByID(_plateID, GetType(Plate), RootNameSpace, ObjectCreationManager.LoadSource.All, IsolationLevel.ReadCommitted), Plate)
            End If
            Return _plate
        End Get
        Set(value As Plate)
            If Not Object.Equals(_plate, value) Then
                If Not Object.Equals(value, _plate) Then
                    _plate = value

                    OnPropertyChanged(Me, New PropertyChangedEventArgs("plate"))
                End If


                ' Checks the field after the assignment, so any non-null plate rewrites _plateID
                ' from its ID; assigning Nothing keeps the old ID, and the next get reloads that
                ' plate.
                If Not IsNothing(_plate) Then
                    _plateID = _plate.ID

                    OnPropertyChanged(Me, New PropertyChangedEventArgs("plateID"))
                End If
            End If
        End Set
    End Property

    Public Property originSiteID As Integer?
        Get
            Return _originSiteID
        End Get
        Set(value As Integer?)
            If Not Object.Equals(_originSiteID, value) Then
                ' Negative IDs become Nothing, so -1 clears the origin. The ID change is announced
                ' before the site is loaded.
                _originSiteID = If(value < 0, Nothing, value)

                OnPropertyChanged(Me, New PropertyChangedEventArgs("originSiteID"))

                Try
                    ' The found site goes through the originSite setter, which sets _originSiteID
                    ' from the site's ID and raises originSiteID a second time. Lookup exceptions
                    ' are logged, and the ID already stored is kept.
                    originSite = DirectCast(If(_originSiteID < 0, Nothing, ObjectCreationManager.getObjectByID(_originSiteID, GetType(Site), RootNameSpace, ObjectCreationManager.LoadSource.All, IsolationLevel.ReadCommitted)), Site)
                Catch ex As Exception
                    LogManager.logError(ex, "Error retrieving originSiteID using ID " & If(_originSiteID, Nothing) & ". ", True, True)
                End Try
            End If
        End Set
    End Property

    Public Property originSite As Site
        Get
            If (IsNothing(_originSite) OrElse Not _originSite.ID.HasValue) And _originSiteID.HasValue Then
                _originSite = DirectCast(ObjectCreationManager.getObjectByID(_originSiteID, GetType(Site), RootNameSpace, ObjectCreationManager.LoadSource.All, IsolationLevel.ReadCommitted), Site)
            End If
            Return _originSite
        End Get
        Set(value As Site)
            If Not Object.Equals(_originSite, value) Then
                If Not Object.Equals(value, _originSite) Then
                    _originSite = value

                    OnPropertyChanged(Me, New PropertyChangedEventArgs("originSite"))
                End If

                ' Any non-null site overwrites the ID; Nothing leaves it, so the getter reloads
                ' the site for the old ID.
                If Not IsNothing(_originSite) Then
                    _originSiteID = _originSite.ID

                    OnPropertyChanged(Me, New PropertyChangedEventArgs("originSiteID"))
                End If
            End If
        End Set
    End Property

    Public Property targetSiteID As Integer?
        Get
            Return _targetSiteID
        End Get
        Set(value As Integer?)
            If Not Object.Equals(_targetSiteID, value) Then
                ' Same as originSiteID: negative values become Nothing, the change is announced,
                ' then the site is loaded through targetSite.
                _targetSiteID = If(value < 0, Nothing, value)

                OnPropertyChanged(Me, New PropertyChangedEventArgs("targetSiteID"))

                Try
                    targetSite = DirectCast(If(_targetSiteID < 0, Nothing, ObjectCreationManager.getObjectByID(_targetSiteID, GetType(Site), RootNameSpace, ObjectCreationManager.LoadSource.All, IsolationLevel.ReadCommitted)), Site)
                Catch ex As Exception
                    LogManager.logError(ex, "Error retrieving targetSiteID using ID " & If(_targetSiteID, Nothing) & ". ", True, True)
                End Try
            End If
        End Set
    End Property

    Public Property targetSite As Site
        Get
            ' Same lazy reload rule as originSite, keyed by _targetSiteID.
            If (IsNothing(_targetSite) OrElse Not _targetSite.ID.HasValue) And _targetSiteID.HasValue Then
                _targetSite = DirectCast(ObjectCreationManager.getObjectByID(_targetSiteID, GetType(Site), RootNameSpace, ObjectCreationManager.LoadSource.All, IsolationLevel.ReadCommitted), Site)
            End If
            Return _targetSite
        End Get
        Set(value As Site)
            If Not Object.Equals(_targetSite, value) Then
                If Not Object.Equals(value, _targetSite) Then
                    _targetSite = value

                    OnPropertyChanged(Me, New PropertyChangedEventArgs("targetSite"))
                End If

                If Not IsNothing(_targetSite) Then
                    _targetSiteID = _targetSite.ID

                    OnPropertyChanged(Me, New PropertyChangedEventArgs("targetSiteID"))
                End If
            End If
        End Set
    End Property

    Public Property complete As Boolean
        Get
            Return _complete
        End Get
        Set(value As Boolean)
            If Not Object.Equals(_complete, value) Then
                _complete = value

                OnPropertyChanged(Me, New PropertyChangedEventArgs("complete"))
            End If
        End Set
    End Property

    ''' <summary>
    ''' True only when an origin ID is set and equals Configs.GalveToConfig.SiteID; origin 3 with
    ''' configured site 3 gives True, while a missing origin gives False.
    ''' </summary>
    Public ReadOnly Property originAndCurrentSite As Boolean
        Get
            If originSiteID.HasValue AndAlso originSiteID.Value = Configs.GalveToConfig.SiteID Then
                Return True
            End If

            Return False
        End Get
    End Property
End Class
