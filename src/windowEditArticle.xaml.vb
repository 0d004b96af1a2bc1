Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports GalveTo.Configs

''' <summary>
''' Creates an article (New + ShowDialog) or edits one (OpenEdit) with the fields of Article.
''' </summary>
Partial Public Class windowEditArticle
    Inherits System.Windows.Window

    ''' <summary>
    ''' Stays None when the window is closed through the title bar rather than OK or Cancel.
    ''' </summary>
    Private _result As MessageBoxResult
    ''' <summary>
    ''' While this is Nothing, the window creates a new article on OK. OpenEdit sets it to the
    ''' article being edited.
    ''' </summary>
    Private _article As Article

    Public Sub New()
        InitializeComponent()
        Try
            ' Only non-archived material types are offered, sorted by name. If loading fails, the
            ' error is logged, the box stays empty and the window still opens.
            cboxMaterialType.ItemsSource = ObjectCreationManager.getObjectList(GetType(MaterialType), GalveToConfig.RootNameSpace, False, False, True).Cast(Of MaterialType).Where(Function(x) Not x.archived).OrderBy(Function(x) x.name).ToList
        Catch ex As Exception
            LogManager.logError(ex, "Materialarten laden fehlgeschlagen.", True, True)
        End Try
    End Sub

    Private Sub windowEditArticle_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        txtDescription.Focus()
    End Sub

    ''' <summary>
    ''' Starts the edit before filling the fields and blocks until the dialog closes.
    ''' </summary>
    Sub OpenEdit(ByVal paramArticle As Article)
        _article = paramArticle
        ' The edit is started before the fields are filled. window_Closed and the Finally block of
        ' editAndSaveArticle cancel it if it is still open.
        _article.BeginNestedEdit(_article, False, True, False)
        Me.Title = "Artikel bearbeiten"
        txtDescription.Text = _article.description
        txtDescription2.Text = _article.description2
        txtArticleNo.Text = _article.articleNo
        cboxMaterialType.SelectedValue = _article.materialTypeID
        ' Values that are Nothing are shown as empty text, so readDecimal turns them back into
        ' Nothing on save.
        txtMinimumAmount.Text = If(_article.minimumAmount.HasValue, _article.minimumAmount.ToString, "")
        txtPrice.Text = If(_article.price.HasValue, _article.price.ToString, "")
        txtDensity.Text = If(_article.density.HasValue, _article.density.ToString, "")
        txtSpecificWeight.Text = If(_article.specificWeight.HasValue, _article.specificWeight.ToString, "")
        ' ShowDialog blocks until the window closes, and the caller then reads result.
        Me.ShowDialog()
    End Sub

    ''' <summary>
    ''' An empty box gives Nothing; otherwise the text must be a number from 0 to max.
    ''' </summary>
    Private Function readDecimal(box As TextBox, max As Decimal, label As String) As Decimal?
        Dim value As Decimal = 0
        ' An empty or whitespace-only box is valid and clears the value.
        If String.IsNullOrWhiteSpace(box.Text) Then
            box.Background = Brushes.LightGreen
            Return Nothing
        ElseIf Not Decimal.TryParse(box.Text, value) OrElse value < 0 OrElse value > max Then
            box.Background = Brushes.LightCoral
            box.Focus()
            ' The exception ends editAndSaveArticle, whose catch shows this message and keeps the
            ' window open.
            Throw New Exception("Kein gültiger Wert für " & label & ": " & box.Text)
        End If
        box.Background = Brushes.LightGreen
        Return value
    End Function

    Private Function editAndSaveArticle() As Boolean
        Try
            Dim editArticle As Article
            If _article Is Nothing Then
                ' The new article is held only in this local variable, so after a failed save the
                ' next click on OK builds a fresh one.
                editArticle = New Article(True)
            Else
                editArticle = _article
            End If
            If Not editArticle.editMode Then editArticle.BeginNestedEdit(editArticle, False, True, False)

            ' The fields are checked in this order: description, article number, then the numeric
            ' boxes. The first invalid field stops the save and gets the focus.
            If String.IsNullOrWhiteSpace(txtDescription.Text) Then
                txtDescription.Background = Brushes.LightCoral
                txtDescription.Focus()
                Throw New Exception("Keine Artikelbezeichnung eingetragen.")
            Else
                txtDescription.Background = Brushes.LightGreen
                editArticle.description = txtDescription.Text
            End If
            editArticle.description2 = txtDescription2.Text

            If String.IsNullOrWhiteSpace(txtArticleNo.Text) Then
                txtArticleNo.Background = Brushes.LightCoral
                txtArticleNo.Focus()
                Throw New Exception("Keine Artikelnummer eingetragen.")
            Else
                txtArticleNo.Background = Brushes.LightGreen
                editArticle.articleNo = txtArticleNo.Text
            End If

            ' If no material type is chosen, SelectedValue is Nothing and is assigned as it is.
            editArticle.materialTypeID = cboxMaterialType.SelectedValue

            Dim minimumAmount As Decimal? = readDecimal(txtMinimumAmount, 100000, "die Mindestmenge")
            ' The minimum amount is kept as an Integer. CInt rounds half to even, so 2.5 becomes 2
            ' and 3.5 becomes 4, and New Integer? gives Nothing for an empty box.
            editArticle.minimumAmount = If(minimumAmount.HasValue, CInt(minimumAmount.Value), New Integer?)
            editArticle.price = readDecimal(txtPrice, 25000, "den Preis")
            editArticle.density = readDecimal(txtDensity, 100, "die Dichte")
            editArticle.specificWeight = readDecimal(txtSpecificWeight, 100, "das spezifische Gewicht")

            ' A result above 0 from Save counts as success; any other result goes to the message
            ' in the catch.
            If editArticle.Save > 0 Then
                LogManager.logInfo(editArticle.translatedDocumentName & " wurde gespeichert.", True, True)
                Return True
            Else
                Throw New Exception("Fehler beim Speichern von Artikel.")
            End If
        Catch ex As Exception
            LogManager.logInfoMessageBox("Artikel konnte nicht bearbeitet werden: " & ex.Message, "Info", True, True)
        Finally
            ' After every attempt, an edit still open on an existing article is cancelled, so a
            ' retry starts a new edit at the BeginNestedEdit check above.
            If Not IsNothing(_article) AndAlso _article.editMode Then
                _article.CancelEdit(_article)
            End If
        End Try
        Return False
    End Function

    Public ReadOnly Property result As MessageBoxResult
        Get
            Return _result
        End Get
    End Property

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        If editAndSaveArticle() Then
            _result = MessageBoxResult.OK
            closeWindow()
        End If
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        _result = MessageBoxResult.Cancel
        closeWindow()
    End Sub

    Private Sub window_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        ' Closing without a successful save discards the open edit on the existing article.
        If Not IsNothing(_article) AndAlso _article.editMode Then
            _article.CancelEdit(_article)
        End If
    End Sub

    Private Sub closeWindow()
        Me.Close()
    End Sub

End Class
