Namespace ACLControl
''' <summary>
''' Answers whether a principal (a user or group ID as text) is granted or denied an operation on a
''' resource.
''' </summary>
Public Interface IAccessControlList
    Function IsGranted(principal As String, operation As String, resource As String) As Boolean
    Function IsDenied(principal As String, operation As String, resource As String) As Boolean
End Interface
End Namespace
