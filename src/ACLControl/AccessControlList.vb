Namespace ACLControl
''' <summary>
''' Holds grants and denials in two BaseControlLists (resource, operation, principals).
''' </summary>
Public Class AccessControlList
    Implements IAccessControlList

    ''' <summary>
    ''' Grants and denials live in separate lists, so the same principal, operation and resource can
    ''' be in both; IsGranted and IsDenied each look at one list only.
    ''' </summary>
    Private _granted As New BaseControlList
    Private _denied As New BaseControlList

    Public Sub Grant(principal As String, operation As String, resource As String)
        _granted.Include(principal, operation, resource)
    End Sub

    Public Sub Deny(principal As String, operation As String, resource As String)
        _denied.Include(principal, operation, resource)
    End Sub

    ''' <summary>
    ''' Drops every grant and denial.
    ''' </summary>
    Public Sub Clear()
        ' New lists replace the old ones; AccessControlListAdapter.Load calls this before adding
        ' entries, so a reload keeps nothing from the previous load.
        _granted = New BaseControlList
        _denied = New BaseControlList
    End Sub

    Public Function IsGranted(principal As String, operation As String, resource As String) As Boolean Implements IAccessControlList.IsGranted
        ' A one-element array carries the single principal to IsIncluded.
        Return _granted.IsIncluded({principal}, operation, resource)
    End Function

    Public Function IsDenied(principal As String, operation As String, resource As String) As Boolean Implements IAccessControlList.IsDenied
        Return _denied.IsIncluded({principal}, operation, resource)
    End Function
End Class
End Namespace
