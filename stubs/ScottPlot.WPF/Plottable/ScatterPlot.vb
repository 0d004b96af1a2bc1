' Stand-in for ScottPlot 4's ScottPlot.Plottable.ScatterPlot and LegendItem (ScottPlot.WPF stub):
' a line-and-marker series that finds its point nearest to a position.
Imports System.Windows
Imports System.Windows.Media

Namespace ScottPlot.Plottable

    Public Class LegendItem
        Public label As String
        ''' <summary>
        ''' The color field is Friend here, whereas ScottPlot 4's LegendItem has a public color
        ''' field and also line and marker settings.
        ''' </summary>
        Friend color As System.Drawing.Color
    End Class

    Public Class ScatterPlot
        Implements IPlottable

        Friend Xs, Ys As Double()
        Friend color As System.Drawing.Color
        Friend lineWidth As Single
        Friend markerSize As Single
        Friend markerShape As MarkerShape
        Friend lineStyle As LineStyle
        Friend label As String

        ''' <summary>
        ''' The point with the least distance to (x, y), where x distances are multiplied by xyRatio
        ''' (pixels per x unit / pixels per y unit) so that both count like pixels.
        ''' </summary>
        Public Function GetPointNearest(x As Double, y As Double, Optional xyRatio As Double = 1) As (x As Double, y As Double, index As Integer)
            Dim bestIndex As Integer = 0
            Dim bestDistance As Double = Double.PositiveInfinity
            For i As Integer = 0 To Xs.Length - 1
                Dim dx As Double = (Xs(i) - x) * xyRatio
                Dim dy As Double = Ys(i) - y
                Dim distance As Double = dx * dx + dy * dy
                If distance < bestDistance Then
                    bestDistance = distance
                    bestIndex = i
                End If
            Next
            If Xs.Length = 0 Then Return (Double.NaN, Double.NaN, -1)
            Return (Xs(bestIndex), Ys(bestIndex), bestIndex)
        End Function

        Public Function GetLegendItems() As LegendItem() Implements IPlottable.GetLegendItems
            If String.IsNullOrEmpty(label) Then Return New LegendItem() {}
            Return New LegendItem() {New LegendItem With {.label = label, .color = color}}
        End Function

        Private Function GetLimits() As Double() Implements IPlottable.GetLimits
            If Xs.Length = 0 Then Return New Double() {Double.NaN, Double.NaN, Double.NaN, Double.NaN}
            Return New Double() {Xs.Min, Xs.Max, Ys.Min, Ys.Max}
        End Function

        Private Sub Render(area As PlotArea) Implements IPlottable.Render
            If lineWidth > 0 AndAlso Xs.Length > 1 Then
                Dim geometry As New StreamGeometry
                Using ctx = geometry.Open()
                    ctx.BeginFigure(New Point(area.PxX(Xs(0)), area.PxY(Ys(0))), False, False)
                    For i As Integer = 1 To Xs.Length - 1
                        ctx.LineTo(New Point(area.PxX(Xs(i)), area.PxY(Ys(i))), True, False)
                    Next
                End Using
                area.dc.DrawGeometry(Nothing, PlotArea.ToPen(color, lineWidth, lineStyle), geometry)
            End If
            For i As Integer = 0 To Xs.Length - 1
                area.DrawMarker(Xs(i), Ys(i), markerSize, markerShape, color)
            Next
        End Sub
    End Class

End Namespace
