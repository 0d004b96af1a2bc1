' Holds one print-relation record that links a report path, a printer path and a user, together
' with a copy count and an e-mail subject and text, and persists it through the shared base class.
' A record is built either from a DataRow, which fills only the scalar IDs and texts, or as a
' fresh GUI object with new timestamps. The related UNCPath and user objects are loaded lazily by
' their getters from the stored IDs, while the ID setters look them up eagerly. Each ID field and
' its cached object are kept in step through each other's setters, and every effective change
' raises PropertyChanged.
Imports System.ComponentModel

<Serializable()>
Public Class PrintRelation : Inherits BaseClassData


    Public Overrides ReadOnly Property tableName As String
        Get
            Return DBs.GalveToDB.TAB.PrintRelation
        End Get
    End Property
    Public Overrides ReadOnly Property ID As Integer?
        Get
            Return _printRelationID
        End Get
    End Property

    ''' <summary>
    ''' Passing True initializes the object as a new unsaved record via CreateNewGUIObject; a
    ''' failure there is logged and the object is still constructed.
    ''' </summary>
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
    ''' Leaves every field at its declared default, such as one copy and empty e-mail texts.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Copies one table row straight into the fields, bypassing the property setters, so no change
    ''' events fire and no related objects are loaded; those load on first access of printerPath,
    ''' reportPath or users. DBNull becomes Nothing for IDs and times, an empty string for texts and
    ''' 1 for NumberOfCopies. The row is not passed to a base constructor, so the create and modify
    ''' fields are filled here too. An exception is logged, and fields after the failing column keep
    ''' their defaults.
    ''' </summary>
    Public Sub New(ByVal printRelationRow As DataRow)
        Try
            With printRelationRow
                _printRelationID = If(IsDBNull(.Item("PrintRelationID")), Nothing, .Item("PrintRelationID"))
                _printerPathID = If(IsDBNull(.Item("PrinterPathID")), Nothing, .Item("PrinterPathID"))
                _reportPathID = If(IsDBNull(.Item("ReportPathID")), Nothing, .Item("ReportPathID"))
                _usersID = If(IsDBNull(.Item("UsersID")), Nothing, .Item("UsersID"))
                _numberOfCopies = If(IsDBNull(.Item("NumberOfCopies")), 1, .Item("NumberOfCopies"))
                _eMailSubject = If(IsDBNull(.Item("EMailSubject")), String.Empty, .Item("EMailSubject"))
                _eMailMessage = If(IsDBNull(.Item("EMailMessage")), String.Empty, .Item("EMailMessage"))
                _createTime = If(IsDBNull(.Item("CreateTime")), Nothing, .Item("CreateTime"))
                _modifyTime = If(IsDBNull(.Item("ModifyTime")), Nothing, .Item("ModifyTime"))
                _modifiedByString = If(IsDBNull(.Item("ModifiedBy")), String.Empty, .Item("ModifiedBy"))
                _createdByString = If(IsDBNull(.Item("CreatedBy")), String.Empty, .Item("CreatedBy"))
            End With
        Catch ex As Exception
            LogManager.logError(ex, "Error creating PrintRelationObject. ", True, True)
        End Try
    End Sub

    Public Overrides Function Save() As Integer?
        Return Save(Me)
    End Function

    ''' <summary>
    ''' Writes this object through the database registered for RootNameSpace; useCurrentConn is
    ''' passed straight through and writeThatObject's result is returned unchanged.
    ''' </summary>
    Public Overrides Function saveMyObject(Optional useCurrentConn As Boolean = False) As Integer?
        Dim myDB As BaseDB = DBs.DataBaseManager.DataBase(RootNameSpace)
        Return myDB.writeThatObject(Me, useCurrentConn)
    End Function



    ''' <summary>
    ''' Marks the object modified and clears its ID through the property, so listeners hear of the
    ''' change; both timestamps get the current local time.
    ''' </summary>
    Public Overrides Sub CreateNewGUIObject(Optional resetAll As Boolean = True)
        _isModified = True
        printRelationID = Nothing
        createTime = Date.Now()
        modifyTime = Date.Now()
    End Sub

    ''' <summary>
    ''' Returns an empty string when valid; the only rule is that a report path is set. Reading
    ''' reportPath here may load it from the store when only reportPathID is known.
    ''' </summary>
    Public Overrides ReadOnly Property [Error] As String
        Get
            Dim _Error = ""

            If IsNothing(reportPath) Then
                _Error &= "Kein Report ausgewählt"
            End If

            Return _Error
        End Get
    End Property

    ''' <summary>
    ''' The backing field starts as True and is not reassigned in this class.
    ''' </summary>
    Public Overrides ReadOnly Property canMoveOrDelete As Boolean
        Get
            Return _canMoveOrDelete
        End Get
    End Property


    Private _printRelationID As Integer?
    Private _printerPathID As Integer?
    Private _printerPath As UNCPath
    Private _reportPathID As Integer?
    Private _reportPath As UNCPath
    Private _usersID As Integer?
    Private _users As ACLs.Users
    Private _numberOfCopies As Integer = 1
    Private _eMailSubject As String = String.Empty
    Private _eMailMessage As String = String.Empty
    Private _canMoveOrDelete As Boolean = True

    Public Property printRelationID As Integer?
        Get
            Return _printRelationID
        End Get
        Set(value As Integer?)
            If Not Object.Equals(_printRelationID, value) Then
                _printRelationID = value

                OnPropertyChanged(Me, New PropertyChangedEventArgs("printRelationID"))
                OnPropertyChanged(Me, New PropertyChangedEventArgs("translatedDocumentName"))
            End If
        End Set
    End Property

    Public Property printerPathID As Integer?
        Get
            Return _printerPathID
        End Get
        Set(value As Integer?)
            If Not Object.Equals(_printerPathID, value) Then
                ' Equality is checked before normalization, so setting -5 while the ID is Nothing
                ' still enters here; negative IDs are stored as Nothing, and Nothing stays
                ' Nothing.
                _printerPathID = If(value < 0, Nothing, value)

                Try
                    ' Assigning through the printerPath setter keeps cache and ID in step: a found
                    ' path rewrites _printerPathID from its own ID and raises printerPathID, which
                    ' is raised again below. A lookup exception is logged and the ID change is
                    ' still announced.
                    printerPath = DirectCast(If(_printerPathID < 0, Nothing, ObjectCreationManager.getObjectByID(_printerPathID, GetType(UNCPath), RootNameSpace, ObjectCreationManager.LoadSource.All, IsolationLevel.ReadCommitted)), UNCPath)
                Catch ex As Exception
                    LogManager.logError(ex, "Error retrieving printerPath using ID " & If(_printerPathID, Nothing) & ". ", True, True)
                End Try

                OnPropertyChanged(Me, New PropertyChangedEventArgs("printerPathID"))
            End If
        End Set
    End Property

    Public Property printerPath As UNCPath
        Get
            ' Reloads only if an ID is known and either nothing is cached or the cached path has
            ' no ID yet; otherwise the cache is returned, possibly Nothing.
            If (IsNothing(_printerPath) OrElse Not _printerPath.ID.HasValue) And _printerPathID.HasValue Then
                _printerPath = DirectCast(ObjectCreationManager.getObjectByID(_printerPathID, GetType(UNCPath), RootNameSpace, ObjectCreationManager.LoadSource.All, IsolationLevel.ReadCommitted), UNCPath)
            End If
            Return _printerPath
        End Get
        Set(value As UNCPath)
            If Not Object.Equals(value, _printerPath) Then
                _printerPath = value

                ' Only a non-null path updates the ID; assigning Nothing clears the cache but
                ' keeps _printerPathID, so the next get reloads the path for that ID.
                If Not IsNothing(value) Then
                    _printerPathID = value.ID

                    OnPropertyChanged(Me, New PropertyChangedEventArgs("printerPathID"))
                End If

                OnPropertyChanged(Me, New PropertyChangedEventArgs("printerPath"))
            End If
        End Set
    End Property


    Public Property reportPathID As Integer?
        Get
            Return _reportPathID
        End Get
        Set(value As Integer?)
            If Not Object.Equals(_reportPathID, value) Then
                ' Same normalization as printerPathID: negative IDs become Nothing before the
                ' lookup.
                _reportPathID = If(value < 0, Nothing, value)

                Try
                    ' The found path goes through the reportPath setter, which rewrites
                    ' _reportPathID from the path's ID; lookup exceptions are logged.
                    reportPath = DirectCast(If(_reportPathID < 0, Nothing, ObjectCreationManager.getObjectByID(_reportPathID, GetType(UNCPath), RootNameSpace, ObjectCreationManager.LoadSource.All, IsolationLevel.ReadCommitted)), UNCPath)
                Catch ex As Exception
                    LogManager.logError(ex, "Error retrieving reportPath using ID " & If(_reportPathID, Nothing) & ". ", True, True)
                End Try

                OnPropertyChanged(Me, New PropertyChangedEventArgs("reportPathID"))
            End If
        End Set
    End Property

    Public Property reportPath As UNCPath
        Get
            If (IsNothing(_reportPath) OrElse Not _reportPath.ID.HasValue) And _reportPathID.HasValue Then
                _reportPath = DirectCast(ObjectCreationManager.getObjectByID(_reportPathID, GetType(UNCPath), RootNameSpace, ObjectCreationManager.LoadSource.All, IsolationLevel.ReadCommitted), UNCPath)
            End If
            Return _reportPath
        End Get
        Set(value As UNCPath)
            If Not Object.Equals(value, _reportPath) Then
                _reportPath = value

                If Not IsNothing(value) Then
                    ' As with printerPath, assigning Nothing leaves _reportPathID untouched.
                    _reportPathID = value.ID

                    OnPropertyChanged(Me, New PropertyChangedEventArgs("reportPathID"))
                End If

                OnPropertyChanged(Me, New PropertyChangedEventArgs("reportPath"))
            End If
        End Set
    End Property


    Public Property usersID As Integer?
        Get
            Return _usersID
        End Get
        Set(value As Integer?)
            If Not Object.Equals(_usersID, value) Then
                _usersID = value

                Try
                    ' A lookup happens only for a non-null ID, so clearing the ID leaves _users as
                    ' it was. A user that is not found also leaves the previous user in place.
                    If _usersID.HasValue Then
                        ' Users are resolved through the ACL manager with the configured root
                        ' namespace, not through ObjectCreationManager.
                        Dim t_Users As ACLs.Users = ACLs.ACLManager.getUserObject(Configs.GalveToConfig.RootNameSpace, _usersID)
                        If Not IsNothing(t_Users) Then
                            users = t_Users
                        End If

                        OnPropertyChanged(Me, New PropertyChangedEventArgs("users"))
                    End If
                Catch ex As Exception
                    LogManager.logError(ex, "Error retrieving user using ID " & If(_usersID, Nothing) & ". ", True, True)
                End Try

                OnPropertyChanged(Me, New PropertyChangedEventArgs("usersID"))
            End If
        End Set
    End Property

    Public Property users As ACLs.Users
        Get
            ' Reloads from _usersID when no user is cached or the cached one lacks an ID.
            If IsNothing(_users) OrElse Not _users.usersID.HasValue Then
                If _usersID.HasValue Then
                    _users = ACLs.ACLManager.getUserObject(Configs.GalveToConfig.RootNameSpace, _usersID)
                End If
            End If

            Return _users
        End Get
        Set(value As ACLs.Users)
            If Not Object.Equals(value, _users) Then
                _users = value

                ' Unlike the path setters, assigning Nothing here also clears _usersID.
                If Not IsNothing(value) Then
                    _usersID = value.usersID
                Else
                    _usersID = Nothing
                End If

                OnPropertyChanged(Me, New PropertyChangedEventArgs("usersID"))
                OnPropertyChanged(Me, New PropertyChangedEventArgs("users"))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Exposed as Integer? over a plain Integer field, so assigning Nothing stores 1. Because
    ''' Object.Equals(1, Nothing) is False, setting Nothing while the value is already 1 still
    ''' raises the change event.
    ''' </summary>
    Public Property numberOfCopies As Integer?
        Get
            Return _numberOfCopies
        End Get
        Set(value As Integer?)
            If Not Object.Equals(_numberOfCopies, value) Then
                _numberOfCopies = If(value, 1)

                OnPropertyChanged(Me, New PropertyChangedEventArgs("numberOfCopies"))
            End If
        End Set
    End Property

    Public Property eMailSubject As String
        Get
            Return _eMailSubject
        End Get
        Set(value As String)
            If Not Object.Equals(_eMailSubject, value) Then
                _eMailSubject = value

                OnPropertyChanged(Me, New PropertyChangedEventArgs("eMailSubject"))
            End If
        End Set
    End Property

    Public Property eMailMessage As String
        Get
            ' Returns an empty string rather than Nothing, whereas eMailSubject returns whatever
            ' was assigned, including Nothing.
            Return If(IsNothing(_eMailMessage), "", _eMailMessage)
        End Get
        Set(value As String)
            If Not Object.Equals(_eMailMessage, value) Then
                _eMailMessage = value

                OnPropertyChanged(Me, New PropertyChangedEventArgs("eMailMessage"))
            End If
        End Set
    End Property

    Public ReadOnly Property hasEMailSubject As Boolean
        Get
            Return Not String.IsNullOrEmpty(eMailSubject)
        End Get
    End Property

    Public ReadOnly Property hasEMailMessage As Boolean
        Get
            Return Not String.IsNullOrEmpty(eMailMessage)
        End Get
    End Property
End Class
