Imports System.Globalization
Imports System.Text

''' <summary>
''' A piece of a filter text (a WHERE condition such as "name LIKE '%abc%' AND ID = 5").
''' ToString gives the text as it stands in the filter.
''' </summary>
Public MustInherit Class Token
    Protected _text As String

    Protected Sub New(text As String)
        _text = text
    End Sub

    Public Overrides Function ToString() As String
        Return _text
    End Function
End Class

''' <summary>
''' A column or property name; a table prefix ("Plate.plateID") and brackets are kept in the text.
''' </summary>
Public Class FieldToken
    Inherits Token

    Public Sub New(text As String)
        MyBase.New(text)
    End Sub

    ''' <summary>
    ''' The name without table prefix and brackets.
    ''' </summary>
    Public ReadOnly Property FieldName As String
        Get
            ' Example: "[Plate].[plateID]" loses its brackets and everything up to the last dot,
            ' giving plateID.
            Dim name As String = _text.Replace("[", "").Replace("]", "")
            If name.Contains(".") Then name = name.Substring(name.LastIndexOf(".") + 1)
            Return name
        End Get
    End Property
End Class

''' <summary>
''' =, &lt;&gt;, !=, &lt;, &gt;, &lt;=, &gt;=, LIKE, NOT LIKE, IN, NOT IN, IS, IS NOT.
''' </summary>
Public Class CompareToken
    Inherits Token

    Public Sub New(text As String)
        MyBase.New(text)
    End Sub

    ''' <summary>
    ''' The operator in upper case with single spaces, e.g. "NOT LIKE".
    ''' </summary>
    Public ReadOnly Property CompareOperator As String
        Get
            ' Splits only on spaces and drops empty parts, so "not   like" becomes "NOT LIKE".
            Return String.Join(" ", _text.ToUpperInvariant.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries))
        End Get
    End Property
End Class

