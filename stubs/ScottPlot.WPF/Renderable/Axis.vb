' Stand-in for ScottPlot 4's ScottPlot.Renderable.Axis and AxisDimensions (ScottPlot.WPF stub):
' tick labels (numbers, OADates or given positions/labels), grid switch, label rotation and the
' pixel scale of the last drawing.

Namespace ScottPlot.Renderable

    Public Class Axis
        Public ReadOnly Property Dims As New AxisDimensions

        Friend isDateTime As Boolean = False
        Friend tickFormat As String = Nothing
        Friend gridEnabled As Boolean = True
        Friend tickRotation As Single = 0
        Friend manualPositions As Double() = Nothing
        Friend manualLabels As String() = Nothing

        ''' <summary>Values are OADates and are labelled as dates.</summary>
        Public Sub DateTimeFormat(enable As Boolean)
            isDateTime = enable
        End Sub

        Public Sub TickLabelFormat(format As String, dateTimeFormat As Boolean)
            tickFormat = format
            isDateTime = dateTimeFormat
        End Sub

        Public Sub Grid(enable As Boolean)
            gridEnabled = enable
        End Sub

        Public Sub TickLabelStyle(Optional rotation As Single? = Nothing)
            If rotation.HasValue Then tickRotation = rotation.Value
        End Sub

        ''' <summary>Tick positions and texts between min and max, about one per 80 pixels.</summary>
        Friend Function GetTicks(min As Double, max As Double, sizePx As Double) As List(Of KeyValuePair(Of Double, String))
            Dim ticks As New List(Of KeyValuePair(Of Double, String))
            If Not IsNothing(manualPositions) Then
                For i As Integer = 0 To manualPositions.Length - 1
                    If manualPositions(i) >= min AndAlso manualPositions(i) <= max Then
                        ticks.Add(New KeyValuePair(Of Double, String)(manualPositions(i), If(Not IsNothing(manualLabels) AndAlso i < manualLabels.Length, manualLabels(i), "")))
                    End If
                Next
                Return ticks
            End If
            If max <= min Then Return ticks
            Dim tickStep As Double = NiceStep((max - min) / Math.Max(2, sizePx / 80))
            ' Date ticks here step by at least one whole day, so hours never get ticks of their
            ' own, whereas ScottPlot 4 picks calendar units from seconds to years.
            If isDateTime AndAlso tickStep < 1 Then tickStep = 1
            Dim first As Double = Math.Ceiling(min / tickStep) * tickStep
            Dim v As Double = first
            While v <= max + tickStep * 0.000001
                ticks.Add(New KeyValuePair(Of Double, String)(v, FormatValue(v)))
                v += tickStep
            End While
            Return ticks
        End Function

        Friend Function FormatValue(v As Double) As String
            If isDateTime Then
                Return DateTime.FromOADate(v).ToString(If(tickFormat, "d"))
            ElseIf Not IsNothing(tickFormat) Then
                Return v.ToString(tickFormat)
            End If
            Return Math.Round(v, 10).ToString("G6")
        End Function

        Private Shared Function NiceStep(rawStep As Double) As Double
            Dim magnitude As Double = Math.Pow(10, Math.Floor(Math.Log10(rawStep)))
            Dim normalized As Double = rawStep / magnitude
            If normalized < 1.5 Then Return magnitude
            If normalized < 3 Then Return 2 * magnitude
            If normalized < 7 Then Return 5 * magnitude
            Return 10 * magnitude
        End Function
    End Class

    ''' <summary>
    ''' PxPerUnit is a plain settable value that starts at 1 here, whereas ScottPlot 4 computes it
    ''' from the axis's pixel size and span.
    ''' </summary>
    Public Class AxisDimensions
        ''' <summary>Pixels per data unit in the last drawing.</summary>
        Public Property PxPerUnit As Double = 1
    End Class

End Namespace
