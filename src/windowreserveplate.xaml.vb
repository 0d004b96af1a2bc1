' Modal dialog that sets the reservation comment on one or more plates at once. The constructor
' puts each plate into edit mode, prefills the text from the first plate and then shows itself, so
' it returns only after the window has closed. On OK every plate gets the same comment and is
' saved in turn. Edits still open are cancelled afterwards and again on Closed.
Imports System.Windows
Imports System.Windows.Controls.Primitives

Public Class windowReservePlate

    Private _platesToEdit As List(Of Plate)
    Private _result As MessageBoxResult

    Public Sub New(platesToEdit As List(Of Plate))
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
        ' A null or empty list is rejected before any edit is started.
        If IsNothing(platesToEdit) OrElse platesToEdit.Count = 0 Then
            Throw New Exception("Reservieren nicht möglich - keine Platten ausgewählt.")
        End If

        Me._platesToEdit = platesToEdit
        For Each plate As Plate In Me._platesToEdit
            plate.BeginNestedEdit(plate, False, True, False)
        Next

        ' Only the first plate's comment is shown; on OK the other plates are overwritten with the
        ' same text.
        Me.txtReservedFor.Text = Me._platesToEdit.First.reservedComment

        'Button auf True, damit der Dialog Modal wird
        Me.ShowDialog()
    End Sub

    Private Sub UCTabtock_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Me.txtReservedFor.Focus()
    End Sub

    ''' <summary>
    ''' An exception ends the loop, so plates before the failing one stay saved and the rest are
    ''' not; errors are only logged, not returned.
    ''' </summary>
    Private Sub reservePlate()
        Try
            For Each plate As Plate In Me._platesToEdit
                If Not plate.editMode Then
                    plate.BeginNestedEdit(plate, False, True, False)
                End If

                plate.reservedComment = Me.txtReservedFor.Text
                If plate.Save > 0 Then
                    LogManager.logInfo(plate.translatedDocumentName & ": Platte reserviert-Text gesetzt auf: " & Me.txtReservedFor.Text, True, True)
                End If
            Next

        Catch ex As Exception
            LogManager.logError(ex, "Platte(n) konnte nicht reserviert werden.", True, True)
        Finally
            Me.cancelEditPlates()
        End Try
    End Sub


    Public ReadOnly Property result As MessageBoxResult
        Get
            Return Me._result
        End Get
    End Property

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        Me.reservePlate()
        ' result is OK even when saving failed, because reservePlate reports errors only through
        ' the log.
        Me._result = MessageBoxResult.OK
        Me.closeWindow()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Me._result = MessageBoxResult.Cancel
        Me.closeWindow()
    End Sub

    ''' <summary>
    ''' This runs for every way of closing, so edits are cancelled even when neither button was
    ''' used.
    ''' </summary>
    Private Sub window_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        Me.cancelEditPlates()
    End Sub

    ''' <summary>
    ''' Null entries in the list are skipped.
    ''' </summary>
    Private Sub cancelEditPlates()
        If Not IsNothing(Me._platesToEdit) Then
            For Each plate As Plate In Me._platesToEdit
                If Not IsNothing(plate) Then
                    If plate.editMode Then
                        plate.CancelEdit(plate)
                    End If
                End If
            Next
        End If
    End Sub

    Private Sub closeWindow()
        Me.Close()
    End Sub

End Class
