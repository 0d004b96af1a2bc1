' Stand-in for ScottPlot 4's ScottPlot.Plot (ScottPlot.WPF stub): keeps the plottables it is given,
' fits the axes to their data and draws axes, ticks, grid, plottables and legend.
Imports System.Windows
Imports System.Windows.Media

Namespace ScottPlot

    Public Class Plot
        Private ReadOnly plottables As New List(Of IPlottable)
        Private yLabelText As String = Nothing
        Private legendEnabled As Boolean = False
        Private limits As Double() = {-10, 10, -10, 10}
        Friend lastArea As PlotArea = Nothing

        Public Property Palette As IPalette = ScottPlot.Palette.Category10
        Public ReadOnly Property XAxis As New Renderable.Axis
        Public ReadOnly Property YAxis As New Renderable.Axis

        Public Sub Clear()
            plottables.Clear()
        End Sub

        Private Function NextColor() As System.Drawing.Color
            Return Palette.GetColor(plottables.Count)
        End Function

        Public Function AddScatter(xs As Double(), ys As Double(), Optional color As System.Drawing.Color? = Nothing, Optional lineWidth As Single = 1, Optional markerSize As Single = 5, Optional markerShape As MarkerShape = MarkerShape.filledCircle, Optional lineStyle As LineStyle = LineStyle.Solid, Optional label As String = Nothing) As Plottable.ScatterPlot
            Dim tmpScatter As New Plottable.ScatterPlot With {.Xs = xs, .Ys = ys, .color = If(color.HasValue, color.Value, NextColor()), .lineWidth = lineWidth, .markerSize = markerSize, .markerShape = markerShape, .lineStyle = lineStyle, .label = label}
            plottables.Add(tmpScatter)
            Return tmpScatter
        End Function

        Public Function AddPoint(x As Double, y As Double) As Plottable.MarkerPlot
            Dim tmpMarker As New Plottable.MarkerPlot With {.X = x, .Y = y, .Color = NextColor()}
            plottables.Add(tmpMarker)
            Return tmpMarker
        End Function

        Public Function AddBarSeries(bars As List(Of Plottable.Bar)) As Plottable.BarSeries
            Dim tmpSeries As New Plottable.BarSeries With {.bars = bars, .defaultColor = NextColor()}
            plottables.Add(tmpSeries)
            Return tmpSeries
        End Function

        Public Function AddHorizontalLine(y As Double) As Plottable.HLine
            Dim tmpLine As New Plottable.HLine With {.Y = y, .Color = NextColor()}
            plottables.Add(tmpLine)
            Return tmpLine
        End Function

        Public Function AddPie(values As Double(), Optional hideGridAndFrame As Boolean = True) As Plottable.PiePlot
            Dim tmpPie As New Plottable.PiePlot With {.values = values, .hideGridAndFrame = hideGridAndFrame,
                .sliceColors = Enumerable.Range(0, values.Length).Select(Function(i) Palette.GetColor(i)).ToArray}
            plottables.Add(tmpPie)
            Return tmpPie
        End Function

        Public Sub YLabel(label As String)
            yLabelText = label
        End Sub

        ''' <summary>
        ''' The location argument is ignored and the legend is always drawn in the lower right of
        ''' the data area, whereas ScottPlot moves the legend to the given Alignment.
        ''' </summary>
        Public Sub Legend(Optional enable As Boolean = True, Optional location As Alignment? = Nothing)
            ' The only corner used is the lower right, where the legend is drawn.
            legendEnabled = enable
        End Sub

        Public Sub XTicks(positions As Double(), labels As String())
            XAxis.manualPositions = positions
            XAxis.manualLabels = labels
        End Sub

        ''' <summary>Fits the axes to the data with 5 % margin left/right and 10 % above/below.</summary>
        Public Sub AxisAuto()
            Dim xMin As Double = Double.NaN, xMax As Double = Double.NaN, yMin As Double = Double.NaN, yMax As Double = Double.NaN
            For Each tmpPlottable In plottables
                Dim l As Double() = tmpPlottable.GetLimits()
                If Not Double.IsNaN(l(0)) Then xMin = If(Double.IsNaN(xMin), l(0), Math.Min(xMin, l(0)))
                If Not Double.IsNaN(l(1)) Then xMax = If(Double.IsNaN(xMax), l(1), Math.Max(xMax, l(1)))
                If Not Double.IsNaN(l(2)) Then yMin = If(Double.IsNaN(yMin), l(2), Math.Min(yMin, l(2)))
                If Not Double.IsNaN(l(3)) Then yMax = If(Double.IsNaN(yMax), l(3), Math.Max(yMax, l(3)))
            Next
            limits = {xMin, xMax, yMin, yMax}
            For axisIndex As Integer = 0 To 1
                Dim margin As Double = If(axisIndex = 0, 0.05, 0.1)
                Dim low As Double = limits(axisIndex * 2), high As Double = limits(axisIndex * 2 + 1)
                If Double.IsNaN(low) OrElse Double.IsNaN(high) Then
                    low = -10 : high = 10
                ElseIf high - low = 0 Then
                    low -= If(low = 0, 1, Math.Abs(low) * 0.5) : high += If(high = 0, 1, Math.Abs(high) * 0.5)
                Else
                    Dim span As Double = high - low
                    low -= span * margin : high += span * margin
                End If
                limits(axisIndex * 2) = low
                limits(axisIndex * 2 + 1) = high
            Next
        End Sub

        Private Function MeasureTicks(area As PlotArea, ticks As List(Of KeyValuePair(Of Double, String))) As Size
            Dim maxWidth As Double = 0, maxHeight As Double = 0
            For Each tick In ticks
                Dim formatted = area.MakeText(tick.Value, 11, Brushes.Black)
                maxWidth = Math.Max(maxWidth, formatted.Width)
                maxHeight = Math.Max(maxHeight, formatted.Height)
            Next
            Return New Size(maxWidth, maxHeight)
        End Function

        Friend Sub Render(dc As DrawingContext, totalWidth As Double, totalHeight As Double, pixelsPerDip As Double)
            AxisAuto()
            Dim area As New PlotArea With {.dc = dc, .pixelsPerDip = pixelsPerDip, .xMin = limits(0), .xMax = limits(1), .yMin = limits(2), .yMax = limits(3)}
            Dim frameless As Boolean = plottables.OfType(Of Plottable.PiePlot).Any(Function(p) p.hideGridAndFrame)

            ' Margins: room for the y tick labels and y label on the left, the (rotated) x tick labels below.
            Dim leftMargin As Double = 10, bottomMargin As Double = 10
            Dim yTicks As New List(Of KeyValuePair(Of Double, String)), xTicks As New List(Of KeyValuePair(Of Double, String))
            If Not frameless Then
                yTicks = YAxis.GetTicks(area.yMin, area.yMax, Math.Max(totalHeight - 60, 10))
                leftMargin = MeasureTicks(area, yTicks).Width + 12 + If(String.IsNullOrEmpty(yLabelText), 0, 22)
                xTicks = XAxis.GetTicks(area.xMin, area.xMax, Math.Max(totalWidth - leftMargin - 15, 10))
                Dim xSize As Size = MeasureTicks(area, xTicks)
                Dim radians As Double = XAxis.tickRotation * Math.PI / 180
                bottomMargin = xSize.Width * Math.Abs(Math.Sin(radians)) + xSize.Height * Math.Abs(Math.Cos(radians)) + 12
            End If
            area.left = leftMargin
            area.top = 30
            area.width = Math.Max(totalWidth - leftMargin - 15, 10)
            area.height = Math.Max(totalHeight - area.top - bottomMargin, 10)
            XAxis.Dims.PxPerUnit = area.width / (area.xMax - area.xMin)
            YAxis.Dims.PxPerUnit = area.height / (area.yMax - area.yMin)
            lastArea = area

            If Not frameless Then
                Dim gridPen As New Pen(New SolidColorBrush(Color.FromRgb(230, 230, 230)), 1)
                Dim tickPen As New Pen(Brushes.Black, 1)
                For Each tick In yTicks
                    Dim py As Double = area.PxY(tick.Key)
                    If YAxis.gridEnabled Then dc.DrawLine(gridPen, New Point(area.left, py), New Point(area.left + area.width, py))
                    dc.DrawLine(tickPen, New Point(area.left - 4, py), New Point(area.left, py))
                    Dim formatted = area.MakeText(tick.Value, 11, Brushes.Black)
                    dc.DrawText(formatted, New Point(area.left - 6 - formatted.Width, py - formatted.Height / 2))
                Next
                For Each tick In xTicks
                    Dim px As Double = area.PxX(tick.Key)
                    Dim bottom As Double = area.top + area.height
                    If XAxis.gridEnabled Then dc.DrawLine(gridPen, New Point(px, area.top), New Point(px, bottom))
                    dc.DrawLine(tickPen, New Point(px, bottom), New Point(px, bottom + 4))
                    Dim formatted = area.MakeText(tick.Value, 11, Brushes.Black)
                    If XAxis.tickRotation = 0 Then
                        dc.DrawText(formatted, New Point(px - formatted.Width / 2, bottom + 6))
                    Else
                        ' Rotated labels end at their tick and run down to the left.
                        dc.PushTransform(New RotateTransform(-XAxis.tickRotation, px, bottom + 6))
                        dc.DrawText(formatted, New Point(px - formatted.Width, bottom + 6))
                        dc.Pop()
                    End If
                Next
                If Not String.IsNullOrEmpty(yLabelText) Then
                    Dim formatted = area.MakeText(yLabelText, 13, Brushes.Black)
                    Dim anchor As New Point(4, area.top + area.height / 2 + formatted.Width / 2)
                    dc.PushTransform(New RotateTransform(-90, anchor.X, anchor.Y))
                    dc.DrawText(formatted, anchor)
                    dc.Pop()
                End If
            End If

            dc.PushClip(New RectangleGeometry(New Rect(area.left, area.top - 25, area.width, area.height + 25)))
            For Each tmpPlottable In plottables
                tmpPlottable.Render(area)
            Next
            dc.Pop()
            If Not frameless Then dc.DrawRectangle(Nothing, New Pen(Brushes.Black, 1), New Rect(area.left, area.top, area.width, area.height))

            If legendEnabled Then RenderLegend(area)
        End Sub

        Private Sub RenderLegend(area As PlotArea)
            Dim items = plottables.SelectMany(Function(p) p.GetLegendItems()).Where(Function(i) Not String.IsNullOrEmpty(i.label)).ToList
            If items.Count = 0 Then Return
            Dim texts = items.Select(Function(i) area.MakeText(i.label, 12, Brushes.Black)).ToList
            Dim lineHeight As Double = texts.Max(Function(t) t.Height) + 2
            Dim boxWidth As Double = texts.Max(Function(t) t.Width) + 34
            Dim boxHeight As Double = lineHeight * items.Count + 8
            Dim boxLeft As Double = area.left + area.width - boxWidth - 8
            Dim boxTop As Double = area.top + area.height - boxHeight - 8
            area.dc.DrawRectangle(Brushes.White, New Pen(Brushes.Black, 1), New Rect(boxLeft, boxTop, boxWidth, boxHeight))
            For i As Integer = 0 To items.Count - 1
                Dim y As Double = boxTop + 4 + i * lineHeight
                area.dc.DrawRectangle(PlotArea.ToBrush(items(i).color), Nothing, New Rect(boxLeft + 6, y + lineHeight / 2 - 5, 18, 10))
                area.dc.DrawText(texts(i), New Point(boxLeft + 30, y))
            Next
        End Sub

        ''' <summary>Data coordinates of a pixel position in the last drawing.</summary>
        Friend Function GetCoordinate(position As Point) As (x As Double, y As Double)
            If IsNothing(lastArea) Then Return (Double.NaN, Double.NaN)
            Dim p As Point = lastArea.ToCoordinate(position)
            Return (p.X, p.Y)
        End Function
    End Class

End Namespace
