' Shows plates from the database in a WPF data grid, filtered by text boxes, combo boxes and check
' boxes. loadData is the single refresh path. On its first successful run it loads the stock
' locations and articles and sorts them into the two filter combo boxes. On every run it builds a
' SQL query from each filled filter, runs it, binds the plates to dgPlates and shows a result
' count. The Loaded event, the filter and clear buttons, combo selection changes and check box
' toggles all end in loadData, while ribbon buttons are dispatched by name to plate actions.
Imports System.Data
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports GalveTo.Configs

Partial Public Class UCTabPlateList
    Inherits BaseTabGalveTo

    ''' <summary>
    ''' Starts True and is set to False once the Loaded handler has called loadData; no code shown
    ''' here reads it.
    ''' </summary>
    Private isInit As Boolean = True
    ''' <summary>
    ''' Caches filled on the first loadData call that gets past the edit-mode and visibility checks,
    ''' then reused on every later call; they are the ItemsSource of the two filter combo boxes.
    ''' </summary>
    Private _locationList As List(Of StockLocation)
    Private _articleList As List(Of Article)

    ''' <summary>
    ''' These two overrides give the base class the filter grid and the plate data grid of this tab.
    ''' </summary>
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

    ''' <summary>
    ''' Constructor
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' WPF Loaded Event, all necessary instances should be created here. 
    ''' </summary>
    ''' <param name="sender">Standard WPF object.</param>
    ''' <param name="e">Standard WPF object.</param>
    Private Sub UCTab_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded

        ' loadData returns False without loading while the tab is invisible or in edit mode, so
        ' the first real load can happen on a later call.
        loadData()

        isInit = False

    End Sub


    ''' <summary>
    ''' Returns the selected <see cref="GalveTo.Plate"/> from the datagrid. If no item is selected the null/nothing is retured.
    ''' </summary>
    Public ReadOnly Property selectedPlate As Plate
        Get
            ' Returns Nothing both when no row is selected and when the selected item is some
            ' other object than a Plate, so callers must check for Nothing.
            If Not IsNothing(dgPlates.SelectedItem) Then
                If TypeOf dgPlates.SelectedItem Is Plate Then
                    Return CType(dgPlates.SelectedItem, Plate)
                End If
            End If

            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Fill/update the datagrid in the central part.
    ''' </summary>
    ''' <returns>Boolean value to indicate loading success</returns>
    Public Overrides Function loadData() As Boolean

        ' Any exception in the steps below is logged with a message and execution falls through to
        ' Return False, leaving the grid's previous ItemsSource in place.
        Try

            ' Both early exits return False before touching the grid or the cached lists.
            If isEditMode Then
                Return False
            End If

            If Not Me.IsVisible Then
                Return False
            End If

            'load preferences for columns if they dont exists 
            If Not _datagridDimensionsLoaded Then
                loadDataGridDimensions()
            End If


            'to improve performance we are loading all StockLocations and Articles at once. 
            'the tabs will get an itemsource and be filtered automatically be .net
            If IsNothing(_locationList) Then
                ' Only stock locations that are not production locations are loaded, which is the
                ' same ProductionLocation condition the plate query below uses.
                _locationList = ObjectCreationManager.getListByFilter("ProductionLocation = 'false' ",
                                                                      GetType(StockLocation),
                                                                      GalveToConfig.RootNameSpace) _
                                                     .Cast(Of StockLocation) _
                                                     .ToList
                LogManager.logDebug($"{_locationList.Count} Lagerorte geladen.", True, Nothing)

                ' Sorted by name before binding, so the combo box lists locations alphabetically.
                _locationList = _locationList.OrderBy(Function(x As StockLocation) x.name).ToList

                'Update filter combobox
                cboxFilterStockLocation.ItemsSource = _locationList
            End If

            If IsNothing(_articleList) Then

                ' Loaded once like the locations and sorted by descriptionAndAPZ, the text the
                ' combo box ordering follows.
                _articleList = ObjectCreationManager.getObjectList(GetType(Article),
                                                           GalveToConfig.RootNameSpace,
                                                           False, False, True) _
                                                   .Cast(Of Article) _
                                                   .ToList
                LogManager.logDebug($"{_articleList.Count} Artikel geladen.", True, Nothing)

                _articleList = _articleList.OrderBy(Function(x As Article) x.descriptionAndAPZ).ToList

                'Update filter combobox
                cboxFilterArticle.ItemsSource = _articleList
            End If

            ' Base query returning at most 500 plate IDs. Every filter below appends its own " AND
            ' ..." condition, so their order does not matter. Because the WHERE tests
            ' StockLocation.ProductionLocation, a plate whose left join finds no stock location
            ' gets NULL there and fails the condition.
            Dim tmpQuery As String = "SELECT TOP(500) PlateID FROM Plate 
                LEFT JOIN StockLocation on Plate.StockLocationID = StockLocation.StockLocationID  
                LEFT JOIN Article on Plate.ArticleID = Article.ArticleID  
                WHERE ProductionLocation = 'false' AND Plate.Archived = 'false' AND Plate.Transport ='false'"

            ' Single quotes are doubled so the term stays inside the SQL literal, e.g. O'Neil
            ' becomes O''Neil. The term is matched as a substring in seven columns, joined by OR
            ' inside parentheses so it forms one AND condition.
            If txtSearch.Text.Length >= 1 Then

                Dim tmpSearch As String = txtSearch.Text.Replace("'", "''")
                tmpQuery &= " AND (plate.comment Like '%" & tmpSearch & "%' OR plate.apzno LIKE '%" & tmpSearch & "%' OR plate.reservedcomment LIKE '%" & tmpSearch & "%'" &
                    " OR plate.PalletNo LIKE '%" & tmpSearch & "%'" &
                    " OR article.ArticleNo LIKE '%" & tmpSearch & "%' OR article.description LIKE '%" & tmpSearch & "%'" &
                    " OR article.description2 LIKE '%" & tmpSearch & "%') "

            End If

            ' Only a positive integer is accepted, e.g. "2000" appends sizeX >= 2000. "abc" or "0"
            ' shows an info message and this filter is skipped, but the query still runs with the
            ' other filters.
            If txtFilterLength.Text.Length >= 1 Then

                Dim tmpLength As Integer
                If Integer.TryParse(txtFilterLength.Text, tmpLength) AndAlso tmpLength > 0 Then

                    tmpQuery &= " AND plate.sizeX >= " & tmpLength
                Else
                    LogManager.logInfoMessageBox("Keine gültige Länge ausgewählt: " & txtFilterLength.Text, "Info",
                                                     True, True)
                End If
            End If

            ' Same rule as length but against sizeY; the text from the box is appended only after
            ' it has parsed as a positive integer.
            If txtFilterWidth.Text.Length >= 1 Then

                Dim tmpWidth As Integer
                If Integer.TryParse(txtFilterWidth.Text, tmpWidth) AndAlso tmpWidth > 0 Then

                    tmpQuery &= " AND plate.sizeY >= " & txtFilterWidth.Text
                Else
                    LogManager.logInfoMessageBox("Keine gültige Breite ausgewählt: " & txtFilterWidth.Text, "Info",
                                         True, True)
                End If

            End If

            ' Unlike length and width, thickness is compared with equality against measuredZ, and
            ' zero or negative values give the info message.
            If Not String.IsNullOrEmpty(txtFilterHeight.Text) Then
                ' A comma is turned into a dot, so "1,5" goes into the SQL as 1.5. The parsed
                ' number, not the raw text, goes into the SQL.
                Dim tmp As String = txtFilterHeight.Text.Replace(",", ".")
                If tmp.Length >= 1 Then

                    Dim tmpNumber As Decimal
                    If Decimal.TryParse(tmp, System.Globalization.NumberStyles.Number, System.Globalization.CultureInfo.InvariantCulture, tmpNumber) AndAlso tmpNumber > 0 Then

                        tmpQuery &= " AND plate.measuredZ = " & tmpNumber.ToString(System.Globalization.CultureInfo.InvariantCulture)
                    Else
                        LogManager.logInfoMessageBox("Keine gültige Stärke ausgewählt: " & tmp, "Info",
                                                 True, True)
                    End If

                End If
            End If


            ' Can be combined with the stock location combo box; both conditions are ANDed.
            If txtFilterStockLocationID.Text.Length > 0 Then
                Dim tmpNumber As Integer
                If Integer.TryParse(txtFilterStockLocationID.Text, tmpNumber) AndAlso tmpNumber > 0 Then

                    tmpQuery &= " AND plate.stockLocationID = " & tmpNumber
                Else
                    LogManager.logInfoMessageBox("Keine gültige Lagerort-ID ausgewählt: " & txtFilterStockLocationID.Text, "Info",
                                             True, True)
                End If
            End If

            ' IDs are separated by "|", e.g. "12| |007" skips the blank part and passes "12|7" to
            ' FilterManager.sqlAddSelectInList, since each part is re-formatted from its parsed
            ' integer. A single non-integer part such as "12|x" stops the loop, shows a message
            ' and drops the whole ID filter.
            If txtFilterPlateID.Text.Length > 0 Then
                Dim tmpPlateIDs As New List(Of String)
                Dim tmpPlateIDsValid As Boolean = True

                For Each tmpPart As String In txtFilterPlateID.Text.Split("|"c)
                    If tmpPart.Trim.Length = 0 Then
                        Continue For
                    End If

                    Dim tmpNumber As Integer
                    If Integer.TryParse(tmpPart, tmpNumber) Then
                        tmpPlateIDs.Add(tmpNumber.ToString(System.Globalization.CultureInfo.InvariantCulture))
                    Else
                        tmpPlateIDsValid = False
                        Exit For
                    End If
                Next

                If tmpPlateIDsValid AndAlso tmpPlateIDs.Count > 0 Then

                    tmpQuery &= FilterManager.sqlAddSelectInList("PlateID", String.Join("|", tmpPlateIDs))
                Else
                    LogManager.logInfoMessageBox("Keine gültige Platten-ID ausgewählt: " & txtFilterPlateID.Text, "Info",
                                                 True, True)
                End If
            End If

            ' Exact match on the article number, not a substring search, with quotes doubled as in
            ' the search box.
            If txtFilterArticleNo.Text.Length > 0 Then

                tmpQuery &= " AND article.articleNo = '" & txtFilterArticleNo.Text.Replace("'", "''") & "'"

            End If

            ' Applied only while an item is selected; the combo's SelectedValue is concatenated as
            ' the ID.
            If Not IsNothing(cboxFilterStockLocation.SelectedItem) Then
                tmpQuery &= " AND (stockLocation.stockLocationID = " & cboxFilterStockLocation.SelectedValue & ")"
            End If

            If Not IsNothing(cboxFilterArticle.SelectedItem) Then
                tmpQuery &= " AND (plate.articleID = " & cboxFilterArticle.SelectedValue & ")"
            End If

            ' IsChecked is nullable, and GetValueOrDefault treats an indeterminate check box as
            ' unchecked.
            If chkForeignMaterial.IsChecked.GetValueOrDefault Then
                tmpQuery &= " AND plate.foreignMaterial = 'True' "
            End If
            ' Restricts the list to plates whose sizeY is 0.
            If chkRonde.IsChecked.GetValueOrDefault Then
                tmpQuery &= " AND plate.sizeY = 0 "
            End If


            ' ORDER BY must come after every appended AND condition. Together with TOP(500), the
            ' grid shows the 500 newest matching plates.
            tmpQuery &= " ORDER BY plate.createTime DESC"

            LogManager.logDebug($"Tab PlateList: Filtering: {Environment.NewLine}{tmpQuery}", True, Nothing)

            ' The query selects only PlateID. The result is cast to Plate, so an element of
            ' another type would throw in Cast and end in the Catch block.
            Dim objList As List(Of Plate) = ObjectCreationManager.GetObjectsByQuery(GetType(Plate),
                                                                                    tmpQuery,
                                                                                    GalveToConfig.RootNameSpace,
                                                                                    "", System.Data.IsolationLevel.ReadCommitted) _
                                                                 .Cast(Of Plate) _
                                                                 .ToList
            dgPlates.ItemsSource = objList
            ' Singular only for exactly one result, e.g. 1 gives "1 Ergebnis", while 0 or 2 give
            ' "Ergebnisse".
            lblPlateCount.Content = $"{objList.Count}{If(objList.Count = 1, " Ergebnis", " Ergebnisse")}"

            LogManager.logInfo($"Tab Plattenbestand wurde aktualisiert.", True,
                               True)
            Return True

        Catch ex As Exception
            LogManager.logError(ex,
                                "Daten laden im Tab Plattenbestand fehlgeschlagen.",
                                True,
                                True)
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Event handler for the click routed event of all <see cref="GalveTo.RibbonButtonDranoLor"/> on this tabpage.
    ''' Uses the name of the <see cref="GalveTo.RibbonButtonDranoLor"/>  
    '''  - <see cref="RibbonButtonType">rbbtnPlateListArchive</see>: <see cref="UCTabPlateList.archivePlates()"/>
    ''' </summary>
    ''' <param name="sender">Standard WPF object.</param>
    ''' <param name="e">Standard WPF object.</param>
    Public Sub HandleRibbonButtonEvent(sender As Object, e As RoutedEventArgs)
        'A try catch block is needed
        'This is an event handler so an uncaught excepetion can result in an undefined program state 
        'and can cause unexpected behavior for the end user
        Try

            'first handle common stuff for this ribbon type
            If Not IsNothing(sender) AndAlso TypeOf sender Is RibbonButtonDranoLor Then
                ' The base class gets the first chance at every RibbonButtonDranoLor. If
                ' HandleRibbonButtonType returns True, the event is marked handled and nothing tab
                ' specific runs.
                Dim tmpButton As RibbonButtonDranoLor = CType(sender, RibbonButtonDranoLor)

                If HandleRibbonButtonType(tmpButton.RibbonButtonType, Nothing) Then
                    LogManager.logDebug($"{tmpButton.RibbonButtonType.ToString} handled by base class.", True, Nothing)
                    e.Handled = True

                    Return
                End If
            End If

            'then handle tab specific stuff
            If e.Handled Then
                ' Also stops when an earlier handler has already set e.Handled.
                Return
            End If

            ' sender is typed Object, so Tag and Name are resolved late-bound at run time. A
            ' button with an empty Tag triggers none of the actions below.
            If Not IsNothing(sender) AndAlso
                Not String.IsNullOrEmpty(sender.tag) AndAlso
                Not e.Handled Then

                ' Both sides are upper-cased, so the casing of the button's Name does not matter.
                ' A name matching no case is silently ignored.
                Select Case sender.Name.ToString.ToUpper

                    Case "rbbtnPlateListReserve".ToUpper

                        reservePlate()

                    Case "rbbtnPlateListUndoReserve".ToUpper

                        deleteReservation()

                    Case "rbbtnPlateListMoveToTransport".ToUpper

                        transferInTransport()

                    Case "rbbtnPlateListArchive".ToUpper

                        archivePlates()

                    Case "rbbtnPlateListDelete".ToUpper

                        archivePlateAsDeleted()

                    Case "rbbtnPlateListEdit".ToUpper

                        editPlate(True)


                End Select

            End If

        Catch ex As Exception
            LogManager.logError(ex,
                                "Aktion ausführen fehlgeschlagen",
                                True,
                                True)
        End Try
    End Sub

    Public Sub BtnFilter_Click(sender As Object, e As RoutedEventArgs) Handles btnFilter.Click
        loadData()
    End Sub

    Private Sub BtnClearFilter_Click(sender As Object, e As RoutedEventArgs) Handles btnClearFilter.Click

        ' Clearing the text boxes does not reload by itself. Unchecking a check box that was
        ' checked raises its Unchecked handler, which runs loadData before the explicit call below
        ' does.
        txtSearch.Text = ""
        txtFilterLength.Text = ""
        txtFilterWidth.Text = ""
        txtFilterHeight.Text = ""
        txtFilterStockLocationID.Text = ""
        txtFilterArticleNo.Text = ""
        txtFilterPlateID.Text = ""
        cboxFilterArticle.Text = ""
        cboxFilterStockLocation.Text = ""
        chkForeignMaterial.IsChecked = False
        chkRonde.IsChecked = False

        loadData()

    End Sub


    ''' <summary>
    ''' Every selection change reruns the full query with all current filters, not just the location
    ''' filter.
    ''' </summary>
    Private Sub cboxFilterStockLocation_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboxFilterStockLocation.SelectionChanged

        loadData()

    End Sub
    Private Sub CboxFilterArticle_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboxFilterArticle.SelectionChanged

        loadData()

    End Sub

    ''' <summary>
    ''' One handler serves both check boxes for both checking and unchecking, so each toggle reloads
    ''' the grid.
    ''' </summary>
    Private Sub chkForeignMaterial_Checked(sender As Object, e As RoutedEventArgs) Handles chkForeignMaterial.Checked, chkForeignMaterial.Unchecked, chkRonde.Checked, chkRonde.Unchecked
        loadData()
    End Sub

    Private Sub dgPlates_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles dgPlates.SelectionChanged
        Try
            ' Only multi-row selections are reported; a single selected row logs nothing.
            If Not IsNothing(dgPlates.SelectedItems) AndAlso dgPlates.SelectedItems.Count > 1 Then
                LogManager.logInfo($"{dgPlates.SelectedItems.Count} Platten ausgewählt.", True, True)
            End If


        Catch ex As Exception
            ' Errors here are logged at debug level only, without the message box the other
            ' handlers use.
            LogManager.logDebug($"Error in SelectionChanged: {ex.Message}", True, Nothing)
        End Try
    End Sub
End Class
