' Parses delimited text from a stream into a DataTable, with one row per record and one string
' column per field position. Read walks each line with a small state machine: state 0 skips
' leading whitespace, state 1 inspects the first character, state 2 reads an unquoted field and
' state 3 reads a quoted one that may span further lines. Columns are added as wider rows appear,
' named Column001, Column002 and so on. At the end the first record supplies the real column names
' and is removed.
Imports System.IO
Imports System.Text
Namespace ACLControl
''' <remarks>
''' https://stackoverflow.com/questions/7326095/import-csv-in-vb-net-to-dataset
''' </remarks>
Public Class CsvHelper
    Public Function Read(ByVal stream As Stream, ByVal encoding As Encoding, Optional ByVal chFieldSeparator As Char = ","c, Optional ByVal fromLine As Integer = 0, Optional ByVal thruLine As Integer = System.Int32.MaxValue) As DataTable
        Dim lineNum As Integer = 0
        Dim result As New DataTable

        ' Disposing the StreamReader at the end of the Using block also closes the stream passed
        ' in.
        Using reader As TextReader = New StreamReader(stream, encoding)
            result.Columns.Add("Column001")

            Dim line As String = Nothing

            While (InlineAssignHelper(line, reader.ReadLine())) IsNot Nothing
                ' Skip empty lines
                If line.Length = 0 Then
                    Continue While
                End If
                ' Increment line counter
                lineNum += 1
                ' The first line (column headers) is never filtered
                If lineNum > 1 Then
                    ' Filter by line number
                    If lineNum < fromLine OrElse lineNum > thruLine Then
                        Continue While
                    End If
                End If
                ' Now, set up to parse the line...
                Dim row As DataRow = result.NewRow()
                ' The row is added before any field is parsed, so a line holding only whitespace
                ' still yields a row with every field DBNull.
                result.Rows.Add(row)
                Dim iPos As Integer = 0
                Dim iState As Integer = 0
                Dim iColumn As Integer = 0

                Do While True
                    Select Case iState
                        Case 0
                            ' Beginning of field
                            ' position at start of field (first nonwhite character)
                            If chFieldSeparator <> CsvControlChars.Tab Then
                                While iPos < line.Length AndAlso Char.IsWhiteSpace(line(iPos))
                                    iPos += 1
                                End While
                            Else
                                While iPos < line.Length AndAlso (line(iPos) <> CsvControlChars.Tab) AndAlso Char.IsWhiteSpace(line(iPos))
                                    iPos += 1
                                End While
                            End If
                            ' Examine first character to determine the type of field
                            iState = 1
                            Exit Select
                        Case 1
                            ' Check first character of field
                            Select Case line(iPos)
                                ' Separator means empty field
                                Case chFieldSeparator
                                    ' advance to the next char
                                    iPos += 1
                                    iColumn += 1
                                    If iColumn > result.Columns.Count Then
                                        ' Add a new column
                                        result.Columns.Add("Column" & iColumn.ToString("000"))
                                    End If
                                    ' State remains at Beginning of Field
                                    iState = 0
                                    Exit Select
                                ' Delimiter
                                Case """"c
                                    ' advance to the next char
                                    iPos += 1
                                    ' Now in a quoted field
                                    iState = 3
                                    Exit Select

                                Case Else
                                    ' Leave iPos at this char
                                    iState = 2
                                    Exit Select
                            End Select
                            Exit Select
                        Case 2
                            ' This field is not delimited; look for separator
                            iColumn += 1
                            ' State 0 already skipped leading whitespace, but trailing whitespace
                            ' stays, so "a ,b" gives "a " and "b".
                            If iColumn > result.Columns.Count Then
                                ' Add a new column
                                result.Columns.Add("Column" & iColumn.ToString("000"))
                            End If
                            ' Record beginning of field
                            Dim iStartPos As Integer = iPos
                            ' Find separator
                            While iPos < line.Length AndAlso (line(iPos) <> chFieldSeparator)
                                iPos += 1
                            End While
                            Dim iEndPos As Integer = iPos
                            ' record field
                            Dim el As String = line.Substring(iStartPos, iEndPos - iStartPos)
                            row(iColumn - 1) = el

                            ' Examine separator
                            iState = 0
                            ' Steps over the separator. If the field ran to the end of the line,
                            ' iPos passes the length and the check after the Select ends the row,
                            ' so a trailing separator adds no empty last field.
                            iPos += 1
                            Exit Select
                        Case 3
                            ' Inside a quoted field
                            iColumn += 1
                            If iColumn > result.Columns.Count Then
                                ' Add a new column
                                result.Columns.Add("Column" & iColumn.ToString("000"))
                            End If
                            Dim bAllDone As Boolean = False
                            Dim elBuilder As New StringBuilder
                            ' Each pass scans the current line for the closing quote. A doubled
                            ' quote counts as an escaped quote and both characters are skipped, so
                            ' only a lone quote or the end of the line stops the scan.
                            Do
                                ' Record beginning of field
                                Dim iStartPos As Integer = iPos

                                ' Find the closing delimiter
                                While (iPos < line.Length) AndAlso ((line(iPos) <> """"c) OrElse (((iPos + 1) < line.Length) AndAlso ((line(iPos) = """"c) AndAlso (line(iPos + 1) = """"c))))
                                    ' Skip embedded delimiter
                                    If ((iPos + 1) < line.Length) AndAlso (line(iPos) = """"c) AndAlso (line(iPos + 1) = """"c) Then
                                        iPos += 1
                                    End If
                                    iPos += 1
                                End While

                                Dim iEndPos As Integer = iPos

                                ' Add escaped el to StringBuilder
                                If elBuilder.Length > 0 Then
                                    elBuilder.Append(CsvControlChars.CrLf)
                                End If
                                elBuilder.Append(line.Substring(iStartPos, iEndPos - iStartPos))

                                ' Examine post-quote chars
                                bAllDone = (iPos = line.Length)
                                ' Reaching the line end means the quote is still open. The next
                                ' line is read and its text is joined after a CrLf, until a
                                ' closing quote is found or the stream ends.
                                If bAllDone Then
                                    ' Advance to next line
                                    line = reader.ReadLine()
                                    iPos = 0
                                    If line Is Nothing Then
                                        Exit Do
                                    End If
                                End If
                            Loop While bAllDone = True
                            ' Find separator
                            If line IsNot Nothing Then
                                While (iPos < line.Length) AndAlso (line(iPos) <> chFieldSeparator)
                                    iPos += 1
                                End While
                            End If
                            ' Example: for "a""b",c the scan stops at the lone quote before the
                            ' comma and collects a""b. The replace below turns that into a"b, and
                            ' parsing resumes after the comma at c.
                            Dim el As String = elBuilder.ToString
                            ' Replace escaped delimiter with single
                            el = el.Replace("""""", """")
                            ' record field
                            row(iColumn - 1) = el
                            ' Expecting separator or EOL
                            ' the next two lines are the same as state 2
                            iState = 0
                            iPos += 1
                            Exit Select
                        Case Else
                            Exit Do
                    End Select
                    ' Every state ends here. Running out of characters, or out of lines inside a
                    ' quoted field, finishes the current row.
                    If line Is Nothing OrElse iPos >= line.Length Then
                        Exit Do
                    End If
                Loop
            End While
        End Using
        'use the first row as column names:
        If result.Columns.Count > 0 AndAlso result.Rows.Count > 1 Then
            Dim rowHead As DataRow = result.Rows(0)
            For col As Integer = 0 To result.Columns.Count - 1
                Dim column As DataColumn = result.Columns(col)
                Dim val As Object = rowHead(col)

                ' Header cells left DBNull keep their generated name. A header text used in two
                ' columns makes the ColumnName assignment throw a DuplicateNameException.
                If Not IsDBNull(val) Then
                    column.ColumnName = DirectCast(val, String)
                End If
            Next
            ' Deleting a row that was only added removes it from the table outright, so the
            ' returned table holds data rows only.
            rowHead.Delete()
        End If
        Return result
    End Function
    ''' <summary>
    ''' Assigns value to target and returns it, so the While condition can store the line just read
    ''' and test it for Nothing in one expression.
    ''' </summary>
    Private Shared Function InlineAssignHelper(Of T)(ByRef target As T, ByVal value As T) As T
        target = value
        Return value
    End Function
    Friend NotInheritable Class CsvControlChars
        Public Const DoubleQuote As String = """"""

        Private Sub New()
        End Sub

        Public Shared ReadOnly Property CrLf() As String
            Get
                Return ControlChars.CrLf
            End Get
        End Property

        Public Shared ReadOnly Property Tab() As Char
            Get
                Return ControlChars.Tab
            End Get
        End Property

        Public Const Quote As Char = """"c
    End Class
End Class
End Namespace
