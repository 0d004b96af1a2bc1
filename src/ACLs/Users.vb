' Represents one user of the ACL tables. It is either filled from a database row or created blank
' for the GUI, then checked through Error and written by Save, which stores the user first and
' only then its group assignments, its own ACL entries and its printer relations. Group
' memberships and printer relations are loaded lazily by usersID into private lists.
' addUserToGroup, removeUserFromGroup and removePrintRelation change those lists in memory until
' the next Save. Setters raise PropertyChanged only when the value actually differs, and the name
' and rights helpers are derived from these fields and the cached group list.
Imports GalveTo.ACLs.ACLManager
Imports GalveTo.ACLs
Imports GalveTo.DBs.GalveToDB

Namespace ACLs
    <System.Serializable()> _
    Public Class Users
        Inherits BaseClassEntity

        ''' <summary>
        ''' Binds this entity to the Users table constant, so the shared base-class persistence code
        ''' knows which table to read and write.
        ''' </summary>
        Public Overrides ReadOnly Property tableName As String
            Get
                Return TAB.Users
            End Get
        End Property
        ''' <summary>
        ''' Holds no value for a user built with the parameterless constructor or reset by
        ''' CreateNewGUIObject; ID and usersID both expose this same field.
        ''' </summary>
        Private _usersID As Nullable(Of Integer)
        Private _surName As String
        Private _position As String
        Private _eMail As String
        Private _loginToken As String
        Private _isInactive As Boolean
        ''' <summary>
        ''' The 300-second default only lasts while no row is loaded; the DataRow constructor
        ''' overwrites it.
        ''' </summary>
        Private _syncRate As Integer = 300 '300 Sekunden aktualisierungsintervall
        Dim _userAssignments As New List(Of Assignment)
        Dim _printRelationList As New List(Of PrintRelation)


        ''' <summary>
        ''' Passing True prepares a blank user for entry through CreateNewGUIObject. A failure there
        ''' is logged rather than thrown, so the constructor always returns an object.
        ''' </summary>
        Public Sub New(createNewGuiObject As Boolean)
            If createNewGuiObject Then
                Try
                    Me.CreateNewGUIObject(True)
                Catch ex As Exception
                    logError(ex, "Error creating new GUI object. ", True, True)
                End Try
            End If
        End Sub
        Public Sub New()
        End Sub

        Public Overrides ReadOnly Property ID As Integer?
            Get
                Return _usersID
            End Get
        End Property

        ''' <summary>
        ''' Maps one Users row onto the fields and turns DBNull into empty strings, False or
        ''' Nothing. Every column except LoginToken must exist. A missing one throws inside the Try,
        ''' so the error is logged and the fields after it stay at their defaults.
        ''' </summary>
        Public Sub New(usersRow As DataRow)
            Try
                With usersRow
                    _usersID = If(IsDBNull(.Item("UsersID")), Nothing, .Item("UsersID"))
                    _name = If(IsDBNull(.Item("Name")), String.Empty, .Item("Name"))
                    _surName = If(IsDBNull(.Item("SurName")), String.Empty, .Item("SurName"))
                    _position = If(IsDBNull(.Item("Position")), String.Empty, .Item("Position"))
                    _eMail = If(IsDBNull(.Item("EMail")), String.Empty, .Item("EMail"))
                    ' LoginToken is read only when the row's table has that column, so queries
                    ' that leave it out still build a user; the token then stays Nothing.
                    If usersRow.Table.Columns.Contains("LoginToken") Then
                        _loginToken = If(IsDBNull(.Item("LoginToken")), Nothing, .Item("LoginToken"))
                    End If
                    ' A null SyncRate assigns Nothing to an Integer, which is 0, so such a user
                    ' ends up with 0 rather than 300.
                    _syncRate = If(IsDBNull(.Item("SyncRate")), Nothing, .Item("SyncRate"))
                    _isInactive = If(IsDBNull(.Item("IsInactive")), False, .Item("IsInactive"))
                    _windowsUserName = If(IsDBNull(.Item("WindowsUserName")), String.Empty, .Item("WindowsUserName"))
                    _createTime = If(IsDBNull(.Item("CreateTime")), Nothing, .Item("CreateTime"))
                    _modifyTime = If(IsDBNull(.Item("ModifyTime")), Nothing, .Item("ModifyTime"))
                    _modifiedByString = If(IsDBNull(.Item("ModifiedBy")), String.Empty, .Item("ModifiedBy"))
                    _createdByString = If(IsDBNull(.Item("CreatedBy")), String.Empty, .Item("CreatedBy"))
                End With
            Catch ex As Exception
                logError(ex, "Error creating UsersObject. ", True, True)
            End Try
        End Sub

        ''' <summary>
        ''' The base Save writes the user row first. Only when it returns an ID are the group
        ''' assignments, the user's own ACL entries and the printer relations written. Each printer
        ''' relation is stamped with this user's usersID before saving, so relations carried over
        ''' from a copy point at the newly saved user. This step uses the _printRelationList field
        ''' directly, so it does not trigger a lazy reload.
        ''' </summary>
        Public Overloads Overrides Function Save() As Integer?
            Dim result As Integer? = Save(CType(Me, BaseClassData))
            ' Group assignments and ACL entries are no positions, so they are written here.
            If result.HasValue Then ACLManager.saveDependentObjects(_userToGroupAssignments) : ACLManager.saveDependentObjects(ACLList)
            ' The printer assignments (positions) too, e.g. those of a copy, which name the saved user.
            If result.HasValue AndAlso Not IsNothing(_printRelationList) Then _printRelationList.ForEach(Sub(p) p.usersID = usersID) : ACLManager.saveDependentObjects(_printRelationList)
            Return result
        End Function

        ''' <summary>
        ''' The user's own ACL entries are no positions, so they join its edit here: a change made
        ''' to one marks it and the user modified, Save writes it, and ending or cancelling the
        ''' user's edit ends or cancels theirs.
        ''' </summary>
        Private Sub joinACLsToEdit(editedObject As BaseClassData) Handles MyBase.BegunEdit
            ' Only entries whose BeginNestedEdit returns True are joined. Each one is added to
            ' listOfObjectsToEndEdit so that ending or cancelling the user's edit reaches it too.
            For Each entry As ACL In ACLList
                If entry.BeginNestedEdit(editedByObject, False, True, False) Then
                    listOfObjectsToEndEdit.Add(entry)
                    ' The handler is removed before it is added again, so a user that begins
                    ' editing several times still has only one PositionHasChanged subscription per
                    ' entry.
                    RemoveHandler entry.ObjectModified, AddressOf PositionHasChanged
                    AddHandler entry.ObjectModified, AddressOf PositionHasChanged
                End If
            Next
        End Sub


        ''' <summary>
        ''' Delegates the write to the database object registered for this user's RootNameSpace,
        ''' cast to BaseDB. useCurrentConn is passed through unchanged.
        ''' </summary>
        Public Overrides Function saveMyObject(Optional useCurrentConn As Boolean = False) As Integer?
            Return CType(DBs.DataBaseManager.DataBase(RootNameSpace), BaseDB).writeThatObject(Me, useCurrentConn)
        End Function


        'Handling fields for GUI

        Public Overrides Sub CreateNewGUIObject(Optional ByVal resetAll As Boolean = True)
            Try
                ' Marks the object as modified before any field is reset, so a blank user counts
                ' as changed even if the user types nothing.
                _isModified = True

                ' Clearing usersID removes the database identity. The lazy loaders for groups and
                ' printer relations then no longer query by ID.
                usersID = Nothing
                isInactive = False
                ' Each existing ACL entry is reset as well and pointed back at this user, so the
                ' entries belong to the new object.
                For Each grp In ACLList
                    grp.CreateNewGUIObject(True)
                    grp.referencedObject = Me
                Next
                createTime = Date.Now
                modifyTime = Date.Now
            Catch ex As Exception
                logError(ex, "Could not initialise GUI Fields." & environment.NewLine, True, True)
            End Try
        End Sub


        ''' <summary>
        ''' Returns an empty string when the user is valid and otherwise the concatenated German
        ''' messages. Reading it has a side effect: an empty surname is filled from windowsUserName,
        ''' and only when both are empty is the missing-surname message added.
        ''' </summary>
        Public Overrides ReadOnly Property [Error] As String
            Get
                Dim strMsg As String = ""

                If String.IsNullOrEmpty(surName) Then
                    If Not String.IsNullOrEmpty(windowsUserName) Then
                        surName = windowsUserName
                    Else
                        strMsg += "Nachname darf nicht leer sein."
                    End If
                End If

                If Not String.IsNullOrEmpty(windowsUserName) Then
                    ' Single quotes are doubled before the name is placed in the filter text. For
                    ' example, ab'c becomes windowsUserName = 'ab''c'. Only the first match is
                    ' examined afterwards.
                    Dim _usersList As List(Of BaseClassData) = ObjectCreationManager.getListByFilter("windowsUserName = '" & windowsUserName.Replace("'", "''") & "'", GetType(Users), RootNameSpace)
                    If _usersList.Count > 0 Then
                        If _usersList.First.ID.HasValue Then
                            ' A match is reported as a duplicate unless this user has an ID equal
                            ' to the match's ID. An unsaved user therefore conflicts with any
                            ' stored user of the same Windows name.
                            If Not (ID.HasValue AndAlso ID.Equals(_usersList.First.ID)) Then
                                strMsg += "Es existiert bereits ein Benutzer mit Windows Benutzername '" & windowsUserName & "' (ID: " & _usersList.First.ID & ")"

                            End If
                        End If
                    End If
                End If

                Return strMsg
            End Get
        End Property

        Public Property isInactive As Boolean
            Get
                Return _isInactive
            End Get
            Set(value As Boolean)
                If Not Object.Equals(_isInactive, value) Then
                    _isInactive = value
                    OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("isInactive"))
                End If
            End Set
        End Property

        ''' <summary>
        ''' Exposes the printer relations as the base class's generic positions list. The getter
        ''' goes through printRelationList, so it can trigger the lazy load.
        ''' </summary>
        Public Overrides Property positions As System.Collections.IList
            Get
                Return printRelationList.AsEnumerable
            End Get
            Set(value As System.Collections.IList)
                If Not IsNothing(value) Then
                    ' Only a List(Of PrintRelation) is accepted. Any other IList, or Nothing, is
                    ' ignored silently, with no change and no notification.
                    Dim _tmpList As List(Of PrintRelation) = TryCast(value, List(Of PrintRelation))
                    If Not IsNothing(_tmpList) Then
                        _printRelationList = _tmpList
                        OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("positions"))
                    End If
                End If
            End Set
        End Property


        ''' <summary>
        ''' Besides its own notification, it also raises translatedDocumentName, because bound views
        ''' that show that name depend on the ID.
        ''' </summary>
        Public Property usersID As Nullable(Of Integer)
            Get
                Return _usersID
            End Get
            Set(value As Nullable(Of Integer))
                If Not Object.Equals(_usersID, value) Then
                    _usersID = value
                    OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("usersID"))
                    OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("translatedDocumentName"))
                End If
            End Set
        End Property

        Public Property surName As String
            Get
                Return _surName
            End Get
            Set(value As String)
                If Not Object.Equals(_surName, value) Then
                    _surName = value
                    OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("surName"))
                End If
            End Set
        End Property

        Public Property position As String
            Get
                Return _position
            End Get
            Set(value As String)
                If Not Object.Equals(_position, value) Then
                    _position = value
                    OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("position"))
                End If
            End Set
        End Property

        Public Property eMail As String
            Get
                Return _eMail
            End Get
            Set(value As String)
                If Not Object.Equals(_eMail, value) Then
                    _eMail = value
                    OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("eMail"))
                End If
            End Set
        End Property

        ''' <summary>
        ''' There is no setter; the token can only come from a row that contains the LoginToken
        ''' column.
        ''' </summary>
        Public ReadOnly Property loginToken As String
            Get
                Return _loginToken
            End Get
        End Property

        Dim _windowsUserName As String
        Public Property windowsUserName As String
            Get
                Return _windowsUserName
            End Get
            Set(value As String)
                If Not Object.Equals(_windowsUserName, value) Then
                    _windowsUserName = value
                    OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("windowsUserName"))
                End If
            End Set
        End Property

        Public Property syncRate As Integer
            Get
                Return _syncRate
            End Get
            Set(value As Integer)
                If Not Object.Equals(_syncRate, value) Then
                    _syncRate = value
                    OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("syncRate"))
                End If
            End Set
        End Property

        ''' <summary>
        ''' Joins surname and given name as "surname, name" when both are present. Otherwise it
        ''' returns whichever one is set, or an empty string. For example, Roe and Ann give "Roe,
        ''' Ann".
        ''' </summary>
        Public ReadOnly Property fullName As String
            Get
                If Not String.IsNullOrEmpty(_surName) And Not String.IsNullOrEmpty(_name) Then
                    Return _surName & ", " & _name
                ElseIf String.IsNullOrEmpty(_surName) And Not String.IsNullOrEmpty(_name) Then
                    Return _name
                ElseIf String.IsNullOrEmpty(_name) And Not String.IsNullOrEmpty(_surName) Then
                    Return _surName
                End If
                Return ""
            End Get
        End Property
        ''' <summary>
        ''' Like fullName, but the given name is cut to its first letter, so Roe and Ann give "Roe,
        ''' A.". When both names are empty it falls back to "(ID: " plus the ID, for example "(ID:
        ''' 7)".
        ''' </summary>
        Public ReadOnly Property abbreviatedName As String
            Get
                If Not String.IsNullOrEmpty(_surName) And Not String.IsNullOrEmpty(_name) Then
                    Return _surName & ", " & _name.Substring(0, 1) & "."
                ElseIf String.IsNullOrEmpty(_surName) And Not String.IsNullOrEmpty(_name) Then
                    Return _name
                ElseIf String.IsNullOrEmpty(_name) And Not String.IsNullOrEmpty(_surName) Then
                    Return _surName
                End If
                Return "(ID: " & _usersID & ")"
            End Get
        End Property
        Public ReadOnly Property userInfo As String
            Get
                Return fullName & " (ID: " & usersID & ")"
            End Get
        End Property

        ''' <summary>
        ''' Compares the Windows user name with windowsGuestUser, ignoring case under the current
        ''' culture.
        ''' </summary>
        Public ReadOnly Property isGuestUser As Boolean
            Get
                Return String.Equals(windowsUserName, windowsGuestUser, StringComparison.CurrentCultureIgnoreCase)
            End Get
        End Property

        Public ReadOnly Property assignedGroupString As String
            Get
                Return String.Join(", ", assignedGroupList.Select(Function(tmpMember) tmpMember.name))
            End Get
        End Property

        ''' <summary>
        ''' Builds a fresh list on every read from userToGroupAssignments. It keeps only assignments
        ''' to the UserGroup table whose referenced object is a UserGroup and which are not marked
        ''' deleted, then returns them sorted by name.
        ''' </summary>
        Public ReadOnly Property assignedGroupList As List(Of UserGroup)
            Get
                Dim _assignedUserGroupList As New List(Of UserGroup)
                Try
                    For Each assignment In userToGroupAssignments
                        If assignment.referencedTable = TAB.UserGroup Then
                            Dim _tmpGroup As UserGroup = assignment(GetType(UserGroup))
                            ' The Contains check keeps a group only once, even when several
                            ' assignments point to it.
                            If assignment.referencedTable = TAB.UserGroup AndAlso Not IsNothing(assignment.referencedObject) AndAlso TypeOf (assignment.referencedObject) Is UserGroup AndAlso Not _assignedUserGroupList.Contains(_tmpGroup) Then
                                If Not assignment.isDeleted Then
                                    _assignedUserGroupList.Add(_tmpGroup)
                                End If
                            End If
                        End If
                    Next
                    ' If anything throws, the error is logged and the list collected so far is
                    ' returned unsorted.
                    Return _assignedUserGroupList.OrderBy(Function(x) x.name).ToList
                Catch ex As Exception
                    logError(ex, "Error retrieving GroupMembershipList. ", True, True)
                End Try
                Return _assignedUserGroupList
            End Get
        End Property
        ''' <summary>
        ''' Looks up the default group of the default root namespace and compares it to the user's
        ''' groups by ID. A group without an ID never matches.
        ''' </summary>
        Public ReadOnly Property assignedToDefaultGroup As Boolean
            Get
                Dim _defaultGrp As UserGroup = ACLManager.DefaultGroup(ObjectCreationManager.defaultRootNameSpace)
                If assignedGroupList.FindAll(Function(item As UserGroup) item.ID.HasValue AndAlso item.ID = _defaultGrp.ID).Count > 0 Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property

        'Methods for Group-Membership
        Private _userToGroupAssignments As List(Of Assignment)
        ''' <summary>
        ''' Lazily loads this user's assignments by UsersID and keeps only non-null, non-deleted
        ''' AssignedToGroup assignments that resolve to a referenced object. The cached list is
        ''' returned by reference, so callers such as addUserToGroup add to it directly.
        ''' </summary>
        Public ReadOnly Property userToGroupAssignments As List(Of Assignment)
            Get
                ' The database is queried again whenever the cache is Nothing or empty and the
                ' user has an ID, so a saved user with no groups is re-queried on every read.
                If IsNothing(_userToGroupAssignments) OrElse _userToGroupAssignments.Count = 0 Then
                    If usersID.HasValue Then
                        Try
                            Dim _tempList As List(Of Assignment) = ObjectCreationManager.getListByFilter(usersID, "UsersID", GetType(Assignment), Me.RootNameSpace, False).Cast(Of Assignment).ToList
                            _userToGroupAssignments = _tempList.FindAll(Function(x) Not IsNothing(x) AndAlso Not IsNothing(x.referencedObject) AndAlso Not IsNothing(x.assignmentType) AndAlso x.assignmentType.assignmentTypeEnum = AssignmentType.AssignmentTypes.AssignedToGroup AndAlso Not x.isDeleted)
                        Catch ex As Exception
                            logError(ex, "Error retrieving User-To-Group AssignmentList. ", True, True)
                        End Try
                    End If
                End If
                ' Never returns Nothing. For an unsaved user, or after a failed load, an empty
                ' list is cached and returned instead.
                If IsNothing(_userToGroupAssignments) Then
                    _userToGroupAssignments = New List(Of Assignment)
                End If
                Return _userToGroupAssignments
            End Get
        End Property

        ''' <summary>
        ''' Finds this user's assignment to a group by table name and group ID. It returns Nothing
        ''' when the group has no ID or no assignment matches.
        ''' </summary>
        Default Public ReadOnly Property findAssignmentToGroup(grpObject As UserGroup) As Assignment
            Get
                Return userToGroupAssignments.Find(Function(x As Assignment) x.referencedTable = grpObject.tableName AndAlso grpObject.ID.HasValue AndAlso x.referencedID = grpObject.ID)
            End Get
        End Property

        ''' <summary>
        ''' Checks whether an equivalent assignment is already in the list. It returns False, and
        ''' logs an error, when the assignment does not reference a UserGroup.
        ''' </summary>
        Public ReadOnly Property isUserAssignedToGroup(assignmentObject As Assignment) As Boolean
            Get
                If Not IsNothing(assignmentObject.referencedObject) AndAlso TypeOf (assignmentObject.referencedObject) Is UserGroup Then
                    Dim _group As UserGroup = assignmentObject.referencedObject
                    ' With a usersID, a match needs the same user, referenced ID and assignment
                    ' type.
                    If assignmentObject.usersID.HasValue Then
                        Return Not IsNothing(userToGroupAssignments.Find(Function(x As Assignment) x.usersID.HasValue AndAlso x.usersID = assignmentObject.usersID AndAlso x.referencedID = assignmentObject.referencedID AndAlso x.assignmentTypeID = assignmentObject.assignmentTypeID))
                    ElseIf Not IsNothing(_userToGroupAssignments) AndAlso _userToGroupAssignments.Count > 0 Then
                        Return userToGroupAssignments.Exists(Function(x As Assignment) x.referencedID = assignmentObject.referencedID AndAlso x.assignmentTypeID = assignmentObject.assignmentTypeID AndAlso Not IsNothing(x.referencedObject) AndAlso TypeOf (x.referencedObject) Is UserGroup AndAlso CType(x.referencedObject, UserGroup).name = _group.name)
                    End If
                Else
                    logError(Nothing, "Cannot check If user is assigned to group, because assignment.referencedObject is not linked to a usergroup", True, True)
                End If
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Creates an AssignedToGroup assignment in memory; nothing is written until Save. It
        ''' returns False when the assignment type is missing or the user is already in that group.
        ''' </summary>
        Public Function addUserToGroup(group As UserGroup) As Boolean
            Dim assignmentToGroup As New Assignment
            Dim assignmentTypeToGroup As AssignmentType
            assignmentTypeToGroup = ACLManager.AssignmentTypeList(defaultRootNameSpace, False).Find(Function(x As AssignmentType) x.assignmentTypeEnum = AssignmentType.AssignmentTypes.AssignedToGroup)
            If IsNothing(assignmentTypeToGroup) Then
                logError(Nothing, "AssignmentType  '" & NameOf(AssignmentType.AssignmentTypes.AssignedToGroup) & "' not found. Cannot add user to group.", True, True)
                Return False
            End If
            'Add assignment metainformation to assignment
            assignmentToGroup.RootNameSpace = RootNameSpace
            ' The assignment's edit is nested under this user's edit, so it follows the user's end
            ' or cancel.
            assignmentToGroup.BeginNestedEdit(Me, False, True, False)
            assignmentToGroup.users = Me
            assignmentToGroup.referencedObject = group
            assignmentToGroup.assignmentType = assignmentTypeToGroup

            ' The duplicate check runs before adding, so calling this twice for the same group
            ' adds only one assignment.
            If Not isUserAssignedToGroup(assignmentToGroup) Then
                Try
                    userToGroupAssignments.Add(assignmentToGroup)
                    OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("userToGroupAssignments"))
                    OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("assignedGroupList"))
                    Return True
                Catch ex As Exception
                    logError(ex, "Could not add userAssignment to group. ", True, True)
                End Try
            End If
            ' Both the duplicate path and the failure path notify the group rather than the user
            ' and return False.
            OnPropertyChanged(group, New System.ComponentModel.PropertyChangedEventArgs("userToGroupAssignments"))
            Return False
        End Function

        ''' <summary>
        ''' Returns False for the default group (refused by name), for groups the user is not in,
        ''' and when no assignment is found. It returns True once the assignment has been handled.
        ''' </summary>
        Public Function removeUserFromGroup(group As UserGroup) As Boolean

            ' The name check runs first, so the default group is refused even before membership is
            ' looked up.
            If group.name = UserGroup.DefaultGroup.ToString Then
                logInfo("Die Default-Gruppe kann nicht entfernt werden.", True, True)
                Return False
            End If

            If assignedGroupList.Contains(group) Then
                Dim _assignment As Assignment = findAssignmentToGroup(group)
                If Not IsNothing(_assignment) Then
                    If Not IsNothing(_assignment.referencedObject) AndAlso TypeOf (_assignment.referencedObject) Is UserGroup Then
                        If isUserAssignedToGroup(_assignment) Then
                            If CType(_assignment.referencedObject, UserGroup).name = UserGroup.DefaultGroup.ToString Then
                                logError(Nothing, "Default Group cannot be removed.", True, True)
                                Return False
                            End If
                            ' An assignment without an assignmentID has never been saved, so it is
                            ' simply dropped from the cache. A saved one is marked through Delete,
                            ' which assignedGroupList already skips, so that Save can write the
                            ' removal.
                            If Not _assignment.assignmentID.HasValue Then
                                _userToGroupAssignments.Remove(_assignment)
                            Else
                                _assignment.Delete()
                            End If
                        End If
                    Else
                        logError(Nothing, "Invalid or missing assignment - assignment to group could not be removed", True, True)
                        Return False
                    End If
                    OnPropertyChanged(group, New System.ComponentModel.PropertyChangedEventArgs("userToGroupAssignments"))
                    OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("assignedGroupList"))
                    Return True
                End If
            End If
            Return False
        End Function


        ''' <summary>
        ''' A guest is never a super admin. For anyone else, a group counts when its name equals
        ''' SuperAdminGroup after upper-casing both sides.
        ''' </summary>
        Public ReadOnly Property isSuperAdmin As Boolean
            Get
                If Not isGuestUser Then
                    Return assignedGroupList.Any(Function(x As UserGroup) Not String.IsNullOrEmpty(x.name) AndAlso x.name.ToUpper = UserGroup.SuperAdminGroup.ToUpper)
                Else
                    Return False
                End If
            End Get
        End Property

        ''' <summary>
        ''' Loads the printer relations by usersID from the configured root namespace when the cache
        ''' is empty and the user has an ID. Otherwise it returns the cached list as it is.
        ''' </summary>
        Public Property printRelationList As List(Of PrintRelation)
            Get
                If IsNothing(_printRelationList) OrElse _printRelationList.Count = 0 Then
                    If usersID.HasValue Then
                        _printRelationList = ObjectCreationManager.getListByFilter(_usersID, "usersID", GetType(PrintRelation), Configs.GalveToConfig.RootNameSpace, False).Cast(Of PrintRelation).ToList
                    End If
                End If
                Return _printRelationList
            End Get
            Set(value As List(Of PrintRelation))
                _printRelationList = value
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("printRelationList"))
            End Set
        End Property


        ''' <summary>
        ''' Returns False only for Nothing. In every other case it returns True, whether or not a
        ''' relation was removed.
        ''' </summary>
        Public Function removePrintRelation(printRel As PrintRelation) As Boolean
            If IsNothing(printRel) Then
                Return False
            Else
                Dim _tmp
                ' The replacement list is created with the same runtime type as the current list
                ' and filled with every relation that does not equal printRel.
                _tmp = Activator.CreateInstance(printRelationList.GetType)
                For Each relation In printRelationList
                    If Not printRel.Equals(relation) Then
                        _tmp.add(relation)
                    End If
                Next
                ' Assigning through the property, rather than the field, raises printRelationList
                ' PropertyChanged for bound views.
                printRelationList = _tmp
                Return True
            End If
        End Function

    End Class


End Namespace
