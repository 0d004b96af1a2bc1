Imports System.Reflection

''' <summary>
''' Compares objects by their properties as named in a sort expression such as "surName ASC" or
''' "name ASC, ID DESC" (like a DataView sort); text is compared in the current culture, ignoring case.
''' </summary>
Public Class GenericSorter(Of T)
    Implements IComparer(Of T)

    Private ReadOnly sortKeys As New List(Of KeyValuePair(Of PropertyInfo, Boolean))

    Public Sub New(ByVal sortExpression As String)
        For Each part As String In sortExpression.Split(","c)
            Dim words As String() = part.Trim.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            If words.Length = 0 Then Continue For
            Dim prop As PropertyInfo = GetType(T).GetProperty(words(0), BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
            If IsNothing(prop) Then Throw New ArgumentException("Unbekannte Sortier-Eigenschaft '" & words(0) & "' für " & GetType(T).Name)
            sortKeys.Add(New KeyValuePair(Of PropertyInfo, Boolean)(prop, words.Length > 1 AndAlso words(1).Equals("DESC", StringComparison.OrdinalIgnoreCase)))
        Next
    End Sub

    Public Function Compare(ByVal x As T, ByVal y As T) As Integer Implements IComparer(Of T).Compare
        For Each key In sortKeys
            Dim a As Object = If(IsNothing(x), Nothing, key.Key.GetValue(x))
            Dim b As Object = If(IsNothing(y), Nothing, key.Key.GetValue(y))
            Dim result As Integer
            If TypeOf a Is String OrElse TypeOf b Is String Then
                result = String.Compare(CStr(a), CStr(b), StringComparison.CurrentCultureIgnoreCase)
            Else
                result = Comparer.Default.Compare(a, b)
            End If
            If result <> 0 Then Return If(key.Value, -result, result)
        Next
        Return 0
    End Function

End Class
