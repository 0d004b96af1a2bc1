' Stand-in for the class ReportDocument of the Crystal Reports engine (namespace
' CrystalDecisions.CrystalReports.Engine) with its SummaryInfo and PrintOptions parts.
' The stand-in does not render report designs: Load reads the report file as plain text, and the
' output (PDF file, printout, viewer) lists the report file, title, parameters, selection formula
' and connection it was given, followed by the text of the report file.

Imports System.Drawing
Imports System.Drawing.Printing
Imports System.IO
Imports CrystalDecisions.Shared

Namespace CrystalDecisions.CrystalReports.Engine

    ''' <summary>
    ''' Descriptive data of a report; the title names print jobs and heads the output.
    ''' </summary>
    Public Class SummaryInfo
        Public Property ReportTitle As String = ""
    End Class

    ''' <summary>
    ''' Printer used by PrintToPrinter. An empty name means the Windows default printer.
    ''' </summary>
    Public Class PrintOptions
        Public Property PrinterName As String = ""
        Public Property CustomPaperSource As PaperSource
    End Class

    Public Class ReportDocument

        Private _fileName As String = ""
        Private _reportText As New List(Of String)
        Private ReadOnly _parameters As New SortedDictionary(Of Integer, Object)
        Private ReadOnly _connections As New List(Of IConnectionInfo)
        Private ReadOnly _subreports As New List(Of ReportDocument)
        Private _clientDocument As ReportAppServer.Controllers.ReportClientDocument

        Public Property RecordSelectionFormula As String = ""
        Public ReadOnly Property SummaryInfo As New SummaryInfo()
        Public ReadOnly Property PrintOptions As New PrintOptions()

        ''' <summary>
        ''' The data source connections of the report; the stand-in has one per loaded report.
        ''' </summary>
        Public ReadOnly Property DataSourceConnections As IEnumerable(Of IConnectionInfo)
            Get
                Return _connections
            End Get
        End Property

        ''' <summary>
        ''' Sub-reports of the loaded report; a plain-text report file has none.
        ''' </summary>
        Public ReadOnly Property Subreports As IEnumerable(Of ReportDocument)
            Get
                Return _subreports
            End Get
        End Property

        Public ReadOnly Property ReportClientDocument As ReportAppServer.Controllers.ReportClientDocument
            Get
                If IsNothing(_clientDocument) Then _clientDocument = New ReportAppServer.Controllers.ReportClientDocument(Me)
                Return _clientDocument
            End Get
        End Property

        ''' <summary>
        ''' Reads the report file. A missing or unreadable file raises CrystalReportsException.
        ''' </summary>
        Public Sub Load(filename As String)
            If String.IsNullOrEmpty(filename) OrElse Not File.Exists(filename) Then
                Throw New CrystalReportsException("Load report failed: " & filename, New FileNotFoundException("Report file not found.", filename))
            End If
            Try
                _reportText = File.ReadAllLines(filename).ToList()
            Catch ex As Exception
                Throw New CrystalReportsException("Load report failed: " & filename, ex)
            End Try
            _fileName = filename
            _parameters.Clear()
            _connections.Clear()
            _connections.Add(New ConnectionInfo())
            RecordSelectionFormula = ""
            SummaryInfo.ReportTitle = Path.GetFileNameWithoutExtension(filename)
        End Sub

        Public Sub Close()
            _fileName = ""
            _reportText.Clear()
            _parameters.Clear()
            _connections.Clear()
        End Sub

        Public Sub SetParameterValue(index As Integer, value As Object)
            CheckLoaded()
            _parameters(index) = value
        End Sub

        ''' <summary>
        ''' Writes the report output to fileName, as a PDF document.
        ''' </summary>
        Public Sub ExportToDisk(formatType As ExportFormatType, fileName As String)
            CheckLoaded()
            Try
                Dim folder As String = Path.GetDirectoryName(Path.GetFullPath(fileName))
                If Not Directory.Exists(folder) Then Directory.CreateDirectory(folder)
                Select Case formatType
                    Case ExportFormatType.PortableDocFormat
                        SimplePdfWriter.Write(fileName, SummaryInfo.ReportTitle, GetLines())
                End Select
            Catch ex As Exception
                Throw New CrystalReportsException("Export to " & fileName & " failed: " & ex.Message, ex)
            End Try
        End Sub

        ''' <summary>
        ''' Prints the report output on PrintOptions.PrinterName (empty: the default printer).
        ''' startPage and endPage 0 print all pages.
        ''' </summary>
        Public Sub PrintToPrinter(nCopies As Integer, collated As Boolean, startPage As Integer, endPage As Integer)
            CheckLoaded()
            PrintLines(PrintOptions.PrinterName, SummaryInfo.ReportTitle, nCopies, collated, startPage, endPage)
        End Sub

        ''' <summary>
        ''' The output lines: what the report was given, then the text of the report file.
        ''' </summary>
        Friend Function GetLines() As List(Of String)
            Dim lines As New List(Of String)
            If String.IsNullOrEmpty(_fileName) Then Return lines
            lines.Add("Report-Datei: " & _fileName)
            lines.Add("Titel: " & SummaryInfo.ReportTitle)
            If _parameters.Count = 0 Then
                lines.Add("Parameter: (keine)")
            Else
                For Each par In _parameters
                    lines.Add("Parameter " & par.Key & ": " & If(IsNothing(par.Value), "", par.Value.ToString()))
                Next
            End If
            lines.Add("Auswahlformel: " & RecordSelectionFormula)
            For Each con In _connections
                lines.Add("Datenbank: " & con.ToString())
            Next
            lines.Add("")
            lines.AddRange(_reportText)
            Return lines
        End Function

        Friend Sub PrintLines(printerName As String, jobTitle As String, nCopies As Integer, collated As Boolean, startPage As Integer, endPage As Integer)
            Dim lines As List(Of String) = GetLines()
            Dim lineIndex As Integer = 0
            Dim pageNumber As Integer = 0
            Using doc As New PrintDocument(), textFont As New Font("Arial", 10)
                If Not String.IsNullOrEmpty(printerName) Then doc.PrinterSettings.PrinterName = printerName
                If Not doc.PrinterSettings.IsValid Then
                    Throw New CrystalReportsException("Printer not found: " & printerName)
                End If
                doc.DocumentName = If(String.IsNullOrEmpty(jobTitle), Path.GetFileNameWithoutExtension(_fileName), jobTitle)
                doc.PrinterSettings.Copies = CShort(Math.Max(1, nCopies))
                doc.PrinterSettings.Collate = collated
                If Not IsNothing(PrintOptions.CustomPaperSource) Then doc.DefaultPageSettings.PaperSource = PrintOptions.CustomPaperSource

                AddHandler doc.PrintPage,
                    Sub(sender As Object, e As PrintPageEventArgs)
                        Dim lineHeight As Single = textFont.GetHeight(e.Graphics)
                        Dim linesPerPage As Integer = Math.Max(1, CInt(Math.Floor(e.MarginBounds.Height / lineHeight)))
                        ' Pages before startPage are skipped without drawing.
                        If pageNumber = 0 AndAlso startPage > 1 Then
                            lineIndex = Math.Min(lines.Count, (startPage - 1) * linesPerPage)
                            pageNumber = startPage - 1
                        End If
                        pageNumber += 1
                        Dim y As Single = e.MarginBounds.Top
                        For i As Integer = 0 To linesPerPage - 1
                            If lineIndex >= lines.Count Then Exit For
                            e.Graphics.DrawString(lines(lineIndex), textFont, Brushes.Black, e.MarginBounds.Left, y)
                            y += lineHeight
                            lineIndex += 1
                        Next
                        e.HasMorePages = lineIndex < lines.Count AndAlso (endPage <= 0 OrElse pageNumber < endPage)
                    End Sub
                doc.Print()
            End Using
        End Sub

        Private Sub CheckLoaded()
            If String.IsNullOrEmpty(_fileName) Then Throw New CrystalReportsException("No report loaded.")
        End Sub
    End Class

End Namespace
