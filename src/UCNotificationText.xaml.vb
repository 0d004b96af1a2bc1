Imports System.Windows.Controls.Primitives

''' <summary>
''' Shows the notification text of a record inside the popup that L1OverViewTabContent opens for
''' it; the close button closes that popup.
''' </summary>
Public Class UCNotificationText

    Private _popup As Popup

    Public Sub New(objectToNotify As BaseClassData, popup As Popup)
        InitializeComponent()
        _popup = popup
        If Not IsNothing(objectToNotify) Then
            lblHeader.Content = "Hinweis zu " & objectToNotify.translatedDocumentName
            txtNotification.Text = objectToNotify.notificationText
        End If
    End Sub

    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs) Handles btnClose.Click
        If Not IsNothing(_popup) Then _popup.IsOpen = False
    End Sub

End Class
