' Represents a user group, its members and its ACL entries; membership is held as Assignment
' records that reference the group. userToGroupAssignments loads those records lazily by the
' group's ID and keeps only active, undeleted, group-type ones. assignedUserList, memberListString
' and both isUserAssignedToGroup checks read from that cached list. addUserToGroup and
' removeUserFromGroup change the cache in memory. Save writes the group first and then, if it got
' an ID and is not deleted, the member assignments and ACL entries.
Imports System.ComponentModel
Imports System.Windows.Controls
Imports GalveTo.DBs
Imports GalveTo.DBs.GalveToDB
Imports System.Windows
Imports GalveTo.Configs

Namespace ACLs
<Serializable()>
Partial Public Class UserGroup
    Inherits BaseClassEntity
    Public Overrides ReadOnly Property tableName As String
        Get
            Return GalveToDB.TAB.UserGroup
        End Get
    End Property
    Public Overrides ReadOnly Property ID() As Integer?
        Get
            Return _userGroupID
        End Get
    End Property
    Public Overrides ReadOnly Property canMoveOrDelete As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' removeUserFromGroup compares name against this value and refuses to remove members from a
    ''' group so named.
    ''' </summary>
    Public Shared DefaultGroup As String = "Default"
    Public Shared SuperAdminGroup As String = "SuperAdmin"

    Private _memberList As New List(Of BaseClassEntity)

