' Stand-in for the WPF report viewer of Crystal Reports (namespace SAPBusinessObjects.WPF.Viewer:
' CrystalReportsViewer with its ViewerCore). It shows the lines of the ReportDocument set as
' ReportSource in a read-only text box.

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports CrystalDecisions.CrystalReports.Engine

Namespace SAPBusinessObjects.WPF.Viewer

    Public Class CrystalReportsViewer
        Inherits UserControl

        Private ReadOnly _textBox As TextBox

        Public Property Owner As Window
        Public ReadOnly Property ViewerCore As ViewerCore

        Public Sub New()
            _textBox = New TextBox With {
                .IsReadOnly = True,
                .FontFamily = New FontFamily("Consolas"),
                .FontSize = 13,
                .VerticalScrollBarVisibility = ScrollBarVisibility.Auto,
                .HorizontalScrollBarVisibility = ScrollBarVisibility.Auto}
            Content = _textBox
            ViewerCore = New ViewerCore(Me)
        End Sub

        Friend Sub ShowReport(source As Object)
            Dim report As ReportDocument = TryCast(source, ReportDocument)
            _textBox.Text = If(IsNothing(report), "", String.Join(Environment.NewLine, report.GetLines()))
        End Sub
    End Class

    ''' <summary>
    ''' Holds the report shown by the viewer; setting ReportSource redraws the viewer.
    ''' </summary>
    Public Class ViewerCore
        Private ReadOnly _viewer As CrystalReportsViewer
        Private _reportSource As Object

        Friend Sub New(viewer As CrystalReportsViewer)
            _viewer = viewer
        End Sub

        Public Property ReportSource As Object
            Get
                Return _reportSource
            End Get
            Set(value As Object)
                _reportSource = value
                _viewer.ShowReport(value)
            End Set
        End Property
    End Class

End Namespace
