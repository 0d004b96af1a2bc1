Imports GalveTo.Configs

''' <summary>
''' Main window: the ribbon on top, a button per page on the left, the tab pages in a left and a
''' right area. Pages open by tag (CreateTabContent); their headers ask it to close, move or
''' detach them. Ribbon clicks go to the page selected last.
''' </summary>
Public Class frmBDEMain
    Implements IfrmMain

    Private activeTabControl As TabControl
    ''' <summary>
    ''' The full tag each open page was opened with last, kept for GalveToConfig.LastTabs.
    ''' </summary>
    Private lastTabTags As New Dictionary(Of String, String)

    Public Sub New()
        InitializeComponent()
        activeTabControl = tabCtrlLeft
        Application.Current.MainWindow = Me
        Application.Current.ShutdownMode = ShutdownMode.OnMainWindowClose

        For Each pageTag As String In BDETabManager.PageTypes().Keys
            Dim btnPage As New Button With {.Content = pageTag, .Tag = pageTag, .Margin = New Thickness(2)}
            AddHandler btnPage.Click, Sub(sender, e) CreateTabContent(CStr(CType(sender, Button).Tag))
            spPages.Children.Add(btnPage)
        Next
    End Sub

    Private Sub frmBDEMain_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ribbonMain.rbbtnDashboardChangeAuto.IsChecked = GalveToConfig.ShowDashboard
        showRibbonTabs()

        If GalveToConfig.ShowLastTabs AndAlso Not String.IsNullOrEmpty(GalveToConfig.LastTabs) Then
            For Each lastTag As String In GalveToConfig.LastTabs.Split("|"c)
                CreateTabContent(If(GalveToConfig.ShowLastTabFilters, lastTag, BDETabManager.parseTag(lastTag, Nothing)))
            Next
        End If
        If GalveToConfig.ShowDashboard Then CreateTabContent("Dashboard")
    End Sub

    Private Sub frmBDEMain_Closing(sender As Object, e As ComponentModel.CancelEventArgs) Handles Me.Closing
        Dim openTags As IEnumerable(Of String) = allTabItems().Select(Function(ti) If(lastTabTags.ContainsKey(CStr(ti.Tag)), lastTabTags(CStr(ti.Tag)), CStr(ti.Tag)))
        GalveToConfig.saveLastTabs(String.Join("|", openTags))
    End Sub

    ''' <summary>
    ''' Reloads the permissions after users or groups were changed.
    ''' </summary>
    Public Sub reloadACL()
        ACLs.ACLManager.InitializeACL(GalveToConfig.RootNameSpace)
        If ACLControl.ACLController.isInitialized(GalveToConfig.RootNameSpace) Then ACLControl.ACLController.initialize(GalveToConfig.RootNameSpace)
    End Sub

#Region "IfrmMain"

    ''' <summary>
    ''' Opens the page of the object ("TabPage=&lt;tag or type&gt;;&lt;type&gt;ID=&lt;id&gt;") and hands the object on.
    ''' </summary>
    Public Function OpenTabPage(objectToOpen As BaseClassData, tag As String) As Boolean Implements IfrmMain.OpenTabPage
        If IsNothing(objectToOpen) Then Return False
        Dim typeName As String = objectToOpen.GetType().Name
        Return CreateTabContent("TabPage=" & If(String.IsNullOrEmpty(tag), typeName, tag) & ";" & typeName & "ID=" & objectToOpen.ID, objectToOpen)
    End Function

    ''' <summary>
    ''' Opens or reuses the page a tag names, sets its filters and shows the given record.
    ''' </summary>
    Public Function CreateTabContent(tag As String, Optional objectToSet As BaseClassData = Nothing) As Boolean Implements IfrmMain.CreateTabContent
        Try
            Dim filters As List(Of FilterManager.Filter) = Nothing
            Dim tabPage As TabItem = openPage(BDETabManager.parseTag(tag, filters))
            If IsNothing(tabPage) Then Return False
            lastTabTags(CStr(tabPage.Tag)) = tag

            If filters.Count > 0 Then
                If TypeOf tabPage.Content Is BaseTabGalveTo Then
                    CType(tabPage.Content, BaseTabGalveTo).SetFilters(filters, False)
                ElseIf TypeOf tabPage.Content Is L1OverViewTabContent Then
                    CType(tabPage.Content, L1OverViewTabContent).SetFilters(filters, False)
                End If
            End If
            If Not IsNothing(objectToSet) AndAlso TypeOf tabPage.Content Is L1OverViewTabContent Then
                CType(tabPage.Content, L1OverViewTabContent).SetBaseObject(objectToSet)
            End If
            Return True
        Catch ex As Exception
            LogManager.logError(ex, "Seite '" & tag & "' konnte nicht geöffnet werden.", True, True)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Closes the page holding the given content (the content may sit deeper inside the page).
    ''' </summary>
    Public Sub CloseMyTab(tabContent As FrameworkElement) Implements IfrmMain.CloseMyTab
        Dim element As DependencyObject = tabContent
        While Not IsNothing(element)
            If TypeOf element Is TabItem AndAlso TypeOf CType(element, TabItem).Header Is UCTabHeaderBDE Then
                CType(CType(element, TabItem).Header, UCTabHeaderBDE).closeThisTab()
                Exit Sub
            End If
            element = LogicalTreeHelper.GetParent(element)
        End While
    End Sub

    ''' <summary>
    ''' The ribbon tabs of a page tag; without a tag, those of the selected page. Nothing if none.
    ''' </summary>
    Public Function GetMyRibbonTabs(tag As String) As List(Of RibbonTabDranoLor) Implements IfrmMain.GetMyRibbonTabs
        If String.IsNullOrEmpty(tag) Then
            Dim tabPage As TabItem = selectedTabItem()
            If IsNothing(tabPage) Then Return Nothing
            tag = CStr(tabPage.Tag)
        End If
        Return ribbonMain.GetRibbonTabsByTag(tag)
    End Function

    ''' <summary>
    ''' Opens the page named by the Tag of the sender ("TabPage=...").
    ''' </summary>
    Public Sub OpenRelatedTabPage(sender As Object, e As RoutedEventArgs) Implements IfrmMain.OpenRelatedTabPage
        Dim element As FrameworkElement = TryCast(sender, FrameworkElement)
        If Not IsNothing(element) AndAlso Not IsNothing(element.Tag) Then CreateTabContent(element.Tag.ToString())
    End Sub