#Region "Constructors"

    ''' <summary>
    ''' Passing True resets ACL entries, ID, namespace and timestamps; failures are only logged.
    ''' </summary>
    Public Sub New(ByVal createNewGuiObject As Boolean)
        If createNewGuiObject Then
            Try
                Me.CreateNewGUIObject()
            Catch ex As Exception
                LogManager.logError(ex, "Error creating new GUI object. ")
            End Try
        End If
    End Sub
    Public Sub New()

    End Sub
    ''' <summary>
    ''' DBNull in the ID or time columns becomes Nothing, and in text columns an empty string; an
    ''' exception is logged and leaves the later fields unset.
    ''' </summary>
    Public Sub New(userGroupRow As DataRow)
        Try
            With userGroupRow
                _userGroupID = If(IsDBNull(.Item("UserGroupID")), Nothing, .Item("UserGroupID"))
                _name = If(IsDBNull(.Item("Name")), String.Empty, .Item("Name"))
                _createTime = If(IsDBNull(.Item("CreateTime")), Nothing, .Item("CreateTime"))
                _modifyTime = If(IsDBNull(.Item("ModifyTime")), Nothing, .Item("ModifyTime"))
                _modifiedByString = If(IsDBNull(.Item("ModifiedBy")), String.Empty, .Item("ModifiedBy"))
                _createdByString = If(IsDBNull(.Item("CreatedBy")), String.Empty, .Item("CreatedBy"))
            End With
        Catch ex As Exception
            LogManager.logError(ex, "Error creating UserGroupObject. ")
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Write Object to DB
    ''' Update if _ID is not Nothing
    ''' Save to new Dataset and Retrieve new ID
    ''' </summary>
    ''' ''' <returns name="ID">The ID of the created/updated record in the DB</returns>
    Public Overrides Function Save() As Integer?
        ' The result is Nothing when the group save fails, and then neither member assignments nor
        ' ACL entries are written.
        Dim result As Integer? = Save(Me)
        ' Member assignments and ACL entries are not written with the group, so they are written here.
        If result.HasValue AndAlso Not isDeleted Then ACLManager.saveDependentObjects(_userToGroupAssignments) : ACLManager.saveDependentObjects(ACLList)
        Return result
    End Function
    Public Overrides Function saveMyObject(Optional useCurrentConn As Boolean = False) As Integer?
        ' The database is picked by rootNameSpace, which CreateNewGUIObject fills from
        ' configuration.
        Return DirectCast(DataBaseManager.DataBase(Me.rootNameSpace), BaseDB).writeThatObject(Me, useCurrentConn)
    End Function


    ''' <summary>
    ''' Each ACL entry is reset and pointed back at this group before the group's own ID is cleared;
    ''' any failure stops the remaining steps and is only logged.
    ''' </summary>
    Public Overrides Sub CreateNewGUIObject(Optional resetAll As Boolean = True)
        Try
            For Each ACC In Me.ACLList
                ACC.CreateNewGUIObject()
                ACC.referencedObject = Me
            Next

            userGroupID = Nothing
            Me.rootNameSpace = GalveToConfig.RootNameSpace
            createTime = DateTime.Now
            modifyTime = DateTime.Now
        Catch ex As Exception
            LogManager.logError(ex, "Could not initialise GUI Fields." & Environment.NewLine)
        End Try
    End Sub
    Public Overrides ReadOnly Property [Error] As String
        Get
            Dim tmpErrorMessage As String = ""
            If String.IsNullOrEmpty(name) Then
                OnPropertyChanged(Me, New PropertyChangedEventArgs("name"))
                tmpErrorMessage &= "Der Name darf nicht leer sein." & Environment.NewLine
            Else
                'check namegroup to be unique
                Dim tmpGroup As List(Of BaseClassData) = ObjectCreationManager.getListByFilter("name = '" & name.Replace("'", "''") & "'", GetType(UserGroup), Me.rootNameSpace)
                ' The filter above doubles single quotes, e.g. a'b becomes a''b, and only the
                ' first match is checked. It is a clash when that match has an ID and this group
                ' has none or a different one, so a saved group re-validated against its own
                ' record passes.
                If tmpGroup.Count > 0 AndAlso tmpGroup.First().ID.HasValue AndAlso Not (ID.HasValue AndAlso ID.Equals(tmpGroup.First.ID)) Then
                    tmpErrorMessage &= "Es existiert bereits eine Gruppe '" & name & "' (ID: " & tmpGroup.First.ID & ")"
                End If
            End If
            Return tmpErrorMessage
        End Get
    End Property
    ''' <summary>
    ''' Keys are property names offered as filter columns, mapped to German captions;
    ''' memberListString is computed from the members on each read.
    ''' </summary>
    Public Overrides Property filterColumns As Dictionary(Of String, String) = New Dictionary(Of String, String) From {{"userGroupID", "Gruppen-ID"}, {"name", "Gruppenname"}, {"memberListString", "Benutzer"}}

    ''' <summary>
    ''' Exposes ACLList as the positions list; the setter silently ignores any value that is not a
    ''' List(Of ACL).
    ''' </summary>
    Public Overrides Property positions As IList
        Get
            Return ACLList
        End Get
        Set
            If Not IsNothing(Value) Then
                Dim tmpAssignmentList As List(Of ACL) = TryCast(Value, List(Of ACL))
                If Not IsNothing(tmpAssignmentList) Then
                    _ACLList = tmpAssignmentList
                    OnPropertyChanged(Me, New PropertyChangedEventArgs("positions"))
                End If
            End If
        End Set
    End Property

