' Stand-in for ScottPlot 4's ScottPlot.WpfPlot control (ScottPlot.WPF stub): a WPF control that
' draws its Plot, remembers where the mouse was last pressed and saves itself as a PNG file.
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Namespace ScottPlot

    Public Class WpfPlot
        Inherits System.Windows.Controls.Control

        Public ReadOnly Property Plot As New Plot
        Private lastMousePosition As New Point(Double.NaN, Double.NaN)

        Public Sub New()
            Me.Background = Brushes.White
            Me.ClipToBounds = True
        End Sub

        ''' <summary>Draws the plot again with its current content.</summary>
        Public Sub Refresh()
            Me.InvalidateVisual()
        End Sub

        Protected Overrides Sub OnRender(drawingContext As DrawingContext)
            MyBase.OnRender(drawingContext)
            drawingContext.DrawRectangle(If(Me.Background, Brushes.White), Nothing, New Rect(0, 0, Me.ActualWidth, Me.ActualHeight))
            If Me.ActualWidth < 40 OrElse Me.ActualHeight < 40 Then Return
            Plot.Render(drawingContext, Me.ActualWidth, Me.ActualHeight, VisualTreeHelper.GetDpi(Me).PixelsPerDip)
        End Sub

        Protected Overrides Sub OnPreviewMouseDown(e As MouseButtonEventArgs)
            lastMousePosition = e.GetPosition(Me)
            MyBase.OnPreviewMouseDown(e)
        End Sub

        ''' <summary>Data coordinates of the last mouse press on the control.</summary>
        Public Function GetMouseCoordinates() As (x As Double, y As Double)
            Return Plot.GetCoordinate(lastMousePosition)
        End Function

        ''' <summary>Asks for a file name and writes the control as it is shown to a PNG file.</summary>
        Public Sub SaveAsImage()
            Dim dialog As New Microsoft.Win32.SaveFileDialog With {.FileName = "ScottPlot.png", .Filter = "PNG|*.png", .DefaultExt = ".png"}
            If Not dialog.ShowDialog().GetValueOrDefault() Then Return
            Dim dpi As DpiScale = VisualTreeHelper.GetDpi(Me)
            Dim bitmap As New RenderTargetBitmap(CInt(Math.Ceiling(Me.ActualWidth * dpi.DpiScaleX)), CInt(Math.Ceiling(Me.ActualHeight * dpi.DpiScaleY)), dpi.PixelsPerInchX, dpi.PixelsPerInchY, PixelFormats.Pbgra32)
            ' Drawn through a VisualBrush so the control's position in its parent does not shift the image.
            Dim snapshot As New DrawingVisual
            Using dc As DrawingContext = snapshot.RenderOpen()
                dc.DrawRectangle(New VisualBrush(Me), Nothing, New Rect(0, 0, Me.ActualWidth, Me.ActualHeight))
            End Using
            bitmap.Render(snapshot)
            Dim encoder As New PngBitmapEncoder
            encoder.Frames.Add(BitmapFrame.Create(bitmap))
            Using stream As New IO.FileStream(dialog.FileName, IO.FileMode.Create)
                encoder.Save(stream)
            End Using
        End Sub
    End Class

End Namespace
