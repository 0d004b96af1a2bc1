' Part of the ScottPlot.WPF stand-in: the data-to-pixel mapping and drawing helpers that the
' stand-in's plottables share while a WpfPlot draws itself.
Imports System.Windows
Imports System.Windows.Media

Namespace ScottPlot

    Friend Interface IPlottable
        ''' <summary>xMin, xMax, yMin, yMax of the data; NaN where the plottable has none.</summary>
        Function GetLimits() As Double()
        Sub Render(area As PlotArea)
        Function GetLegendItems() As Plottable.LegendItem()
    End Interface

    Friend Class PlotArea
        Friend dc As DrawingContext
        Friend left, top, width, height As Double
        Friend xMin, xMax, yMin, yMax As Double
        Friend pixelsPerDip As Double = 1

        Friend Function PxX(x As Double) As Double
            Return left + (x - xMin) / (xMax - xMin) * width
        End Function

        Friend Function PxY(y As Double) As Double
            Return top + height - (y - yMin) / (yMax - yMin) * height
        End Function

        Friend Function ToCoordinate(p As Point) As Point
            Return New Point(xMin + (p.X - left) / width * (xMax - xMin), yMin + (top + height - p.Y) / height * (yMax - yMin))
        End Function

        Friend Shared Function ToBrush(c As System.Drawing.Color) As SolidColorBrush
            Return New SolidColorBrush(Color.FromArgb(c.A, c.R, c.G, c.B))
        End Function

        Friend Shared Function ToPen(c As System.Drawing.Color, width As Double, Optional style As LineStyle = LineStyle.Solid) As Pen
            Dim tmpPen As New Pen(ToBrush(c), width)
            ' Only Dash and DashDotDot change the pen, so every other style is drawn solid here,
            ' whereas ScottPlot 4 also draws dotted styles and draws nothing for None.
            Select Case style
                Case LineStyle.Dash
                    tmpPen.DashStyle = DashStyles.Dash
                Case LineStyle.DashDotDot
                    tmpPen.DashStyle = DashStyles.DashDotDot
            End Select
            Return tmpPen
        End Function

        Friend Function MakeText(text As String, size As Double, brush As Brush, Optional bold As Boolean = False) As FormattedText
            Return New FormattedText(If(text, ""), Globalization.CultureInfo.CurrentCulture, FlowDirection.LeftToRight,
                                     New Typeface(New FontFamily("Segoe UI"), FontStyles.Normal, If(bold, FontWeights.Bold, FontWeights.Normal), FontStretches.Normal),
                                     size, brush, pixelsPerDip)
        End Function

        Friend Sub DrawMarker(x As Double, y As Double, size As Double, shape As MarkerShape, c As System.Drawing.Color)
            If size <= 0 Then Return
            Dim center As New Point(PxX(x), PxY(y))
            ' Any shape but openCircle comes out as a filled circle here, unlike ScottPlot 4,
            ' which draws squares, diamonds and other markers.
            If shape = MarkerShape.openCircle Then
                dc.DrawEllipse(Nothing, ToPen(c, 2), center, size / 2, size / 2)
            Else
                dc.DrawEllipse(ToBrush(c), Nothing, center, size / 2, size / 2)
            End If
        End Sub
    End Class

End Namespace
