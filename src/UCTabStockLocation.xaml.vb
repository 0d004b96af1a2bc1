Imports System.Windows
Imports System.Windows.Controls
Imports GalveTo.Configs
Imports GalveTo.ACLControl
Imports GalveTo.ACLs

''' <summary>
''' Shows stock locations in a filterable grid and runs create, edit, archive and restore actions
''' from ribbon buttons. loadData builds a SQL query from the filter controls (active/archived
''' radio, name search, site, location-type checkboxes, ID list) and binds the resulting
''' StockLocation objects to dgStockLocation. The filter handlers and the successful archive and
''' restore paths all call it. The inherited isEditMode flag stays set while an edit dialog is open,
''' so loadData refuses to refresh during that time. HandleRibbonButtonEvent routes ribbon clicks
''' either by button type or by the sender's name to the matching action.
''' </summary>
Public Class UCTabStockLocation
    Inherits BaseTabGalveTo

#Region "Variables and Properties"

    ''' <summary>
    ''' Starts True and is cleared after the first successful load.
    ''' </summary>
    Private isInit As Boolean = True

    ''' <summary>
    ''' Supplies the base tab with this tab's data grid.
    ''' </summary>
    Protected Overrides ReadOnly Property dgForTabItem As DataGrid
        Get
            Return dgStockLocation
        End Get
    End Property

    ''' <summary>
    ''' Supplies the base tab with the grid that holds the filter controls.
    ''' </summary>
    Protected Overrides ReadOnly Property _topFilterElement As Grid
        Get
            Return gridFilters
        End Get
    End Property

#End Region

    ' ===================================================================================================================================================================
    ' Initialization
    ' ===================================================================================================================================================================

#Region "Initialization"

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' Loads the grid on first display and puts the cursor in the name search box.
    ''' </summary>
    Private Sub UCTabStockLocation_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        loadData()
        txtSearch.Focus()
    End Sub

    ''' <summary>
    ''' Ribbon clicks are resolved in two stages: buttons of type RibbonButtonDranoLor are handled
    ''' by their RibbonButtonType, and any other click falls through to the name-based dispatch
    ''' below.
    ''' </summary>
    Public Sub HandleRibbonButtonEvent(sender As Object, e As RoutedEventArgs)

        Try

            If Not IsNothing(sender) Then
                If TypeOf (sender) Is RibbonButtonDranoLor Then
                    Dim rb As RibbonButtonDranoLor = CType(sender, RibbonButtonDranoLor)
                    ' The event is marked handled before the Select, so OpenPlate counts as
                    ' handled even when no row is selected; only Case Else clears it again.
                    e.Handled = True

                    Select Case rb.RibbonButtonType
                        Case ButtonTypeDranolor.OpenPlate
                            If Not IsNothing(dgStockLocation.SelectedItem) Then
                                ' Builds a tag such as "TabPage=Stock;StockLocationID=42" to open
                                ' the stock tab for the selected location.
                                OpenRelatedTabPageByTag(GlobalWindow,
                                                        "TabPage=Stock;" &
                                                        "StockLocationID=" & CType(dgStockLocation.SelectedItem, StockLocation).stockLocationID,
                                                        Nothing)
                            End If
                        Case ButtonTypeDranolor.ColorSchemeInfo
                            MyBase.displayColorLegend() : e.Handled = True
                        Case Else
                            e.Handled = False
                    End Select
                End If
            End If


            'Tags
            If e.Handled Then Exit Sub
            ' sender is Object, so .tag and .Name are resolved late at run time.
            If Not IsNothing(sender) Then
                ' The name-based dispatch only runs for senders whose tag is non-empty.
                If Not (String.IsNullOrEmpty(sender.tag)) Then
                    'Check if Event was handled yet
                    If Not e.Handled Then
                        ' Both the sender name and each case label are upper-cased, so the match
                        ' ignores case: "RBBTNSTOCKLOCATIONEDIT" matches a button named
                        ' rbbtnStockLocationEdit.
                        Dim tag As String = sender.Name.ToString.ToUpper

                        Select Case tag

                            Case "rbbtnStockLocationNew".ToUpper
                                createNewStockLocation(False)
                            Case "rbbtnStockLocationNewProductionLocation".ToUpper
                                createNewStockLocation(True)
                            Case "rbbtnStockLocationEdit".ToUpper
                                editStockLocation()
                            Case "rbbtnStockLocationArchive".ToUpper
                                archiveStockLocation()
                            Case "rbbtnStockLocationRefresh".ToUpper
                                loadData()
                        End Select
                    End If
                End If
            End If

        Catch ex As Exception
            ' Any exception from the chosen action ends up here and is logged instead of reaching
            ' the ribbon.
            LogManager.logError(ex, "Aktion ausführen fehlgeschlagen", True, True)
        End Try

    End Sub

    ''' <summary>
    ''' Site list for the site filter combo. It is loaded and sorted once, on the first visible
    ''' load, and reused after that.
    ''' </summary>
    Private _siteList As List(Of Site) = Nothing

