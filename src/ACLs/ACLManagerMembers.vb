Namespace ACLs
Partial Public Class ACLManager

    Private Shared _ACLResourceList As List(Of ACLResource)

    ''' <summary>
    ''' Windows user name of the guest that getCurrentUser returns when no user matches.
    ''' </summary>
    Public Const windowsGuestUser As String = "guest"

    ''' <summary>
    ''' Writes the new, changed and deleted entries of a list the DB writer does not write with its
    ''' owner (group assignments, ACL entries). An entry deleted in the DB leaves the list.
    ''' </summary>
    Friend Shared Sub saveDependentObjects(Of T As BaseClassData)(items As List(Of T))
        If IsNothing(items) Then Return
        For Each item As T In items.ToList
            If item.isDeleted Then
                If item.ID.HasValue AndAlso item.Save() = 1 Then items.Remove(item)
            ElseIf item.isModified OrElse Not item.ID.HasValue Then
                item.Save()
            End If
        Next
    End Sub

End Class
End Namespace
