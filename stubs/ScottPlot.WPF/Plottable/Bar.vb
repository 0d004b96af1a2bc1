' Stand-in for ScottPlot 4's ScottPlot.Plottable.Bar and BarSeries (ScottPlot.WPF stub): bars of
' their own colour with an optional text above each.
Imports System.Windows
Imports System.Windows.Media

Namespace ScottPlot.Plottable

    Public Class Bar
        Public Property Label As String
        Public Property LineWidth As Single = 1
        Public Property LineColor As System.Drawing.Color = System.Drawing.Color.Black
        Public Property FillColor As System.Drawing.Color = System.Drawing.Color.Empty
        Public Property Value As Double
        Public Property Position As Double

        Public Sub New()
        End Sub
    End Class

    Public Class BarSeries
        Implements IPlottable

        Private Const BarWidth As Double = 0.8
        Friend bars As List(Of Bar)
        Friend defaultColor As System.Drawing.Color

        Private Function GetLimits() As Double() Implements IPlottable.GetLimits
            If bars.Count = 0 Then Return New Double() {Double.NaN, Double.NaN, Double.NaN, Double.NaN}
            Return New Double() {bars.Min(Function(b) b.Position) - BarWidth / 2, bars.Max(Function(b) b.Position) + BarWidth / 2,
                                 Math.Min(0, bars.Min(Function(b) b.Value)), Math.Max(0, bars.Max(Function(b) b.Value))}
        End Function

        Private Sub Render(area As PlotArea) Implements IPlottable.Render
            For Each tmpBar In bars
                Dim x1 As Double = area.PxX(tmpBar.Position - BarWidth / 2)
                Dim x2 As Double = area.PxX(tmpBar.Position + BarWidth / 2)
                Dim yTop As Double = area.PxY(Math.Max(0, tmpBar.Value))
                Dim yBottom As Double = area.PxY(Math.Min(0, tmpBar.Value))
                Dim fill As System.Drawing.Color = If(tmpBar.FillColor.IsEmpty, defaultColor, tmpBar.FillColor)
                Dim outline As Pen = If(tmpBar.LineWidth > 0, PlotArea.ToPen(tmpBar.LineColor, tmpBar.LineWidth), Nothing)
                area.dc.DrawRectangle(PlotArea.ToBrush(fill), outline, New Rect(New Point(x1, yTop), New Point(x2, yBottom)))
                If Not String.IsNullOrWhiteSpace(tmpBar.Label) Then
                    Dim formatted = area.MakeText(tmpBar.Label, 11, Brushes.Black)
                    area.dc.DrawText(formatted, New Point((x1 + x2) / 2 - formatted.Width / 2, yTop - formatted.Height - 2))
                End If
            Next
        End Sub

        Private Function GetLegendItems() As LegendItem() Implements IPlottable.GetLegendItems
            Return New LegendItem() {}
        End Function
    End Class

End Namespace
