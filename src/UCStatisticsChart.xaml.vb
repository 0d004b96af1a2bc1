' Shows one or more monthly value series, keyed by date, as line charts in a hosted Windows Forms
' chart and as a table in a data grid that can be exported to CSV. The data constructor and
' addSeries store each series in _dataSeriesInfoList and call createChartForDataSeries. That
' method rebuilds the whole chart, legend, export table and grid from the list every time. The
' year checkbox and slider feed the same rebuild, which limits points to the slider year while the
' checkbox is ticked. onColumnsGenerated and the rebuild both turn generated grid headers into
' translated column captions.
Imports GalveTo.GermanDictionary
Imports System.Drawing
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Forms.DataVisualization
Public Class UCStatisticsChart
    'For Charts
    Private wfColorTransparent As System.Drawing.Color = Color.Transparent
    ''' <summary>
    ''' Holds one entry per added series, in the order added. The index in this list decides the
    ''' series name, its line colour and its "Wert n" export column.
    ''' </summary>
    Private _dataSeriesInfoList As List(Of ChartInfo) = New List(Of ChartInfo)
    ''' <summary>
    ''' Assigned by the data constructor and again at the end of each successful rebuild;
    ''' filterChartByYear walks its series.
    ''' </summary>
    Private _DisplayedChart As Windows.Forms.DataVisualization.Charting.Chart

    Private initialization As Boolean = True
    ''' <summary>
    ''' Caption of the date column in the export table. The sum step looks for this caption to place
    ''' the "Summe" label.
    ''' </summary>
    Private constDateColLabel As String = "Zeitraum"
    ''' <summary>
    ''' Line colours by series index. Only ten are defined, so the eleventh and later series get a
    ''' default Color value instead of a palette entry.
    ''' </summary>
    Private _lineColors As List(Of Color) = New List(Of Color) From {System.Drawing.Color.Black, System.Drawing.Color.Gray, System.Drawing.Color.DarkGreen, System.Drawing.Color.DarkRed,
        System.Drawing.Color.Blue, System.Drawing.Color.Violet, System.Drawing.Color.Red, System.Drawing.Color.Green, System.Drawing.Color.Orange, System.Drawing.Color.Gold}
    ''' <summary>
    ''' Creates an empty control. Nothing is drawn until addSeries supplies a series, and that
    ''' rebuild also assigns _DisplayedChart.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        initMe()
    End Sub
    ''' <summary>
    ''' Creates the control with a first series and draws it at once; smallPreviewFormat shapes only
    ''' this first build.
    ''' </summary>
    Public Sub New(dataSeries As Dictionary(Of DateTime, Decimal), smallPreviewFormat As Boolean, dataLabel As String, unit As String)

        ' This call is required by the designer.
        InitializeComponent()
        _DisplayedChart = wfChart
        initMe()
        _dataSeriesInfoList.Add(New ChartInfo With {.label = dataLabel,
                                                  .unit = unit,
                                                  .dataSeries = dataSeries})

        createChartForDataSeries(smallPreviewFormat)
    End Sub
    Private Sub initMe()
        ' The slider spans the current year and the ten before it, the same span that the
        ' zero-fill in createChartForDataSeries covers.
        sliderYear.Minimum = Today.Year - 10
        sliderYear.Maximum = Today.Year
        sliderYear.Value = Today.Year
        initialization = False
    End Sub

    ''' <summary>
    ''' Appends a series and rebuilds from all stored series, so earlier series are redrawn too. The
    ''' smallPreviewFormat given here applies to the whole redraw.
    ''' </summary>
    Public Sub addSeries(dataSeries As Dictionary(Of DateTime, Decimal), smallPreviewFormat As Boolean, dataLabel As String, unit As String)
        _dataSeriesInfoList.Add(New ChartInfo With {.label = dataLabel,
                                                  .unit = unit,
                                                  .dataSeries = dataSeries})

        createChartForDataSeries(smallPreviewFormat)
    End Sub
    ''' <summary>
    ''' While the checkbox is clear, applies the chart's year filter with the slider year to every
    ''' displayed series, then rebuilds. Failures are logged, not thrown.
    ''' </summary>
    Private Sub filterChartByYear()
        Try
            If Not chkFilter.IsChecked Then
                For Each series In _DisplayedChart.Series
                    _DisplayedChart.DataManipulator.Filter(Charting.DateRangeType.Year, sliderYear.Value.ToString(), series.Name)
                Next
            End If
            createChartForDataSeries()
        Catch ex As Exception
            LogManager.logError(ex, "Error filtering chart", True, True)
        End Try
    End Sub
    Private Sub chkFilter_changed()
        ' Both named controls must exist before use, since this handler can run while the XAML is
        ' still loading.
        If Not IsNothing(sliderYear) AndAlso Not IsNothing(chkFilter) Then
            ' The slider can be used only while the year filter is ticked.
            sliderYear.IsEnabled = chkFilter.IsChecked
            createChartForDataSeries()
        End If
    End Sub

    ''' <summary>
    ''' Callers that pass no argument get the full format, with a title and axis labels, not the
    ''' preview layout.
    ''' </summary>
    Private Sub createChartForDataSeries(Optional ByRef smallPreviewFormat As Boolean = False)
        'Store original chart in variable for error handling
        Dim originalChart As Charting.Chart = wfChart

        ' With no stored series the chart is left as it is.
        If Not IsNothing(_dataSeriesInfoList) AndAlso _dataSeriesInfoList.Count <> 0 Then
            Try
                'Initialize chart
                With originalChart
                    'Init new data table for export
                    Dim chartDataTable = New DataTable
                    'Init new, styled chart area
                    .ChartAreas.Clear()
                    Dim chartArea = New Windows.Forms.DataVisualization.Charting.ChartArea
                    chartArea.CursorY.AutoScroll = True
                    .ChartAreas.Add(chartArea)
                    .AntiAliasing = Windows.Forms.DataVisualization.Charting.AntiAliasingStyles.All
                    .TextAntiAliasingQuality = Windows.Forms.DataVisualization.Charting.TextAntiAliasingQuality.High
                    .BackColor = wfColorTransparent
                    .BackSecondaryColor = wfColorTransparent
                    .BackHatchStyle = Windows.Forms.DataVisualization.Charting.ChartHatchStyle.DashedHorizontal
                    .BackGradientStyle = Windows.Forms.DataVisualization.Charting.GradientStyle.DiagonalRight
                    .BorderColor = wfColorTransparent
                    .BorderDashStyle = Windows.Forms.DataVisualization.Charting.ChartDashStyle.DashDotDot
                    .BorderWidth = 1
                    .ChartAreas(0).BackColor = wfColorTransparent
                    ' Clearing series and titles makes every call a full rebuild rather than an
                    ' append.
                    .Series.Clear()
                    'Init new series
                    .Titles.Clear()
                    If Not smallPreviewFormat Then
                        .Titles.Add(New Windows.Forms.DataVisualization.Charting.Title("Statistik " & If(chkFilter.IsChecked = True, "im Jahr " & sliderYear.Value, "der letzten 12 Monate")) With {.Alignment = ContentAlignment.BottomCenter})
                    End If
                    ' A legend appears only with two or more series. It is created once, and later
                    ' rebuilds reuse it.
                    If _dataSeriesInfoList.Count > 1 AndAlso .Legends.Count = 0 Then
                        Dim legend = New Windows.Forms.DataVisualization.Charting.Legend("legendEl") With {
                            .LegendStyle = Windows.Forms.DataVisualization.Charting.LegendStyle.Column,
                            .Title = "Legende",
                            .Alignment = StringAlignment.Far}
                        .Legends.Add(legend)
                    End If
                    ' No DataType is set, so this column holds strings; the grid shows its
                    ' translated caption.
                    chartDataTable.Columns.Add(New DataColumn With {.Caption = constDateColLabel, .ColumnName = "Datum"})
                    For series = 0 To _dataSeriesInfoList.Count - 1
                        ' Each series gets its own Double column ("Wert 0", "Wert 1", …) at index
                        ' series + 1, so one row per month can hold all series side by side.
                        chartDataTable.Columns.Add(New DataColumn With {.Caption = _dataSeriesInfoList(series).label, .ColumnName = "Wert " & series, .DataType = GetType(Double)})

                        Dim dataSeries = _dataSeriesInfoList(series).dataSeries
                        'Create series
                        Dim dataSeriesChart As Windows.Forms.DataVisualization.Charting.Series = New Windows.Forms.DataVisualization.Charting.Series("series" & series) With {
                                .Label = String.Empty,
                                .BorderWidth = If(smallPreviewFormat = True, 2, 3),
                                .ChartType = Windows.Forms.DataVisualization.Charting.SeriesChartType.Line,
                                .Color = If(_lineColors.Count <= series, New System.Drawing.Color, _lineColors(series))}
                        dataSeriesChart.LegendText = _dataSeriesInfoList(series).label
                        .Series.Add(dataSeriesChart)
                        ' Counts the points added to this series. The tooltip is set on the point
                        ' just added, and that index differs from the key position once the year
                        ' filter skips keys.
                        Dim position As Integer = 0

                        'Fill missing months of the last ten years with zero
                        Dim firstOfMonth As Date = New Date(Date.Today.Year, Date.Today.Month, 1)
                        ' Runs for 0 to 120 inclusive: 121 months back from the first of this
                        ' month. Any missing first-of-month key gets 0. The entries go into the
                        ' stored dictionary, so later rebuilds find them already present. Keys
                        ' that are not the first of a month stay as separate points.
                        For dataPoint = 0 To 120
                            If Not dataSeries.Keys.Contains(firstOfMonth.AddMonths(-dataPoint)) Then
                                dataSeries.Add(firstOfMonth.AddMonths(-dataPoint), 0)
                            End If
                        Next
                        'Sort dict by datetime
                        dataSeries = dataSeries.OrderBy(Function(x) x.Key).ToDictionary(Function(x) x.Key, Function(x) x.Value)
                        ' Walks the sorted local copy; the stored dictionary keeps its own order.
                        For Each dataPoint In dataSeries.Keys
                            'Filter year
                            If chkFilter.IsChecked = False OrElse CInt(sliderYear.Value) = dataPoint.Year OrElse chkFilter.IsChecked Is Nothing Then
                                'Add Points
                                'Fix rounding problem where numbers were rounded down to next value below (123.455 -> 123.45 instead of 123.46)
                                Dim _value As Double = Convert.ToDouble(Math.Round(dataSeries(dataPoint), 2, MidpointRounding.AwayFromZero))
                                Dim fixedRoundedValue As Decimal = Math.Round(CDec(dataSeries(dataPoint)), 2, MidpointRounding.AwayFromZero)
                                Dim strValue = fixedRoundedValue.ToString("0.00")
                                .Series(series).Points.AddXY(dataPoint.ToString("MMMM yy"), dataSeries(dataPoint))
                                .Series(series).Points(position).ToolTip = dataPoint.ToString("MMMM yyyy") & ":  " & strValue & " " & _dataSeriesInfoList(series).unit & " (" & _dataSeriesInfoList(series).label & ")"

                                '2.2 Build export data table
                                Dim column = chartDataTable.Columns(series + 1)

                                ' Rows are keyed by "MM.yyyy". The first series to reach a month
                                ' creates the row, and later series fill their column in that row.
                                ' A month that one series skips under the filter leaves that cell
                                ' DBNull.
                                If chartDataTable.Select("Datum = '" & dataPoint.ToString("MM.yyyy") & "'").Count = 0 Then
                                    Dim row = chartDataTable.NewRow()
                                    row("Datum") = dataPoint.ToString("MM.yyyy")
                                    row(column.ColumnName) = _value
                                    chartDataTable.Rows.Add(row)
                                Else
                                    Dim row = chartDataTable.Select("Datum = '" & dataPoint.ToString("MM.yyyy") & "'").First
                                    row(column.ColumnName) = _value
                                End If
                                position += 1
                            End If
                        Next
                    Next

                    '2.3 Insert sum row into export table, dataset and chart
                    'insert total row
                    Dim summaryRow = chartDataTable.NewRow

                    ' Each Double column totals its non-null cells, starting from 0 even when the
                    ' table has no rows. Values 1.5 and 2.25 give 3.75. The date column gets
                    ' "Summe", and the row is shown in the grid and exported with it.
                    For Each column As DataColumn In chartDataTable.Columns
                        If Object.Equals(column.DataType, GetType(Double)) Then
                            For Each itemRow In chartDataTable.Rows
                                If IsDBNull(summaryRow(column)) Then
                                    summaryRow(column) = 0
                                End If
                                If Not IsDBNull(itemRow.Item(column)) Then
                                    summaryRow(column) += itemRow.Item(column)
                                End If
                            Next
                        ElseIf Object.Equals(column.DataType, GetType(String)) AndAlso column.Caption = constDateColLabel Then
                            summaryRow(column) = "Summe"
                        End If
                    Next
                    chartDataTable.Rows.Add(summaryRow)

                    ' Preview mode hides axis labels and grid lines.
                    If smallPreviewFormat = True Then
                        .ChartAreas(0).AxisX.LabelStyle.Enabled = False
                        .ChartAreas(0).AxisY.LabelStyle.Enabled = False
                        .ChartAreas(0).AxisX.MajorGrid.LineDashStyle = Windows.Forms.DataVisualization.Charting.ChartDashStyle.NotSet
                        .ChartAreas(0).AxisX.MajorGrid.LineColor = wfColorTransparent
                        .ChartAreas(0).AxisY.MajorGrid.LineDashStyle = Windows.Forms.DataVisualization.Charting.ChartDashStyle.NotSet
                        .ChartAreas(0).AxisY.MajorGrid.LineColor = wfColorTransparent
                    Else
                        ' Labels every month on the X axis instead of letting the chart skip some.
                        .ChartAreas(0).AxisX.LabelStyle.Interval = 1
                    End If

                    'set data source in datagrid for raw data
                    dgStatistics.ItemsSource = chartDataTable.DefaultView
                    'translate headers
                    For Each column As System.Windows.Controls.DataGridColumn In dgStatistics.Columns
                        ' Headers that still equal a source column name get the translated
                        ' caption. Headers already translated no longer match and are left alone,
                        ' so repeated rebuilds do not translate twice.
                        If chartDataTable.Columns.Contains(column.Header.ToString) Then
                            column.Header = translate(chartDataTable.Columns(column.Header.ToString).Caption)
                        End If
                    Next
                    '2.4 Assign final values to main chart
                End With
                ' Stored only after a successful build.
                _DisplayedChart = originalChart
                wfChart = originalChart

            Catch ex As Exception
                'In case something fails, create an error in the chart (so that the error will not bleed to the other graph)
                If Not IsNothing(originalChart) Then originalChart.Titles.Add("Fehler beim Laden der Daten.")

                LogManager.logError(ex, "Error generating diagramm", True, True)
            End Try
        End If
    End Sub
    Private Sub exportDataToCSV()
        ' Exports the grid contents, sum row included, to a file named with the current time down
        ' to seconds.
        HelperClasses.CSVHelper.exportDataToCSV(DirectCast(dgStatistics, RBCDataGrid), "Statistik-" & DateTime.Now.ToString("yyyy-MM-dd_HH-mm-ss") & ".csv")
    End Sub

    ''' <summary>
    ''' Runs when grid columns are generated. Numeric "Wert" columns get right-aligned cells, then
    ''' headers are swapped for translated captions.
    ''' </summary>
    Private Sub onColumnsGenerated(sender As Object, e As EventArgs)
        Try
            Dim numberFormatting As Style = New Style()
            numberFormatting.Setters.Add(New Setter(FrameworkElement.HorizontalAlignmentProperty, HorizontalAlignment.Right))

            If TypeOf sender Is DataGrid AndAlso TypeOf DirectCast(sender, DataGrid).ItemsSource Is DataView Then
                Dim dataGrid As DataGrid = DirectCast(sender, DataGrid)
                Dim sourceTable As DataTable = DirectCast(dataGrid.ItemsSource, DataView).Table
                For Each column As DataGridColumn In dataGrid.Columns
                    ' The "Wert" check must run before the header is replaced, since the
                    ' translated caption no longer contains that name.
                    If Not String.IsNullOrEmpty(column.Header) AndAlso column.Header.contains("Wert") Then
                        column.CellStyle = numberFormatting
                    End If
                    If sourceTable.Columns.Contains(column.Header.ToString) Then
                        column.Header = translate(sourceTable.Columns(column.Header.ToString).Caption)
                    End If
                Next
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Failed to adapt column headers in UCStatisticsChart", True, True)
        End Try
    End Sub

    ''' <summary>
    ''' Holds the data for one series. The label names the legend entry, the tooltip suffix and the
    ''' export caption, and the unit follows the value in the tooltip.
    ''' </summary>
    Private Structure ChartInfo
        Public label As String
        Public unit As String
        Public dataSeries As Dictionary(Of DateTime, Decimal)
    End Structure
End Class
