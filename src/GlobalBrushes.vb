''' <summary>
''' The program's fixed brushes, frozen so that every thread may use them.
''' </summary>
Public Class GlobalBrushes

    Public Class Dranolor
        Public Shared ReadOnly Property Blue As Brush = freeze(New SolidColorBrush(Color.FromRgb(&H1F, &H5F, &HA8)))

        Public Class Text
            Public Shared ReadOnly Property ValidGreen As Brush = freeze(New SolidColorBrush(Color.FromRgb(&H2E, &H8B, &H3E)))
            Public Shared ReadOnly Property Invalid As Brush = freeze(New SolidColorBrush(Color.FromRgb(&HC6, &H28, &H28)))
        End Class
    End Class

    Private Shared Function freeze(ByVal brush As SolidColorBrush) As Brush
        brush.Freeze()
        Return brush
    End Function

End Class