''' <summary>
''' A literal: quoted text, a number, NULL, TRUE/FALSE, a bare word after a comparison or a
''' list "(1, 2, 3)" after IN.
''' </summary>
Public Class ValueToken
    Inherits Token

    Public Sub New(text As String, values As List(Of Object))
        MyBase.New(text)
        Me.Values = values
    End Sub

    ''' <summary>
    ''' One value, or several for an IN list. NULL is Nothing, quoted text a String, numbers Decimal.
    ''' </summary>
    Public ReadOnly Property Values As List(Of Object)
End Class

Public Class AndToken
    Inherits Token

    Public Sub New(text As String)
        MyBase.New(text)
    End Sub
End Class

Public Class OrToken
    Inherits Token

    Public Sub New(text As String)
        MyBase.New(text)
    End Sub
End Class

''' <summary>
''' Stays a separate token only when no LIKE or IN follows and no IS comes before it. In those cases
''' the tokenizer merges it into one CompareToken.
''' </summary>
Public Class NotToken
    Inherits Token

    Public Sub New(text As String)
        MyBase.New(text)
    End Sub
End Class

Public Class OpenBracketToken
    Inherits Token

    Public Sub New()
        MyBase.New("(")
    End Sub
End Class

Public Class CloseBracketToken
    Inherits Token

    Public Sub New()
        MyBase.New(")")
    End Sub
End Class

''' <summary>
''' Splits a filter text in SQL WHERE form into tokens for the Parser.
''' </summary>
Public Class Tokenizer
    Private ReadOnly _text As String
    Private _pos As Integer

    Public Sub New(text As String)
        _text = If(text, "")
    End Sub

    Public Function Tokenize() As IEnumerable(Of Token)
        Dim tokens As New List(Of Token)
        ' The position restarts at 0, so Tokenize can be called again on the same instance.
        _pos = 0
        While _pos < _text.Length
            Dim c As Char = _text(_pos)
            If Char.IsWhiteSpace(c) Then
                _pos += 1
            ElseIf c = "("c Then
                tokens.Add(New OpenBracketToken)
                _pos += 1
            ElseIf c = ")"c Then
                tokens.Add(New CloseBracketToken)
                _pos += 1
            ElseIf c = ","c Then
                _pos += 1
            ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso _pos + 1 < _text.Length AndAlso _text(_pos + 1) = "'"c) Then
                tokens.Add(readQuoted())
            ElseIf "=<>!".IndexOf(c) >= 0 Then
                Dim op As String = c
                ' The second character is taken only if it is = or > and the first is not =. So
                ' "<=", "<>", ">=" and "!=" become one token, while "==" becomes two = tokens.
                If _pos + 1 < _text.Length AndAlso "=>".IndexOf(_text(_pos + 1)) >= 0 AndAlso c <> "="c Then
                    op &= _text(_pos + 1)
                End If
                _pos += op.Length
                tokens.Add(New CompareToken(op))
            ElseIf Char.IsDigit(c) OrElse ((c = "-"c OrElse c = "."c) AndAlso _text.Substring(_pos + 1).TrimStart.Length > 0 AndAlso Char.IsDigit(_text.Substring(_pos + 1).TrimStart()(0)) AndAlso tokens.Count > 0 AndAlso TypeOf tokens.Last Is CompareToken) Then
                tokens.Add(readNumber())
            Else
                Dim word As String = readWord()
                If word = "" Then
                    ' An unknown sign is skipped.
                    _pos += 1
                    Continue While
                End If
                Dim lastToken As Token = If(tokens.Count > 0, tokens.Last, Nothing)
                ' Keywords are matched ignoring case, but the token text keeps the word as
                ' written.
                Select Case word.ToUpperInvariant
                    Case "AND"
                        tokens.Add(New AndToken(word))
                    Case "OR"
                        tokens.Add(New OrToken(word))
                    Case "LIKE", "IN"
                        If TypeOf lastToken Is NotToken Then
                            ' "NOT LIKE" and "NOT IN" replace the preceding NotToken with one
                            ' comparison token.
                            tokens.RemoveAt(tokens.Count - 1)
                            tokens.Add(New CompareToken(lastToken.ToString & " " & word))
                        Else
                            tokens.Add(New CompareToken(word))
                        End If
                        ' The list is read at once, so its brackets never reach the main loop as
                        ' bracket tokens.
                        If word.ToUpperInvariant = "IN" Then tokens.Add(readList())
                    Case "IS"
                        tokens.Add(New CompareToken(word))
                    Case "NOT"
                        If TypeOf lastToken Is CompareToken AndAlso CType(lastToken, CompareToken).CompareOperator = "IS" Then
                            ' IS followed by NOT becomes one IS NOT comparison, as in "x IS NOT
                            ' NULL".
                            tokens(tokens.Count - 1) = New CompareToken(lastToken.ToString & " " & word)
                        Else
                            tokens.Add(New NotToken(word))
                        End If
                    Case "NULL"
                        tokens.Add(New ValueToken(word, New List(Of Object) From {Nothing}))
                    Case "TRUE", "FALSE"
                        tokens.Add(New ValueToken(word, New List(Of Object) From {Boolean.Parse(word)}))
                    Case Else
                        ' A bare word right after a comparison is a value, everywhere else a field.
                        If TypeOf lastToken Is CompareToken Then
                            ' Example: in "status = open" the word open becomes a string value,
                            ' not a field.
                            tokens.Add(New ValueToken(word, New List(Of Object) From {word}))
                        Else
                            tokens.Add(New FieldToken(word))
                        End If
                End Select
            End If
        End While
        Return tokens
    End Function

    Private Function readQuoted() As ValueToken
        Dim start As Integer = _pos
        ' Skips the N prefix when present, then the opening quote. start still points at the first
        ' of them, so the token text keeps both.
        If _text(_pos) <> "'"c Then _pos += 1
        _pos += 1
        Dim value As New StringBuilder
        While _pos < _text.Length
            If _text(_pos) = "'"c Then
                ' A doubled quote stands for one literal quote: 'it''s' gives the value it's.
                If _pos + 1 < _text.Length AndAlso _text(_pos + 1) = "'"c Then
                    value.Append("'"c)
                    _pos += 2
                    Continue While
                End If
                _pos += 1
                Exit While
            End If
            value.Append(_text(_pos))
            _pos += 1
        End While
        ' An unclosed literal runs to the end of the text. The value holds the unescaped content
        ' without quotes.
        Return New ValueToken(_text.Substring(start, _pos - start), New List(Of Object) From {value.ToString})
    End Function

    Private Function readNumber() As ValueToken
        Dim start As Integer = _pos
        _pos += 1
        ' "- 1" (sign and digits apart) is read as one negative number.
        If _text(start) = "-"c Then
            While _pos < _text.Length AndAlso Char.IsWhiteSpace(_text(_pos))
                _pos += 1
            End While
        End If
        ' Any run of digits and dots is taken, so "1.2.3" is read whole and kept as a string
        ' because the parse fails.
        While _pos < _text.Length AndAlso (Char.IsDigit(_text(_pos)) OrElse _text(_pos) = "."c)
            _pos += 1
        End While
        Dim text As String = _text.Substring(start, _pos - start).Replace(" ", "")
        Dim number As Decimal
        ' Invariant culture makes . the decimal separator whatever the machine settings are, so
        ' "2.5" gives 2.5D.
        If Decimal.TryParse(text, NumberStyles.Number, CultureInfo.InvariantCulture, number) Then
            Return New ValueToken(text, New List(Of Object) From {number})
        End If
        Return New ValueToken(text, New List(Of Object) From {text})
    End Function

    Private Function readWord() As String
        Dim start As Integer = _pos
        While _pos < _text.Length
            Dim c As Char = _text(_pos)
            ' A bracketed part is taken whole up to ], so "[Plate Name]" stays one word despite
            ' its space. An unclosed [ takes the rest of the text.
            If c = "["c Then
                Dim closing As Integer = _text.IndexOf("]"c, _pos)
                _pos = If(closing < 0, _text.Length, closing + 1)
            ElseIf Char.IsLetterOrDigit(c) OrElse "_.@#$%*{}".IndexOf(c) >= 0 Then
                _pos += 1
            Else
                Exit While
            End If
        End While
        Return _text.Substring(start, _pos - start)
    End Function

    ''' <summary>
    ''' Reads "(a, b, c)" after IN into one value token.
    ''' </summary>
    Private Function readList() As ValueToken
        While _pos < _text.Length AndAlso Char.IsWhiteSpace(_text(_pos))
            _pos += 1
        End While
        Dim start As Integer = _pos
        Dim values As New List(Of Object)
        ' Without an opening bracket the result is an empty value list, and nothing past the
        ' whitespace is consumed.
        If _pos >= _text.Length OrElse _text(_pos) <> "("c Then Return New ValueToken("", values)
        _pos += 1
        While _pos < _text.Length AndAlso _text(_pos) <> ")"c
            Dim c As Char = _text(_pos)
            If Char.IsWhiteSpace(c) OrElse c = ","c Then
                _pos += 1
            ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso _pos + 1 < _text.Length AndAlso _text(_pos + 1) = "'"c) Then
                values.AddRange(readQuoted().Values)
            ElseIf Char.IsDigit(c) OrElse c = "-"c Then
                values.AddRange(readNumber().Values)
            Else
                Dim word As String = readWord()
                If word = "" Then
                    _pos += 1
                Else
                    ' Bare words become strings and NULL becomes Nothing, so IN (1, 'a', NULL)
                    ' gives 1D, "a" and Nothing.
                    values.Add(If(word.ToUpperInvariant = "NULL", Nothing, word))
                End If
            End If
        End While
        ' The closing bracket is consumed if present, so the token text spans from ( through ).
        If _pos < _text.Length Then _pos += 1
        Return New ValueToken(_text.Substring(start, _pos - start), values)
    End Function
End Class
