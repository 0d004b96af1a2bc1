Namespace ACLs
Partial Public Class UserGroup

    ''' <summary>
    ''' Starts as Nothing until a group ID is set.
    ''' </summary>
    Private _userGroupID As Integer?
    Private _userToGroupAssignments As List(Of Assignment)

End Class
End Namespace
