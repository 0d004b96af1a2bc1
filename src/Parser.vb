Imports System.Globalization
Imports System.Reflection
Imports System.Text.RegularExpressions

''' <summary>
''' Applies the tokens of a filter text to a list in memory: keeps the objects for which the
''' condition holds. Fields are the objects' properties (compared without regard to case, as the
''' camelCase properties stand for the PascalCase columns); text compares ignore case like the
''' database does, % and _ are the LIKE wildcards, and a comparison with an empty value is false.
''' </summary>
Public Class Parser
    Private ReadOnly _tokens As List(Of Token)
    Private ReadOnly _list As List(Of BaseClassData)
    ''' <summary>
    ''' Read position into _tokens, shared by all parse functions, each of which moves it past what
    ''' it consumed; evaluate resets it to zero for every object.
    ''' </summary>
    Private _pos As Integer

    Public Sub New(tokens As IEnumerable(Of Token), list As List(Of BaseClassData))
        _tokens = If(tokens, New List(Of Token)).ToList
        _list = list
    End Sub

    ''' <summary>
    ''' Returns a new list each time and keeps the source order, so callers may change the result
    ''' without touching the source; without tokens it is a full copy.
    ''' </summary>
    Public ReadOnly Property Filter As List(Of BaseClassData)
        Get
            If IsNothing(_list) Then Return New List(Of BaseClassData)
            If _tokens.Count = 0 Then Return New List(Of BaseClassData)(_list)
            Return _list.FindAll(Function(obj) evaluate(obj))
        End Get
    End Property

    Private Function evaluate(obj As BaseClassData) As Boolean
        ' A Nothing entry in the list is never kept.
        If IsNothing(obj) Then Return False
        _pos = 0
        ' Tokens left over when the top-level OR chain ends, e.g. after a stray closing bracket,
        ' are ignored for this object.
        Return parseOr(obj)
    End Function

    ''' <summary>
    ''' Lowest precedence: each operand is a parseAnd, so "a OR b AND c" is read as a OR (b AND c).
    ''' </summary>
    Private Function parseOr(obj As BaseClassData) As Boolean
        Dim result As Boolean = parseAnd(obj)
        While _pos < _tokens.Count AndAlso TypeOf _tokens(_pos) Is OrToken
            _pos += 1
            ' Both sides are read, so the position moves past the right side as well.
            Dim right As Boolean = parseAnd(obj)
            result = result OrElse right
        End While
        Return result
    End Function

    Private Function parseAnd(obj As BaseClassData) As Boolean
        Dim result As Boolean = parseFactor(obj)
        While _pos < _tokens.Count AndAlso TypeOf _tokens(_pos) Is AndToken
            _pos += 1
            Dim right As Boolean = parseFactor(obj)
            result = result AndAlso right
        End While
        Return result
    End Function

    Private Function parseFactor(obj As BaseClassData) As Boolean
        ' Running out of tokens, e.g. after a trailing AND, makes the missing factor false.
        If _pos >= _tokens.Count Then Return False
        Dim tkn As Token = _tokens(_pos)
        ' NOT takes a single factor, so "NOT a AND b" is (NOT a) AND b; negating more needs
        ' brackets.
        If TypeOf tkn Is NotToken Then
            _pos += 1
            Return Not parseFactor(obj)
        ElseIf TypeOf tkn Is OpenBracketToken Then
            _pos += 1
            Dim result As Boolean = parseOr(obj)
            ' A missing closing bracket is accepted; the group just ends with the tokens.
            If _pos < _tokens.Count AndAlso TypeOf _tokens(_pos) Is CloseBracketToken Then _pos += 1
            Return result
        ElseIf TypeOf tkn Is FieldToken AndAlso _pos + 2 < _tokens.Count AndAlso TypeOf _tokens(_pos + 1) Is CompareToken AndAlso TypeOf _tokens(_pos + 2) Is ValueToken Then
            _pos += 3
            Return compare(getFieldValue(obj, CType(tkn, FieldToken)), CType(_tokens(_pos - 2), CompareToken).CompareOperator, CType(_tokens(_pos - 1), ValueToken).Values)
        Else
            ' Anything else (e.g. a field compared with a field) is no condition that can be
            ' checked in memory.
            _pos += 1
            Return False
        End If
    End Function

    ''' <summary>
    ''' Shared by all instances, hence the SyncLock; a property that is not found is cached as
    ''' Nothing too, so the reflection search runs once per type and field name.
    ''' </summary>
    Private Shared ReadOnly _propertyCache As New Dictionary(Of String, PropertyInfo)

    Private Shared Function getFieldValue(obj As BaseClassData, field As FieldToken) As Object
        ' Lower-casing the field name lets "SizeX" and "sizex" share one entry, matching the
        ' case-insensitive search below.
        Dim key As String = obj.GetType.FullName & "." & field.FieldName.ToLowerInvariant
        Dim pi As PropertyInfo = Nothing
        SyncLock _propertyCache
            If Not _propertyCache.TryGetValue(key, pi) Then
                pi = obj.GetType.GetProperties(BindingFlags.Public Or BindingFlags.Instance).FirstOrDefault(Function(p) p.GetIndexParameters.Length = 0 AndAlso p.Name.Equals(field.FieldName, StringComparison.OrdinalIgnoreCase))
                _propertyCache(key) = pi
            End If
        End SyncLock
        If IsNothing(pi) Then Return Nothing
        ' A getter that throws yields Nothing, so the condition is false except for IS, which is
        ' then true.
        Try
            Return pi.GetValue(obj, Nothing)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Private Shared Function compare(fieldValue As Object, op As String, values As List(Of Object)) As Boolean
        ' DBNull is turned into Nothing so that IS, = NULL and the others see one kind of empty
        ' value.
        If TypeOf fieldValue Is DBNull Then fieldValue = Nothing
        Dim value As Object = If(values.Count > 0, values(0), Nothing)
        Select Case op
            Case "IS"
                Return IsNothing(fieldValue)
            Case "IS NOT"
                Return Not IsNothing(fieldValue)
            Case "IN", "NOT IN"
                ' A Nothing field is false for NOT IN as well as for IN.
                If IsNothing(fieldValue) Then Return False
                Dim found As Boolean = values.Any(Function(v) compareValues(fieldValue, v) = 0)
                Return If(op = "IN", found, Not found)
            Case "LIKE", "NOT LIKE"
                If IsNothing(fieldValue) OrElse IsNothing(value) Then Return False
                ' Regex.Escape leaves % and _ alone, so they become .* and . while every other
                ' character matches literally; e.g. "A%_1" gives ^A.*.1$, which matches "AB21" but
                ' not "A1".
                Dim pattern As String = "^" & Regex.Escape(value.ToString).Replace("%", ".*").Replace("_", ".") & "$"
                Dim found As Boolean = Regex.IsMatch(fieldValue.ToString, pattern, RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                Return If(op = "LIKE", found, Not found)
        End Select

        ' "= NULL" is taken as IS NULL, "<> NULL" as IS NOT NULL.
        If IsNothing(value) Then
            Select Case op
                Case "="
                    Return IsNothing(fieldValue)
                Case "<>", "!="
                    Return Not IsNothing(fieldValue)
            End Select
            Return False
        End If
        ' A Nothing field against a real value is false for every operator, so "<> 5" drops
        ' objects whose field is empty.
        If IsNothing(fieldValue) Then Return False

        Dim result As Integer? = compareValues(fieldValue, value)
        ' Values that cannot be compared, e.g. a date field and a text that is no date, make every
        ' operator false.
        If Not result.HasValue Then Return False
        Select Case op
            Case "="
                Return result.Value = 0
            Case "<>", "!="
                Return result.Value <> 0
            Case "<"
                Return result.Value < 0
            Case ">"
                Return result.Value > 0
            Case "<="
                Return result.Value <= 0
            Case ">="
                Return result.Value >= 0
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Compares a property value with a filter value as number, date, Boolean or text.
    ''' Nothing when they cannot be compared.
    ''' </summary>
    Private Shared Function compareValues(fieldValue As Object, value As Object) As Integer?
        If IsNothing(fieldValue) OrElse IsNothing(value) Then Return Nothing
        ' Booleans become 1 or 0 so they take the number path; True against "1" gives 0, equal.
        If TypeOf fieldValue Is Boolean Then fieldValue = If(CBool(fieldValue), 1D, 0D)
        If TypeOf value Is Boolean Then value = If(CBool(value), 1D, 0D)
        If TypeOf fieldValue Is [Enum] Then
            ' A non-numeric value is compared with the member name, e.g. "active" equals Active; a
            ' numeric one with the enum's underlying number.
            If Not IsNumeric(value) Then Return String.Compare(fieldValue.ToString, value.ToString, StringComparison.OrdinalIgnoreCase)
            fieldValue = Convert.ToDecimal(fieldValue)
        End If

        If TypeOf fieldValue Is Date Then
            Dim dateValue As Date
            If TypeOf value Is Date Then
                dateValue = CDate(value)
            ElseIf Not (Date.TryParse(value.ToString, CultureInfo.CurrentCulture, DateTimeStyles.None, dateValue) OrElse
                        Date.TryParse(value.ToString, CultureInfo.InvariantCulture, DateTimeStyles.None, dateValue)) Then
                Return Nothing
            End If
            Return Date.Compare(CDate(fieldValue), dateValue)
        End If

        Dim fieldNumber, valueNumber As Decimal
        ' The value is parsed with the invariant culture, so "." is the decimal point; field 3
        ' against "2.5" gives 1, so ">" holds. If parsing fails, text comparison follows.
        If isNumber(fieldValue) AndAlso Decimal.TryParse(Convert.ToString(value, CultureInfo.InvariantCulture), NumberStyles.Number, CultureInfo.InvariantCulture, valueNumber) Then
            fieldNumber = Convert.ToDecimal(fieldValue)
            Return Decimal.Compare(fieldNumber, valueNumber)
        End If

        ' Text is the fallback, e.g. a number field against "abc" compares "3" with "abc",
        ' ignoring case.
        Return String.Compare(fieldValue.ToString, Convert.ToString(value, CultureInfo.InvariantCulture), StringComparison.CurrentCultureIgnoreCase)
    End Function

    Private Shared Function isNumber(value As Object) As Boolean
        Return TypeOf value Is Byte OrElse TypeOf value Is Short OrElse TypeOf value Is Integer OrElse TypeOf value Is Long OrElse
               TypeOf value Is Decimal OrElse TypeOf value Is Double OrElse TypeOf value Is Single
    End Function
End Class
