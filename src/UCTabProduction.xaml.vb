' Shows the plates that sit at production stock locations of the configured site and lets the user
' move, archive or delete them from the ribbon. loadData builds a SQL query from the search box
' and location combo, loads the plates through ObjectCreationManager and binds them to the grid.
' The Loaded event, the filter buttons and the location combo all reload through loadData. The
' base class's isEditMode flag is set while a plate dialog is open, so that any reload attempted
' in that time is skipped.
Imports System.ComponentModel
Imports System.Data
Imports System.Windows
Imports System.Windows.Controls

Public Class UCTabProduction
    Inherits BaseTabGalveTo

    ''' <summary>
    ''' Starts True and is cleared once the first Loaded pass has run loadData.
    ''' </summary>
    Private isInit As Boolean = True
    ''' <summary>
    ''' Production locations of the site, fetched on the first successful load and then reused, so
    ''' the combo box's item list is never refreshed afterwards.
    ''' </summary>
    Private _locationList As List(Of StockLocation)

    ''' <summary>
    ''' Gives the base class this tab's grid; transferInStock also reads its selection through this
    ''' property.
    ''' </summary>
    Protected Overrides ReadOnly Property dgForTabItem As DataGrid
        Get
            Return dgPlates
        End Get
    End Property

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' loadData returns False while the control is hidden, so this Loaded call is what fills the
    ''' grid the first time the tab is shown.
    ''' </summary>
    Private Sub UCTabStock_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        loadData()
        isInit = False
    End Sub

    Public Overrides Function loadData() As Boolean
        Try
            ' Skips the reload while a dialog is editing the selected plates, so the grid's items
            ' are not replaced underneath it.
            If isEditMode Then
                Return False
            End If

            If Not Me.IsVisible Then
                Return False
            End If

            If Not _datagridDimensionsLoaded Then
                loadDataGridDimensions()
            End If

            '########## FILTER ##############

            Dim sql As String = "SELECT TOP(500) PlateID FROM Plate 
                LEFT JOIN Article on Plate.ArticleID = Article.ArticleID  
                LEFT JOIN StockLocation as l on Plate.StockLocationID = l.StockLocationID  
                WHERE ProductionLocation = 'true' AND plate.archived = 'false' AND Plate.Transport = 'false'
                AND l.siteID = " & Configs.GalveToConfig.SiteID

            ' One search term is matched with surrounding wildcards against seven plate and
            ' article columns; single quotes are doubled, so O'Neil is placed in the literal as
            ' O''Neil.
            If (txtSearch.Text.Length >= 1) Then
                Dim searchText As String = txtSearch.Text.Replace("'", "''")
                sql &= " AND (plate.comment Like '%" & searchText & "%' OR plate.palletNo Like '%" & searchText & "%' OR plate.apzno LIKE '%" & searchText & "%' OR plate.reservedcomment LIKE '%" & searchText & "%' OR article.ArticleNo LIKE '%" & searchText & "%' OR article.description LIKE '%" & searchText & "%' OR article.description2 LIKE '%" & searchText & "%') "
            End If

            ' Uses SelectedValue, so the combo's value path must yield the numeric
            ' StockLocationID.
            If Not IsNothing(cboxFilterStockLocation.SelectedItem) Then
                sql &= " AND (l.stockLocationID = " & cboxFilterStockLocation.SelectedValue & ")"
            End If

            ' Together with TOP(500), this means only the 500 most recently created matching
            ' plates are shown.
            sql &= " ORDER BY plate.createTime DESC"

            LogManager.logDebug("Tab Production: Filtering: " & Environment.NewLine & sql, True, Nothing)

            Dim plates As List(Of Plate) = ObjectCreationManager.GetObjectsByQuery(GetType(Plate), sql, Configs.GalveToConfig.RootNameSpace, "", System.Data.IsolationLevel.ReadCommitted).Cast(Of Plate).ToList()
            dgPlates.ItemsSource = plates
            ' The count is of the loaded rows, so it never exceeds 500.
            lblPlateProcutionCount.Content = plates.Count & " Ergebnisse "

            '######## StockLocation #########
            If IsNothing(_locationList) Then
                _locationList = ObjectCreationManager.getListByFilter("ProductionLocation = 'true' AND SiteID = " & Configs.GalveToConfig.SiteID, GetType(StockLocation), Configs.GalveToConfig.RootNameSpace).Cast(Of StockLocation).ToList()
                cboxFilterStockLocation.ItemsSource = _locationList
            End If
            Return True
        Catch ex As Exception
            LogManager.logError(ex, "Daten laden im Tab Produktion fehlgeschlagen.", True, True)
        End Try
        ' Reached only after an exception has been logged.
        Return False
    End Function

    ''' <summary>
    ''' The base class gets the first chance through HandleRibbonButtonType. Otherwise the sender's
    ''' Name is compared case-insensitively with the known button names, and this happens only when
    ''' its Tag is non-empty. Names that match no case do nothing.
    ''' </summary>
    Public Sub HandleRibbonButtonEvent(sender As Object, e As RoutedEventArgs)
        Try
            If Not IsNothing(sender) Then
                If TypeOf (sender) Is RibbonButtonDranoLor Then
                    Dim btn As RibbonButtonDranoLor = DirectCast(sender, RibbonButtonDranoLor)
                    If (HandleRibbonButtonType(btn.RibbonButtonType, Nothing)) Then
                        LogManager.logDebug(btn.RibbonButtonType.ToString & " handled by base class.", True, Nothing)
                        e.Handled = True
                        Exit Sub
                    End If

                End If
            End If

            If e.Handled Then Exit Sub

            ' Tag and Name are read late-bound on an Object sender.
            If Not IsNothing(sender) AndAlso Not String.IsNullOrEmpty(sender.tag) Then

                If Not e.Handled Then
                    Select Case sender.Name.ToString.ToUpper
                        Case "rbbtnProductionTransferInStock".ToUpper
                            transferInStock()
                        Case "rbbtnProductionArchive".ToUpper
                            archivePlates()
                        Case "rbbtnProductionMoveToTransport".ToUpper
                            transferInTransport()
                        Case "rbbtnProductionDelete".ToUpper
                            archivePlateAsDeleted()
                    End Select
                End If

            End If
        Catch ex As Exception
            LogManager.logError(ex, "Aktion ausführen fehlgeschlagen", True, True)
        End Try
    End Sub

    Private Sub transferInStock()
        Dim plates As List(Of Plate) = Nothing
        Try
            ' Both the single and the multiple selection are checked, so the message appears
            ' whenever nothing is selected.
            If IsNothing(dgForTabItem.SelectedItem) OrElse dgForTabItem.SelectedItems.Count = 0 Then
                LogManager.logInfo("Es wurde keine Platte ausgewählt.", True, True)
                Exit Sub
            End If
            plates = dgForTabItem.SelectedItems.Cast(Of Plate).ToList()
            If IsNothing(plates) OrElse (plates.Count = 0) Then
                LogManager.logInfo("Es wurde keine Platte ausgewählt.", True, True)
                Exit Sub
            End If

            ' All selected plates are edited together in one dialog, so bulk processing is allowed
            ' only when Plate.arePlatesInListEqual accepts the list.
            If Not Plate.arePlatesInListEqual(plates) Then
                LogManager.logInfo("Massenverarbeitung von Platten nicht möglich: Platten sind nicht identisch.", True, True)
                Exit Sub
            End If


            ' The flag covers the modal dialog, so filter events raised in the meantime do not
            ' reload the grid. It is cleared after the dialog closes and again in the catch block.
            isEditMode = True
            Dim window As New windowReturnPlate(False)

            window.OpenEdit(plates)
            isEditMode = False

            ' The grid is reloaded only on OK; a cancelled dialog leaves the current list and
            ' selection untouched.
            If window.result = MessageBoxResult.OK Then
                LogManager.logInfo("Benutzer hat " & plates.Count & " Platte(n) zurück ins Lager verschoben.", True, True)
                loadData()
            Else
                LogManager.logInfo("Benutzer hat Platten zurück ins Lager verschieben abgebrochen.", True, True)
            End If

        Catch ex As Exception
            LogManager.logError(ex, "Fehlgeschlagen: " & plates.Count & " Platte(n) zurück ins Lager verschieben", True, True)

            isEditMode = False

        End Try
    End Sub

    Private Sub dgPlates_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles dgPlates.SelectionChanged
        Try 'to avoid NullReferenceException
            ' A single selection is not logged; only selections of two or more plates are.
            If Not IsNothing(dgPlates.SelectedItems) AndAlso dgPlates.SelectedItems.Count > 1 Then
                LogManager.logInfo(dgPlates.SelectedItems.Count & " Platten ausgewählt.", True, True)
            End If
        Catch ex As Exception
            LogManager.logDebug("Error in SelectionChanged: " & ex.Message, True, Nothing)
        End Try
    End Sub


    Private Sub cboxFilterStockLocation_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles cboxFilterStockLocation.SelectionChanged
        loadData()
    End Sub

    Private Sub BtnFilter_Click(sender As Object, e As RoutedEventArgs) Handles btnFilter.Click
        loadData()
    End Sub

    Private Sub BtnClearFilter_Click(sender As Object, e As RoutedEventArgs) Handles btnClearFilter.Click
        txtSearch.Text = ""
        ' If a location was selected, clearing it raises the combo's SelectionChanged, which
        ' already runs loadData, so the explicit call below can load a second time.
        cboxFilterStockLocation.SelectedItem = Nothing
        cboxFilterStockLocation.Text = ""
        loadData()
    End Sub
End Class
