' Keeps, for one resource, which principal names are included for each operation name, in a
' dictionary from operation to a StringCollection. Every operation and principal passes through
' StringHelper.Sanitize before it is stored or compared, so callers may pass raw text. Include and
' Exclude create an operation entry on demand through GetValue, while Contains,
' FindIncludedPrincipals and IsIncluded only read.
Imports System.Collections.Specialized
Imports System.Configuration
Imports GalveTo.HelperClasses

Namespace ACLControl
Public Class BaseControlItem
    Private ReadOnly _principals As New Dictionary(Of String, StringCollection)

    ''' <summary>
    ''' True once the operation has an entry, even if Exclude has since emptied its collection.
    ''' </summary>
    Public Function Contains(operation As String) As Boolean
        Dim sanitizedOperation = StringHelper.Sanitize(operation)
        Return _principals.ContainsKey(sanitizedOperation)
    End Function

    ''' <summary>
    ''' Because GetValue creates the entry, excluding from an unknown operation leaves an empty
    ''' entry behind, and Contains then reports it.
    ''' </summary>
    Public Sub Exclude(principal As String, operation As String)
        principal = StringHelper.Sanitize(principal)
        If principal Is Nothing Then
            Throw New ArgumentNullException()
        End If
        Dim principals = GetValue(operation)
        If principals.Contains(principal) Then
            principals.Remove(principal)
        End If
    End Sub

    ''' <summary>
    ''' Returns the sanitized forms of those given principals that are listed for the operation, in
    ''' input order. An unknown or Nothing operation gives an empty result.
    ''' </summary>
    Public Function FindIncludedPrincipals(principals() As String, operation As String) As CommaDelimitedStringCollection
        Dim result As New CommaDelimitedStringCollection()
        Dim sanitizedOperation = StringHelper.Sanitize(operation)
        If sanitizedOperation Is Nothing OrElse Not _principals.ContainsKey(sanitizedOperation) Then Return result

        Dim value = _principals(sanitizedOperation)
        For Each principal In principals
            Dim sanitizedPrincipal = StringHelper.Sanitize(principal)
            If value.Contains(sanitizedPrincipal) Then
                result.Add(sanitizedPrincipal)
            End If
        Next
        Return result
    End Function

    Public Sub Include(principal As String, operation As String)
        principal = StringHelper.Sanitize(principal)
        If principal Is Nothing Then
            Throw New ArgumentNullException()
        End If
        Dim principals = GetValue(operation)
        ' The Contains test keeps each principal at most once per operation.
        If Not principals.Contains(principal) Then
            principals.Add(principal)
        End If
    End Sub

    Public Function IsIncluded(principals() As String, operation As String) As Boolean
        Dim sanitizedOperation = StringHelper.Sanitize(operation)
        If sanitizedOperation Is Nothing Then
            Return False
        End If

        Dim value = If(_principals.ContainsKey(sanitizedOperation) = False,
                       Nothing,
                       _principals(sanitizedOperation))
        ' False for an unknown operation or an empty principals array, otherwise True as soon as
        ' one sanitized principal is listed.
        Return value IsNot Nothing AndAlso principals.Any(Function(principal) value.Contains(StringHelper.Sanitize(principal)))
    End Function

    Private Function GetValue(operation As String) As StringCollection
        Dim sanitizedOperation = StringHelper.Sanitize(operation)
        If sanitizedOperation Is Nothing Then
            Throw New ArgumentNullException()
        End If

        Dim result As StringCollection
        If _principals.ContainsKey(sanitizedOperation) = False Then
            result = New StringCollection()
            _principals.Add(sanitizedOperation, result)
        Else
            result = _principals(sanitizedOperation)
        End If
        Return result
    End Function
End Class
End Namespace
