Imports System.Windows
Imports System.Windows.Interop
Imports CrystalDecisions.CrystalReports.Engine
Imports SAPBusinessObjects.WPF.Viewer

''' <summary>
''' Shows printReport in a Crystal Reports viewer. Set printReport before the window loads.
''' </summary>
Public Class windowReport

#Region "fields and constructors"

    Private Property crvPrintViewer As CrystalReportsViewer   'The control that acts as window for display reports
    Public Property printReport As ReportDocument   'Our loaded or designed report

    ''' <summary>
    ''' Closing the report source when the window closes releases the loaded report. Failures are
    ''' logged, and closing goes on.
    ''' </summary>
    Private Sub me_Closing() Handles Me.Closing

        Try
            crvPrintViewer.ViewerCore.ReportSource.Close()

        Catch ex As Exception

            LogManager.logError(ex, "Could not close Report.", True, True)

        End Try

    End Sub

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Errors here are logged, not thrown, so the window still opens without a viewer.
        Try
            'Create new reportwindow - here stuff needs to be initialized
            crvPrintViewer = New CrystalReportsViewer()

            If Not IsNothing(crvPrintViewer) Then
                'Add Report to Window
                MainGrid.Children.Add(crvPrintViewer)
                crvPrintViewer.HorizontalAlignment = HorizontalAlignment.Stretch
                crvPrintViewer.VerticalAlignment = VerticalAlignment.Stretch

            End If


        Catch ex As Exception

            LogManager.logError(ex, "Could not add Report to Window.", True, True)

        End Try

    End Sub

#End Region

    ''' <summary>
    ''' The report is attached on Loaded, once the window handle exists. If printReport is Nothing,
    ''' the viewer stays empty.
    ''' </summary>
    Private Sub windowLoaded() Handles Me.Loaded

        ' Display the report onto the window we opened
        Dim _windowInteropH As WindowInteropHelper
        Try
            If Not IsNothing(printReport) Then
                crvPrintViewer.Owner = Me
                _windowInteropH = New WindowInteropHelper(Me)
                If Application.Current IsNot Nothing AndAlso Application.Current.MainWindow IsNot Nothing AndAlso Application.Current.MainWindow IsNot Me Then
                    _windowInteropH.Owner = New WindowInteropHelper(Application.Current.MainWindow).Handle
                End If
                crvPrintViewer.ViewerCore.ReportSource = printReport
            End If

        Catch ex As Exception

            LogManager.logError(ex, "Error setting report source", True, True)

        End Try


    End Sub


End Class
