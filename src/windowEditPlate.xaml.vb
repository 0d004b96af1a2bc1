Imports System.Windows
Imports System.Windows.Media
Imports GalveTo.Configs

''' <summary>
''' Edits one plate, or several equal plates with one set of fields, and saves them. The article
''' can only be changed when the caller allows it (canChangeArticleAndPrice).
''' </summary>
Partial Public Class windowEditPlate

    ''' <summary>
    ''' This stays MessageBoxResult.None when the window is closed through the title bar instead of
    ''' OK or Cancel.
    ''' </summary>
    Private _result As MessageBoxResult
    ''' <summary>
    ''' This holds a single plate from the constructor or the list from OpenEdit. Every field on the
    ''' form is written to every plate in the list.
    ''' </summary>
    Private _plateList As List(Of Plate)
    Private _canChangeArticleAndPrice As Boolean

    Public Sub New(isNewPlate As Boolean, canChangeArticleAndPrice As Boolean, plate As Plate)
        InitializeComponent()
        _canChangeArticleAndPrice = canChangeArticleAndPrice
        If Not IsNothing(plate) Then _plateList = New List(Of Plate) From {plate}
        ' The article list is loaded here, before OpenEdit sets the selected article.
        Call Me.loadData()
    End Sub

    Private Sub window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        txtLength.Focus()
    End Sub

    ''' <summary>
    ''' Starts an edit on every plate, fills the fields from the first one and blocks until the
    ''' dialog closes. Throws when the plates are not equal.
    ''' </summary>
    Public Sub OpenEdit(paramPlateList As List(Of Plate), canChangeArticleAndPrice As Boolean)
        _plateList = paramPlateList
        _canChangeArticleAndPrice = canChangeArticleAndPrice
        ' A missing or empty list returns without showing the dialog.
        If IsNothing(_plateList) OrElse _plateList.Count = 0 Then Exit Sub

        ' Equality is checked before any edit is begun, so this exception leaves no plate in edit
        ' mode.
        If (Not Plate.arePlatesInListEqual(_plateList)) Then
            Throw New Exception("Bearbeitung von " & _plateList.Count & " Platten nicht möglich - Platten sind nicht identisch!")
        End If

        ' One plate is shown by its full name in black. Several plates are shown as a count in
        ' red, for example "3 Platten ausgewählt.".
        If _plateList.Count = 1 Then
            Me.lblPlateinfo.Content = _plateList.First.translatedFullDocumentName
            Me.lblPlateinfo.Foreground = Brushes.Black
        Else
            Me.lblPlateinfo.Content = _plateList.Count & " Platten ausgewählt."
            Me.lblPlateinfo.Foreground = Brushes.Red
        End If

        For Each flatPlate As Plate In _plateList
            flatPlate.BeginNestedEdit(flatPlate, False, True, False)
        Next

        Dim first As Plate = _plateList.First
        Me.cboxArticle.SelectedValue = first.articleID
        ' The box is disabled unless the caller allows article changes, and editAndSavePlate only
        ' writes articleID in that case.
        Me.cboxArticle.IsEnabled = _canChangeArticleAndPrice
        ' The plates are equal, so the fields of the first plate stand for all of them.
        Me.txtLength.Text = first.sizeX
        Me.txtWidth.Text = first.sizeY
        Me.txtHeight.Text = If(first.measuredZ.HasValue, first.measuredZ.ToString, "")
        Me.txtWeight.Text = If(first.weight.HasValue, first.weight.ToString, "")
        Me.txtAPZ.Text = first.apzNo
        Me.txtReservedComment.Text = first.reservedComment
        Me.txtComment.Text = first.comment
        Me.txtPalletNo.Text = first.palletNo
        Me.chkForeignMaterial.IsChecked = first.foreignMaterial

        Me.ShowDialog()
    End Sub

    Private Function editAndSavePlate() As Boolean
        Try
            For Each flatPlate As Plate In _plateList
                ' The Finally block cancels all edits after each attempt, so a retry begins new
                ' edits here.
                If (Not flatPlate.editMode) Then flatPlate.BeginNestedEdit(flatPlate, False, True, False)

                If _canChangeArticleAndPrice Then
                    ' This is checked inside the loop, but the selected value is the same for
                    ' every plate.
                    If IsNothing(Me.cboxArticle.SelectedValue) Then
                        Throw New Exception("Es wurde kein Artikel ausgewählt.")
                    End If
                    flatPlate.articleID = Me.cboxArticle.SelectedValue
                End If

                Dim tmpInt As Integer = 0
                If String.IsNullOrEmpty(txtLength.Text) OrElse txtLength.Text = "0" Then
                    Throw New Exception("Die Länge darf nicht leer oder 0 sein. ")
                ElseIf Not Integer.TryParse(Me.txtLength.Text, tmpInt) Then
                    Throw New Exception("Kein gültiger Wert für die Länge: " & Me.txtLength.Text)
                ElseIf tmpInt > 40000 Then
                    Throw New Exception("Der Wert für Länge: " & Me.txtLength.Text & " überschreitet den maximal möglichen Wert.")
                Else
                    flatPlate.sizeX = tmpInt
                End If

                ' A width of 0 is a round plate (Ronde).
                Dim tmpDec As Decimal = 0
                ' Decimals are allowed, and any width from 0 up to 2500 is accepted.
                If Not Decimal.TryParse(Me.txtWidth.Text, tmpDec) OrElse tmpDec < 0 Then
                    Throw New Exception("Kein gültiger Wert für die Breite: " & Me.txtWidth.Text)
                ElseIf tmpDec > 2500 Then
                    Throw New Exception("Der Wert für Breite: " & Me.txtWidth.Text & " überschreitet den maximal möglichen Wert.")
                Else
                    flatPlate.sizeY = tmpDec
                End If

                If String.IsNullOrWhiteSpace(Me.txtHeight.Text) Then
                    flatPlate.measuredZ = Nothing
                ElseIf Decimal.TryParse(Me.txtHeight.Text, tmpDec) AndAlso tmpDec > 0 Then
                    flatPlate.measuredZ = tmpDec
                Else
                    Throw New Exception("Kein gültiger Wert für die Stärke: " & Me.txtHeight.Text)
                End If

                If String.IsNullOrWhiteSpace(Me.txtWeight.Text) Then
                    flatPlate.weight = Nothing
                ElseIf Decimal.TryParse(Me.txtWeight.Text, tmpDec) AndAlso tmpDec >= 0 Then
                    flatPlate.weight = tmpDec
                Else
                    Throw New Exception("Kein gültiger Wert für das Gewicht: " & Me.txtWeight.Text)
                End If

                flatPlate.apzNo = Me.txtAPZ.Text
                flatPlate.reservedComment = Me.txtReservedComment.Text
                flatPlate.comment = Me.txtComment.Text
                flatPlate.palletNo = Me.txtPalletNo.Text
                ' Both unchecked and indeterminate become False.
                flatPlate.foreignMaterial = Me.chkForeignMaterial.IsChecked.GetValueOrDefault

                ' Each plate is saved right after its fields are set. The loop stops at the first
                ' failed save, and the plates before it are already saved.
                If (flatPlate.Save > 0) Then
                    LogManager.logInfo(flatPlate.translatedDocumentName & " wurde aktualisiert.", True, True)
                Else
                    Throw New Exception("Speichern von Platte " & flatPlate.translatedDocumentName & " fehlgeschlagen!")
                End If
            Next

            Return True
        Catch ex As Exception
            ' The window stays open for correction.
            LogManager.logInfoMessageBox("Speichern nicht möglich: " & ex.Message, "Info", True, True)
        Finally
            ' This runs after success and after failure, so no plate stays in edit mode between
            ' attempts.
            cancelEditPlates()
        End Try
        Return False
    End Function

    Public ReadOnly Property result() As MessageBoxResult
        Get
            Return _result
        End Get
    End Property

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        If Me.editAndSavePlate() Then
            _result = MessageBoxResult.OK
            Me.closeWindow()
        End If
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        _result = MessageBoxResult.Cancel
        Me.closeWindow()
    End Sub

    Private Sub window_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        ' Closing without a successful save discards every open edit.
        cancelEditPlates()
    End Sub

    Private Sub cancelEditPlates()
        If Not IsNothing(_plateList) Then
            For Each tmp As Plate In _plateList
                If tmp.editMode Then tmp.CancelEdit(tmp)
            Next
        End If
    End Sub

    Private Sub closeWindow()
        Me.Close()
    End Sub

    Private Sub loadData()
        Try
            ' The articles are sorted by descriptionAndAPZ. If loading fails, the error is logged
            ' and the box stays empty, so saving with article changes allowed reports that no
            ' article was chosen.
            Dim articleList As List(Of Article) = ObjectCreationManager.getObjectList(GetType(Article), GalveToConfig.RootNameSpace, False, False, True).Cast(Of Article).ToList
            Me.cboxArticle.ItemsSource = articleList.OrderBy(Function(x) x.descriptionAndAPZ).ToList
        Catch ex As Exception
            LogManager.logError(ex, "Daten laden im Fenster 'Platte bearbeiten' fehlgeschlagen.", True, True)
        End Try
    End Sub

End Class
