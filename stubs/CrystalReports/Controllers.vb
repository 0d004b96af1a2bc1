' Stand-in for the print output controller of the Crystal Reports Report Application Server
' (namespace CrystalDecisions.ReportAppServer.Controllers: PrintReportOptions, PrintOutputController)
' and for the client document that ReportDocument.ReportClientDocument returns.

Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

Namespace CrystalDecisions.ReportAppServer.Controllers

    ''' <summary>
    ''' Options of one print job: the printer and the job title (the spooler document name).
    ''' </summary>
    Public Class PrintReportOptions
        Public Property JobTitle As String = ""
        Public Property PrinterName As String = ""
    End Class

    ''' <summary>
    ''' Prints the report it belongs to. One made with New() belongs to no report and cannot print.
    ''' </summary>
    Public Class PrintOutputController
        Private ReadOnly _report As ReportDocument

        Public Sub New()
        End Sub

        Friend Sub New(report As ReportDocument)
            _report = report
        End Sub

        ''' <summary>
        ''' Prints one copy on options.PrinterName (empty: the report's printer) with options.JobTitle
        ''' as the job title.
        ''' </summary>
        Public Sub PrintReport(options As PrintReportOptions)
            If IsNothing(_report) Then Throw New CrystalReportsException("The print output controller belongs to no report.")
            Dim printerName As String = If(String.IsNullOrEmpty(options.PrinterName), _report.PrintOptions.PrinterName, options.PrinterName)
            Dim jobTitle As String = If(String.IsNullOrEmpty(options.JobTitle), _report.SummaryInfo.ReportTitle, options.JobTitle)
            _report.PrintLines(printerName, jobTitle, 1, False, 0, 0)
        End Sub
    End Class

    ''' <summary>
    ''' The client-side document of a ReportDocument; here it only hands out the print controller.
    ''' </summary>
    Public Class ReportClientDocument
        Private ReadOnly _printOutputController As PrintOutputController

        Friend Sub New(report As ReportDocument)
            _printOutputController = New PrintOutputController(report)
        End Sub

        Public ReadOnly Property PrintOutputController As PrintOutputController
            Get
                Return _printOutputController
            End Get
        End Property
    End Class

End Namespace
