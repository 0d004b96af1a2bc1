''' <summary>
''' A small progress window for long work: a text line and a progress bar, updated with
''' updateProgressMinor from the UI thread or from a worker thread.
''' </summary>
Public Class windowWaitScreen
    Inherits Window

    Private ReadOnly lblProgress As New TextBlock With {.Margin = New Thickness(10), .TextWrapping = TextWrapping.Wrap}
    Private ReadOnly progressMinor As New ProgressBar With {.Margin = New Thickness(10), .Height = 18}

    Public Sub New()
        Me.Title = "Bitte warten .."
        Me.Width = 420
        Me.SizeToContent = SizeToContent.Height
        Me.WindowStartupLocation = WindowStartupLocation.CenterScreen
        Me.ResizeMode = ResizeMode.NoResize
        Dim panel As New StackPanel
        panel.Children.Add(lblProgress)
        panel.Children.Add(progressMinor)
        Me.Content = panel
    End Sub

    Public Sub updateProgressMinor(ByVal text As String, ByVal current As Integer, ByVal total As Integer)
        If Not Me.Dispatcher.CheckAccess Then
            Me.Dispatcher.Invoke(Sub() updateProgressMinor(text, current, total))
            Return
        End If
        lblProgress.Text = text
        progressMinor.Maximum = Math.Max(total, 1)
        progressMinor.Value = Math.Min(Math.Max(current, 0), progressMinor.Maximum)
    End Sub

End Class
