Imports GalveTo.ACLs

Namespace ACLControl
''' <summary>
''' Fills an AccessControlList from ACL entries: principal is the user ID (user entries) or the
''' group ID, operation and resource are their names.
''' </summary>
Public Class AccessControlListAdapter

    ''' <summary>
    ''' Replaces the content of the list with the given entries. Entries without principal,
    ''' operation or resource are skipped.
    ''' </summary>
    Public Shared Sub Load(list As IAccessControlList, acls As List(Of ACL))
        Dim accessList As AccessControlList = TryCast(list, AccessControlList)
        If IsNothing(accessList) Then Return
        accessList.Clear()
        If IsNothing(acls) Then Return
        For Each entry As ACL In acls
            Dim principal As Integer? = If(entry.isUserACL, entry.usersID, entry.userGroupID)
            If Not principal.HasValue OrElse IsNothing(entry.aclOperation) OrElse IsNothing(entry.aclResource) Then
                LogManager.logDebug("ACL " & entry.ID & " is incomplete and was not loaded.", True, Nothing)
                Continue For
            End If
            If entry.isDenied Then
                accessList.Deny(principal.ToString, entry.aclOperation.name, entry.aclResource.name)
            Else
                accessList.Grant(principal.ToString, entry.aclOperation.name, entry.aclResource.name)
            End If
        Next
    End Sub
End Class
End Namespace
