''' <summary>
''' Opens a web address (or a document URL) in the user's default browser.
''' </summary>
Public Class OpenWebsiteCommand

    Public Shared Sub OpenWebsite(ByVal url As String)
        Try
            If String.IsNullOrEmpty(url) Then Return
            Process.Start(New ProcessStartInfo(url) With {.UseShellExecute = True})
        Catch ex As Exception
            LogManager.logError(ex, "Die Webseite '" & url & "' konnte nicht geöffnet werden.", True, True)
        End Try
    End Sub

End Class
