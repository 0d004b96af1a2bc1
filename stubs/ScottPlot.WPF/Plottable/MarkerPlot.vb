' Stand-in for ScottPlot 4's ScottPlot.Plottable.MarkerPlot (ScottPlot.WPF stub): one marker with
' an optional text beside it.
Imports System.Windows
Imports System.Windows.Media

Namespace ScottPlot.Plottable

    Public Class MarkerPlot
        Implements IPlottable

        Public Property X As Double
        Public Property Y As Double
        Public Property Color As System.Drawing.Color
        Public Property MarkerSize As Single = 5
        Public Property MarkerShape As MarkerShape = MarkerShape.filledCircle
        Public Property IsVisible As Boolean = True
        Public Property Text As String

        Private Function GetLimits() As Double() Implements IPlottable.GetLimits
            ' A hidden marker (e.g. a tooltip not yet placed) does not widen the axes.
            If Not IsVisible Then Return New Double() {Double.NaN, Double.NaN, Double.NaN, Double.NaN}
            Return New Double() {X, X, Y, Y}
        End Function

        Private Sub Render(area As PlotArea) Implements IPlottable.Render
            If Not IsVisible Then Return
            area.DrawMarker(X, Y, MarkerSize, MarkerShape, Color)
            If Not String.IsNullOrEmpty(Text) Then
                Dim formatted = area.MakeText(Text, 12, PlotArea.ToBrush(Color))
                Dim origin As New Point(area.PxX(X) + MarkerSize, area.PxY(Y) - MarkerSize - formatted.Height)
                area.dc.DrawRectangle(New SolidColorBrush(System.Windows.Media.Color.FromArgb(220, 255, 255, 255)), New Pen(Brushes.Gray, 1), New Rect(origin.X - 2, origin.Y - 1, formatted.Width + 4, formatted.Height + 2))
                area.dc.DrawText(formatted, origin)
            End If
        End Sub

        Private Function GetLegendItems() As LegendItem() Implements IPlottable.GetLegendItems
            ' This stub gives no legend entry at all, unlike ScottPlot 4, whose MarkerPlot returns
            ' one legend item built from its Label.
            Return New LegendItem() {}
        End Function
    End Class

End Namespace
