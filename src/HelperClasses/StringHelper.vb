Imports System.Globalization

Namespace HelperClasses
    ''' <summary>
    ''' Text checks and clean-ups used for input fields, filter tags, SQL text and lookup keys.
    ''' </summary>
    Public Class StringHelper

        ''' <summary>
        ''' True when every character is a digit, a sign or a separator of the current culture.
        ''' </summary>
        Public Shared Function areAllValidNumericChars(ByVal text As String) As Boolean
            Dim nfi As NumberFormatInfo = NumberFormatInfo.CurrentInfo
            For Each c As Char In If(text, "")
                If Not Char.IsDigit(c) AndAlso Not {nfi.NegativeSign, nfi.PositiveSign, nfi.NumberDecimalSeparator, nfi.NumberGroupSeparator}.Contains(c.ToString) Then Return False
            Next
            Return True
        End Function

        ''' <summary>
        ''' True when the text is a sign or symbol of number formatting (not a digit or separator).
        ''' </summary>
        Public Shared Function isFormatInfo(ByVal text As String) As Boolean
            Dim nfi As NumberFormatInfo = NumberFormatInfo.CurrentInfo
            Return {nfi.NegativeSign, nfi.PositiveSign, nfi.CurrencySymbol, nfi.PercentSymbol, nfi.PerMilleSymbol}.Contains(text)
        End Function

        ''' <summary>
        ''' True when the text is a decimal separator ("," or ".").
        ''' </summary>
        Public Shared Function isSeparatorSign(ByVal text As String) As Boolean
            Return text = "," OrElse text = "." OrElse text = NumberFormatInfo.CurrentInfo.NumberDecimalSeparator
        End Function

        ''' <summary>
        ''' The text without control characters; line breaks stay only when keepLineBreaks is set.
        ''' </summary>
        Public Shared Function pureString(ByVal text As String, ByVal keepLineBreaks As Boolean) As String
            If IsNothing(text) Then Return Nothing
            Return New String(text.Where(Function(c) Not Char.IsControl(c) OrElse (keepLineBreaks AndAlso (c = vbCr OrElse c = vbLf))).ToArray)
        End Function

        ''' <summary>
        ''' A stable key for a name: trimmed and lower case; Nothing stays Nothing.
        ''' </summary>
        Public Shared Function Sanitize(ByVal text As String) As String
            If IsNothing(text) Then Return Nothing
            Return text.Trim.ToLowerInvariant
        End Function

        ''' <summary>
        ''' Search text made safe to be put inside a quoted SQL literal: quotes doubled, statement
        ''' separators and comment marks removed.
        ''' </summary>
        Public Shared Function SanitizeForSQL(ByVal text As String) As String
            If IsNothing(text) Then Return Nothing
            Return text.Replace("--", "").Replace("/*", "").Replace("*/", "").Replace(";", "").Replace("'", "''")
        End Function

        ''' <summary>
        ''' Splits "key1:value1;key2:value2" into a dictionary (keys ignore case; a value may contain
        ''' further key/value separators; a later key wins).
        ''' </summary>
        Public Shared Function getDictionaryFromString(ByVal text As String, ByVal pairSeparator As String, ByVal keyValueSeparator As String) As Dictionary(Of String, String)
            Dim result As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            If String.IsNullOrEmpty(text) Then Return result
            For Each pair As String In text.Split({pairSeparator}, StringSplitOptions.RemoveEmptyEntries)
                Dim index As Integer = pair.IndexOf(keyValueSeparator, StringComparison.Ordinal)
                If index > 0 Then
                    result(pair.Substring(0, index).Trim) = pair.Substring(index + keyValueSeparator.Length).Trim
                ElseIf pair.Trim.Length > 0 Then
                    result(pair.Trim) = ""
                End If
            Next
            Return result
        End Function

    End Class
End Namespace
