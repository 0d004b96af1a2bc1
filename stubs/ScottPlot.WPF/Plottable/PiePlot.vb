' Stand-in for ScottPlot 4's ScottPlot.Plottable.PiePlot (ScottPlot.WPF stub): slices in palette
' colours with names, values and/or percentages written on them and one legend entry per slice.
Imports System.Windows
Imports System.Windows.Media

Namespace ScottPlot.Plottable

    Public Class PiePlot
        Implements IPlottable

        Friend values As Double()
        Friend sliceColors As System.Drawing.Color()
        Friend hideGridAndFrame As Boolean
        Public Property SliceLabels As String()
        Public Property ShowLabels As Boolean = False
        Public Property ShowValues As Boolean = False
        Public Property ShowPercentages As Boolean = False

        Private Function GetLimits() As Double() Implements IPlottable.GetLimits
            Return New Double() {-0.5, 0.5, -0.5, 0.5}
        End Function

        Private Sub Render(area As PlotArea) Implements IPlottable.Render
            Dim total As Double = values.Sum
            If total <= 0 Then Return
            Dim center As New Point(area.left + area.width / 2, area.top + area.height / 2)
            Dim radius As Double = Math.Min(area.width, area.height) / 2 * 0.9
            Dim angle As Double = -Math.PI / 2
            For i As Integer = 0 To values.Length - 1
                Dim sweep As Double = values(i) / total * 2 * Math.PI
                Dim brush = PlotArea.ToBrush(sliceColors(i))
                If sweep >= 2 * Math.PI - 0.000001 Then
                    area.dc.DrawEllipse(brush, New Pen(Brushes.White, 1), center, radius, radius)
                ElseIf sweep > 0 Then
                    Dim geometry As New StreamGeometry
                    Using ctx = geometry.Open()
                        ctx.BeginFigure(center, True, True)
                        ctx.LineTo(New Point(center.X + radius * Math.Cos(angle), center.Y + radius * Math.Sin(angle)), True, False)
                        ctx.ArcTo(New Point(center.X + radius * Math.Cos(angle + sweep), center.Y + radius * Math.Sin(angle + sweep)), New Size(radius, radius), 0, sweep > Math.PI, SweepDirection.Clockwise, True, False)
                    End Using
                    area.dc.DrawGeometry(brush, New Pen(Brushes.White, 1), geometry)
                End If
                Dim parts As New List(Of String)
                If ShowLabels AndAlso Not IsNothing(SliceLabels) AndAlso i < SliceLabels.Length Then parts.Add(SliceLabels(i))
                If ShowValues Then parts.Add(values(i).ToString("G6"))
                If ShowPercentages Then parts.Add((values(i) / total).ToString("P1"))
                If parts.Count > 0 AndAlso sweep > 0 Then
                    Dim middle As Double = angle + sweep / 2
                    Dim formatted = area.MakeText(String.Join(Environment.NewLine, parts), 12, Brushes.White, bold:=True)
                    formatted.TextAlignment = TextAlignment.Center
                    area.dc.DrawText(formatted, New Point(center.X + radius * 0.65 * Math.Cos(middle), center.Y + radius * 0.65 * Math.Sin(middle) - formatted.Height / 2))
                End If
                angle += sweep
            Next
        End Sub

        Private Function GetLegendItems() As LegendItem() Implements IPlottable.GetLegendItems
            If IsNothing(SliceLabels) Then Return New LegendItem() {}
            Return Enumerable.Range(0, Math.Min(SliceLabels.Length, values.Length)).Select(Function(i) New LegendItem With {.label = SliceLabels(i), .color = sliceColors(i)}).ToArray
        End Function
    End Class

End Namespace