#End Region

    ' ===================================================================================================================================================================
    ' Data Loading and Filtering
    ' ===================================================================================================================================================================

#Region "Data Loading and Filtering"

    ''' <summary>
    ''' Returns True only when the grid was rebound. It returns False while a dialog has edit mode
    ''' set, while the control is not visible, or when loading throws.
    ''' </summary>
    Public Overrides Function loadData() As Boolean

        Try


            'Do not refresh if in edit mode
            If isEditMode Then Return False

            Dim isControlVisible As Boolean = Me.IsVisible


            If Not isControlVisible Then
                Return False
            End If

            ' The site list is fetched only once per control instance; later calls skip it, so the
            ' combo's current selection is not reset.
            If IsNothing(_siteList) Then
                _siteList = ObjectCreationManager.getObjectList(GetType(Site), GalveToConfig.RootNameSpace, False, False, False).Cast(Of Site).ToList
                _siteList = _siteList.OrderBy(Function(x) x.name).ToList
                cboxFilterSiteID.ItemsSource = _siteList
            End If

            ' "Where 1 = 1" lets every optional filter below be appended uniformly as " AND
            ' (...)".
            Dim sql As String = " SELECT StockLocationID FROM StockLocation Where 1 = 1"

            ' Anything other than the active radio being checked, including an indeterminate
            ' state, selects archived rows.
            If rdiobtnActiveLocations.IsChecked = True Then 'aktive
                sql = sql & " AND (archived = 0)"
            Else
                sql = sql & " AND (archived = 1)" 'deaktivierte
            End If


            ' Searching starts at two characters; a single typed character applies no name filter.
            If txtSearch.Text.Length >= 2 Then

                ' Single quotes are doubled so the text stays inside the SQL literal, e.g. O'K
                ' becomes " AND (name Like '%O''K%' )".
                sql = sql & " AND (name Like '%" & txtSearch.Text.Replace("'", "''") & "%' )"

            End If

            '' SiteFilter 
            If cboxFilterSiteID.SelectedValue IsNot Nothing Then
                ' Adds the selected site's value directly to the query as a number.
                sql = sql & " AND (siteID = " & cboxFilterSiteID.SelectedValue & ")"
            End If


            ' The two location-type boxes are kept mutually exclusive by their Checked handlers,
            ' so at most one of these two clauses is added.
            If chkStockLocation.IsChecked Then
                sql = sql & " AND ProductionLocation = 'false'"
            End If


            If chkProductionLocation.IsChecked Then
                sql = sql & " AND ProductionLocation = 'true'"
            End If


            ' The ID filter text is handed to FilterManager.sqlAddSelectInList, which builds the
            ' clause appended for it.
            If Not String.IsNullOrEmpty(txtFilterStockLocationID.Text) Then
                sql &= FilterManager.sqlAddSelectInList("StockLocationID", txtFilterStockLocationID.Text)
            End If

            sql &= " ORDER BY Name ASC"
            LogManager.logDebug("Tab StockLocation: Filtering: " & Environment.NewLine & sql, True, Nothing)
            ' Runs the query with ReadCommitted isolation and casts each returned object to
            ' StockLocation.
            Dim locations As List(Of StockLocation) =
                ObjectCreationManager.GetObjectsByQuery(GetType(StockLocation),
                                                   sql,
                                                   GalveToConfig.RootNameSpace,
                                                   "",
                                                   IsolationLevel.ReadCommitted).Cast(Of StockLocation).ToList()

            ' Columns come from the XAML definition rather than being generated from the item
            ' properties.
            dgStockLocation.AutoGenerateColumns = False
            dgStockLocation.ItemsSource = locations
            lblLocationsCount.Content = locations.Count & " Ergebnisse  "

            If isInit = True Then
                isInit = False
            End If

            LogManager.logInfo("Tab Lager wurde aktualisiert.", True, True)
            Return True

        Catch ex As Exception

            LogManager.logError(ex, "Daten laden im Tab Lagerort fehlgeschlagen.", True, True)

        End Try

        Return False

    End Function