#Region "GUI Properties"
    Public Property userGroupID() As Integer?
        Get
            Return _userGroupID
        End Get
        Set(ByVal value As Integer?)
            If Not Object.Equals(_userGroupID, value) Then
                _userGroupID = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("userGroupID"))
                OnPropertyChanged(Me, New PropertyChangedEventArgs("translatedDocumentName"))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Loads only while the cache is empty and the group has an ID. A saved group with no
    ''' qualifying members therefore queries again on every read, and an unsaved group holds only
    ''' what addUserToGroup adds. Assignments are kept when they are of type AssignedToGroup, have
    ''' an existing active user and are not deleted. On error the cache is replaced by an empty
    ''' list.
    ''' </summary>
    Public ReadOnly Property userToGroupAssignments As List(Of Assignment)
        Get
            If IsNothing(_userToGroupAssignments) Then
                _userToGroupAssignments = New List(Of Assignment)
            End If
            If _userToGroupAssignments.Count = 0 And Me.userGroupID.HasValue Then
                Try
                    Dim tmpResultList = ObjectCreationManager.getListByFilter(userGroupID, "ReferencedID", GetType(Assignment), Me.rootNameSpace, False).Cast(Of Assignment).ToList
                    For Each assignment In tmpResultList
                        If Not IsNothing(assignment.assignmentType) AndAlso (assignment.assignmentType.assignmentTypeEnum = AssignmentType.AssignmentTypes.AssignedToGroup) AndAlso
                            Not IsNothing(assignment.users) AndAlso assignment.users.isActive AndAlso Not assignment.isDeleted Then
                            _userToGroupAssignments.Add(assignment)
                        End If
                    Next
                Catch ex As Exception
                    LogManager.logError(ex, "Error retrieving User-To-Group AssignmentList. ")
                    _userToGroupAssignments = New List(Of Assignment)
                End Try
            End If
            Return _userToGroupAssignments
        End Get
    End Property
    ''' <summary>
    ''' With no user given, this checks the current user for this namespace and returns False when
    ''' none is known. Membership is tested with List.Contains on assignedUserList.
    ''' </summary>
    Public ReadOnly Property isUserAssignedToGroup(Optional ByVal us As Users = Nothing) As Boolean
        Get
            If IsNothing(us) Then
                us = ACLManager.getCurrentUser(Me.rootNameSpace)
            End If
            If Not IsNothing(us) Then
                Return Me.assignedUserList.Contains(us)
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Matches cached assignments by user ID and type ID, then by referencedID: equal values when
    ''' the argument has one, otherwise only entries without one.
    ''' </summary>
    Public ReadOnly Property isUserAssignedToGroup(ByVal assignmentObject As Assignment) As Boolean
        Get
            Dim tmpFullAssignment As List(Of Assignment)
            tmpFullAssignment = Me.userToGroupAssignments.FindAll(Function(x) x.usersID = assignmentObject.usersID And x.assignmentTypeID = assignmentObject.assignmentTypeID)

            If assignmentObject.referencedID.HasValue Then
                tmpFullAssignment = tmpFullAssignment.FindAll(Function(x) x.referencedID.HasValue AndAlso x.referencedID = assignmentObject.referencedID)
            Else
                tmpFullAssignment = tmpFullAssignment.FindAll(Function(x) x.referencedID.HasValue = False)
            End If

            Return tmpFullAssignment.Count > 0
        End Get
    End Property

    ''' <summary>
    ''' Returns True only when a new assignment is added to the cache; it stays unsaved until Save.
    ''' False means the user was already a member, no AssignedToGroup type exists for the namespace,
    ''' or adding failed.
    ''' </summary>
    Public Function addUserToGroup(users As Users) As Boolean
        If Not Me.assignedUserList.Contains(users) Then
            Dim tmpAssignmentUserGroup As Assignment = New Assignment
            Dim tmpAssignmentTyp As AssignmentType = ACLManager.AssignmentTypeList(rootNameSpace).Find(Function(x) x.assignmentTypeEnum = AssignmentType.AssignmentTypes.AssignedToGroup)
            If IsNothing(tmpAssignmentTyp) Then Return False

            tmpAssignmentUserGroup.rootNameSpace = Me.rootNameSpace
            tmpAssignmentUserGroup.BeginNestedEdit(users, False)
            tmpAssignmentUserGroup.users = users
            tmpAssignmentUserGroup.referencedObject = Me
            tmpAssignmentUserGroup.assignmentType = tmpAssignmentTyp
            Try
                ' The assignedUserList call above goes through userToGroupAssignments, which
                ' creates this field, so the Add always has a list.
                _userToGroupAssignments.Add(tmpAssignmentUserGroup)
                OnPropertyChanged(Me, New PropertyChangedEventArgs("userToGroupAssignments"))
                OnPropertyChanged(Me, New PropertyChangedEventArgs("assignedUserList"))
                Return True
            Catch ex As Exception
                LogManager.logError(ex, "Could not add userAssignment to Appointment item. ")
            End Try
            ' Reached only after the Add threw.
            OnPropertyChanged(users, New PropertyChangedEventArgs("userToGroupAssignments"))
        Else
            LogManager.logInfo(users.fullName & " is already assigned to group " & name)
        End If
        Return False
    End Function

    Public Function removeUserFromGroup(users As Users) As Boolean
        ' The default group is refused before any lookup.
        If name = DefaultGroup.ToString Then
            LogManager.logInfo("Die Default-Gruppe kann nicht entfernt werden.")
            Return False
        End If
        If Me.assignedUserList.Contains(users) Then

            ' Takes the first cached assignment for this user ID, whatever its type.
            Dim tfound = userToGroupAssignments.Find(Function(x) x.usersID = users.usersID)
            If Not IsNothing(tfound) Then
                ' A found assignment without a UserGroup reference throws instead of returning
                ' False.
                If Not IsNothing(tfound.referencedObject) AndAlso TypeOf (tfound.referencedObject) Is UserGroup Then
                    If isUserAssignedToGroup(tfound) Then
                        If DirectCast(tfound.referencedObject, UserGroup).name = DefaultGroup.ToString Then
                            LogManager.logError(Nothing, "Default Group cannot be removed.")
                            Return False
                        End If
                        ' An assignment that was never saved has no ID and is simply dropped from
                        ' the cache; a saved one is passed to Delete instead and stays in the
                        ' cache.
                        If Not tfound.assignmentID.HasValue Then
                            _userToGroupAssignments.Remove(tfound)
                        Else
                            tfound.Delete()
                        End If
                        OnPropertyChanged(Me, New PropertyChangedEventArgs("userToGroupAssignments"))
                        OnPropertyChanged(Me, New PropertyChangedEventArgs("assignedUserList"))
                    End If
                Else
                    Throw New Exception("Invalid or missing assignment - assignment to group could not be removed")
                End If
                OnPropertyChanged(users, New PropertyChangedEventArgs("userToGroupAssignments"))
                ' Returns True once a matching assignment with a group reference was found, even
                ' if the finer isUserAssignedToGroup check did not match.
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Builds a distinct user list from the cache, skipping assignments that are flagged isDeleted
    ''' or do not reference a UserGroup. An error is logged, and the users gathered so far are
    ''' returned.
    ''' </summary>
    Public ReadOnly Property assignedUserList() As List(Of Users)
        Get
            Dim tmpUserList As New List(Of Users)
            Try
                For Each assignedUserGroup In userToGroupAssignments
                    If assignedUserGroup.referencedTable = GalveToDB.TAB.UserGroup AndAlso
                        Not IsNothing(assignedUserGroup.referencedObject) AndAlso
                        TypeOf assignedUserGroup.referencedObject Is UserGroup AndAlso
                        Not tmpUserList.Contains(assignedUserGroup.users) AndAlso
                        Not assignedUserGroup.isDeleted Then

                        tmpUserList.Add(assignedUserGroup.users)
                    End If
                Next
            Catch ex As Exception
                LogManager.logError(ex, "Error retrieving assignedUserList for group " & ID)
            End Try

            Return tmpUserList
        End Get
    End Property
    Public ReadOnly Property memberListString As String
        Get
            ' E.g. two members abbreviated AB and CD give "AB, CD"; a group without members gives
            ' an empty string.
            Dim tmpMemberStrList = From tmpMember In assignedUserList Select tmpMember.abbreviatedName
            Return String.Join(", ", tmpMemberStrList)
        End Get
    End Property

#End Region


End Class
End Namespace
