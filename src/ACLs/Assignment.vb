Imports System.ComponentModel
Imports GalveTo.DBs

Namespace ACLs
''' <summary>
''' Links a user to a referenced record (table Assignment), e.g. a user to a UserGroup with the
''' type AssignedToGroup.
''' </summary>
<Serializable()>
Public Class Assignment
    Inherits BaseClassData

    Private _assignmentID As Integer?
    ''' <summary>
    ''' The user, type and referenced record each have a stored ID and a cached object; the ID
    ''' getters prefer a cached object's ID, and the object getters load from the ACLManager lists
    ''' on first read.
    ''' </summary>
    Private _usersID As Integer?
    Private _assignmentTypeID As Integer?
    Private _referencedID As Integer?
    ''' <summary>
    ''' Names the table referencedID points into; referencedObject resolves only the UserGroup table
    ''' to an object.
    ''' </summary>
    Private _referencedTable As String
    Private _users As Users
    Private _assignmentType As AssignmentType
    Private _referencedObject As BaseClassData

    Public Overrides ReadOnly Property tableName As String
        Get
            Return GalveToDB.TAB.Assignment
        End Get
    End Property

    Public Overrides ReadOnly Property ID As Integer?
        Get
            Return _assignmentID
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

    Public Sub New(assignmentRow As DataRow)
        MyBase.New(assignmentRow)
        ' DBNull gives Nothing for the IDs and an empty string for ReferencedTable; an exception
        ' is caught and passed to LogManager.logError, leaving fields not yet read at their
        ' defaults.
        Try
            With assignmentRow
                _assignmentID = If(IsDBNull(.Item("AssignmentID")), Nothing, .Item("AssignmentID"))
                _usersID = If(IsDBNull(.Item("UsersID")), Nothing, .Item("UsersID"))
                _assignmentTypeID = If(IsDBNull(.Item("AssignmentTypeID")), Nothing, .Item("AssignmentTypeID"))
                _referencedID = If(IsDBNull(.Item("ReferencedID")), Nothing, .Item("ReferencedID"))
                _referencedTable = If(IsDBNull(.Item("ReferencedTable")), String.Empty, CStr(.Item("ReferencedTable")))
            End With
        Catch ex As Exception
            LogManager.logError(ex, "Error creating Assignment Object. ", True, True)
        End Try
    End Sub
#End Region

    Public Overrides Function Save() As Integer?
        Return Save(Me)
    End Function

    Public Overrides Function saveMyObject(Optional useCurrentConn As Boolean = False) As Integer?
        Return DirectCast(DataBaseManager.DataBase(RootNameSpace), BaseDB).writeThatObject(Me, useCurrentConn)
    End Function

    Public Overrides Sub CreateNewGUIObject(Optional resetAll As Boolean = True)
        ' Clearing the ID marks the assignment as unsaved; both timestamps take the current time.
        _isModified = True
        assignmentID = Nothing
        createTime = Date.Now
        modifyTime = Date.Now
    End Sub

    Public Overrides ReadOnly Property [Error] As String
        Get
            Dim tmpErrorMessage As String = ""
            ' Valid when either a user object or a stored user ID exists, so a stored ID whose
            ' user cannot be loaded still passes; reading users may call ACLManager.getUserObject.
            If IsNothing(users) AndAlso Not usersID.HasValue Then
                OnPropertyChanged(Me, New PropertyChangedEventArgs("users"))
                tmpErrorMessage &= "Der Zuordnung ist kein Benutzer zugewiesen." & Environment.NewLine
            End If
            Return tmpErrorMessage
        End Get
    End Property

    ''' <summary>
    ''' The referenced object if it is of the given type, e.g. assignment(GetType(UserGroup)),
    ''' otherwise Nothing.
    ''' </summary>
    Default Public Overloads ReadOnly Property Item(referencedType As Type) As BaseClassData
        Get
            ' referencedObject is read once into a local so its lookup runs at most once here.
            ' IsInstanceOfType also accepts subclasses; a Nothing type or no referenced object
            ' returns Nothing.
            Dim tmpObject As BaseClassData = referencedObject
            If Not IsNothing(tmpObject) AndAlso Not IsNothing(referencedType) AndAlso referencedType.IsInstanceOfType(tmpObject) Then
                Return tmpObject
            End If
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' The ID of the referenced object once it has one, so an assignment to a new group is written
    ''' with its ID.
    ''' </summary>
    Public Overrides Property referencedID As Integer?
        Get
            ' Example: a new group without an ID is set, so referencedID stores Nothing; once the
            ' group is saved with ID 5 this returns 5. The setter compares against _referencedID,
            ' not this result.
            If Not IsNothing(_referencedObject) AndAlso _referencedObject.ID.HasValue Then Return _referencedObject.ID
            Return _referencedID
        End Get
        Set(value As Integer?)
            If Not Object.Equals(_referencedID, value) Then
                _referencedID = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("referencedID"))
            End If
        End Set
    End Property

    Public Overrides Property referencedTable As String
        Get
            Return _referencedTable
        End Get
        Set(value As String)
            If Not Object.Equals(_referencedTable, value) Then
                _referencedTable = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("referencedTable"))
            End If
        End Set
    End Property

    ''' <summary>
    ''' A stored group reference is looked up in the group list of this namespace. Setting an
    ''' object also sets referencedID and referencedTable.
    ''' </summary>
    Public Overrides Property referencedObject As BaseClassData
        Get
            ' Only references into the UserGroup table are resolved; for any other table the
            ' getter stays Nothing until an object is set, and a failed group lookup is repeated
            ' on each read.
            If IsNothing(_referencedObject) AndAlso _referencedID.HasValue AndAlso referencedTable = GalveToDB.TAB.UserGroup Then
                Dim tmpGroupID As Integer = _referencedID.Value
                _referencedObject = ACLManager.userGroupList(RootNameSpace).Find(Function(x) x.ID.HasValue AndAlso x.ID.Value = tmpGroupID)
            End If
            Return _referencedObject
        End Get
        Set(value As BaseClassData)
            ' Setting Nothing clears only the cache and keeps referencedID and referencedTable, so
            ' a group reference is loaded again on the next read. An object sets table and ID from
            ' itself, the ID possibly Nothing until it is saved.
            _referencedObject = value
            If Not IsNothing(value) Then
                referencedID = value.ID
                referencedTable = value.tableName
            End If
            OnPropertyChanged(Me, New PropertyChangedEventArgs("referencedObject"))
        End Set
    End Property

#Region "GUI Properties"
    Public Property assignmentID As Integer?
        Get
            Return _assignmentID
        End Get
        Set(value As Integer?)
            If Not Object.Equals(_assignmentID, value) Then
                ' Equal values raise no events; a change also raises translatedDocumentName.
                _assignmentID = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("assignmentID"))
                OnPropertyChanged(Me, New PropertyChangedEventArgs("translatedDocumentName"))
            End If
        End Set
    End Property

    ''' <summary>
    ''' The ID of the linked user once it has one, so an assignment of a new user is written with
    ''' its ID.
    ''' </summary>
    Public Property usersID As Integer?
        Get
            ' Same rule as referencedID: a cached user with an ID wins over _usersID.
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

    Public Property users As Users
        Get
            If IsNothing(_users) AndAlso _usersID.HasValue Then
                ' If getUserObject returns Nothing the cache stays empty, so the lookup repeats on
                ' each read.
                _users = ACLManager.getUserObject(RootNameSpace, _usersID)
            End If
            Return _users
        End Get
        Set(value As Users)
            _users = value
            ' Nothing clears only the cache and keeps usersID, so the user is loaded again on the
            ' next read.
            If Not IsNothing(value) Then
                usersID = value.usersID
            End If
            OnPropertyChanged(Me, New PropertyChangedEventArgs("users"))
        End Set
    End Property

    Public ReadOnly Property assignmentTypeID As Integer?
        Get
            ' Read-only; it changes only through assignmentType, whose setter writes
            ' _assignmentTypeID directly.
            If Not IsNothing(_assignmentType) AndAlso _assignmentType.assignmentTypeID.HasValue Then Return _assignmentType.assignmentTypeID
            Return _assignmentTypeID
        End Get
    End Property

    Public Property assignmentType As AssignmentType
        Get
            If IsNothing(_assignmentType) AndAlso _assignmentTypeID.HasValue Then
                ' Find returns the first type with the copied ID, or Nothing, in which case the
                ' lookup repeats on the next read.
                Dim tmpTypeID As Integer = _assignmentTypeID.Value
                _assignmentType = ACLManager.AssignmentTypeList(RootNameSpace).Find(Function(x) x.ID.HasValue AndAlso x.ID.Value = tmpTypeID)
            End If
            Return _assignmentType
        End Get
        Set(value As AssignmentType)
            ' There is no equality check, so both events are raised on every assignment. Nothing
            ' clears the object and its ID together, unlike users, so the getter does not reload
            ' the old type.
            _assignmentType = value
            _assignmentTypeID = If(IsNothing(value), Nothing, value.assignmentTypeID)
            OnPropertyChanged(Me, New PropertyChangedEventArgs("assignmentType"))
            OnPropertyChanged(Me, New PropertyChangedEventArgs("assignmentTypeID"))
        End Set
    End Property
#End Region

End Class
End Namespace
