Namespace HelperClasses
    ''' <summary>
    ''' Opens the search for the "..." button of a filter: the button's Tag names the table or view
    ''' to search in, and the chosen ID is written into the TextBox beside the button.
    ''' </summary>
    Public Class DataSearchhelper

        Public Shared Sub OpenToolbarSearch(ByVal sender As Object, ByVal baseObject As BaseClassData, ByVal rootNameSpace As String, ByVal filterOptions As UCSearch.FilterOption())
            Try
                Dim button As FrameworkElement = TryCast(sender, FrameworkElement)
                If IsNothing(button) OrElse IsNothing(button.Tag) Then Return
                Dim returnBox As TextBox = Nothing
                If TypeOf button.Parent Is Panel Then returnBox = CType(button.Parent, Panel).Children.OfType(Of TextBox).FirstOrDefault
                If IsNothing(returnBox) Then returnBox = New TextBox

                Dim popup As New PopupWindow With {
                    .WindowStartupLocation = WindowStartupLocation.CenterOwner,
                    .Owner = Window.GetWindow(button),
                    .Title = "Suche",
                    .Width = 900,
                    .Height = 500}
                popup.Content = New UCSearch(button.Tag.ToString, returnBox, popup, "", "", baseObject, "", filterOptions)
                popup.ShowDialog()
            Catch ex As Exception
                LogManager.logError(ex, "Die Suche konnte nicht geöffnet werden.", True, True)
            End Try
        End Sub

    End Class
End Namespace