#End Region

    ' ===================================================================================================================================================================
    ' Functions for the Buttons in the Ribbon
    ' ===================================================================================================================================================================

#Region "Functions for the Buttons in the Ribbon"

    ''' <summary>
    ''' isProductionLocation is passed to the dialog so it opens in the matching mode, as used by
    ''' the two "new" ribbon buttons.
    ''' </summary>
    Public Sub createNewStockLocation(isProductionLocation As Boolean)

        Try

            ' Creating a location needs Edit permission on the StockLocation resource.
            If Not ACLController.IsGranted(ACLOperation.ACLOperationType.Edit, ACLResource.TagResource.StockLocation.ToString) Then
                LogManager.logAccessDenied(Nothing, "Anlegen/Bearbeiten von Lagerorten verweigert.", True)
                Return
            End If

            ' Setting edit mode first makes any loadData triggered while the dialog is open return
            ' without refreshing.
            isEditMode = True

            Dim sEWin As New windowEditStockLocation(isProductionLocation)

            'Opens the Edit Window
            sEWin.OpenCreate()
            ' Edit mode is cleared once OpenCreate returns, and again in the Catch, so a failure
            ' does not leave refreshes blocked.
            isEditMode = False

            If sEWin.result <> MessageBoxResult.OK Then

                LogManager.logInfo("Benutzer hat Lagerort anlegen abgebrochen.", True, True)

            End If

        Catch ex As Exception

            LogManager.logError(ex, "Fehlgeschlagen: Lagerort anlegen.", True, True)
            isEditMode = False

        End Try

    End Sub

#End Region

    ' ===================================================================================================================================================================
    ' Other Functions
    ' ===================================================================================================================================================================