#End Region

#Region "Tab pages"

    Private Function openPage(pageTag As String) As TabItem
        Dim pageTypes As Dictionary(Of String, Type) = BDETabManager.PageTypes()
        If String.IsNullOrEmpty(pageTag) OrElse Not pageTypes.ContainsKey(pageTag) Then
            LogManager.logDebug("Keine Seite für '" & pageTag & "'.", True, Nothing)
            Return Nothing
        End If
        pageTag = pageTypes.Keys.First(Function(k) k.Equals(pageTag, StringComparison.OrdinalIgnoreCase))

        Dim tabPage As TabItem = allTabItems().FirstOrDefault(Function(ti) CStr(ti.Tag) = pageTag)
        If IsNothing(tabPage) Then
            Dim header As New UCTabHeaderBDE(pageTag, pageTag) With {.TabLocation = BDETabManager.TabLocation.Left}
            Dim newPage As New TabItem With {.Header = header, .Tag = pageTag, .Content = Activator.CreateInstance(pageTypes(pageTag))}
            AddHandler header.TabClosed, Sub(closedTag) removeTabItem(newPage)
            AddHandler header.eventTabControlRequest, AddressOf handleTabControlRequest
            tabCtrlLeft.Items.Add(newPage)
            tabPage = newPage
        End If

        tabPage.IsSelected = True
        Dim owner As Window = Window.GetWindow(tabPage)
        If TypeOf owner Is frmBDEDetached Then
            owner.Activate()
        Else
            activeTabControl = CType(tabPage.Parent, TabControl)
            showRibbonTabs()
        End If
        Return tabPage
    End Function

    ''' <summary>
    ''' Every page of this window, of both areas and of the detached windows.
    ''' </summary>
    Private Function allTabItems() As List(Of TabItem)
        Dim pages As List(Of TabItem) = tabCtrlLeft.Items.OfType(Of TabItem)().Concat(tabCtrlRight.Items.OfType(Of TabItem)()).ToList()
        For Each detached As frmBDEDetached In Application.Current.Windows.OfType(Of frmBDEDetached)()
            pages.AddRange(detached.tabCtrlDetached.Items.OfType(Of TabItem)())
        Next
        Return pages
    End Function

    Private Function selectedTabItem() As TabItem
        Return If(TryCast(activeTabControl.SelectedItem, TabItem), If(TryCast(tabCtrlLeft.SelectedItem, TabItem), TryCast(tabCtrlRight.SelectedItem, TabItem)))
    End Function

    Private Sub removeTabItem(tabPage As TabItem)
        Dim owner As TabControl = TryCast(tabPage.Parent, TabControl)
        If IsNothing(owner) Then Exit Sub
        owner.Items.Remove(tabPage)
        lastTabTags.Remove(CStr(tabPage.Tag))
        closeEmptyDetachedWindow(owner)
        updateTabAreas()
    End Sub

    Private Sub moveTabItem(tabPage As TabItem, target As TabControl, location As BDETabManager.TabLocation)
        Dim owner As TabControl = TryCast(tabPage.Parent, TabControl)
        If Not IsNothing(owner) Then owner.Items.Remove(tabPage)
        CType(tabPage.Header, UCTabHeaderBDE).TabLocation = location
        target.Items.Add(tabPage)
        tabPage.IsSelected = True
        If Not IsNothing(owner) Then closeEmptyDetachedWindow(owner)
        updateTabAreas()
    End Sub

    ''' <summary>
    ''' Puts a page of a detached window back into the left area.
    ''' </summary>
    Friend Sub dockTabItem(tabPage As TabItem)
        moveTabItem(tabPage, tabCtrlLeft, BDETabManager.TabLocation.Left)
    End Sub

    Private Sub closeEmptyDetachedWindow(owner As TabControl)
        Dim detached As frmBDEDetached = TryCast(Window.GetWindow(owner), frmBDEDetached)
        If Not IsNothing(detached) AndAlso owner.Items.Count = 0 Then detached.Close()
    End Sub

    Private Sub handleTabControlRequest(ByRef requestedAction As TabControlRequest, ByRef tabPage As TabItem)
        Dim page As TabItem = tabPage
        Dim owner As TabControl = If(IsNothing(page), Nothing, TryCast(page.Parent, TabControl))
        If IsNothing(owner) Then Exit Sub

        Select Case requestedAction
            Case TabControlRequest.CloseOtherTabs
                For Each otherPage As TabItem In owner.Items.OfType(Of TabItem)().Where(Function(ti) ti IsNot page).ToList()
                    CType(otherPage.Header, UCTabHeaderBDE).closeThisTab()
                Next
            Case TabControlRequest.MoveTab
                moveTabItem(page, tabCtrlRight, BDETabManager.TabLocation.Right)
            Case TabControlRequest.DetachTab
                Dim detached As New frmBDEDetached(Me) With {.Title = CStr(page.Tag)}
                moveTabItem(page, detached.tabCtrlDetached, BDETabManager.TabLocation.DetachedSingle)
                detached.Show()
            Case TabControlRequest.UnDetachTab
                dockTabItem(page)
        End Select
    End Sub

    ''' <summary>
    ''' The right area takes room only while it holds pages.
    ''' </summary>
    Private Sub updateTabAreas()
        Dim hasRightPages As Boolean = tabCtrlRight.Items.Count > 0
        colRight.Width = If(hasRightPages, New GridLength(1, GridUnitType.Star), New GridLength(0))
        splitRight.Visibility = If(hasRightPages, Visibility.Visible, Visibility.Collapsed)
        If Not hasRightPages Then activeTabControl = tabCtrlLeft
        showRibbonTabs()
    End Sub

#End Region

#Region "Ribbon"

    Private Sub tabCtrl_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles tabCtrlLeft.SelectionChanged, tabCtrlRight.SelectionChanged
        ' Selectors inside the pages raise this event too.
        If e.OriginalSource IsNot sender Then Exit Sub
        activeTabControl = CType(sender, TabControl)
        showRibbonTabs()
    End Sub

    Private Sub tabCtrl_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs) Handles tabCtrlLeft.PreviewMouseDown, tabCtrlRight.PreviewMouseDown
        If activeTabControl IsNot sender Then
            activeTabControl = CType(sender, TabControl)
            showRibbonTabs()
        End If
    End Sub

    ''' <summary>
    ''' Shows the ribbon tabs of the selected page, the Start tab when it has none.
    ''' </summary>
    Private Sub showRibbonTabs()
        Dim ribbonTabs As List(Of RibbonTabDranoLor) = GetMyRibbonTabs(Nothing)
        If IsNothing(ribbonTabs) OrElse ribbonTabs.Count = 0 Then ribbonTabs = New List(Of RibbonTabDranoLor) From {ribbonMain.DefaultRibbonTab}
        ribbonMain.hideRibbonTabs()
        For Each ribbonTab As RibbonTabDranoLor In ribbonTabs
            ribbonTab.Visibility = Visibility.Visible
        Next
        ribbonTabs(0).IsSelected = True
    End Sub

    ''' <summary>
    ''' Hands a ribbon click to the selected page; each page class has its own HandleRibbonButtonEvent.
    ''' </summary>
    Private Sub ribbonMain_RibbonButtonClickRequested(sender As Object, e As RoutedEventArgs) Handles ribbonMain.RibbonButtonClickRequested
        Dim tabPage As TabItem = selectedTabItem()
        If IsNothing(tabPage) OrElse IsNothing(tabPage.Content) Then Exit Sub
        Try
            Dim content As Object = tabPage.Content
            content.HandleRibbonButtonEvent(sender, e)
        Catch ex As MissingMemberException
            LogManager.logDebug(CStr(tabPage.Tag) & " hat keine Aktionen für das Menüband.", True, Nothing)
        End Try
    End Sub

#End Region

End Class
