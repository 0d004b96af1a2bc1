' Drives a WPF dashboard tab that shows per-site key figures as notification widgets and several
' ScottPlot charts built from SQL queries. On first load, doInit resolves the current user,
' enables the navigation entries that the extensive-dashboard permission allows and sets the
' welcome text. loadData then either starts a background thread that fills the ID lists through
' loadTasks, or redraws the chart on the selected tab. When loadTasks finishes it raises
' PendingTasksLoaded, whose handler calls adaptRibbonMenu; that method moves to the UI thread and
' hands the lists to the widgets. The navigation list switches tabs and rebuilds the matching
' chart on every selection, and three line charts keep a hidden marker per series so a mouse
' handler can show the nearest value.
Imports System.Data.SqlClient
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Drawing
Imports GalveTo.ACLControl
Imports GalveTo.ACLs
Imports GalveTo.DBs
Imports GalveTo.Configs
Imports System.ComponentModel
Imports GalveTo.RibbonTabControl
Imports GalveTo.CommonTools
Imports ScottPlot.Plottable
Imports ScottPlot.Signal
Imports ScottPlot

''' <summary>
''' Refresh and ribbon handling come from L0BasicTabContent; the overrides and handlers below route
''' both back into loadData.
''' </summary>
Public Class UCTabDashboard
    Inherits L0BasicTabContent
    Private initializedHandlers As Boolean = False
    Private _globalwindow As Window

    Private init As Boolean = True
    ''' <summary>
    ''' Each ID list is filled by one named query in loadTasks on the background thread and read on
    ''' the UI thread in adaptRibbonMenu, where it becomes one widget's referencedIDs. Nothing means
    ''' the query has not run yet, and _currentProductionPlates is the one list adaptRibbonMenu
    ''' checks before it touches any widget.
    ''' </summary>
    Private _currentProductionPlates, _currentSiteTotalPlatesCount, _currentSiteTotalArchivedRecently, _currentSiteTotalDeletedRecently, _stocklocationCapacityAtLimitIDs As List(Of Integer)
    Private _platesInTransport, _currentSiteNewPlatesTemp, _currentSiteAllPlatesTemp As List(Of Integer)
    Private _currentSiteNewPlates As List(Of Integer), _stockMovementMonth, _stockRebookingMonth, _stockTransferMonth, _platesArchivedMonth, _platesDeletedMonth, _platesForeignMaterial As List(Of Integer)
    Private _articleBelowMinimumAmount, _stockValuation As List(Of Integer)
    ''' <summary>
    ''' At most one loader thread runs at a time: loadData starts a new one only when this is
    ''' Nothing or the previous thread has finished, so refresh requests during a running load are
    ''' dropped, not queued.
    ''' </summary>
    Private thAsyncLoadTasks As Thread
    ''' <summary>
    ''' Captured from the configuration once per instance and exposed through the overriding
    ''' property; loadTasks passes it to every ID query.
    ''' </summary>
    Private _L0RootNameSpace As String = GalveToConfig.RootNameSpace
    Public Overrides ReadOnly Property L0RootNameSpace As String
        Get
            Return _L0RootNameSpace
        End Get
    End Property
    ''' <summary>
    ''' Raised by loadTasks on the loader thread, so its handler does not run on the UI thread.
    ''' </summary>
    Private Event PendingTasksLoaded()
    Private extensiveDashboardPermission As Boolean = False
    Private currentUser As Users
    ''' <summary>
    ''' Holds the x:Name values of the navigation ListBoxItems that stay disabled unless the user
    ''' has READ on Dashboard_Extensive; these strings must match the item names in the XAML or the
    ''' check in doInit has no effect.
    ''' </summary>
    Private extensivePermissionRequired As New List(Of String)(New String() {"lbiInventoryValuationAmountPlot", "lbiInventoryValuationEuroPlot"})
    ''' <summary>
    ''' Starts far in the past so the one-hour test in doInit passes on the first call; loadData
    ''' overwrites it with the current time on every call.
    ''' </summary>
    Private lastReloadTime As DateTime = New DateTime(1900, 1, 1)
    ''' <summary>
    ''' Every notification widget is collapsed and every navigation entry disabled before doInit
    ''' runs, so nothing becomes visible or clickable until permissions are checked and
    ''' adaptRibbonMenu calls adaptVisibility.
    ''' </summary>
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        For Each tmpChildren In wpTasksAllSites.Children
            If TypeOf (tmpChildren) Is UCNotificiationWidget Then
                tmpChildren.Visibility = Windows.Visibility.Collapsed
            End If
        Next
        For Each tmpChildren In wpTasksCurrentSite.Children
            If TypeOf (tmpChildren) Is UCNotificiationWidget Then
                tmpChildren.Visibility = Windows.Visibility.Collapsed
            End If
        Next
        For Each tmpListBoxController As ListBoxItem In lboxNavigation.Items
            tmpListBoxController.IsEnabled = False
        Next
        ' doInit does its work only while init is True, so this constructor call does the one-time
        ' setup and the later call from Me_Loaded returns at once.
        doInit()
    End Sub
    Private convertListToTabFilter As New ListToTabPageFilterConverter
    Private _rotationTypeList As List(Of ObjectType) = Nothing
    ''' <summary>
    ''' Each dictionary pairs a plotted series with its hidden marker. The matching plot method
    ''' clears and rebuilds it on every redraw, and plotAddToolTipOnMouseDown reads it to move the
    ''' markers.
    ''' </summary>
    Private stockRotScatterPlots As New Dictionary(Of ScatterPlot, MarkerPlot)
    Private inventoryValScatterPlots As New Dictionary(Of ScatterPlot, MarkerPlot)
    Private inventoryValEuroScatterPlots As New Dictionary(Of ScatterPlot, MarkerPlot)
    ''' <summary>
    ''' Runs on every Loaded event, for example when the tab is shown again, so data is reloaded
    ''' each time even though doInit only acts once.
    ''' </summary>
    Private Sub Me_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        doInit()
        loadData()
    End Sub
    ''' <summary>
    ''' One-time setup guarded by init. It loads the user, applies navigation permissions, fills the
    ''' welcome text through initializeDashboard and finally clears init, which also unlocks
    ''' loadTasks and the navigation handler.
    ''' </summary>
    Private Sub doInit()
        If Me.init Then
            ' The user is fetched only once and then kept for the lifetime of the control.
            If IsNothing(Me.currentUser) Then
                Me.currentUser = ACLManager.getCurrentUser(GalveToConfig.RootNameSpace)
            End If
            ' A missing or guest user gets no permission check, so every navigation entry stays
            ' disabled as set in the constructor.
            If Not IsNothing(Me.currentUser) AndAlso Not Me.currentUser.isGuestUser Then
                Me.extensiveDashboardPermission = ACLController.IsGranted(Me.currentUser, ACLs.ACLOperation.ACLOperationType.READ, ACLResource.TagResource.Dashboard_Extensive.ToString, GalveToConfig.RootNameSpace)
                For Each tmpListBoxController As ListBoxItem In lboxNavigation.Items
                    ' An entry is enabled when its name is not in extensivePermissionRequired, or
                    ' when the permission was granted. Without the permission, both inventory
                    ' valuation entries stay disabled and the others are enabled.
                    If Not (extensivePermissionRequired.Contains(tmpListBoxController.Name)) OrElse Me.extensiveDashboardPermission Then
                        tmpListBoxController.IsEnabled = True
                    End If
                Next
            End If
            If Not IsNothing(currentUser) Then
                ' Because lastReloadTime starts in 1900 this is true on the first call; the hour
                ' check only matters if doInit runs again with init still True.
                If lastReloadTime < DateTime.Now.AddHours(-1) Then
                    initializeDashboard()
                End If
            Else
                ' Shows a user-not-found message; the welcome text and initial load are skipped in
                ' this case.
                Me.lblWelcomeText.Content = "Der angemeldete Benutzer wurde nicht gefunden."
            End If
            ' Builds the expander header from the configured site name.
            Me.expTasksCurrentSide.Header = "Standort " & GalveToConfig.SiteName.ToString & " Kennzahlen"
            ' Must come last: loadTasks and lboxNavigation_SelectionChanged ignore calls while
            ' init is True, so a loader thread started earlier in this method does nothing.
            Me.init = False
        End If
    End Sub
    ''' <summary>
    ''' Acts only on the visible tab. The overview tab reloads the widget ID lists in the
    ''' background, and the stock location and article tabs are redrawn synchronously. The stock
    ''' rotation and inventory tabs are redrawn only through the navigation list.
    ''' </summary>
    Public Sub loadData()
        If Me.IsVisible AndAlso Me.tabDashboard.IsSelected Then
            ' A running loader thread is left alone and no second one is started; see
            ' thAsyncLoadTasks.
            If IsNothing(thAsyncLoadTasks) OrElse Not thAsyncLoadTasks.IsAlive Then
                Me.thAsyncLoadTasks = New Thread(Sub()
                                                     ' Forces every ID list to be re-queried, not just
                                                     ' the ones still missing.
                                                     Me.loadTasks(True)
                                                 End Sub)
                thAsyncLoadTasks.Start()
            End If
        ElseIf Me.IsVisible AndAlso Me.tabStockLocationPlot.IsSelected Then
            plotStockLocationsToUI()
        ElseIf Me.IsVisible AndAlso Me.tabArticlePlot.IsSelected Then
            plotArticlesToUI()
        End If
        ' The log entry and the new timestamp are written even when no branch above did anything,
        ' for example while the control is hidden.
        LogManager.logInfo("Dashboard wird aktualisiert..", True, True)
        lastReloadTime = DateTime.Now
    End Sub
    ''' <summary>
    ''' The base class's refresh hook simply runs the same reload as the ribbon refresh button.
    ''' </summary>
    Protected Overrides Sub refreshContent()
        Me.loadData()
    End Sub
    ''' <summary>
    ''' Handles the Refresh button directly, then offers other button types to the base class. If
    ''' still unhandled, it treats the overview button by name and finally marks the event handled
    ''' in every case, so it never travels further.
    ''' </summary>
    Public Sub HandleRibbonButtonEvent(sender As Object, ByVal e As RoutedEventArgs)
        If Not IsNothing(sender) AndAlso TypeOf (sender) Is RibbonButtonDranoLor Then
            Dim tmpRibbonButton As RibbonButtonDranoLor = CType(sender, RibbonButtonDranoLor)
            Select Case tmpRibbonButton.RibbonButtonType
                Case ButtonTypeDranolor.Refresh
                    Me.loadData()
                    e.Handled = True
            End Select
            ' Gives the base class a chance to handle non-refresh button types; its return value
            ' decides whether the name check below runs.
            If Not e.Handled Then
                e.Handled = MyBase.HandleRibbonButtonType(tmpRibbonButton.RibbonButtonType, tmpRibbonButton.CommandParameter)
            End If
        End If
        If Not e.Handled Then
            ' sender is typed Object, so Name is resolved at run time; the comparison upper-cases
            ' both sides, making the button name match case-insensitive.
            If Not IsNothing(sender) AndAlso Not String.IsNullOrEmpty(sender.Name) Then
                If Not e.Handled AndAlso sender.Name.ToString.ToUpper = "rbbtnDashboardOverview".ToUpper Then
                    ' Selecting the list item fires lboxNavigation_SelectionChanged, which also
                    ' sets the tab and resyncs the ribbon; the direct tab assignment covers the
                    ' case where the item was already selected.
                    Me.lbiDashboard.IsSelected = True
                    Me.tabCtrlDashboard.SelectedItem = Me.tabDashboard
                End If
            End If
            ' Set even when the sender matched nothing, so unrecognised ribbon events stop here.
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Syncs the overview ribbon toggle with the selected tab and pushes the loaded ID lists into
    ''' the widgets. It is called from the loader thread via PendingTasksLoaded and from the UI
    ''' thread after navigation changes, so it first makes sure it runs on the dispatcher thread.
    ''' </summary>
    Protected Sub adaptRibbonMenu()
        If Not Me.Dispatcher.CheckAccess() Then
            '' InWrongThread, then we need to call update through Dispatcher.Invoke
            '' NOTE: Include a reference to the "InWrongThreadDelegate" (within L0BasicTabContent), and NOT to the Delegate of the inheriting class! 
            Try
                ' Invoke is synchronous, so the loader thread waits here until the widgets have
                ' been updated on the UI thread.
                Me.Dispatcher.Invoke(New L0BasicTabContent.InWrongThreadDelegate(AddressOf adaptRibbonMenu))
            Catch ex As System.Threading.ThreadInterruptedException
                '' can/should be ignored
            End Try
        Else
            Try
                ' When the control is hidden, the widgets keep their previous IDs until a later
                ' call finds it visible again.
                If Not Me.IsVisible Then Exit Sub
                Try
                    ' Enumerates whatever the base class default indexer returns for "Dashboard"
                    ' as RibbonRadioButtons; a failing cast or lookup is logged by the inner Try
                    ' and the widget update below still runs.
                    For Each tmpRibbonButtonController As System.Windows.Controls.Ribbon.RibbonRadioButton In Me("Dashboard")
                        If tmpRibbonButtonController.Name = "rbbtnDashboardOverview" Then
                            ' Only the overview toggle is synced: it is checked exactly when the
                            ' overview tab is selected.
                            tmpRibbonButtonController.IsChecked = tabDashboard.IsSelected
                        End If
                    Next
                Catch ex As Exception
                    LogManager.logError(ex, "Failed adapting Dashboard Ribbonmenu")
                End Try
                ' Returns before touching any widget until loadTasks has assigned at least this
                ' list, which is the case for navigation changes made before the first load
                ' completes.
                If IsNothing(_currentProductionPlates) Then Exit Sub
                ' Each widget receives the list reference itself, so later loads replace, not
                ' modify, what a widget holds.
                Me.widgetCurrentProductionPlates.referencedIDs = _currentProductionPlates
                Me.widgetCurrentSiteNewPlatesTemp.referencedIDs = _currentSiteNewPlatesTemp
                Me.widgetCurrentSiteAllPlatesTemp.referencedIDs = _currentSiteAllPlatesTemp
                Me.widgetCurrentSiteTotalPlateCount.referencedIDs = _currentSiteTotalPlatesCount
                Me.widgetCurrentSiteTotalArchivedRecently.referencedIDs = _currentSiteTotalArchivedRecently
                Me.widgetCurrentSiteTotalDeletedRecently.referencedIDs = _currentSiteTotalDeletedRecently
                Me.widgetStocklocationCapacity.referencedIDs = _stocklocationCapacityAtLimitIDs
                Me.widgetPlatesInTransport.referencedIDs = _platesInTransport
                Me.widgetCurrentSiteNewPlates.referencedIDs = _currentSiteNewPlates
                Me.widgetStockMovementMonth.referencedIDs = _stockMovementMonth
                Me.widgetStockRebookingMonth.referencedIDs = _stockRebookingMonth
                Me.widgetStockTransferMonth.referencedIDs = _stockTransferMonth
                Me.widgetPlatesArchivedMonth.referencedIDs = _platesArchivedMonth
                Me.widgetPlatesDeletedMonth.referencedIDs = _platesDeletedMonth
                Me.widgetPlatesForeignMaterial.referencedIDs = _platesForeignMaterial
                Me.widgetArticleBelowMinimumAmount.referencedIDs = _articleBelowMinimumAmount
                Me.widgetStockValuation.referencedIDs = _stockValuation
                ' adaptVisibility is called only after all referencedIDs are set, so each widget
                ' decides its visibility from the fresh lists.
                For Each tmpChildren In wpTasksAllSites.Children
                    If TypeOf (tmpChildren) Is UCNotificiationWidget Then
                        CType(tmpChildren, UCNotificiationWidget).adaptVisibility()
                    End If
                Next
                For Each tmpChildren In wpTasksCurrentSite.Children
                    If TypeOf (tmpChildren) Is UCNotificiationWidget Then
                        CType(tmpChildren, UCNotificiationWidget).adaptVisibility()
                    End If
                Next
            Catch ex As Exception
                LogManager.logError(ex, "Failed adapting Dashboard Ribbonmenu")
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Runs the named ID queries in a fixed order and then raises PendingTasksLoaded. With force
    ''' False, only lists that are still Nothing are queried; loadData always passes True, so every
    ''' list is replaced on each load.
    ''' </summary>
    Private Sub loadTasks(Optional ByVal force As Boolean = True)
        ' Does nothing, and raises no event, while doInit has not finished.
        If Not init Then
            If force OrElse IsNothing(_stocklocationCapacityAtLimitIDs) Then
                _stocklocationCapacityAtLimitIDs = ObjectCreationManager.ExecuteCommandAndReturnIDsByQueryName(ObjectCreationManager.QueryEnum.StocklocationAtCapacityLimit, L0RootNameSpace)
            End If
            If force OrElse IsNothing(_platesInTransport) Then
                _platesInTransport = ObjectCreationManager.ExecuteCommandAndReturnIDsByQueryName(ObjectCreationManager.QueryEnum.PlatesInTransport, L0RootNameSpace)
            End If
            If force OrElse IsNothing(_currentSiteNewPlates) Then
                _currentSiteNewPlates = ObjectCreationManager.ExecuteCommandAndReturnIDsByQueryName(ObjectCreationManager.QueryEnum.CurrentSiteNewPlates, L0RootNameSpace)
            End If
            If force OrElse IsNothing(_currentSiteNewPlatesTemp) Then
                _currentSiteNewPlatesTemp = ObjectCreationManager.ExecuteCommandAndReturnIDsByQueryName(ObjectCreationManager.QueryEnum.CurrentSiteNewPlatesTemp, L0RootNameSpace)
            End If
            If force OrElse IsNothing(_currentSiteAllPlatesTemp) Then
                _currentSiteAllPlatesTemp = ObjectCreationManager.ExecuteCommandAndReturnIDsByQueryName(ObjectCreationManager.QueryEnum.CurrentSiteAllPlatesTemp, L0RootNameSpace)
            End If
            If force OrElse IsNothing(_currentProductionPlates) Then
                _currentProductionPlates = ObjectCreationManager.ExecuteCommandAndReturnIDsByQueryName(ObjectCreationManager.QueryEnum.CurrentProductionPlates, L0RootNameSpace)
            End If
            If force OrElse IsNothing(_currentSiteTotalPlatesCount) Then
                _currentSiteTotalPlatesCount = ObjectCreationManager.ExecuteCommandAndReturnIDsByQueryName(ObjectCreationManager.QueryEnum.CurrentSiteTotalPlatesCount, L0RootNameSpace)
            End If
            If force OrElse IsNothing(_currentSiteTotalArchivedRecently) Then
                _currentSiteTotalArchivedRecently = ObjectCreationManager.ExecuteCommandAndReturnIDsByQueryName(ObjectCreationManager.QueryEnum.CurrentSiteTotalArchivedRecently, L0RootNameSpace)
            End If
            If force OrElse IsNothing(_currentSiteTotalDeletedRecently) Then
                _currentSiteTotalDeletedRecently = ObjectCreationManager.ExecuteCommandAndReturnIDsByQueryName(ObjectCreationManager.QueryEnum.CurrentSiteTotalDeletedRecently, L0RootNameSpace)
            End If
            If force OrElse IsNothing(_stockMovementMonth) Then
                _stockMovementMonth = ObjectCreationManager.ExecuteCommandAndReturnIDsByQueryName(ObjectCreationManager.QueryEnum.StockMovementMonth, L0RootNameSpace)
            End If
            If force OrElse IsNothing(_stockRebookingMonth) Then
                _stockRebookingMonth = ObjectCreationManager.ExecuteCommandAndReturnIDsByQueryName(ObjectCreationManager.QueryEnum.StockRebookingMonth, L0RootNameSpace)
            End If
            If force OrElse IsNothing(_stockTransferMonth) Then
                _stockTransferMonth = ObjectCreationManager.ExecuteCommandAndReturnIDsByQueryName(ObjectCreationManager.QueryEnum.StockTransferMonth, L0RootNameSpace)
            End If
            If force OrElse IsNothing(_platesArchivedMonth) Then
                _platesArchivedMonth = ObjectCreationManager.ExecuteCommandAndReturnIDsByQueryName(ObjectCreationManager.QueryEnum.PlatesArchivedMonth, L0RootNameSpace)
            End If
            If force OrElse IsNothing(_platesDeletedMonth) Then
                _platesDeletedMonth = ObjectCreationManager.ExecuteCommandAndReturnIDsByQueryName(ObjectCreationManager.QueryEnum.PlatesDeletedMonth, L0RootNameSpace)
            End If
            If force OrElse IsNothing(_platesForeignMaterial) Then
                _platesForeignMaterial = ObjectCreationManager.ExecuteCommandAndReturnIDsByQueryName(ObjectCreationManager.QueryEnum.PlatesForeignMaterial, L0RootNameSpace)
            End If
            If force OrElse IsNothing(_articleBelowMinimumAmount) Then
                _articleBelowMinimumAmount = ObjectCreationManager.ExecuteCommandAndReturnIDsByQueryName(ObjectCreationManager.QueryEnum.ArticleBelowMinimumAmount, L0RootNameSpace)
            End If
            If force OrElse IsNothing(_stockValuation) Then
                _stockValuation = ObjectCreationManager.ExecuteCommandAndReturnIDsByQueryName(ObjectCreationManager.QueryEnum.StockValuation, L0RootNameSpace)
            End If
            ' Raised only after every list has been assigned, so the handler sees a complete set;
            ' it fires on this same background thread.
            RaiseEvent PendingTasksLoaded()
        End If
    End Sub
    ''' <summary>
    ''' Expects currentUser to be set; doInit only calls it in that case.
    ''' </summary>
    Private Sub initializeDashboard()
        ' When both name and surname are "Administrator", only the name is shown so the greeting
        ' does not repeat the word.
        If Me.currentUser.name = "Administrator" And Me.currentUser.surName = "Administrator" Then
            Me.lblWelcomeText.Content = "Willkommen zurück, " & Me.currentUser.name & "."
        Else
            Me.lblWelcomeText.Content = "Willkommen zurück, " & Me.currentUser.name & " " & Me.currentUser.surName & "."
        End If
        ' Starts the first load; with init still True at this point, a loader thread started here
        ' leaves the lists unset (see doInit).
        Me.loadData()
        If Not Me.initializedHandlers Then
            initializedHandlers = True
        End If
    End Sub
    ''' <summary>
    ''' Bridges the loader-thread event to adaptRibbonMenu, which performs its own dispatcher hop.
    ''' </summary>
    Private Sub handleDeliverableAndInvoiceableMandatesLoaded() Handles Me.PendingTasksLoaded
        adaptRibbonMenu()
    End Sub

    ''' <summary>
    ''' Opens a tab page for the object referenced by the given entry. For an Article it opens the
    ''' article's own referencedObject, for a StockLocation the location itself, and for any other
    ''' type it does nothing; failures are logged, not rethrown.
    ''' </summary>
    Private Sub OpenReferencedObject(ByRef tmpBaseClassData As BaseClassData)
        Try
            If Not IsNothing(tmpBaseClassData) AndAlso Not IsNothing(tmpBaseClassData.referencedObject) Then
                ' Matches the exact runtime type, so subclasses of Article or StockLocation fall
                ' through and nothing is opened.
                Select Case tmpBaseClassData.referencedObject.GetType()
                    Case GetType(Article)
                        Dim tmpArticle As Article = CType(tmpBaseClassData.referencedObject, Article)
                        ' An article without its own referenced object is skipped silently, unlike
                        ' the missing-reference case below, which shows a message box.
                        If Not IsNothing(tmpArticle.referencedObject) Then openObjectTabPage(tmpArticle.referencedObject, Nothing)
                    Case GetType(StockLocation)
                        openObjectTabPage(tmpBaseClassData.referencedObject, Nothing)
                End Select
            Else
                LogManager.logInfoMessageBox("Kein referenziertes Objekt gefunden.", "Info")
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Failed to open referenced object tab page.")
        End Try
    End Sub

    ''' <summary>
    ''' Maps each navigation item to its tab and rebuilds that tab's chart from the database on
    ''' every selection, then resyncs the ribbon. Ignored during construction while init is True.
    ''' </summary>
    Private Sub lboxNavigation_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lboxNavigation.SelectionChanged
        If Not init Then
            ' SelectedItem is read as Object and its name resolved at run time, then compared with
            ' the x:Name of each list item.
            Select Case CType(lboxNavigation.SelectedItem, Object).name
                Case lbiDashboard.Name
                    Me.tabCtrlDashboard.SelectedItem = Me.tabDashboard
                Case lbiStockRotationPlot.Name
                    Me.tabCtrlDashboard.SelectedItem = Me.tabStockRotationPlot
                    ' False selects the database branch; True would draw random sample data
                    ' instead.
                    plotStockRotationsToUI(False)
                Case lbiInventoryValuationAmountPlot.Name
                    Me.tabCtrlDashboard.SelectedItem = Me.tabInventoryValuationAmountPlot
                    plotInventoryValuationsInAmountToUI()
                Case lbiInventoryValuationEuroPlot.Name
                    Me.tabCtrlDashboard.SelectedItem = Me.tabInventoryValuationEuroPlot
                    plotInventoryValuationsInEuroToUI()
                Case lbiStockLocationPlot.Name
                    Me.tabCtrlDashboard.SelectedItem = Me.tabStockLocationPlot
                    plotStockLocationsToUI()
                Case lbiArticlePlot.Name
                    Me.tabCtrlDashboard.SelectedItem = Me.tabArticlePlot
                    plotArticlesToUI()
                Case lbiMaterialPlot.Name
                    Me.tabCtrlDashboard.SelectedItem = Me.tabMaterialPlot
                    plotMaterialsToUI()
            End Select
            ' Keeps the overview ribbon toggle in step with the tab that is now selected.
            adaptRibbonMenu()
        End If
    End Sub
    ''' <summary>
    ''' Loads the ObjectTypes of group "StockRotation" on first access and caches them for the
    ''' control's lifetime; their typeToken values become the series keys of the stock rotation
    ''' chart.
    ''' </summary>
    Private ReadOnly Property rotationTypeList As List(Of ObjectType)
        Get
            If IsNothing(_rotationTypeList) Then
                _rotationTypeList = ObjectType.getTypeListForTypeGroup("StockRotation")
            End If
            Return _rotationTypeList
        End Get
    End Property
    ''' <summary>
    ''' Draws one line series per stock rotation type, either from random sample data or from daily
    ''' counts queried for the current site. Every series gets a hidden marker stored in
    ''' stockRotScatterPlots for the tooltip handler. Any failure is logged and leaves the cleared
    ''' chart behind.
    ''' </summary>
    Private Sub plotStockRotationsToUI(ByVal useTestData As Boolean)
        Try
            ' Both the chart and the marker map are cleared together so the tooltip handler never
            ' sees markers from a previous drawing.
            Me.wpfPlotStockRotations.Plot.Clear()
            stockRotScatterPlots.Clear()
            ' Sample branch: five x values one month apart going backwards from now, with a random
            ' walk and plain random values as y; no markers are registered, so tooltips show
            ' nothing here.
            If useTestData Then
                Dim rand1 As New System.Random(DateTime.Now.Second)
                Dim rand2 As New System.Random(DateTime.Now.Millisecond)
                Dim xs1() As Double = {DateTime.Now.ToOADate, DateTime.Now.AddMonths(-1).ToOADate, DateTime.Now.AddMonths(-2).ToOADate, DateTime.Now.AddMonths(-3).ToOADate, DateTime.Now.AddMonths(-4).ToOADate}
                Dim ys1() As Double = ScottPlot.DataGen.RandomWalk(rand1, 5, 1, 0)
                Dim ys2() As Double = ScottPlot.DataGen.Random(rand2, 5, 1, 0)
                Me.wpfPlotStockRotations.Plot.AddScatter(xs1, ys1, markerSize:=10, label:="Daten 1", lineStyle:=ScottPlot.LineStyle.Dash)
                Me.wpfPlotStockRotations.Plot.AddScatter(xs1, ys2, markerSize:=10, label:="Daten 2", lineStyle:=ScottPlot.LineStyle.DashDotDot)
            Else
                Dim tmpDataSet As New System.Data.DataSet
                Dim tmpDataView As System.Data.DataView = Nothing
                ' Three grouped result sets are combined: counts per day and rotation token,
                ' plates created per day under token 'E' and transports leaving the site per day
                ' under token 'T'. The [SiteID] placeholder is replaced by the configured site
                ' before execution, and rows come back newest day first.
                Dim sqlQuery As String = "SELECT cast(sr.CreateTime as date) as CreateTime, TypeToken, count(*) as Amount 
	FROM StockRotation  as sr
	LEFT JOIN  ObjectType on RotationTypeID = ObjectTypeID
	LEFT JOIN  Plate as p on p.PlateID = sr.PlateID
	WHERE p.SiteID = [SiteID]
	GROUP BY cast(sr.CreateTime as date), TypeToken
UNION 
SELECT cast(p.CreateTime as date), 'E', count(*) as Amount 
	FROM plate as p
	WHERE p.DeletedComment IS NULL AND p.CreateTime >= '2023/10/08' AND p.SiteID = [SiteID]
	GROUP BY cast(p.CreateTime as date)
UNION 
SELECT cast(CreateTime as date), 'T', count(*) as Amount 
	FROM Transport 
	WHERE CreateTime >= '2023/10/08' AND OriginSiteID = [SiteID]
	GROUP BY cast(CreateTime as date)
ORDER BY 1 desc ".Replace("[SiteID]", GalveToConfig.SiteID)

                DataBaseManager.DBtoDataSet(sqlQuery, "Srctable", GalveToConfig.RootNameSpace, GalveToConfig.ConnectionString, tmpDataSet)
                ' Requires at least three columns with a date in the first; anything else aborts
                ' the drawing through the outer Catch.
                If Not IsNothing(tmpDataSet) AndAlso tmpDataSet.Tables.Count > 0 AndAlso tmpDataSet.Tables(0).Columns.Count >= 3 AndAlso tmpDataSet.Tables(0).Columns(0).DataType Is GetType(DateTime) Then
                    tmpDataView = tmpDataSet.Tables(0).DefaultView
                    LogManager.logDebug(tmpDataView.Table.Rows.Count & " Lagerbewegung-Datensätze wurden geladen.")
                Else
                    Throw New Exception("Lagerbewegung-Statistiken konnten nicht geladen werden.")
                End If

                ' Maps each rotation token to a day-to-count series, with days stored as OLE
                ' Automation dates so they can be used directly as x values.
                Dim RotationTypes As New Dictionary(Of String, Dictionary(Of Double, Double))
                'Restructure db items
                For Each tmpObjectType As ObjectType In Me.rotationTypeList
                    RotationTypes.Add(tmpObjectType.typeToken, New Dictionary(Of Double, Double))
                Next
                'Create scatter plots for current displayed days of each Rotationstype 
                For Each tmpDataRow As DataRow In tmpDataView.Table.Rows
                    Dim valueDate As DateTime = CDate(tmpDataRow(0))
                    Dim valueDateOADate As Double = valueDate.ToOADate()
                    Dim rotationType As String = tmpDataRow(1).ToString()
                    Dim amount As Double = CDbl(tmpDataRow(2))

                    ' Rows whose token has no matching rotation type are ignored, so 'E' and 'T'
                    ' appear only if such tokens exist in the type group.
                    If RotationTypes.ContainsKey(rotationType) Then
                        'add missing dates to all series
                        For Each tmpRotationTypesKey In RotationTypes.Keys
                            If Not RotationTypes.Item(tmpRotationTypesKey).Keys.Contains(valueDateOADate) Then
                                RotationTypes.Item(tmpRotationTypesKey).Add(valueDateOADate, 0)
                            End If
                        Next
                        'add amount to series
                        If RotationTypes.Item(rotationType).Keys.Contains(valueDateOADate) Then RotationTypes.Item(rotationType).Item(valueDateOADate) = CDbl(tmpDataRow(2))
                    End If
                Next
                Dim countSeries As Integer = 0
                For Each tmpSingleRotationType In RotationTypes.Keys
                    Dim tmpRotationTypeDictionary As Dictionary(Of Double, Double) = RotationTypes.Item(tmpSingleRotationType)
                    ' Because the fill step gives every series the same days, either every series
                    ' has points or none does.
                    If tmpRotationTypeDictionary.Count > 0 Then
                        countSeries += 1
                        Dim tmpObjectType As ObjectType = Nothing
                        For Each singleObjectType In Me.rotationTypeList
                            ' Keeps the last ObjectType whose token matches; its colour and
                            ' translated text style the series.
                            If singleObjectType.typeToken = tmpSingleRotationType Then tmpObjectType = singleObjectType
                        Next
                        If IsNothing(tmpObjectType) Then Throw New Exception("Can't add series for token because no objecttype found: " & tmpSingleRotationType)
                        LogManager.logDebug("Adding series [" & countSeries & "|" & RotationTypes.Count & "] " & tmpObjectType.typeTextTranslated)
                        ' The marker starts hidden at (0,0); plotAddToolTipOnMouseDown later moves
                        ' it onto the nearest point and shows it.
                        Dim tmpMarkerPlot As MarkerPlot = Me.wpfPlotStockRotations.Plot.AddPoint(0, 0)
                        tmpMarkerPlot.Color = Color.DarkBlue
                        tmpMarkerPlot.MarkerSize = 10
                        tmpMarkerPlot.MarkerShape = MarkerShape.openCircle
                        tmpMarkerPlot.IsVisible = False

                        ' Keys and Values come from the same unchanged dictionary, so the two
                        ' arrays line up pair by pair.
                        Dim tmpScatterPlot As ScatterPlot = Me.wpfPlotStockRotations.Plot.AddScatter(tmpRotationTypeDictionary.Keys.ToArray, tmpRotationTypeDictionary.Values.ToArray, color:=tmpObjectType.typeColorAsColor, lineWidth:=1.7, markerSize:=8, markerShape:=ScottPlot.MarkerShape.filledCircle, lineStyle:=ScottPlot.LineStyle.Solid, label:=tmpObjectType.typeTextTranslated)
                        stockRotScatterPlots.Add(tmpScatterPlot, tmpMarkerPlot)
                    End If
                Next

            End If
            ' The x values are OLE dates, so the axis is switched to date ticks and formatted as
            ' day.month.year.
            Me.wpfPlotStockRotations.Plot.XAxis.DateTimeFormat(True)
            Me.wpfPlotStockRotations.Plot.XAxis.TickLabelFormat("dd.MM.yy", True)
            Me.wpfPlotStockRotations.Plot.YLabel("Anzahl")
            Me.wpfPlotStockRotations.Plot.XAxis.Grid(False)
            Me.wpfPlotStockRotations.Plot.Legend(True, Alignment.LowerRight)
            Me.wpfPlotStockRotations.Refresh()
        Catch ex As Exception
            LogManager.logError(ex, "Lagerbewegung-Graph konnte nicht geladen werden.")
        End Try
    End Sub
    ''' <summary>
    ''' Draws one line series per non-archived material type from the stored inventory quantities of
    ''' the current site, with a hidden marker per series in inventoryValScatterPlots. The series
    ''' are built the same way as in plotStockRotationsToUI, keyed by material name instead of
    ''' rotation token.
    ''' </summary>
    Private Sub plotInventoryValuationsInAmountToUI()
        Try
            Me.wpfPlotInventoryValutionAmount.Plot.Clear()
            inventoryValScatterPlots.Clear()
            Me.wpfPlotInventoryValutionAmount.Plot.Palette = ScottPlot.Palette.OneHalf
            ' Rows are ordered by valuation date only; the GROUP BY over all three selected
            ' columns merely collapses identical rows.
            Dim sqlQuery As String = "select iv.ValuationDate , m.Name as MaterialType, iv.Quantity
FROM InventoryValuation  as iv
LEFT JOIN MaterialType as m on iv.MaterialTypeID = m.MaterialTypeID
WHERE iv.SiteID = " & GalveToConfig.SiteID & "
GROUP BY iv.ValuationDate, m.Name, iv.Quantity 
order by iv.ValuationDate"
            Dim tmpDataSet As New System.Data.DataSet
            Dim tmpDataView As System.Data.DataView = Nothing
            DataBaseManager.DBtoDataSet(sqlQuery, "SrcTable", GalveToConfig.RootNameSpace, GalveToConfig.ConnectionString, tmpDataSet)
            If Not IsNothing(tmpDataSet) AndAlso tmpDataSet.Tables.Count > 0 AndAlso tmpDataSet.Tables(0).Columns.Count >= 3 AndAlso tmpDataSet.Tables(0).Columns(0).DataType Is GetType(DateTime) Then
                tmpDataView = tmpDataSet.Tables(0).DefaultView
                LogManager.logDebug(tmpDataView.Table.Rows.Count & " Rohmaterialbestand-Datensätze wurden geladen.")
            Else
                Throw New Exception("Rohmaterialbestand-Statistiken konnten nicht geladen werden.")
            End If

            ' Only non-archived material types get a series, so rows for archived types are
            ' skipped below.
            Dim tmpMaterialTypes As List(Of MaterialType) = ObjectCreationManager.getListByFilter("archived = 'False'", GetType(MaterialType), GalveToConfig.RootNameSpace).Cast(Of MaterialType).ToList

            Dim tmpMaterialTypeDictionary As New Dictionary(Of String, Dictionary(Of Double, Double))
            For Each tmpMaterialType As MaterialType In tmpMaterialTypes
                ' Two active material types with the same name make Add throw, which aborts the
                ' drawing through the outer Catch.
                tmpMaterialTypeDictionary.Add(tmpMaterialType.name, New Dictionary(Of Double, Double))
            Next
            'Create scatter plots for current displayed days of each Rotationstype 
            For Each tmpDataRow As DataRow In tmpDataView.Table.Rows
                Dim valueDate As DateTime = CDate(tmpDataRow(0))
                Dim valueDateOADate As Double = valueDate.ToOADate()
                Dim materialTypeName As String = tmpDataRow(1).ToString()
                Dim amount As Double = CDbl(tmpDataRow(2))

                ' As in the stock rotation chart, each known row adds its date with value 0 to
                ' every series, so all series share the same x values.
                If tmpMaterialTypeDictionary.ContainsKey(materialTypeName) Then
                    'add missing dates to all series
                    For Each tmpMaterialTypeKey In tmpMaterialTypeDictionary.Keys
                        If Not tmpMaterialTypeDictionary.Item(tmpMaterialTypeKey).Keys.Contains(valueDateOADate) Then
                            tmpMaterialTypeDictionary.Item(tmpMaterialTypeKey).Add(valueDateOADate, 0)
                        End If
                    Next
                    'add amount to series
                    If tmpMaterialTypeDictionary.Item(materialTypeName).Keys.Contains(valueDateOADate) Then tmpMaterialTypeDictionary.Item(materialTypeName).Item(valueDateOADate) = CDbl(tmpDataRow(2))
                End If
            Next
            Dim countSeries As Integer = 0
            For Each tmpMaterialType In tmpMaterialTypeDictionary.Keys
                Dim tmpValueDictionary As Dictionary(Of Double, Double) = tmpMaterialTypeDictionary.Item(tmpMaterialType)
                If tmpValueDictionary.Count > 0 Then
                    countSeries += 1
                    LogManager.logDebug("Adding series [" & countSeries & "|" & tmpMaterialTypeDictionary.Count & "] " & tmpMaterialType)
                    Dim tmpMarkerPlot As MarkerPlot = Me.wpfPlotInventoryValutionAmount.Plot.AddPoint(0, 0)
                    tmpMarkerPlot.Color = Color.DarkBlue
                    tmpMarkerPlot.MarkerSize = 10
                    tmpMarkerPlot.MarkerShape = MarkerShape.openCircle
                    tmpMarkerPlot.IsVisible = False

                    ' No colour is passed, so series take successive colours from the OneHalf
                    ' palette set above.
                    Dim tmpScatterPlot As ScatterPlot = Me.wpfPlotInventoryValutionAmount.Plot.AddScatter(tmpValueDictionary.Keys.ToArray, tmpValueDictionary.Values.ToArray, lineWidth:=1.7, markerSize:=4, markerShape:=ScottPlot.MarkerShape.filledCircle, lineStyle:=ScottPlot.LineStyle.Solid, label:=tmpMaterialType)
                    inventoryValScatterPlots.Add(tmpScatterPlot, tmpMarkerPlot)
                End If
            Next
            Me.wpfPlotInventoryValutionAmount.Plot.XAxis.DateTimeFormat(True)
            Me.wpfPlotInventoryValutionAmount.Plot.XAxis.TickLabelFormat("dd.MM.yy", True)
            Me.wpfPlotInventoryValutionAmount.Plot.YLabel("Bestand (Menge)")
            Me.wpfPlotInventoryValutionAmount.Plot.XAxis.Grid(False)
            Me.wpfPlotInventoryValutionAmount.Plot.Legend(True, Alignment.LowerRight)
            Me.wpfPlotInventoryValutionAmount.Refresh()
        Catch ex As Exception
            LogManager.logError(ex, "Bestandsbewertung(Menge)-Graph konnte nicht geladen werden.")
        End Try
    End Sub
    ''' <summary>
    ''' Same pipeline as plotInventoryValuationsInAmountToUI, but it plots the stored total value
    ''' instead of the quantity and registers markers in inventoryValEuroScatterPlots.
    ''' </summary>
    Private Sub plotInventoryValuationsInEuroToUI()
        Try
            Me.wpfPlotInventoryValutionEuro.Plot.Clear()
            inventoryValEuroScatterPlots.Clear()
            Me.wpfPlotInventoryValutionEuro.Plot.Palette = ScottPlot.Palette.OneHalf
            ' Same query shape as the quantity chart, selecting TotalValue as the third column.
            Dim sqlQuery As String = "select iv.ValuationDate , m.Name as MaterialType, iv.TotalValue
FROM InventoryValuation  as iv
LEFT JOIN MaterialType as m on iv.MaterialTypeID = m.MaterialTypeID
WHERE iv.SiteID = " & GalveToConfig.SiteID & "
GROUP BY iv.ValuationDate, m.Name, iv.TotalValue 
order by iv.ValuationDate"
            Dim tmpDataSet As New System.Data.DataSet
            Dim tmpDataView As System.Data.DataView = Nothing
            DataBaseManager.DBtoDataSet(sqlQuery, "SrcTable", GalveToConfig.RootNameSpace, GalveToConfig.ConnectionString, tmpDataSet)
            If Not IsNothing(tmpDataSet) AndAlso tmpDataSet.Tables.Count > 0 AndAlso tmpDataSet.Tables(0).Columns.Count >= 3 AndAlso tmpDataSet.Tables(0).Columns(0).DataType Is GetType(DateTime) Then
                tmpDataView = tmpDataSet.Tables(0).DefaultView
                LogManager.logDebug(tmpDataView.Table.Rows.Count & " Rohmaterialbestand-Datensätze wurden geladen.")
            Else
                Throw New Exception("Rohmaterialbestand-Statistiken konnten nicht geladen werden.")
            End If

            Dim tmpMaterialTypes As List(Of MaterialType) = ObjectCreationManager.getListByFilter("archived = 'False'", GetType(MaterialType), GalveToConfig.RootNameSpace).Cast(Of MaterialType).ToList

            Dim tmpMaterialTypeDictionary As New Dictionary(Of String, Dictionary(Of Double, Double))
            For Each tmpMaterialType As MaterialType In tmpMaterialTypes
                tmpMaterialTypeDictionary.Add(tmpMaterialType.name, New Dictionary(Of Double, Double))
            Next
            'Create scatter plots for current displayed days of each Rotationstype 
            For Each tmpDataRow As DataRow In tmpDataView.Table.Rows
                Dim valueDate As DateTime = CDate(tmpDataRow(0))
                Dim valueDateOADate As Double = valueDate.ToOADate()
                Dim materialTypeName As String = tmpDataRow(1).ToString()
                Dim amount As Double = CDbl(tmpDataRow(2))

                If tmpMaterialTypeDictionary.ContainsKey(materialTypeName) Then
                    'add missing dates to all series
                    For Each tmpMaterialTypeKey In tmpMaterialTypeDictionary.Keys
                        If Not tmpMaterialTypeDictionary.Item(tmpMaterialTypeKey).Keys.Contains(valueDateOADate) Then
                            tmpMaterialTypeDictionary.Item(tmpMaterialTypeKey).Add(valueDateOADate, 0)
                        End If
                    Next
                    'add amount to series
                    If tmpMaterialTypeDictionary.Item(materialTypeName).Keys.Contains(valueDateOADate) Then tmpMaterialTypeDictionary.Item(materialTypeName).Item(valueDateOADate) = CDbl(tmpDataRow(2))
                End If
            Next
            Dim countSeries As Integer = 0
            For Each tmpMaterialType In tmpMaterialTypeDictionary.Keys
                Dim tmpValueDictionary As Dictionary(Of Double, Double) = tmpMaterialTypeDictionary.Item(tmpMaterialType)
                If tmpValueDictionary.Count > 0 Then
                    countSeries += 1
                    LogManager.logDebug("Adding series [" & countSeries & "|" & tmpMaterialTypeDictionary.Count & "] " & tmpMaterialType)
                    Dim tmpMarkerPlot As MarkerPlot = Me.wpfPlotInventoryValutionEuro.Plot.AddPoint(0, 0)
                    tmpMarkerPlot.Color = Color.DarkBlue
                    tmpMarkerPlot.MarkerSize = 10
                    tmpMarkerPlot.MarkerShape = MarkerShape.openCircle
                    tmpMarkerPlot.IsVisible = False

                    ' Series colours again come from the OneHalf palette, in the order the
                    ' material names were added to the dictionary.
                    Dim tmpScatterPlot As ScatterPlot = Me.wpfPlotInventoryValutionEuro.Plot.AddScatter(tmpValueDictionary.Keys.ToArray, tmpValueDictionary.Values.ToArray, lineWidth:=1.7, markerSize:=4, markerShape:=ScottPlot.MarkerShape.filledCircle, lineStyle:=ScottPlot.LineStyle.Solid, label:=tmpMaterialType)
                    inventoryValEuroScatterPlots.Add(tmpScatterPlot, tmpMarkerPlot)
                End If
            Next
            Me.wpfPlotInventoryValutionEuro.Plot.XAxis.DateTimeFormat(True)
            Me.wpfPlotInventoryValutionEuro.Plot.XAxis.TickLabelFormat("dd.MM.yy", True)
            Me.wpfPlotInventoryValutionEuro.Plot.YLabel("Bestand (Euro)")
            Me.wpfPlotInventoryValutionEuro.Plot.XAxis.Grid(False)
            Me.wpfPlotInventoryValutionEuro.Plot.Legend(True, Alignment.LowerRight)
            Me.wpfPlotInventoryValutionEuro.Refresh()
        Catch ex As Exception
            LogManager.logError(ex, "Bestandsbewertung-Graph konnte nicht geladen werden.")
        End Try
    End Sub
    ''' <summary>
    ''' Draws one bar per non-production, non-temporary stock location of the current site with its
    ''' total plate weight. A bar turns red when the weight reaches its capacity, and a red line
    ''' marks each positive capacity. Errors are logged and the chart stays cleared.
    ''' </summary>
    Private Sub plotStockLocationsToUI()
        Dim tmpDataSet As New System.Data.DataSet
        Dim tmpDataView As System.Data.DataView = Nothing
        Try
            Me.wpfPlotStockLocations.Plot.Clear()
            Me.wpfPlotStockLocations.Plot.Palette = ScottPlot.Palette.OneHalf
            ' The WHERE clause tests a plate column, so locations without any plate produce no row
            ' at all.
            Dim sqlQuery As String = "SELECT sl.StockLocationID, sl.Name, SUM(p.Weight) as TotalWeight, sl.Capacity, COUNT(*) as Amount
            FROM StockLocation  as sl
            LEFT OUTER JOIN Plate as p on sl.StockLocationID = p.StockLocationID
            WHERE p.Archived = 0 AND sl.Archived = 0 AND sl.ProductionLocation = 'false' AND sl.Name NOT LIKE 'Temp%' AND sl.SiteID = " & GalveToConfig.SiteID & "
            GROUP BY sl.StockLocationID, sl.Capacity, sl.Name
            ORDER BY Name ASC"
            DataBaseManager.DBtoDataSet(sqlQuery, "SrcTable", GalveToConfig.RootNameSpace, GalveToConfig.ConnectionString, tmpDataSet)
            ' The first column must be an integer ID and the second a string name; otherwise the
            ' drawing is aborted.
            If Not IsNothing(tmpDataSet) AndAlso tmpDataSet.Tables.Count > 0 AndAlso tmpDataSet.Tables(0).Columns.Count >= 3 AndAlso tmpDataSet.Tables(0).Columns(0).DataType Is GetType(Integer) AndAlso tmpDataSet.Tables(0).Columns(1).DataType Is GetType(String) Then
                tmpDataView = tmpDataSet.Tables(0).DefaultView
                LogManager.logDebug(tmpDataView.Table.Rows.Count & " Lagerortbestand-Datensätze wurden geladen.")
            Else
                Throw New Exception("Lagerortbestand-Statistiken konnten nicht geladen werden bzw. nicht genügend Spalten vorhanden.")
            End If
            LogManager.logDebug(tmpDataView.Table.Rows.Count & " Locations with Weights exist.")
            Dim positionArray As New List(Of Double)
            Dim valuesArray As New List(Of Double)
            Dim labelsArray As New List(Of String)
            Dim CapacityArray As New List(Of Double)
            Dim countArticle As Integer = 0
            For Each tmpDataRow As DataRow In tmpDataView.Table.Rows
                Dim locationName As String = tmpDataRow(1)
                ' A NULL weight sum or capacity counts as 0.
                Dim locationWeight As Double = If(Not IsDBNull(tmpDataRow(2)), tmpDataRow(2), 0)
                Dim locationCapacity As Double = If(Not IsDBNull(tmpDataRow(3)), tmpDataRow(3), 0)
                ' Locations whose total weight is 0 get no bar; positions are then numbered
                ' consecutively from 0 over the kept rows, so labels, values and capacities share
                ' indexes.
                If Not locationWeight = 0 Then
                    positionArray.Add(countArticle)
                    labelsArray.Add(locationName)
                    valuesArray.Add(locationWeight)
                    CapacityArray.Add(locationCapacity)
                    countArticle += 1
                End If
            Next
            Dim countSeries As Integer = 0
            If Not positionArray.Count > 0 Then
                wpfPlotStockLocations.Refresh()
            Else
                countSeries += 1
                Dim currentRand As Random = New Random()
                Dim tmpBarList As New List(Of Bar)
                For barIndex As Integer = 0 To valuesArray.Count - 1
                    Dim tmpBar = New Bar
                    tmpBar.Label = " "
                    tmpBar.LineWidth = 0
                    tmpBar.LineColor = Color.Gray
                    If chkStockLocationShowValuesAboveBars.IsChecked Then tmpBar.Label = valuesArray(barIndex).ToString("N0")
                    tmpBar.Value = valuesArray(barIndex)
                    tmpBar.Position = barIndex
                    If CapacityArray.Count > barIndex Then
                        ' Grey when the weight is below capacity or no positive capacity is set,
                        ' red otherwise. Example: capacity 1000 and weight 1200 gives red, weight
                        ' 800 gives grey, and capacity 0 always gives grey.
                        If valuesArray(barIndex) < CapacityArray(barIndex) OrElse Not CapacityArray(barIndex) > 0 Then
                            tmpBar.FillColor = Color.DarkGray
                        Else
                            tmpBar.FillColor = Color.DarkRed
                        End If
                    Else
                        tmpBar.FillColor = If(valuesArray(barIndex) > 3500, Color.DarkRed, Color.DarkGray)
                    End If
                    tmpBarList.Add(tmpBar)
                Next
                wpfPlotStockLocations.Plot.AddBarSeries(tmpBarList)
                ' Add the limit lines
                For Each tmpColletctionIndex As Integer In Enumerable.Range(0, CapacityArray.Count)
                    Dim tmpLimit As Double = CapacityArray(tmpColletctionIndex)
                    If tmpLimit > 0 Then
                        Dim limitLine = Me.wpfPlotStockLocations.Plot.AddHorizontalLine(tmpLimit)
                        limitLine.Min = tmpColletctionIndex - 0.5
                        limitLine.Max = tmpColletctionIndex + 0.5
                        limitLine.Color = Color.Red
                        ' Only the line at position 0 carries the legend text, so if the first bar
                        ' has no capacity the legend shows no limit entry.
                        If tmpColletctionIndex = 0 Then limitLine.Label = "Kapazitätslimit"
                    End If
                Next
                ' Tick positions 0..n-1 match the bar positions, so each bar is labelled with its
                ' location name.
                wpfPlotStockLocations.Plot.XTicks(positionArray.ToArray(), labelsArray.ToArray())
                wpfPlotStockLocations.Plot.XAxis.TickLabelStyle(rotation:=45)
                wpfPlotStockLocations.Plot.Legend(True, Alignment.LowerRight)
                wpfPlotStockLocations.Plot.YLabel("Gewicht (kg)")
                ' Axes are rescaled after bars and lines are added so both bars and capacity lines
                ' fit.
                Me.wpfPlotStockLocations.Plot.AxisAuto()
                wpfPlotStockLocations.Plot.XAxis.Grid(False)
                wpfPlotStockLocations.Refresh()
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Lagerort-Graph konnte nicht geladen werden.")
        End Try
    End Sub

    ''' <summary>
    ''' Hands export of the current stock location chart to the plot control.
    ''' </summary>
    Private Sub saveplotStockLocations()
        Me.wpfPlotStockLocations.SaveAsImage()
    End Sub

    ''' <summary>
    ''' Hands export of the current article chart to the plot control.
    ''' </summary>
    Private Sub saveplotArticles()
        Me.wpfPlotArticle.SaveAsImage()
    End Sub

    ''' <summary>
    ''' Hands export of the current material chart to the plot control.
    ''' </summary>
    Private Sub saveplotMaterials()
        Me.wpfPlotMaterials.SaveAsImage()
    End Sub

    ''' <summary>
    ''' Draws a pie of plate counts per non-archived material type, either for the current site or,
    ''' when the all-sites box is checked, split per material and site. Failures are logged.
    ''' </summary>
    Private Sub plotMaterialsToUI()
        Dim tmpDataSet As New System.Data.DataSet
        Dim tmpDataView As System.Data.DataView = Nothing
        Try
            Me.wpfPlotMaterials.Plot.Clear()
            Me.wpfPlotMaterials.Plot.Palette = ScottPlot.Palette.Category10
            ' The site filter tests stock location and plate columns, so materials without plates
            ' at this site produce no row and no slice.
            Dim sqlQuery As String = "SELECT m.MaterialtypeID, m.name, COUNT(p.PlateID) as CountPlates from MaterialType as m
            Left Outer Join Article as a on m.MaterialTypeID = a.MaterialTypeID 
            Left Outer Join Plate as p on a.ArticleID = p.ArticleID 
            Left Outer Join StockLocation as sl on p.StockLocationID = sl.StockLocationID
            where m.Archived = 0 AND p.Archived = 0 and a.Archived = 0 And sl.SiteID = " & GalveToConfig.SiteID & "
            Group by m.MaterialTypeID, m.Name
            Order By m.name asc"
            ' Replaces the site-filtered query; each slice label becomes material name, a dash and
            ' site name, and results are ordered by that combined label.
            If chkMaterialShowAllSites.IsChecked Then
                sqlQuery = "SELECT m.MaterialtypeID, m.name + ' - ' + site.name as SName, COUNT(p.PlateID) as CountPlates, Site.SiteID, Site.Name from MaterialType as m
Left Outer Join Article as a on m.MaterialTypeID = a.MaterialTypeID 
Left Outer Join Plate as p on a.ArticleID = p.ArticleID 
Left Outer Join StockLocation as sl on p.StockLocationID = sl.StockLocationID
Left Outer Join Site on site.SiteID = sl.SiteID
where m.Archived = 0 AND p.Archived = 0 and a.Archived = 0 
Group by m.MaterialTypeID, m.Name, site.SiteID, Site.Name
Order By SName asc"
            End If
            DataBaseManager.DBtoDataSet(sqlQuery, "SrcTable", GalveToConfig.RootNameSpace, GalveToConfig.ConnectionString, tmpDataSet)
            If Not IsNothing(tmpDataSet) AndAlso tmpDataSet.Tables.Count > 0 AndAlso tmpDataSet.Tables(0).Columns.Count >= 3 AndAlso tmpDataSet.Tables(0).Columns(0).DataType Is GetType(Integer) AndAlso tmpDataSet.Tables(0).Columns(1).DataType Is GetType(String) Then
                tmpDataView = tmpDataSet.Tables(0).DefaultView
                LogManager.logDebug(tmpDataView.Table.Rows.Count & " Materialbestand-Datensätze wurden geladen.")
            Else
                Throw New Exception("Materialbestand-Statistiken konnten nicht geladen werden bzw. nicht genügend Spalten vorhanden.")
            End If
            LogManager.logDebug(tmpDataView.Table.Rows.Count & " materials exist.")
            Dim valuesArray As New List(Of Double)
            Dim labelsArray As New List(Of String)
            For Each tmpDataRow As DataRow In tmpDataView.Table.Rows
                ' Column 1 is the slice label and column 2 the plate count, in both query
                ' variants.
                Dim materialName As String = tmpDataRow(1)
                Dim countPlates As Double = tmpDataRow(2)
                valuesArray.Add(countPlates)
                labelsArray.Add(materialName)
            Next
            ' Slices follow the query order, with labels in the same order so each label matches
            ' its value.
            Dim tmpPie1 As PiePlot = wpfPlotMaterials.Plot.AddPie(valuesArray.ToArray, True)
            tmpPie1.SliceLabels = labelsArray.ToArray
            ' The checkbox controls the slice labels, while values are always shown and
            ' percentages never.
            tmpPie1.ShowLabels = chkMaterialShowValuesAboveBars.IsChecked
            tmpPie1.ShowValues = True
            tmpPie1.ShowPercentages = False

            wpfPlotMaterials.Plot.Legend(True, Alignment.LowerRight)
            wpfPlotMaterials.Refresh()
        Catch ex As Exception
            LogManager.logError(ex, "Materialart-Graph konnte nicht geladen werden.")
        End Try
    End Sub

    ''' <summary>
    ''' Draws one bar per active article with its plate count at the current site's non-production,
    ''' non-temporary locations, excluding archived and transported plates. A bar turns red when the
    ''' count is below the article's minimum amount, and a green line marks each positive minimum.
    ''' </summary>
    Private Sub plotArticlesToUI()
        Dim tmpDataSet As New System.Data.DataSet
        Dim tmpDataView As System.Data.DataView = Nothing
        Try
            Me.wpfPlotArticle.Plot.Clear()
            Me.wpfPlotArticle.Plot.Palette = ScottPlot.Palette.OneHalf
            ' The plate and location filters sit in the join condition, so articles without
            ' matching plates still appear with CountPlates 0.
            Dim sqlQuery As String = "SELECT a.ArticleID, a.Description, COUNT(p.plateID) as CountPlates, a.MinimumAmount, COUNT(*) as Amount
            FROM Article  as a
            LEFT OUTER JOIN (Plate as p INNER JOIN StockLocation as sl on p.StockLocationID = sl.StockLocationID
                AND sl.SiteID = " & GalveToConfig.SiteID & " AND sl.ProductionLocation = 'false' AND sl.Name not like 'TEMP%')
                on a.ArticleID = p.ArticleID AND p.Archived = 0 AND p.Transport = 0
            WHERE a.Archived = 0
			GROUP BY a.ArticleID, a.MinimumAmount, a.Description
            ORDER BY a.Description ASC"
            DataBaseManager.DBtoDataSet(sqlQuery, "SrcTable", GalveToConfig.RootNameSpace, GalveToConfig.ConnectionString, tmpDataSet)
            If Not IsNothing(tmpDataSet) AndAlso tmpDataSet.Tables.Count > 0 AndAlso tmpDataSet.Tables(0).Columns.Count >= 3 AndAlso tmpDataSet.Tables(0).Columns(0).DataType Is GetType(Integer) AndAlso tmpDataSet.Tables(0).Columns(1).DataType Is GetType(String) Then
                tmpDataView = tmpDataSet.Tables(0).DefaultView
                LogManager.logDebug(tmpDataView.Table.Rows.Count & " Artikelbestand-Datensätze wurden geladen.")
            Else
                Throw New Exception("Artikelbestand-Statistiken konnten nicht geladen werden bzw. nicht genügend Spalten vorhanden.")
            End If
            LogManager.logDebug(tmpDataView.Table.Rows.Count & " articles with MinimumAmount exist.")
            Dim positionArray As New List(Of Double)
            Dim valuesArray As New List(Of Double)
            Dim labelsArray As New List(Of String)
            Dim CapacityArray As New List(Of Double)
            Dim countArticle As Integer = 0
            For Each tmpDataRow As DataRow In tmpDataView.Table.Rows
                Dim locationName As String = tmpDataRow(1)
                ' Column 2 is the plate count; column 3 is the minimum amount, where NULL counts
                ' as 0.
                Dim locationWeight As Double = tmpDataRow(2)
                Dim locationCapacity As Double = If(Not IsDBNull(tmpDataRow(3)), tmpDataRow(3), 0)
                ' An article is plotted when it has plates or a positive minimum amount; articles
                ' with neither are left out.
                If Not locationWeight = 0 OrElse Not locationCapacity <= 0 Then
                    positionArray.Add(countArticle)
                    labelsArray.Add(locationName)
                    valuesArray.Add(locationWeight)
                    CapacityArray.Add(locationCapacity)
                    countArticle += 1
                End If
            Next
            Dim countSeries As Integer = 0
            If Not positionArray.Count > 0 Then
                wpfPlotArticle.Refresh()
            Else
                countSeries += 1
                Dim currentRand As Random = New Random()
                Dim tmpBarList As New List(Of Bar)
                For barIndex As Integer = 0 To valuesArray.Count - 1
                    Dim tmpBar = New Bar
                    tmpBar.Label = " "
                    tmpBar.LineWidth = 0
                    tmpBar.LineColor = Color.Gray
                    If chkArticleShowValuesAboveBars.IsChecked Then tmpBar.Label = valuesArray(barIndex).ToString("N0")
                    tmpBar.Value = valuesArray(barIndex)
                    tmpBar.Position = barIndex
                    If CapacityArray.Count > barIndex Then
                        ' Grey when the count meets the minimum or no positive minimum is set, red
                        ' only when it falls short. Example: minimum 10 with 4 plates gives red,
                        ' with 12 plates grey.
                        If valuesArray(barIndex) >= CapacityArray(barIndex) OrElse Not CapacityArray(barIndex) > 0 Then
                            tmpBar.FillColor = Color.DarkGray
                        Else
                            tmpBar.FillColor = Color.DarkRed
                        End If
                    End If
                    tmpBarList.Add(tmpBar)
                Next
                wpfPlotArticle.Plot.AddBarSeries(tmpBarList)
                ' Add the limit lines
                For Each tmpColletctionIndex As Integer In Enumerable.Range(0, CapacityArray.Count)
                    Dim tmpLimit As Double = CapacityArray(tmpColletctionIndex)
                    If tmpLimit > 0 Then
                        Dim limitLine = Me.wpfPlotArticle.Plot.AddHorizontalLine(tmpLimit)
                        limitLine.Min = tmpColletctionIndex - 0.5
                        limitLine.Max = tmpColletctionIndex + 0.5
                        limitLine.Color = Color.Green
                        If tmpColletctionIndex = 0 Then limitLine.Label = "Mindestbestand"
                    End If
                Next
                wpfPlotArticle.Plot.XTicks(positionArray.ToArray(), labelsArray.ToArray())
                wpfPlotArticle.Plot.XAxis.TickLabelStyle(rotation:=45)
                wpfPlotArticle.Plot.Legend(True, Alignment.LowerRight)
                wpfPlotArticle.Plot.YLabel("Bestand (Anzahl Platten)")
                Me.wpfPlotArticle.Plot.AxisAuto()
                wpfPlotArticle.Plot.XAxis.Grid(False)
                wpfPlotArticle.Refresh()
            End If

        Catch ex As Exception
            LogManager.logError(ex, "Artikel-Graph konnte nicht geladen werden.")
        End Try
    End Sub

    ''' <summary>
    ''' For the three line charts, moves each series' hidden marker onto the data point nearest the
    ''' mouse, shows it and sets its text to the series label and y value. Other senders and other
    ''' plot controls are ignored; errors are logged.
    ''' </summary>
    Private Sub plotAddToolTipOnMouseDown(sender As Object, e As System.Windows.Input.MouseEventArgs)
        Try

            If Not TypeOf (sender) Is ScottPlot.WpfPlot Then Exit Sub
            Dim tmpWpfPlot As ScottPlot.WpfPlot = CType(sender, ScottPlot.WpfPlot)
            ' Pixels per unit on each axis give the ratio that lets the nearest-point search
            ' measure distance in screen terms rather than raw data units.
            Dim xyRatio As Double = tmpWpfPlot.Plot.XAxis.Dims.PxPerUnit / tmpWpfPlot.Plot.YAxis.Dims.PxPerUnit
            ' Make a collection of all plots that should show ToolTops
            Dim relevantPlotList As Dictionary(Of ScatterPlot, MarkerPlot) = Nothing
            ' The chart is identified by control name, which selects the marker map filled by its
            ' plot method.
            If tmpWpfPlot.Name = wpfPlotStockRotations.Name Then
                relevantPlotList = stockRotScatterPlots
            ElseIf tmpWpfPlot.Name = wpfPlotInventoryValutionAmount.Name Then
                relevantPlotList = inventoryValScatterPlots
            ElseIf tmpWpfPlot.Name = wpfPlotInventoryValutionEuro.Name Then
                relevantPlotList = inventoryValEuroScatterPlots
            Else
                Exit Sub
            End If
            ' Update all plots that need to be adapted and add a ToolTip (MarkerPlot)
            Dim plotCounter As Integer = 0
            ' Every series gets its own marker, so one click shows one value per series at the
            ' nearest point of each.
            For Each tmpScatterPlot As ScatterPlot In relevantPlotList.Keys
                plotCounter += 1
                Dim mouseCoordinates = tmpWpfPlot.GetMouseCoordinates()
                Dim pointNearest = tmpScatterPlot.GetPointNearest(mouseCoordinates.x, mouseCoordinates.y, xyRatio)
                Dim tmpMarkerPlot As MarkerPlot = relevantPlotList.Item(tmpScatterPlot)
                tmpMarkerPlot.X = pointNearest.x
                tmpMarkerPlot.Y = pointNearest.y
                tmpMarkerPlot.IsVisible = True
                Dim tmpLegendItem = tmpScatterPlot.GetLegendItems
                ' Uses the series label when exactly one legend item exists, otherwise the generic
                ' word "Anzahl".
                tmpMarkerPlot.Text = If(tmpLegendItem.Count = 1, tmpLegendItem(0).label, "Anzahl") & ": " & pointNearest.y
                tmpWpfPlot.Refresh()

                ' The position relative to this control is used only for the debug log below.
                Dim mouseX As Double = e.GetPosition(Me).X
                Dim mouseY As Double = e.GetPosition(Me).Y

                LogManager.logDebug($"Closest point to ({mouseX}, {mouseY}) " &
                    $"is index {pointNearest.index} ({pointNearest.x}, {pointNearest.y})")
            Next
        Catch ex As Exception
            LogManager.logError(ex, "Failed to set plot tooltips.")
        End Try
    End Sub

End Class
