Imports System.ComponentModel
Imports GalveTo.DBs

Namespace ACLs
''' <summary>
''' One permission entry (table ACL): a user (isUserACL) or a group may (or, with isDenied, may not)
''' run an operation on a resource. Inactive entries are ignored by ACLController.
''' </summary>
<Serializable()>
Public Class ACL
    Inherits BaseClassData

    Private _aclID As Integer?
    ''' <summary>
    ''' Both owner IDs are kept; isUserACL decides which one referencedID, referencedObject, Error
    ''' and AccessControlListAdapter.Load use, and they ignore the other.
    ''' </summary>
    Private _usersID As Integer?
    Private _userGroupID As Integer?
    Private _aclOperationID As Integer?
    Private _aclResourceID As Integer?
    Private _isUserACL As Boolean
    Private _isInactive As Boolean
    Private _isDenied As Boolean
    Private _description As String
    ''' <summary>
    ''' Linked objects are caches: Nothing means not loaded yet, and the getters fill them from the
    ''' ACLManager lists using the matching ID field.
    ''' </summary>
    Private _users As Users
    Private _userGroup As UserGroup
    Private _aclOperation As ACLOperation
    Private _aclResource As ACLResource

    Public Overrides ReadOnly Property tableName As String
        Get
            Return GalveToDB.TAB.ACL
        End Get
    End Property

    Public Overrides ReadOnly Property ID As Integer?
        Get
            Return _aclID
        End Get
    End Property

    Public Overrides ReadOnly Property canMoveOrDelete As Boolean
        Get
            Return True
        End Get
    End Property

#Region "Constructors"
    Public Sub New()
    End Sub

    Public Sub New(aclRow As DataRow)
        MyBase.New(aclRow)
        ' DBNull in an ID column gives Nothing, in a flag column False and in Description an empty
        ' string. Any exception, such as a missing column or a value CBool cannot convert, is
        ' caught and passed to LogManager.logError; fields read before the failure keep their
        ' values and the rest stay at their defaults.
        Try
            With aclRow
                _aclID = If(IsDBNull(.Item("ACLID")), Nothing, .Item("ACLID"))
                _usersID = If(IsDBNull(.Item("UsersID")), Nothing, .Item("UsersID"))
                _userGroupID = If(IsDBNull(.Item("UserGroupID")), Nothing, .Item("UserGroupID"))
                _aclOperationID = If(IsDBNull(.Item("ACLOperationID")), Nothing, .Item("ACLOperationID"))
                _aclResourceID = If(IsDBNull(.Item("ACLResourceID")), Nothing, .Item("ACLResourceID"))
                _isUserACL = If(IsDBNull(.Item("IsUserACL")), False, CBool(.Item("IsUserACL")))
                _isInactive = If(IsDBNull(.Item("IsInactive")), False, CBool(.Item("IsInactive")))
                _isDenied = If(IsDBNull(.Item("IsDenied")), False, CBool(.Item("IsDenied")))
                _description = If(IsDBNull(.Item("Description")), String.Empty, CStr(.Item("Description")))
            End With
        Catch ex As Exception
            LogManager.logError(ex, "Error creating ACL Object. ", True, True)
        End Try
    End Sub
