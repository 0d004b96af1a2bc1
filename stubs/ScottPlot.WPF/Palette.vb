' Stand-in for the ScottPlot 4 palettes (ScottPlot.IPalette, ScottPlot.Palette.OneHalf / Category10)
' used by UCTabDashboard. Each palette hands out its colours in turn.
Namespace ScottPlot

    Public Interface IPalette
        Function GetColor(index As Integer) As System.Drawing.Color
    End Interface

    Public Class Palette
        Implements IPalette

        Private ReadOnly colors As System.Drawing.Color()

        Private Sub New(ParamArray hexColors As String())
            colors = hexColors.Select(Function(h) System.Drawing.ColorTranslator.FromHtml(h)).ToArray
        End Sub

        Public Function GetColor(index As Integer) As System.Drawing.Color Implements IPalette.GetColor
            Return colors(Math.Abs(index) Mod colors.Length)
        End Function

        ''' <summary>Soft colours for line and bar charts.</summary>
        Public Shared ReadOnly Property OneHalf As IPalette = New Palette("#e06c75", "#61afef", "#98c379", "#c678dd", "#d19a66", "#56b6c2", "#be5046", "#383a42")

        ''' <summary>Ten clearly distinct colours for categories (pie slices).</summary>
        Public Shared ReadOnly Property Category10 As IPalette = New Palette("#1f77b4", "#ff7f0e", "#2ca02c", "#d62728", "#9467bd", "#8c564b", "#e377c2", "#7f7f7f", "#bcbd22", "#17becf")
    End Class

End Namespace
