Namespace ACLs
Partial Public Class ACLManager

    Private Shared _ACLResourceList As List(Of ACLResource)

    ''' <summary>
    ''' Windows user name of the guest that getCurrentUser returns when no user matches.
    ''' </summary>
    Public Const windowsGuestUser As String = "guest"

End Class
End Namespace