#End Region

    Public Overrides Function Save() As Integer?
        Return Save(Me)
    End Function

    Public Overrides Function saveMyObject(Optional useCurrentConn As Boolean = False) As Integer?
        ' Writes through the database object DataBaseManager holds for RootNameSpace; DirectCast
        ' throws if that object is not a BaseDB.
        Return DirectCast(DataBaseManager.DataBase(RootNameSpace), BaseDB).writeThatObject(Me, useCurrentConn)
    End Function

    Public Overrides Sub CreateNewGUIObject(Optional resetAll As Boolean = True)
        ' Clearing aclID makes the entry count as unsaved, which ACLManager.saveDependentObjects
        ' writes even when isModified is False; both timestamps take the current time.
        _isModified = True
        aclID = Nothing
        createTime = Date.Now
        modifyTime = Date.Now
    End Sub

    Public Overrides ReadOnly Property [Error] As String
        Get
            ' Each missing part adds one line to the message, and an empty result means the entry
            ' is valid; for a missing operation or resource PropertyChanged is raised on that
            ' property.
            Dim tmpErrorMessage As String = ""
            If IsNothing(aclOperation) Then
                OnPropertyChanged(Me, New PropertyChangedEventArgs("aclOperation"))
                tmpErrorMessage &= "Die Operation darf nicht leer sein." & Environment.NewLine
            End If
            If IsNothing(aclResource) Then
                OnPropertyChanged(Me, New PropertyChangedEventArgs("aclResource"))
                tmpErrorMessage &= "Die Ressource darf nicht leer sein." & Environment.NewLine
            End If
            ' Only the owner matching isUserACL counts: a user entry whose user cannot be loaded
            ' reports as unassigned even when a group is set.
            If IsNothing(referencedObject) Then
                tmpErrorMessage &= "Das ACL ist keinem Benutzer und keiner Gruppe zugeordnet." & Environment.NewLine
            End If
            Return tmpErrorMessage
        End Get
    End Property

    ''' <summary>
    ''' The owner of the entry: a Users object makes it a user entry, a UserGroup a group entry.
    ''' </summary>
    Public Overrides Property referencedObject As BaseClassData
        Get
            ' The CType gives both branches of If the common type BaseClassData.
            Return If(isUserACL, CType(users, BaseClassData), userGroup)
        End Get
        Set(value As BaseClassData)
            ' Users and UserGroup go through their own setters, which copy the ID and switch
            ' isUserACL; Nothing or any other type is ignored and leaves the owner as it was.
            If TypeOf value Is Users Then
                users = DirectCast(value, Users)
            ElseIf TypeOf value Is UserGroup Then
                userGroup = DirectCast(value, UserGroup)
            End If
        End Set
    End Property

    ''' <summary>
    ''' The ID of the owner: usersID for a user entry, userGroupID for a group entry.
    ''' </summary>
    Public Overrides Property referencedID As Integer?
        Get
            Return If(isUserACL, usersID, userGroupID)
        End Get
        Set(value As Integer?)
            ' Writes the ID that matches the current isUserACL, so set isUserACL first when
            ' changing the kind of owner, or the value lands in the other field.
            If isUserACL Then
                usersID = value
            Else
                userGroupID = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Fills description from owner, operation, resource and grant or deny, e.g.
    ''' "Gruppe Default: Bearbeiten - Platte erlaubt".
    ''' </summary>
    Public Sub generateDescription()
        ' Missing parts become empty text: a group entry with no group, operation or resource
        ' yields "Gruppe :  -  erlaubt". The operation contributes its ToString, so its
        ' description or else its name, and the resource its translatedResource.
        Dim principalText As String
        If isUserACL Then
            principalText = "Benutzer " & If(IsNothing(users), "", users.fullName)
        Else
            principalText = "Gruppe " & If(IsNothing(userGroup), "", userGroup.name)
        End If
        description = principalText & ": " & If(IsNothing(aclOperation), "", aclOperation.ToString) & " - " &
            If(IsNothing(aclResource), "", aclResource.translatedResource) & If(isDenied, " verweigert", " erlaubt")
    End Sub

    ''' <summary>
    ''' The description, once generated, follows the name in lists and grids.
    ''' </summary>
    Public Overrides ReadOnly Property translatedDocumentName As String
        Get
            ' With an empty description nothing is appended, so no trailing colon appears.
            Return MyBase.translatedDocumentName & If(String.IsNullOrEmpty(description), "", ": " & description)
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return translatedDocumentName
    End Function

#Region "GUI Properties"
    Public Property aclID As Integer?
        Get
            Return _aclID
        End Get
        Set(value As Integer?)
            ' Object.Equals compares the boxed values, so setting the same number, or Nothing over
            ' Nothing, raises no events.
            If Not Object.Equals(_aclID, value) Then
                _aclID = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("aclID"))
                OnPropertyChanged(Me, New PropertyChangedEventArgs("translatedDocumentName"))
            End If
        End Set
    End Property

    ''' <summary>
    ''' The ID of the linked user once it has one, so an entry of a new user is written with its ID.
    ''' </summary>
    Public Property usersID As Integer?
        Get
            ' Example: a new user without an ID is set, so usersID stores Nothing; after that user
            ' is saved with ID 12 this getter returns 12 although _usersID still holds Nothing.
            ' The setter compares against _usersID, not this result.
            If Not IsNothing(_users) AndAlso _users.usersID.HasValue Then Return _users.usersID
            Return _usersID
        End Get
        Set(value As Integer?)
            If Not Object.Equals(_usersID, value) Then
                _usersID = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("usersID"))
            End If
        End Set
    End Property

    Public Property userGroupID As Integer?
        Get
            ' Same rule for the group: a linked group that has an ID wins over _userGroupID.
            If Not IsNothing(_userGroup) AndAlso _userGroup.userGroupID.HasValue Then Return _userGroup.userGroupID
            Return _userGroupID
        End Get
        Set(value As Integer?)
            If Not Object.Equals(_userGroupID, value) Then
                _userGroupID = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("userGroupID"))
            End If
        End Set
    End Property

    Public Property users As Users
        Get
            ' Loads the user only when none is cached and an ID is stored; if getUserObject
            ' returns Nothing the lookup is repeated on every read.
            If IsNothing(_users) AndAlso _usersID.HasValue Then
                _users = ACLManager.getUserObject(RootNameSpace, _usersID)
            End If
            Return _users
        End Get
        Set(value As Users)
            ' Setting Nothing clears only the cache: usersID and isUserACL keep their values, so
            ' the next read of users loads the user again from the stored ID.
            _users = value
            If Not IsNothing(value) Then
                ' A user without an ID stores Nothing here; the usersID getter then follows the
                ' user once it has one.
                usersID = value.usersID
                isUserACL = True
            End If
            OnPropertyChanged(Me, New PropertyChangedEventArgs("users"))
        End Set
    End Property

    Public Property userGroup As UserGroup
        Get
            If IsNothing(_userGroup) AndAlso _userGroupID.HasValue Then
                ' The ID is copied to a local Integer for the lambda; Find returns the first group
                ' with that ID or Nothing, and a miss is looked up again on the next read.
                Dim tmpGroupID As Integer = _userGroupID.Value
                _userGroup = ACLManager.userGroupList(RootNameSpace).Find(Function(x) x.ID.HasValue AndAlso x.ID.Value = tmpGroupID)
            End If
            Return _userGroup
        End Get
        Set(value As UserGroup)
            ' As with users, Nothing clears only the cache and leaves userGroupID and isUserACL
            ' unchanged.
            _userGroup = value
            If Not IsNothing(value) Then
                userGroupID = value.userGroupID
                isUserACL = False
            End If
            OnPropertyChanged(Me, New PropertyChangedEventArgs("userGroup"))
        End Set
    End Property

    Public Property aclOperationID As Integer?
        Get
            Return _aclOperationID
        End Get
        Set(value As Integer?)
            If Not Object.Equals(_aclOperationID, value) Then
                ' Changing the ID drops the cached operation, so the next read of aclOperation
                ' looks it up by the new ID.
                _aclOperationID = value
                _aclOperation = Nothing
                OnPropertyChanged(Me, New PropertyChangedEventArgs("aclOperationID"))
                OnPropertyChanged(Me, New PropertyChangedEventArgs("aclOperation"))
            End If
        End Set
    End Property

    Public Property aclOperation As ACLOperation
        Get
            If IsNothing(_aclOperation) AndAlso _aclOperationID.HasValue Then
                Dim tmpOperationID As Integer = _aclOperationID.Value
                _aclOperation = ACLManager.ACLOperationList(RootNameSpace).Find(Function(x) x.ID.HasValue AndAlso x.ID.Value = tmpOperationID)
            End If
            Return _aclOperation
        End Get
        Set(value As ACLOperation)
            If Not Object.Equals(_aclOperation, value) Then
                ' The ID is set first because its setter clears _aclOperation; assigning the
                ' object afterwards keeps it cached, while the other order would drop the new
                ' object again. An operation without an ID stores Nothing as ID.
                aclOperationID = If(IsNothing(value), Nothing, value.aclOperationID)
                _aclOperation = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("aclOperation"))
            End If
        End Set
    End Property

    Public Property aclResourceID As Integer?
        Get
            Return _aclResourceID
        End Get
        Set(value As Integer?)
            If Not Object.Equals(_aclResourceID, value) Then
                ' As with operations, a new ID drops the cached resource so it is looked up again.
                _aclResourceID = value
                _aclResource = Nothing
                OnPropertyChanged(Me, New PropertyChangedEventArgs("aclResourceID"))
                OnPropertyChanged(Me, New PropertyChangedEventArgs("aclResource"))
            End If
        End Set
    End Property

    Public Property aclResource As ACLResource
        Get
            If IsNothing(_aclResource) AndAlso _aclResourceID.HasValue Then
                Dim tmpResourceID As Integer = _aclResourceID.Value
                _aclResource = ACLManager.ACLResourceList(RootNameSpace).Find(Function(x) x.ID.HasValue AndAlso x.ID.Value = tmpResourceID)
            End If
            Return _aclResource
        End Get
        Set(value As ACLResource)
            If Not Object.Equals(_aclResource, value) Then
                ' Same order as aclOperation: set the ID, which clears the cache, then keep the
                ' new object.
                aclResourceID = If(IsNothing(value), Nothing, value.aclResourceID)
                _aclResource = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("aclResource"))
            End If
        End Set
    End Property

    Public Property isUserACL As Boolean
        Get
            Return _isUserACL
        End Get
        Set(value As Boolean)
            If Not Object.Equals(_isUserACL, value) Then
                ' Changing this switches which ID and object referencedID, referencedObject and
                ' generateDescription read; the users and userGroup setters set it.
                _isUserACL = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("isUserACL"))
            End If
        End Set
    End Property

    Public Property isInactive As Boolean
        Get
            Return _isInactive
        End Get
        Set(value As Boolean)
            If Not Object.Equals(_isInactive, value) Then
                _isInactive = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("isInactive"))
            End If
        End Set
    End Property

    ''' <summary>
    ''' False grants the operation, True denies it; a denial wins over every grant.
    ''' </summary>
    Public Property isDenied As Boolean
        Get
            Return _isDenied
        End Get
        Set(value As Boolean)
            If Not Object.Equals(_isDenied, value) Then
                _isDenied = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("isDenied"))
            End If
        End Set
    End Property

    Public Property description As String
        Get
            Return _description
        End Get
        Set(value As String)
            ' translatedDocumentName is raised too because it appends the description.
            If Not Object.Equals(_description, value) Then
                _description = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("description"))
                OnPropertyChanged(Me, New PropertyChangedEventArgs("translatedDocumentName"))
            End If
        End Set
    End Property
#End Region

End Class
End Namespace