#Region "Other functions"

    ''' <summary>
    ''' Editing is only offered in the active view; in the archived view an info box is shown
    ''' instead.
    ''' </summary>
    Private Sub editStockLocation()

        Try

            If rdiobtnActiveLocations.IsChecked = True Then
                If Not ACLController.IsGranted(ACLOperation.ACLOperationType.Edit, ACLResource.TagResource.StockLocation.ToString) Then
                    LogManager.logAccessDenied(Nothing, "Anlegen/Bearbeiten von Lagerorten verweigert.", True)
                    Return
                End If

                Dim selectedStockLocation As StockLocation = dgStockLocation.SelectedItem
                If IsNothing(selectedStockLocation) Then
                    LogManager.logInfo("Benutzer hat keinen Lagerort ausgewählt.", True, True)
                    Return
                End If

                isEditMode = True

                ' The dialog gets the row's own production-location flag, so it opens in the same
                ' mode the location was created in.
                Dim sEWin As New windowEditStockLocation(selectedStockLocation.productionLocation)

                'Opens the Edit Window
                sEWin.OpenEdit(selectedStockLocation)
                isEditMode = False

                If sEWin.result = MessageBoxResult.OK Then

                    LogManager.logInfo("Lagerort wurde gespeichert.", True, True)

                Else

                    LogManager.logInfo("Benutzer hat Lagerort nicht bearbeitet.", True, True)

                End If

            Else

                LogManager.logInfoMessageBox("Bearbeiten fehlgeschlagen, da Lagerort bereits gelöscht wurde.", "Info", True, True)

            End If

        Catch ex As Exception

            LogManager.logError(ex, "Fehlgeschlagen: Lagerort bearbeiten.", True, True)
            isEditMode = False

        End Try

    End Sub


    ''' <summary>
    ''' In the active view this archives the selected location; in the archived view it offers to
    ''' restore it. Both paths reload the grid on success.
    ''' </summary>
    Private Sub archiveStockLocation()

        Try

            Dim oldsl As StockLocation = dgStockLocation.SelectedItem

            If rdiobtnActiveLocations.IsChecked = True Then
                ' platesAssigned returns 0 when nothing is selected, so that case still reaches
                ' the permission check and then the no-selection message.
                Dim platesAssignedCounter As Integer = platesAssigned()
                LogManager.logDebug("Das Ergebnis der Plattenliste die dem Lagerort zugeordnet sind war: " & platesAssignedCounter, True, Nothing)
                If platesAssignedCounter < 1 Then

                    If Not ACLController.IsGranted(ACLOperation.ACLOperationType.Delete, ACLResource.TagResource.StockLocation.ToString) Then
                        LogManager.logAccessDenied(Nothing, "Löschen von Lagerorten verweigert.", True)
                        Return
                    End If

                    If dgStockLocation.SelectedItem Is Nothing Then
                        LogManager.logInfo("Benutzer hat keinen Lagerort ausgewählt.", True, True)
                    Else
                        If MessageBoxResult.OK = MessageBox.Show("Soll der Lagerort ''" & oldsl.name & "'' archiviert werden?",
                                                "Lagerort archivieren",
                                                MessageBoxButton.OKCancel) Then

                            ' The location is put into edit state before archived is changed and
                            ' saved.
                            oldsl.BeginNestedEdit(oldsl, False, True, False)
                            oldsl.archived = True

                            Dim saveRes? As Boolean = oldsl.Save

                            ' Only a Save result of Nothing counts as failure; both True and False
                            ' are treated as success. The thrown exception is logged by the Catch
                            ' below.
                            If saveRes.HasValue Then
                                LogManager.logInfo("Der Lagerort wurde archiviert.", True, True)

                                loadData()
                            Else
                                Throw New Exception("Lagerort archivieren fehlgeschlagen.")
                            End If

                        Else
                            LogManager.logInfo("Benutzer hat Lagerort archivieren abgebrochen.", True, True)
                        End If
                    End If
                Else
                    MessageBox.Show("Diesem Lagerort sind noch " & platesAssignedCounter & " Platten zugeordnet, bitte diese Platten davor archivieren.")
                End If

            Else
                ' In the archived view the archive button turns into a restore prompt, which
                ' appears before the selection is checked.
                If MessageBox.Show("Löschen fehlgeschlagen, da Lagerort bereits gelöscht wurde. " & vbCrLf &
                                   "                        Möchten Sie den Lagerort wiederherstellen?",
                       "Lagerort wiederherstellen",
                       MessageBoxButton.YesNo) = MessageBoxResult.Yes Then
                    If IsNothing(oldsl) Then
                        LogManager.logInfo("Benutzer hat keinen Lagerort ausgewählt.", True, True)
                        Return
                    End If
                    oldsl.BeginNestedEdit(oldsl, False, True, False)
                    oldsl.archived = False

                    Dim saveRes? As Boolean = oldsl.Save

                    If saveRes.HasValue Then
                        LogManager.logInfo("Der Lagerort wurde wiederhergestellt.", True, True)

                        loadData()
                    Else
                        Throw New Exception("Lagerort wiederherstellen fehlgeschlagen.")
                    End If
                End If
            End If

        Catch ex As Exception

            LogManager.logError(ex, "Lagerort archivieren fehlgeschlagen", True, True)

        End Try

    End Sub

    Private Sub BtnFilter_Click(sender As Object, e As RoutedEventArgs) Handles btnFilter.Click
        loadData()
    End Sub

    Private Sub BtnClearFilter_Click(sender As Object, e As RoutedEventArgs) Handles btnClearFilter.Click

        txtSearch.Text = ""
        ' Clearing the site selection raises SelectionChanged, which reloads the grid once
        ' already.
        cboxFilterSiteID.SelectedItem = Nothing
        chkStockLocation.IsChecked = False
        chkProductionLocation.IsChecked = False
        txtFilterStockLocationID.Text = ""

        loadData()
        rdiobtnActiveLocations.IsChecked = True

    End Sub

    ''' <summary>
    ''' Only Checked is handled, so unchecking a box leaves the grid unchanged until the next
    ''' reload.
    ''' </summary>
    Private Sub ckboxProductionLocation_Checked(sender As Object, e As RoutedEventArgs) Handles chkProductionLocation.Checked
        chkStockLocation.IsChecked = False
        loadData()
    End Sub

    Private Sub ckboxStockLocation_Checked(sender As Object, e As RoutedEventArgs) Handles chkStockLocation.Checked
        chkProductionLocation.IsChecked = False
        loadData()
    End Sub

    Private Sub cboxFilterSiteID_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboxFilterSiteID.SelectionChanged
        loadData()
    End Sub

    ''' <summary>
    ''' Counts non-archived plates on the selected location. The join gives one StockLocation row
    ''' per plate, so three active plates give 3. Any failure is rethrown as a new generic
    ''' exception.
    ''' </summary>
    Public Function platesAssigned() As Integer
        Try
            Dim sl As StockLocation = dgStockLocation.SelectedItem
            If IsNothing(sl) Then Return 0

            'Prüfen ob Lagerort Platten zugeordnet sind
            Dim sql2 As String = "SELECT StockLocation.StockLocationID FROM StockLocation JOIN Plate on plate.StockLocationID = StockLocation.StockLocationID WHERE plate.Archived = 0 AND StockLocation.StockLocationID = " & sl.stockLocationID
            Dim platesAssignedCounter As Integer = ObjectCreationManager.GetObjectsByQuery(GetType(StockLocation),
                                                sql2,
                                               GalveToConfig.RootNameSpace,
                                               "",
                                               IsolationLevel.ReadCommitted).Cast(Of StockLocation).ToList.Count
            Return platesAssignedCounter
        Catch ex As Exception
            Throw New Exception("Erstellen von Plattenliste für den Lagerort fehlgeschlagen.")
        End Try

    End Function

    ''' <summary>
    ''' Checked fires only for the radio that becomes checked; each handler reloads the grid and
    ''' logs which view is shown.
    ''' </summary>
    Private Sub rdiobtnActiveLocations_Checked(sender As Object, e As RoutedEventArgs) Handles rdiobtnActiveLocations.Checked
        loadData()
        If rdiobtnActiveLocations.IsChecked Then
            LogManager.logInfo("Nach aktiven Lagerorten gefiltert.", True, True)
        End If
    End Sub

    Private Sub rdiobtnDeletedLocations_Checked(sender As Object, e As RoutedEventArgs) Handles rdiobtnDeletedLocations.Checked
        loadData()
        If rdiobtnDeletedLocations.IsChecked Then
            LogManager.logInfo("Nach gesperrten Lagerorten gefiltert.", True, True)
        End If
    End Sub

#End Region

End Class
