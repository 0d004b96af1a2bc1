' Stand-in for ScottPlot 4's ScottPlot.Plottable.HLine (ScottPlot.WPF stub): a horizontal line,
' limited to Min..Max on the x axis when those are set.
Imports System.Windows
Imports System.Windows.Media

Namespace ScottPlot.Plottable

    Public Class HLine
        Implements IPlottable

        Friend Y As Double
        Public Property Min As Double = Double.NegativeInfinity
        Public Property Max As Double = Double.PositiveInfinity
        Public Property Color As System.Drawing.Color
        Public Property Label As String

        Private Function GetLimits() As Double() Implements IPlottable.GetLimits
            Return New Double() {If(Double.IsInfinity(Min), Double.NaN, Min), If(Double.IsInfinity(Max), Double.NaN, Max), Y, Y}
        End Function

        Private Sub Render(area As PlotArea) Implements IPlottable.Render
            Dim x1 As Double = If(Double.IsInfinity(Min), area.left, Math.Max(area.left, area.PxX(Min)))
            Dim x2 As Double = If(Double.IsInfinity(Max), area.left + area.width, Math.Min(area.left + area.width, area.PxX(Max)))
            Dim py As Double = area.PxY(Y)
            ' This stub always uses a 2-pixel solid pen, whereas ScottPlot 4's HLine takes the
            ' width and style from its LineWidth and LineStyle settings.
            area.dc.DrawLine(PlotArea.ToPen(Color, 2), New Point(x1, py), New Point(x2, py))
        End Sub

        Private Function GetLegendItems() As LegendItem() Implements IPlottable.GetLegendItems
            If String.IsNullOrEmpty(Label) Then Return New LegendItem() {}
            Return New LegendItem() {New LegendItem With {.label = Label, .color = Color}}
        End Function
    End Class

End Namespace
