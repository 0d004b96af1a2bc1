' Shows stock plates in a grid and filters them through text boxes, combo boxes and check boxes,
' whose values become AND conditions appended to one SQL query built in loadData. The Loaded
' event, the filter and clear buttons, combo box selections and check box toggles all call
' loadData. loadData does nothing while isEditMode is set or the control is hidden. Ribbon clicks
' arrive at HandleRibbonButtonEvent, which first offers the button type to the base class and
' otherwise dispatches on the sender's name. The stock location and article lists are fetched once
' and kept in fields as combo box sources.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Timers
Imports System.Globalization

Public Class UCTabStock
    Inherits BaseTabGalveTo

    Public WithEvents testTimer As Timer
    ''' <summary>
    ''' Set to False once the first load, triggered by Loaded, has returned.
    ''' </summary>
    Dim isInit As Boolean = True
    ''' <summary>
    ''' These two lists are fetched only while they are Nothing, so later loadData calls reuse them
    ''' for the rest of the control's life.
    ''' </summary>
    Private _locationList As List(Of StockLocation)
    Private _articleList As List(Of Article)
    Protected Overrides ReadOnly Property _topFilterElement As Grid
        Get
            Return gridFilters
        End Get
    End Property

    Protected Overrides ReadOnly Property dgForTabItem As DataGrid
        Get
            Return dgPlates
        End Get
    End Property
    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub

    Private Sub UCTabStock_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        loadData()
        isInit = False
    End Sub

    ''' <summary>
    ''' Returns the grid's current item only when it is a Plate, and Nothing when nothing is
    ''' selected or the item is of any other type.
    ''' </summary>
    Public ReadOnly Property selectedPlate As Plate
        Get

            If Not IsNothing(dgPlates.SelectedItem) AndAlso TypeOf dgPlates.SelectedItem Is Plate Then
                Return dgPlates.SelectedItem
            Else
                Return Nothing
            End If
        End Get
    End Property


    Public Overrides Function loadData() As Boolean

        Try
            ' Returning False leaves the grid's items as they are. transferInProduction sets
            ' isEditMode while its dialog is open, so reloads fired by filter events in that time
            ' are skipped.
            If isEditMode Then
                Return False
            End If
            If Not Me.IsVisible Then
                Return False
            End If
            ' The grid dimensions are loaded on the first successful pass only, guarded by the
            ' base class flag.
            If Not _datagridDimensionsLoaded Then
                loadDataGridDimensions()
            End If

            If IsNothing(_locationList) Then

                ' Only non-production locations of the configured site are fetched. The list is
                ' sorted by name before it is bound to the combo box.
                _locationList = ObjectCreationManager.getListByFilter("ProductionLocation = 'false' AND SiteID = " & Configs.GalveToConfig.SiteID, GetType(StockLocation), Configs.GalveToConfig.RootNameSpace).Cast(Of StockLocation).Cast(Of StockLocation).ToList()
                LogManager.logDebug($"{ _locationList.Count } Lagerorte geladen.", True, Nothing)
                _locationList = _locationList.OrderBy(Function(x) x.name).ToList

                cboxFilterStockLocation.ItemsSource = _locationList
            End If

            If IsNothing(_articleList) Then

                _articleList = ObjectCreationManager.getObjectList(GetType(Article), Configs.GalveToConfig.RootNameSpace, False, False, True).Cast(Of Article).ToList

                LogManager.logDebug($"{ _articleList.Count } Artikel geladen.", True, Nothing)

                _articleList = _articleList.OrderBy(Function(x) x.descriptionAndAPZ).ToList

                cboxFilterArticle.ItemsSource = _articleList

            End If

            ' The base query takes at most 500 plate IDs that are not archived, not in transport
            ' and not in a production location of the configured site. Because WHERE tests
            ' StockLocation columns, only plates with a matching stock location row pass. Every
            ' later filter is appended with AND.
            Dim filterString As String = $"SELECT TOP(500) PlateID FROM Plate 
                LEFT JOIN StockLocation on Plate.StockLocationID = StockLocation.StockLocationID  
                LEFT JOIN Article on Plate.ArticleID = Article.ArticleID  
                WHERE ProductionLocation = 'false' AND Plate.Archived = 'false' AND Plate.Transport ='false'
                AND StockLocation.siteID = {Configs.GalveToConfig.SiteID}"


            ' Single quotes are doubled so the text stays inside the SQL literal, e.g. O'Neil
            ' becomes O''Neil. The seven LIKE tests are grouped in parentheses so they combine as
            ' one condition with the other filters.
            If txtSearch.Text.Length() >= 1 Then
                Dim searchText As String = txtSearch.Text.Replace("'", "''")
                filterString = $"{filterString} AND (plate.comment Like '%{searchText}%'  OR plate.apzno LIKE '%{searchText}%' OR plate.reservedcomment LIKE '%{searchText}%' OR plate.PalletNo LIKE '%{searchText}%' OR article.ArticleNo LIKE '%{searchText}%' OR article.description LIKE '%{searchText}%' OR article.description2 LIKE '%{searchText}%') "
            End If

            Dim length As Integer
            ' Invalid or non-positive input only shows a message and the load continues without
            ' this condition. For example, "abc" or "0" adds no sizeX filter, while "1200" adds
            ' sizeX >= 1200.
            If txtFilterLength.Text.Length() >= 1 Then

                If Integer.TryParse(txtFilterLength.Text, length) AndAlso length > 0 Then

                    filterString = $"{filterString} AND plate.sizeX >= {length}"
                Else
                    LogManager.logInfoMessageBox($"Keine gültige Länge ausgewählt: {txtFilterLength.Text}", "Info", True, True)
                End If

            End If

            Dim width As Integer

            If txtFilterWidth.Text.Length() >= 1 Then

                If Integer.TryParse(txtFilterWidth.Text, width) AndAlso width > 0 Then

                    filterString = $"{filterString} AND plate.sizeY >= {width}"

                Else
                    LogManager.logInfoMessageBox($"Keine gültige Breite ausgewählt: {txtFilterWidth.Text}", "Info", True, True)
                End If


            End If

            ' Replacing the comma lets "2,5" and "2.5" both parse as 2.5 under the invariant
            ' culture. Thickness is then matched exactly against measuredZ, not as a minimum.
            If Not String.IsNullOrEmpty(txtFilterHeight.Text) Then
                Dim height As String = txtFilterHeight.Text.Replace(",", ".")
                If height.Length() >= 1 Then
                    Dim heightDec As Decimal
                    If Decimal.TryParse(height, NumberStyles.Number, CultureInfo.InvariantCulture, heightDec) AndAlso heightDec > 0 Then

                        filterString = $"{filterString} AND plate.measuredZ = {heightDec.ToString(CultureInfo.InvariantCulture)}"
                    Else
                        LogManager.logInfoMessageBox($"Keine gültige Stärke ausgewählt: {height}", "Info", True, True)
                    End If


                End If

            End If

            ' This ID filter is independent of the stock location combo box; when both are set,
            ' both conditions must hold.
            If txtFilterStockLocationID.Text.Length() > 0 Then

                Dim stockLocationID As Integer

                If Integer.TryParse(txtFilterStockLocationID.Text, stockLocationID) AndAlso stockLocationID > 0 Then

                    filterString = $"{filterString} AND plate.stockLocationID = {stockLocationID}"

                Else
                    LogManager.logInfoMessageBox($"Keine gültige Lagerort-ID ausgewählt: {txtFilterStockLocationID.Text}", "Info", True, True)
                End If

            End If

            ' The article number must match exactly, whereas the pallet number below matches as a
            ' substring.
            If txtFilterArticleNo.Text.Length() > 0 Then

                filterString = $"{filterString} AND article.articleNo = '{txtFilterArticleNo.Text.Replace("'", "''")}'"

            End If

            If txtFilterPalletNo.Text.Length() > 0 Then

                filterString = $"{filterString} AND plate.palletNo LIKE '%{txtFilterPalletNo.Text.Replace("'", "''")}%'"

            End If

            ' The combo box's SelectedValue is inserted as is, so the value path configured for
            ' the combo decides which value reaches the query.
            If Not IsNothing(cboxFilterStockLocation.SelectedItem) Then

                filterString = $"{filterString} AND (stockLocation.stockLocationID = {cboxFilterStockLocation.SelectedValue}" & ")"

            End If

            If Not IsNothing(cboxFilterArticle.SelectedItem) Then

                filterString = $"{filterString} AND (plate.articleID = {cboxFilterArticle.SelectedValue}" & ")"

            End If


            ' IsChecked is a nullable Boolean; an indeterminate (Nothing) state counts as false
            ' here.
            If chkForeignMaterial.IsChecked Then
                filterString &= $" AND plate.foreignMaterial = 'True' "
            End If
            ' Selects plates whose sizeY is zero.
            If chkRonde.IsChecked Then
                filterString &= $" AND plate.sizeY = 0 "
            End If
            ' Sorting newest first, combined with TOP(500), yields the 500 most recently created
            ' matching plates.
            filterString = $"{filterString} ORDER BY plate.createTime DESC"

            LogManager.logDebug($"Tab Stock: Filtering: {Environment.NewLine}{filterString}", True, Nothing)


            Dim objLagerListe As List(Of Plate) = ObjectCreationManager.GetObjectsByQuery(GetType(Plate), filterString, Configs.GalveToConfig.RootNameSpace, "", IsolationLevel.ReadCommitted).Cast(Of Plate).ToList

            dgPlates.ItemsSource = objLagerListe
            ' Singular label for exactly one plate, e.g. "1 Ergebnis", otherwise "7 Ergebnisse".
            lblPlateCount.Content = $"{objLagerListe.Count}{If(objLagerListe.Count = 1, " Ergebnis", " Ergebnisse")}"
            LogManager.logInfo($"Tab Lager wurde aktualisiert.", True, True)
            Return True
        Catch ex As Exception
            LogManager.logError(ex, $"Daten laden im Tab Lager fehlgeschlagen.", True, True)
            Return False
        End Try

    End Function


    Private Sub transferInProduction()
        Try

            ' Both checks are needed to cover a grid with no current item as well as an empty
            ' selection.
            If dgPlates.SelectedItem Is Nothing OrElse dgPlates.SelectedItems.Count = 0 Then
                LogManager.logInfoMessageBox("Es wurde keine Platte ausgewählt.")
                Exit Sub
            End If

            Dim selectedPlate As Plate = dgPlates.SelectedItem

            ' Only the current item's reservation comment is checked. Count > 0 means the comment
            ' is not empty. Choosing Cancel aborts the whole move.
            If selectedPlate.reservedComment.Count > 0 AndAlso MessageBoxResult.Cancel = MessageBox.Show($"Soll die Platte mit der Reservierung ''{selectedPlate.reservedComment}'' wirklich in Produktion verschoben werden?",
                                                                                                          "Platte verschieben", MessageBoxButton.OKCancel) Then

                LogManager.logInfoMessageBox("Benutzer hat Platte verschieben abgebrochen")
                Exit Sub
            End If

            Dim plateList As List(Of Plate) = dgPlates.SelectedItems.Cast(Of Plate).ToList

            ' isEditMode blocks reloads while the modal dialog is open. It is reset before the
            ' reload below so that this reload actually runs, and it is also reset in the Catch so
            ' that later loads are not blocked forever.
            isEditMode = True
            Dim changeStockLocationWindow As New windowChangeStockLocation(True, plateList)
            changeStockLocationWindow.ShowDialog()

            isEditMode = False

            loadData()
        Catch ex As Exception
            LogManager.logError(ex, $"Fehlgeschlagen: Platte verschieben.")
            isEditMode = False
        End Try
    End Sub


    Private Sub relocatePlate()
        Try

            If dgPlates.SelectedItem Is Nothing OrElse dgPlates.SelectedItems.Count = 0 Then
                LogManager.logInfoMessageBox("Es wurde keine Platte ausgewählt.")
                Exit Sub
            End If

            Dim plateList As List(Of Plate) = dgPlates.SelectedItems.Cast(Of Plate).ToList

            ' The same window as for the move to production, opened with False and the whole
            ' selection.
            Dim changeStockLocationWindow As New windowChangeStockLocation(False, plateList)
            changeStockLocationWindow.ShowDialog()

        Catch ex As Exception
            LogManager.logError(ex, $"Platte umlagern fehlgeschlagen.")
        End Try
    End Sub

    Public Sub HandleRibbonButtonEvent(sender As Object, e As RoutedEventArgs)


        Try

            ' The base class gets the first chance to handle buttons of type RibbonButtonDranoLor.
            ' When it returns True, the event is marked handled and nothing else runs.
            If Not IsNothing(sender) AndAlso TypeOf (sender) Is RibbonButtonDranoLor Then

                Dim rbbtn As RibbonButtonDranoLor = sender

                If HandleRibbonButtonType(rbbtn.RibbonButtonType, Nothing) Then
                    LogManager.logDebug(rbbtn.RibbonButtonType.ToString & " handled by base class.", True, Nothing)
                    e.Handled = True
                    Exit Sub
                End If

            End If

            If e.Handled Then
                Exit Sub
            End If

            ' Tag and Name are read late-bound on Object. Senders with an empty Tag are ignored.
            If Not IsNothing(sender) AndAlso Not String.IsNullOrEmpty(sender.tag) AndAlso Not e.Handled Then

                ' Both sides are upper-cased, so names match regardless of case.
                Dim senderName As String = sender.Name.ToString.ToUpper

                If senderName = "rbbtnStockRelocate".ToUpper Then
                    relocatePlate()
                ElseIf senderName = "rbbtnStockMoveToProduction".ToUpper Then
                    transferInProduction()
                ElseIf senderName = "rbbtnStockReserve".ToUpper Then
                    reservePlate()
                ElseIf senderName = "rbbtnStockUndoReserve".ToUpper Then
                    deleteReservation()
                ElseIf senderName = "rbbtnStockMoveToTransport".ToUpper Then
                    transferInTransport()
                ElseIf senderName = "rbbtnStockArchive".ToUpper Then
                    archivePlates()
                ElseIf senderName = "rbbtnStockDelete".ToUpper Then
                    archivePlateAsDeleted()
                ElseIf senderName = "rbbtnStockEdit".ToUpper Then
                    editPlate(False)
                ElseIf senderName = "sliderStockDatagridSize".ToUpper Then
                    Dim theSlider As Slider = sender
                    Dim thedg As DataGrid = dgForTabItem
                    If thedg.Visibility = Visibility.Visible Then
                        ' The row height stays 5 units above the font size; for example, a slider
                        ' value of 12 gives font size 12 and row height 17. Nothing changes while
                        ' the grid is hidden.
                        thedg.RowHeight = theSlider.Value + 5
                        thedg.FontSize = theSlider.Value
                    End If
                End If

            End If


        Catch ex As Exception
            LogManager.logError(ex, "Aktion ausführen fehlgeschlagen", True, True)
        End Try
    End Sub

    Public Sub BtnFilter_Click(sender As Object, e As RoutedEventArgs) Handles btnFilter.Click
        loadData()
    End Sub

    ''' <summary>
    ''' Setzt alle Filter auf Standard Initialwerte
    ''' </summary>
    Private Sub BtnClearFilter_Click(sender As Object, e As RoutedEventArgs) Handles btnClearFilter.Click

        ' Clearing the text boxes triggers no reload, but unchecking a checked box fires its
        ' handler, which calls loadData. More than one load can therefore run, and the final call
        ' ensures that one load always runs with every filter cleared.
        txtSearch.Text = ""
        txtFilterLength.Text = ""
        txtFilterWidth.Text = ""
        txtFilterHeight.Text = ""
        txtFilterStockLocationID.Text = ""
        txtFilterPalletNo.Text = ""
        txtFilterArticleNo.Text = ""
        cboxFilterArticle.Text = ""
        cboxFilterStockLocation.Text = ""
        chkForeignMaterial.IsChecked = False
        chkRonde.IsChecked = False
        loadData()

    End Sub

    ''' <summary>
    ''' A change of selection reloads the grid at once, including when the selection is cleared.
    ''' </summary>
    Private Sub cboxFilterStockLocation_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles cboxFilterStockLocation.SelectionChanged
        loadData()

    End Sub

    Private Sub CboxFilterArticle_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles cboxFilterArticle.SelectionChanged
        loadData()
    End Sub

    Private Sub dgPlates_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles dgPlates.SelectionChanged
        Try
            ' Only selections of more than one plate are reported. Errors here are logged at debug
            ' level only, so selection never fails visibly.
            If Not IsNothing(dgPlates.SelectedItems) AndAlso dgPlates.SelectedItems.Count > 1 Then
                LogManager.logInfo($"{dgPlates.SelectedItems.Count()} Platten ausgewählt.", True, True)
            End If
        Catch ex As Exception
            LogManager.logDebug("Error in SelectionChanged: " & ex.Message, True, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' One handler covers checking and unchecking of both filter boxes, so each toggle reloads the
    ''' grid.
    ''' </summary>
    Private Sub chkForeignMaterial_Checked(sender As Object, e As RoutedEventArgs) Handles chkForeignMaterial.Checked, chkForeignMaterial.Unchecked, chkRonde.Checked, chkRonde.Unchecked
        loadData()
    End Sub

End Class
