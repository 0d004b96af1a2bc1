' Stand-in for the ScottPlot 4 enums LineStyle, MarkerShape and Alignment (ScottPlot.WPF stub):
' only the members UCTabDashboard uses.
Namespace ScottPlot

    Public Enum LineStyle
        Solid
        Dash
        DashDotDot
    End Enum

    Public Enum MarkerShape
        filledCircle
        openCircle
    End Enum

    Public Enum Alignment
        LowerRight
    End Enum

End Namespace
