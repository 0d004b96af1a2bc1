Imports System.Windows
Imports System.Windows.Controls
Imports GalveTo.Configs

''' <summary>
''' The articles tab (tag "Article"): lists the active articles, filtered to the IDs in
''' txtFilterArticleID when the tab is opened with "TabPage=Article;ArticleID=n".
''' </summary>
Partial Public Class UCTabArticle
    Inherits BaseTabGalveTo

    ''' <summary>
    ''' The article grid that BaseTabGalveTo works on for this tab.
    ''' </summary>
    Protected Overrides ReadOnly Property dgForTabItem As DataGrid
        Get
            Return Me.dgArticleList
        End Get
    End Property

    ''' <summary>
    ''' The filter area that is handed to the base class.
    ''' </summary>
    Protected Overrides ReadOnly Property _topFilterElement As Grid
        Get
            Return gridFilters
        End Get
    End Property

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Loaded can fire again each time the tab is put back into the visual tree, so the list is
    ''' reloaded then as well.
    ''' </summary>
    Private Sub UCTabArticle_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Me.loadData()
    End Sub

    ''' <summary>
    ''' Loads all articles and keeps the active ones that match the search text (two characters or
    ''' more) and the article IDs ("4711" or "4711|4712").
    ''' </summary>
    Public Overrides Function loadData() As Boolean
        Try
            ' No reload happens while editArticle or createNewPlate has a dialog open, or while
            ' the tab is hidden. The grid keeps its old items and the method returns False.
            If isEditMode Then Return False
            If Me.IsVisible = False Then Return False

            ' Archived articles are dropped before the search and ID filters are applied.
            Dim data As List(Of Article) = ObjectCreationManager.getObjectList(GetType(Article), GalveToConfig.RootNameSpace, False, False, True).Cast(Of Article).Where(Function(x) Not x.archived).ToList

            ' The search applies only from two characters on. Both sides are uppercased for a
            ' case-insensitive substring test, and & "" turns Nothing into an empty string. For
            ' example, "ab" matches the description "Tabelle".
            If txtSearch.Text.Length >= 2 Then
                Dim search As String = txtSearch.Text.ToUpper
                data = data.Where(Function(x) (x.description & "").ToUpper.Contains(search) OrElse (x.description2 & "").ToUpper.Contains(search) OrElse (x.articleNo & "").ToUpper.Contains(search)).ToList
            End If

            If txtFilterArticleID.Text.Length > 0 Then
                Dim ids As New List(Of Integer)
                ' "4711|4712" gives the IDs 4711 and 4712. Any part that fails to parse stops the
                ' whole load: for example, "4711|" has an empty last part. A message box is shown
                ' and the grid keeps its previous items.
                For Each tmpPart As String In txtFilterArticleID.Text.Split("|"c)
                    Dim tmpNumber As Integer
                    If Integer.TryParse(tmpPart, tmpNumber) Then
                        ids.Add(tmpNumber)
                    Else
                        LogManager.logInfoMessageBox("Keine gültige Artikel-ID ausgewählt: " & txtFilterArticleID.Text, "Info", True, True)
                        Return False
                    End If
                Next
                ' Articles without an articleID never pass once an ID filter is set.
                data = data.Where(Function(x) x.articleID.HasValue AndAlso ids.Contains(x.articleID.Value)).ToList
            End If

            dgArticleList.ItemsSource = data.OrderBy(Function(x) x.description).ToList
            LogManager.logInfo("Tab Artikel wurde aktualisiert.", True, True)
            Return True
        Catch ex As Exception
            LogManager.logError(ex, "Daten laden im Tab Artikel fehlgeschlagen.", True, True)
        End Try
        Return False
    End Function

    Private ReadOnly Property selectedArticle As Article
        Get
            Return TryCast(Me.dgArticleList.SelectedItem, Article)
        End Get
    End Property

    Public Sub HandleRibbonButtonEvent(sender As Object, e As RoutedEventArgs)
        Try
            ' The event was already handled elsewhere, so nothing is done twice.
            If e.Handled = True Then Exit Sub
            If Not IsNothing(sender) AndAlso TypeOf (sender) Is RibbonButtonDranoLor Then
                ' Generic ribbon button types are offered to HandleRibbonButtonType first. If that
                ' handles the type, the named cases below are skipped.
                If HandleRibbonButtonType(CType(sender, RibbonButtonDranoLor).RibbonButtonType, Nothing) Then
                    e.Handled = True
                    Exit Sub
                End If
            End If
            ' sender is used late-bound through Tag and Name. Only buttons with a non-empty Tag
            ' get through. The names are compared in upper case, so case does not matter.
            If Not IsNothing(sender) AndAlso Not String.IsNullOrEmpty(sender.tag) Then
                Select Case sender.Name.ToString.ToUpper
                    Case "rbbtnArticleNew".ToUpper
                        editArticle(Nothing)
                    Case "rbbtnArticleEdit".ToUpper
                        If IsNothing(selectedArticle) Then
                            LogManager.logInfo("Benutzer hat keinen Artikel ausgewählt.", True, True)
                        Else
                            editArticle(selectedArticle)
                        End If
                    Case "rbbtnArticleArchive".ToUpper
                        archiveArticle()
                    Case "rbbtnArticleNewPlate".ToUpper
                        createNewPlate()
                    Case "rbbtnArticleRefresh".ToUpper
                        loadData()
                    Case "rbbtnArticleOpenPlate".ToUpper
                        If Not IsNothing(selectedArticle) Then
                            ' Opens the plate list tab through a tag string that filters it to the
                            ' selected article's ID.
                            OpenRelatedTabPageByTag(GlobalWindow, "TabPage=PlateList;ArticleID=" & selectedArticle.articleID)
                        End If
                End Select
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Aktion ausführen fehlgeschlagen", True, True)
        End Try
    End Sub

    ''' <summary>
    ''' Creates an article (Nothing) or edits the given one in windowEditArticle.
    ''' </summary>
    Private Sub editArticle(article As Article)
        Try
            ' While the dialog is open, isEditMode makes loadData return without reloading. It is
            ' reset after the dialog and in the Catch block, so a failure does not leave the tab
            ' frozen.
            isEditMode = True
            Dim dlgEdit As New windowEditArticle
            If IsNothing(article) Then
                dlgEdit.ShowDialog()
            Else
                dlgEdit.OpenEdit(article)
            End If
            isEditMode = False
            ' The list is reloaded only when the dialog reports OK.
            If dlgEdit.result = MessageBoxResult.OK Then
                LogManager.logInfo("Benutzer hat Artikel gespeichert.", True, True)
                Me.loadData()
            Else
                LogManager.logInfo("Benutzer hat Artikel bearbeiten abgebrochen.", True, True)
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Artikel bearbeiten wurde abgebrochen.", True, True)
            isEditMode = False
        End Try
    End Sub

    Private Sub archiveArticle()
        Try
            Dim article As Article = selectedArticle
            If IsNothing(article) Then
                LogManager.logInfo("Benutzer hat keinen Artikel ausgewählt.", True, True)
                Exit Sub
            End If
            If MessageBoxResult.OK = MessageBox.Show("Soll der Artikel '" & article.descriptionAndAPZ & "' archiviert werden?", "Artikel archivieren", MessageBoxButton.OKCancel) Then
                ' Edit mode is entered before the flag is set. If Save returns 0 or less, the edit
                ' is cancelled to undo archived = True, and the thrown exception is logged by the
                ' Catch below.
                article.BeginNestedEdit(article, False, True, False)
                article.archived = True
                If article.Save > 0 Then
                    LogManager.logInfo(article.translatedDocumentName & " wurde archiviert.", True, True)
                    Me.loadData()
                Else
                    If article.editMode Then article.CancelEdit(article)
                    Throw New Exception("Artikel archivieren fehlgeschlagen.")
                End If
            Else
                LogManager.logInfo("Benutzer hat Artikel archivieren abgebrochen.", True, True)
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Artikel archivieren wurde abgebrochen.", True, True)
        End Try
    End Sub

    ''' <summary>
    ''' Opens windowStockUpdate with a new plate of the selected article.
    ''' </summary>
    Private Sub createNewPlate()
        Try
            Dim newPlate As New Plate(True)
            ' With nothing selected, the plate is created without an article.
            If Not IsNothing(selectedArticle) Then newPlate.articleID = selectedArticle.articleID
            ' The same isEditMode guard as in editArticle, so no reload happens while the stock
            ' dialog is open.
            isEditMode = True
            Dim dlg As New windowStockUpdate(True, newPlate)
            dlg.ShowDialog()
            isEditMode = False
            If dlg.result = MessageBoxResult.OK Then
                LogManager.logInfo("Benutzer hat Platte angelegt.", True, True)
                Me.loadData()
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Platte anlegen wurde abgebrochen.", True, True)
            isEditMode = False
        End Try
    End Sub

    Private Sub btnFilter_Click(sender As Object, e As RoutedEventArgs) Handles btnFilter.Click
        Me.loadData()
    End Sub

    Private Sub btnClearFilter_Click(sender As Object, e As RoutedEventArgs) Handles btnClearFilter.Click
        ' Clearing both filters before reloading shows all non-archived articles again.
        Me.txtSearch.Text = ""
        Me.txtFilterArticleID.Text = ""
        Me.loadData()
    End Sub

End Class
