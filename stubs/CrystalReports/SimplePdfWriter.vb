' Part of the Crystal Reports stand-in: writes the lines of a report as a plain PDF document
' (A4 pages, Helvetica 10 pt), used by ReportDocument.ExportToDisk.

Imports System.IO
Imports System.Text

Namespace CrystalDecisions.CrystalReports.Engine

    ''' <summary>
    ''' Crystal Reports' own PDF export lays out the report design with its fonts and data, while
    ''' this class only writes the given text lines, cuts any line after every 100 characters, and
    ''' passes the text through code page 1252, so characters outside that code page are not kept as
    ''' written.
    ''' </summary>
    Friend NotInheritable Class SimplePdfWriter

        Private Const PageWidth As Integer = 595
        Private Const PageHeight As Integer = 842
        Private Const Margin As Integer = 50
        Private Const LineHeight As Integer = 14
        Private Const MaxLineLength As Integer = 100

        Friend Shared Sub Write(fileName As String, title As String, lines As List(Of String))
            Dim ansi As Encoding = Encoding.GetEncoding(1252)

            ' Long lines are wrapped, then the lines are cut into pages.
            Dim wrapped As New List(Of String)
            For Each line In lines
                Dim rest As String = If(line, "")
                Do While rest.Length > MaxLineLength
                    wrapped.Add(rest.Substring(0, MaxLineLength))
                    rest = rest.Substring(MaxLineLength)
                Loop
                wrapped.Add(rest)
            Next
            Dim linesPerPage As Integer = (PageHeight - 2 * Margin) \ LineHeight
            Dim pages As New List(Of List(Of String))
            For i As Integer = 0 To Math.Max(0, wrapped.Count - 1) Step linesPerPage
                pages.Add(wrapped.Skip(i).Take(linesPerPage).ToList())
            Next

            ' Objects: 1 catalog, 2 page tree, 3 font, 4 info, then page and content per page.
            Dim objects As New List(Of String)
            Dim kids As New StringBuilder()
            For p As Integer = 0 To pages.Count - 1
                kids.Append((5 + 2 * p) & " 0 R ")
            Next
            objects.Add("<< /Type /Catalog /Pages 2 0 R >>")
            objects.Add("<< /Type /Pages /Kids [" & kids.ToString().Trim() & "] /Count " & pages.Count & " >>")
            objects.Add("<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>")
            objects.Add("<< /Title (" & Escape(title) & ") /Producer (Crystal Reports stand-in) >>")
            For p As Integer = 0 To pages.Count - 1
                Dim content As New StringBuilder()
                content.Append("BT /F1 10 Tf " & LineHeight & " TL " & Margin & " " & (PageHeight - Margin) & " Td" & vbLf)
                For Each line In pages(p)
                    content.Append("(" & Escape(line) & ") Tj T*" & vbLf)
                Next
                content.Append("ET")
                Dim contentText As String = content.ToString()
                objects.Add("<< /Type /Page /Parent 2 0 R /MediaBox [0 0 " & PageWidth & " " & PageHeight & "] /Resources << /Font << /F1 3 0 R >> >> /Contents " & (6 + 2 * p) & " 0 R >>")
                objects.Add("<< /Length " & ansi.GetByteCount(contentText) & " >>" & vbLf & "stream" & vbLf & contentText & vbLf & "endstream")
            Next

            Using ms As New MemoryStream()
                Dim offsets As New List(Of Long)
                Dim put = Sub(text As String)
                             Dim bytes() As Byte = ansi.GetBytes(text)
                             ms.Write(bytes, 0, bytes.Length)
                          End Sub
                put("%PDF-1.4" & vbLf)
                For i As Integer = 0 To objects.Count - 1
                    offsets.Add(ms.Position)
                    put((i + 1) & " 0 obj" & vbLf & objects(i) & vbLf & "endobj" & vbLf)
                Next
                Dim xrefPosition As Long = ms.Position
                put("xref" & vbLf & "0 " & (objects.Count + 1) & vbLf & "0000000000 65535 f " & vbLf)
                For Each offset In offsets
                    put(offset.ToString("0000000000") & " 00000 n " & vbLf)
                Next
                put("trailer" & vbLf & "<< /Size " & (objects.Count + 1) & " /Root 1 0 R /Info 4 0 R >>" & vbLf & "startxref" & vbLf & xrefPosition & vbLf & "%%EOF" & vbLf)
                File.WriteAllBytes(fileName, ms.ToArray())
            End Using
        End Sub

        Private Shared Function Escape(text As String) As String
            Return If(text, "").Replace("\", "\\").Replace("(", "\(").Replace(")", "\)").Replace(vbTab, "    ")
        End Function

    End Class

End Namespace
