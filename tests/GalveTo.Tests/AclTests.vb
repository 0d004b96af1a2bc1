Imports GalveTo
Imports GalveTo.ACLControl
Imports GalveTo.ACLs
Imports GalveTo.Configs
Imports Op = GalveTo.ACLs.ACLOperation.ACLOperationType

''' <summary>
''' Permissions: ACL entries from the offline snapshot, read by ACLController as the screens ask it;
''' group membership of users and groups; the Error rules of Users and UserGroup; the CSV reader. IDs 300-399.
''' </summary>
Public Class AclTests
    Private Shared ReadOnly RNS As String = GalveToConfig.RootNameSpace
    ''' <summary>
    ''' rowsAdded is read and set only inside rowsLock, so only the first Prepare call adds the
    ''' rows, and concurrent or repeated calls cannot add the same IDs twice.
    ''' </summary>
    Private Shared ReadOnly rowsLock As New Object
    Private Shared rowsAdded As Boolean = False

    ' Users 301-309, groups 311-316, operations 321-324, resources 331-335, assignments 351-358, ACL entries 361-372;
    ' from the schema script's seed: group 1 Default, assignment type 1 AssignedToGroup, the SuperAdmin rule and user 1's
    ' membership of SuperAdmin (user 1 itself is added here, as the script takes its name from the server).
    Private Shared Sub Prepare()
        TestData.Prepare()
        SyncLock rowsLock
            If rowsAdded Then Return
            ' User 309 takes the Windows name of whoever runs the tests, so the checks that name
            ' no user are answered for 309.
            For Each u In {New Object() {301, "acl.deny"}, New Object() {302, "acl.groupdeny"}, New Object() {303, "acl.user"}, New Object() {304, "acl.group"},
                           New Object() {305, "acl.none"}, New Object() {306, "acl.any"}, New Object() {307, "acl.member"}, New Object() {308, "acl.anyany"},
                           New Object() {309, Environment.UserName}, New Object() {1, "acl.admin"}}
                TestData.AddRow("Users", "UsersID", u(0), "Name", "Test", "SurName", "Acl" & u(0), "WindowsUserName", u(1), "IsInactive", False)
            Next
            For Each g In {New Object() {311, "Acl Lager"}, New Object() {312, "Acl Gesperrt"}, New Object() {313, "Acl Material"}, New Object() {314, "Acl Alles"},
                           New Object() {316, "Acl Leer"}}
                TestData.AddRow("UserGroup", "UserGroupID", g(0), "Name", g(1))
            Next
            For Each o In {New Object() {321, "Read"}, New Object() {322, "Edit"}, New Object() {323, "Delete"}, New Object() {324, "Any"}}
                TestData.AddRow("ACLOperation", "ACLOperationID", o(0), "Name", o(1))
            Next
            For Each r In {New Object() {331, "Plate"}, New Object() {332, "Transport"}, New Object() {333, "ANY"}, New Object() {334, "MaterialType"}, New Object() {335, "Cost"}}
                TestData.AddRow("ACLResource", "ACLResourceID", r(0), "Name", r(1))
            Next
            ' user -> group
            For Each a In {New Object() {351, 301, 311}, New Object() {352, 302, 312}, New Object() {353, 304, 313}, New Object() {354, 308, 314},
                           New Object() {355, 307, 314}, New Object() {356, 307, 1}}
                ' Type 1 is AssignedToGroup from the seed, pointing at a UserGroup row; users 303,
                ' 305, 306 and 309 get no assignment here.
                TestData.AddRow("Assignment", "AssignmentID", a(0), "UsersID", a(1), "AssignmentTypeID", 1, "ReferencedID", a(2), "ReferencedTable", "UserGroup")
            Next
            ' ACLID, operation, resource, group, user, isUserACL, isDenied, isInactive
            For Each e In {New Object() {361, 322, 331, 311, Nothing, False, False, False}, New Object() {362, 322, 331, Nothing, 301, True, True, False},
                           New Object() {363, 322, 332, Nothing, 302, True, False, False}, New Object() {364, 322, 333, 312, Nothing, False, True, False},
                           New Object() {365, 321, 331, Nothing, 303, True, False, False}, New Object() {366, 323, 331, Nothing, 303, True, False, True},
                           New Object() {367, 323, 334, 313, Nothing, False, False, False}, New Object() {368, 321, 333, Nothing, 306, True, False, False},
                           New Object() {369, 324, 333, 314, Nothing, False, False, False}, New Object() {370, 321, 331, Nothing, 309, True, False, False}}
                ' Each entry fills either UserGroupID or UsersID and leaves the other Nothing,
                ' with IsUserACL saying which one applies; 366 is the only inactive entry, and 362
                ' and 364 are the only denials.
                TestData.AddRow("ACL", "ACLID", e(0), "ACLOperationID", e(1), "ACLResourceID", e(2), "UserGroupID", e(3), "UsersID", e(4),
                                "IsUserACL", e(5), "IsDenied", e(6), "IsInactive", e(7))
            Next
            rowsAdded = True
        End SyncLock
        ' Rules are read once per namespace; this reads them again with the rows above (as frmBDEMain.reloadACL does).
        ACLManager.InitializeACL(RNS)
        ' Both reads run outside the lock on every call, so each test starts from rules read from
        ' the shared rows as they stand then, including rows that earlier tests added or changed.
        ACLController.initialize(RNS)
    End Sub

    Private Shared Function user(id As Integer) As Users
        Return CType(ObjectCreationManager.getObjectByID(id, GetType(Users), RNS), Users)
    End Function

    Private Shared Function group(id As Integer) As UserGroup
        Return CType(ObjectCreationManager.getObjectByID(id, GetType(UserGroup), RNS), UserGroup)
    End Function

    ''' <summary>
    ''' This helper asks about the given user; the first test uses the overloads without a user
    ''' instead, and those answer for the current Windows user, 309 here.
    ''' </summary>
    Private Shared Function granted(userID As Integer, operation As Op, resource As String) As Boolean
        Return ACLController.IsGranted(user(userID), operation, resource, RNS)
    End Function

    <Fact>
    Public Sub TheCurrentUsersRuleAnswersAScreensCheckButNotWhileTheSettingsAreTheDefaultOnes()
        Prepare()
        ' This is True through entry 370, user 309's own grant of Read on Plate; no entry gives
        ' 309 Edit on Plate, so the next check is False.
        Assert.True(ACLController.IsGranted(Op.Read, "Plate"))
        Assert.False(ACLController.IsGranted(Op.Edit, "Plate"))
        ' A functional resource's answer is kept until the rules are read again.
        Assert.False(ACLController.IsGranted(Op.Read, ACLResource.ACLFunctionalResource.Cost, RNS))
        ' Entry 372 grants 309 Read on Cost (resource 335); the test does not remove it, so it
        ' stays in the rows that later Prepare calls read.
        TestData.AddRow("ACL", "ACLID", 372, "ACLOperationID", 321, "ACLResourceID", 335, "UsersID", 309, "IsUserACL", True, "IsDenied", False, "IsInactive", False)
        ACLController.initialize(RNS)
        Assert.True(ACLController.IsGranted(Op.Read, ACLResource.ACLFunctionalResource.Cost, RNS))
        ' isDefaultConfig is shared static state: while it is True, even 309's grant from entry
        ' 370 is refused, and the Finally block restores it so that other tests are not refused
        ' too.
        GalveToConfig.isDefaultConfig = True
        Try
            Assert.False(ACLController.IsGranted(Op.Read, "Plate"))
        Finally
            GalveToConfig.isDefaultConfig = False
        End Try
    End Sub

    <Fact>
    Public Sub ADenialWinsOverEveryGrant()
        ' Entries 361 and 362 give user 301 a grant of Edit on Plate through group 311 and a
        ' personal denial of the same; entries 363 and 364 give user 302 a personal grant of Edit
        ' on Transport and a denial of Edit on ANY through group 312.
        Prepare()
        ' user deny against the grant of the user's group
        Assert.False(granted(301, Op.Edit, "Plate"))
        ' group deny on ANY against the user's own grant
        Assert.False(granted(302, Op.Edit, "Transport"))
    End Sub

    <Fact>
    Public Sub AUserOrGroupGrantGivesYesAndNoRuleGivesNo()
        Prepare()
        ' Entry 365 is 303's own grant, and entry 367 is the grant of group 313, which 304 joins
        ' through assignment 353. Below, 303 has no Transport entry, 304's group grant covers
        ' Delete only, 303's Delete entry 366 is inactive, and 305 has no entry covering Read on
        ' Plate.
        Assert.True(granted(303, Op.Read, "Plate"))
        Assert.True(granted(304, Op.Delete, "MaterialType"))
        ' other operation or resource, an inactive grant, a user without rules
        Assert.False(granted(303, Op.Read, "Transport"))
        Assert.False(granted(304, Op.Read, "MaterialType"))
        Assert.False(granted(303, Op.Delete, "Plate"))
        Assert.False(granted(305, Op.Read, "Plate"))
    End Sub

    <Fact>
    Public Sub ARuleOnTheResourceANYCoversEveryResource()
        Prepare()
        ' Entry 368 grants 306 Read on the resource ANY, which answers for Transport too, but only
        ' for Read; entry 369 gives group 314 Any on ANY, and 308 is in that group through
        ' assignment 354.
        Assert.True(granted(306, Op.Read, "Transport"))
        Assert.False(granted(306, Op.Edit, "Transport"))
        ' a group's Any on ANY covers every operation
        Assert.True(granted(308, Op.Delete, "Transport"))
    End Sub

    <Fact>
    Public Sub TheSchemaScriptsFirstAdministratorMayEditATableAndAUserWithoutARuleMayNot()
        Prepare()
        ' No row added here names the resource Users, so user 1's grant comes from its seeded
        ' SuperAdmin membership; 305 has neither that membership nor a matching entry.
        Assert.True(granted(1, Op.Edit, "Users"))
        Assert.False(granted(305, Op.Edit, "Users"))
    End Sub

    <Fact>
    Public Sub TheGuestIsRefused()
        Prepare()
        ' The guest is built in memory only; the first assertion checks that the guest Windows
        ' name makes isGuestUser True before the permission check runs.
        Dim guest As New Users(True) With {.windowsUserName = "guest", .surName = "Gast", .RootNameSpace = RNS}
        Assert.True(guest.isGuestUser)
        Assert.False(ACLController.IsGranted(guest, Op.Read, "Plate", RNS))
    End Sub

    <Fact>
    Public Sub ReloadingTheRulesTakesNewAndDeactivatedEntries()
        Prepare()
        ' Entry 371 grants 305 Edit on Transport, but the check before initialize is still False
        ' because the rules that were already read are kept.
        Dim row As DataRow = TestData.AddRow("ACL", "ACLID", 371, "ACLOperationID", 322, "ACLResourceID", 332, "UsersID", 305, "IsUserACL", True, "IsDenied", False, "IsInactive", False)
        Assert.False(granted(305, Op.Edit, "Transport"))
        ACLController.initialize(RNS)
        Assert.True(granted(305, Op.Edit, "Transport"))
        ' Deactivating the same row and reading the rules again withdraws the grant; AcceptChanges
        ' marks the edited row as unchanged first, and the row stays in the shared rows, inactive,
        ' afterwards.
        row("IsInactive") = True
        row.AcceptChanges()
        ACLController.initialize(RNS)
        Assert.False(granted(305, Op.Edit, "Transport"))
    End Sub

    <Fact>
    Public Sub TheAdapterLoadsGrantsAndDenialsAndReplacesWhatWasLoaded()
        Prepare()
        ' Only entries 361 (group 311's grant of Edit on Plate) and 362 (user 301's denial of it)
        ' are taken; the list is then asked with the group or user ID as a string.
        Dim entries As List(Of ACL) = ACLManager.ACLs(RNS).FindAll(Function(x) x.aclID.HasValue AndAlso x.aclID.Value >= 361 AndAlso x.aclID.Value <= 362)
        Dim list As New AccessControlList
        AccessControlListAdapter.Load(list, entries)
        Assert.True(list.IsGranted("311", "Edit", "Plate"))
        Assert.True(list.IsDenied("301", "Edit", "Plate"))
        ' User 301 holds only the denial 362, and a denial does not count as a grant.
        Assert.False(list.IsGranted("301", "Edit", "Plate"))
        ' Loading entry 362 alone drops 311's grant, so Load replaces what the list held instead
        ' of adding to it.
        AccessControlListAdapter.Load(list, entries.FindAll(Function(x) x.aclID.Value = 362))
        Assert.False(list.IsGranted("311", "Edit", "Plate"))
        Assert.True(list.IsDenied("301", "Edit", "Plate"))
    End Sub

    <Fact>
    Public Sub AUserJoinsAndLeavesGroupsButNotTheDefaultGroup()
        Prepare()
        ' User 307 starts in group 314 (Acl Alles) and the Default group 1 through assignments 355
        ' and 356; Assert.Equal compares the names in this order.
        Dim member As Users = user(307)
        Assert.Equal({"Acl Alles", "Default"}, member.assignedGroupList.Select(Function(g) g.name).ToArray)
        Dim newGroup As UserGroup = group(311)
        ' Adding returns True only when the membership is new, so the second add of the same group
        ' gives False.
        Assert.True(member.addUserToGroup(newGroup))
        Assert.False(member.addUserToGroup(newGroup))
        Assert.Contains(newGroup, member.assignedGroupList)
        Assert.True(member.removeUserFromGroup(newGroup))
        Assert.DoesNotContain(newGroup, member.assignedGroupList)
        ' Leaving the Default group is refused with False and 307 stays a member; the add above is
        ' undone, so 307 keeps the two groups that Prepare gave it.
        Assert.False(member.removeUserFromGroup(group(1)))
        Assert.Contains(group(1), member.assignedGroupList)
        ' A new user, as the users page puts it into the default group.
        Dim fresh As New Users(True) With {.RootNameSpace = RNS, .surName = "Neu", .windowsUserName = "acl.neu"}
        ' Even an unsaved user may join Default; only leaving it is refused.
        Assert.True(fresh.addUserToGroup(group(1)))
        Assert.Contains(group(1), fresh.assignedGroupList)
    End Sub

    <Fact>
    Public Sub AGroupTakesAndDropsUsersButTheDefaultGroupKeepsThem()
        Prepare()
        Dim empty As UserGroup = group(316)
        Dim newUser As Users = user(305)
        ' Group 316 gets no assignment in Prepare, so it starts empty, and the user added here is
        ' removed again before the test ends.
        Assert.Empty(empty.assignedUserList)
        Assert.True(empty.addUserToGroup(newUser))
        Assert.False(empty.addUserToGroup(newUser))
        Assert.Contains(newUser, empty.assignedUserList)
        Assert.True(empty.removeUserFromGroup(newUser))
        Assert.DoesNotContain(newUser, empty.assignedUserList)
        ' The Default group keeps user 307, whom assignment 356 put there, and the removal returns
        ' False.
        Assert.False(group(1).removeUserFromGroup(user(307)))
        Assert.Contains(user(307), group(1).assignedUserList)
    End Sub

    <Fact>
    Public Sub UsersNeedASurnameAndAWindowsNameOfTheirOwn()
        Prepare()
        Dim noName As New Users(True) With {.RootNameSpace = RNS}
        Assert.Contains("Nachname darf nicht leer sein.", noName.Error)
        ' an empty surname is taken from the Windows name
        Dim fromLogin As New Users(True) With {.RootNameSpace = RNS, .windowsUserName = "acl.neu"}
        ' With only a Windows name, the surname is filled from it, so no error remains.
        Assert.Equal("", fromLogin.Error)
        Assert.Equal("acl.neu", fromLogin.surName)
        ' ACL.USER differs from user 303's acl.user only in case, yet the error names ID 303, so
        ' the duplicate check ignores case.
        Dim twin As New Users(True) With {.RootNameSpace = RNS, .surName = "Zwilling", .windowsUserName = "ACL.USER"}
        Assert.Contains("(ID: 303)", twin.Error)
        ' A saved user is not counted as a duplicate of itself.
        Assert.Equal("", user(303).Error)
    End Sub

    <Fact>
    Public Sub GroupsNeedANameOfTheirOwn()
        Prepare()
        ' An empty name is refused; a new group with group 311's name gets an error that names
        ' that ID, while a fresh name and group 311 itself pass.
        Assert.Contains("Der Name darf nicht leer sein.", New UserGroup(True) With {.RootNameSpace = RNS}.Error)
        Assert.Contains("(ID: 311)", New UserGroup(True) With {.RootNameSpace = RNS, .name = "Acl Lager"}.Error)
        Assert.Equal("", New UserGroup(True) With {.RootNameSpace = RNS, .name = "Acl Neu"}.Error)
        Assert.Equal("", group(311).Error)
    End Sub

    <Fact>
    Public Sub ACsvLineEndingInSpacesAndALineOfSpacesAreRead()
        ' No Prepare call is needed here because the reader uses none of the permission rows; the
        ' second data line ends in a space and the third is only spaces.
        Dim text As String = "Name,Wert" & vbCrLf & "a, " & vbCrLf & "   " & vbCrLf & "b,2"
        Dim t As DataTable = New CsvHelper().Read(New MemoryStream(System.Text.Encoding.UTF8.GetBytes(text)), System.Text.Encoding.UTF8)
        ' Three rows are expected: a, then an empty Name from the line of spaces, which is kept
        ' rather than skipped, then b, so Rows(2) is the b line.
        Assert.Equal("a||b", String.Join("|", t.Rows.Cast(Of DataRow).Select(Function(r) r("Name").ToString)))
        Assert.Equal("2", t.Rows(2)("Wert"))
    End Sub
End Class
