' Adds the resource level above BaseControlItem: a dictionary from sanitized resource name to the
' item holding that resource's operations and principals. Include, Exclude and
' FindIncludedPrincipals fetch or create the item through GetValue and hand the rest of the work
' to it.
Imports System.Configuration
Imports GalveTo.HelperClasses

Namespace ACLControl
Public Class BaseControlList
    Private ReadOnly _operations As New Dictionary(Of String, BaseControlItem)

    Public Function Contains(resource As String) As Boolean
        Dim sanitizedResource = StringHelper.Sanitize(resource)
        Return _operations.ContainsKey(sanitizedResource)
    End Function

    Public Sub Exclude(principal As String, operation As String, resource As String)
        principal = StringHelper.Sanitize(principal)
        operation = StringHelper.Sanitize(operation)
        GetValue(resource).Exclude(principal, operation)
    End Sub

    ''' <summary>
    ''' Goes through GetValue, so querying an unknown resource creates an empty item, and
    ''' Contains(resource) returns True afterward.
    ''' </summary>
    Public Function FindIncludedPrincipals(principals() As String, operation As String, resource As String) As CommaDelimitedStringCollection
        Return GetValue(resource).FindIncludedPrincipals(principals, operation)
    End Function

    Public Sub Include(principal As String, operation As String, resource As String)
        principal = StringHelper.Sanitize(principal)
        operation = StringHelper.Sanitize(operation)
        GetValue(resource).Include(principal, operation)
    End Sub

    ''' <summary>
    ''' Unlike FindIncludedPrincipals, this reads without creating an item, and a Nothing or unknown
    ''' resource gives False.
    ''' </summary>
    Public Function IsIncluded(principals() As String, operation As String, resource As String) As Boolean
        operation = StringHelper.Sanitize(operation)
        Dim sanitizedResource = StringHelper.Sanitize(resource)
        If sanitizedResource Is Nothing Then
            Return False
        End If

        Dim value = If(_operations.ContainsKey(sanitizedResource) = False,
                       Nothing,
                       _operations(sanitizedResource))
        Return value IsNot Nothing AndAlso value.IsIncluded(principals, operation)
    End Function

    ''' <summary>
    ''' Each resource gets one item, created on first use and shared by all later calls.
    ''' </summary>
    Private Function GetValue(resource As String) As BaseControlItem
        Dim sanitizedResource = StringHelper.Sanitize(resource)
        Dim result As BaseControlItem
        If _operations.ContainsKey(sanitizedResource) = False Then
            result = New BaseControlItem()
            _operations.Add(sanitizedResource, result)
        Else
            result = _operations(sanitizedResource)
        End If
        Return result
    End Function
End Class
End Namespace
