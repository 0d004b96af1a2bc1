' Provides a WPF tab for administering users: a user list, and for the selected user the group
' memberships, ACL entries and printer assignments (print relations). It overrides the base
' class's layout-slot properties so the inherited overview/detail editing logic drives this
' control's own grids and buttons. Loading waits until ACLManager reports the root namespace's ACL
' data as initialized: Loaded either loads at once or subscribes to ACLInitialized, and Unloaded
' unsubscribes. loadUsersAndGroups runs on the UI thread and rebuilds list sources through
' loadGUIContexts. Ribbon commands are routed by button type first, then to the base class, then
' by control name.
Imports GalveTo.ACLs
Imports GalveTo.Configs
Imports System.ComponentModel
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Threading

Public Class UCTabUsers

    ''' <summary>
    ''' Guard flag that blocks group editing and the relabelling of the disable button while list
    ''' sources are being rebound. It starts True, so these actions do nothing until the first load
    ''' clears it; loadGUIContexts sets it again for the length of each reload.
    ''' </summary>
    Private needsInitialization As Boolean = True

    ''' <summary>
    ''' Delegate type for marshalling loadUsersAndGroups onto the dispatcher thread when the ACL
    ''' event fires on another thread.
    ''' </summary>
    Public Delegate Sub loadUsersDelegate()
    ''' <summary>
    ''' Kept in a field so that AddHandler and RemoveHandler in Loaded and Unloaded always work with
    ''' the same delegate for ACLManager's ACLInitialized event.
    ''' </summary>
    Private ReadOnly aclInitializedHandler As ACLManager.ACLInitializedEventHandler = AddressOf loadUsersAndGroups

    Public Sub New()
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
        ' Wired here rather than with Handles; the same deletePrintRelation routine is also
        ' reached from the ribbon.
        AddHandler Me.BtnPrintRelDel.Click, AddressOf deletePrintRelation
        ' Forwards the base class's edit-mode change to the ucExtraF element, so that element
        ' follows the overview edit state.
        AddHandler overViewEditModeChanged, AddressOf ucExtraF.onOverViewEditModeChanged
    End Sub

    Private Sub Me_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Loads at once only when the ACL data is ready and a load is still pending. Otherwise the
        ' control waits for the event.
        If ACLManager.isACLInitialized(GalveToConfig.RootNameSpace) AndAlso needsInitialization Then
            loadUsersAndGroups()
        Else
            ' Removing the handler before adding it keeps one subscription even when Loaded fires
            ' several times, for example when the tab is shown again.
            RemoveHandler ACLManager.ACLInitialized, aclInitializedHandler
            AddHandler ACLManager.ACLInitialized, aclInitializedHandler
        End If
    End Sub

    Private Sub Me_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        ' Unsubscribes so the ACL event no longer calls into a control that has been taken out of
        ' the visual tree.
        RemoveHandler ACLManager.ACLInitialized, aclInitializedHandler
    End Sub

    ''' <summary>
    ''' Safe to call from any thread, because it re-invokes itself on the UI thread. It refreshes
    ''' the filter, the edit buttons and the list sources. The extra block runs only while the group
    ''' list is empty, which in practice means the first successful load.
    ''' </summary>
    Private Sub loadUsersAndGroups()

        'Aus anderem Thread aufgerufen
        If Not Me.Dispatcher.CheckAccess Then
            Try
                ' Invoke blocks the calling thread until the UI thread has finished the load. An
                ' interrupt of the waiting thread is swallowed, so the load is then simply
                ' skipped.
                Me.Dispatcher.Invoke(New loadUsersDelegate(AddressOf loadUsersAndGroups), DispatcherPriority.Normal)
            Catch ex As ThreadInterruptedException
            End Try
        Else
            ActualizeFilter()
            adaptEditmodeButtons()
            loadGUIContexts()

            'ActualizeFilter einmalig beim Programmstart, auch wenn die Daten noch nicht initialisert sind
            If IsNothing(lboxAllGroups) OrElse lboxAllGroups.Items.Count <= 0 Then
                ' The group search box reuses the shared search-text handler, and the group clear
                ' button reuses the clear routine overridden below.
                AddHandler txtSearchGroup.KeyUp, AddressOf TxtSearchtext_KeyDown
                AddHandler btnClearGroupSearch.Click, AddressOf Me.BtnLeftNavClearSearch_Click

                'Filtern nach aktuellem User
                If ACLManager.isACLInitialized(Me.RootNameSpace) AndAlso Not IsNothing(ACLManager.getCurrentUser(Me.RootNameSpace)) Then
                    Dim user As Users = ACLManager.getCurrentUser(Me.RootNameSpace)
                    If Not user.isGuestUser Then
                        ' Guest users get no preset, so their user list stays unfiltered. Every
                        ' other user starts with the list filtered to their own surname.
                        txtSearchUser.Text = user.surName
                    End If
                End If

                needsInitialization = False
                ' Filters a second time because the search text may have just been preset.
                ActualizeFilter()
            End If
        End If
    End Sub

    Protected Overrides Function BtnOverviewSave_Click(sender As Object, e As RoutedEventArgs) As Nullable(Of Integer)
        Dim result As Nullable(Of Integer) = MyBase.BtnOverviewSave_Click(sender, e)
        ' When the base returns Nothing, the Nullable comparison yields Nothing and is treated as
        ' False, so only a positive count of saved records triggers the reload.
        If result > 0 Then
            loadGUIContexts()
        End If
        Return result
    End Function

    Private Sub loadGUIContexts()
        ' Raised for the duration of the reload so that selectDataContext does not relabel the
        ' disable button from half-bound data.
        needsInitialization = True
        If Not IsNothing(lboxAllGroups) Then
            refreshListBoxAllGroups()
            cboxACLOperation.ItemsSource = ACLManager.ACLOperationList(Me.RootNameSpace, False)
            cboxACLResource.ItemsSource = ACLManager.ACLResourceList(Me.RootNameSpace, False)
            ' The printer assignment editor offers the paths of type "Bericht" and "Drucker".
            cboReportUNC.ItemsSource = ObjectCreationManager.getListByFilter(ObjectType.getUNCType(ObjectType.UNCTypes.Report).ID, "UNCTypeID", GetType(UNCPath), Me.RootNameSpace)
            cboPrinterUNC.ItemsSource = ObjectCreationManager.getListByFilter(ObjectType.getUNCType(ObjectType.UNCTypes.Printer).ID, "UNCTypeID", GetType(UNCPath), Me.RootNameSpace)
            ' Re-applies the current user's context once the group list has been rebuilt.
            selectDataContext(selectedUser)
        End If
        needsInitialization = False
    End Sub

    Private Sub refreshListBoxAllGroups()
        If Not IsNothing(Me.selectedUser) Then
            ' When a user is selected, the available groups exclude those the user already belongs
            ' to. With no user, every group is offered.
            lboxAllGroups.ItemsSource = ACLManager.userGroupList(Me.RootNameSpace).FindAll(Function(x) x.isUserAssignedToGroup(Me.selectedUser) = False)
        Else
            lboxAllGroups.ItemsSource = ACLManager.userGroupList(Me.RootNameSpace)
        End If
        ' Selection is keyed by userGroupID and the entries are shown by name, and this is set
        ' again on every refresh.
        lboxAllGroups.SelectedValuePath = "userGroupID"
        lboxAllGroups.DisplayMemberPath = "name"
    End Sub

    Private Sub btnCreateACLDescription_Click(sender As Object, e As RoutedEventArgs) Handles btnCreateACLDescription.Click
        If Not IsNothing(selectedACL) Then
            selectedACL.generateDescription()
        End If
    End Sub

    Protected Overrides Sub refreshContent()
        MyBase.refreshContent()
        refreshListBoxAllGroups()
        ' The main window reloads its own ACL data after a refresh, so permission changes made
        ' here take effect there too.
        If Not IsNothing(Me.GlobalWindow) AndAlso TypeOf (Me.GlobalWindow) Is frmBDEMain Then
            DirectCast(Me.GlobalWindow, frmBDEMain).reloadACL()
        End If
    End Sub

    ''' <summary>
    ''' Returns early when the group list is still empty. It logs every ACL entry of the user that
    ''' has no operation set. Outside initialization it sets the toggle button label: an inactive
    ''' user gets "Benutzer aktivieren", an active one "Benutzer deaktivieren".
    ''' </summary>
    Private Sub selectDataContext(ByRef us As Users)
        If lboxAllGroups.Items.Count = 0 Then Return
        lboxAllGroups.SelectedItems.Clear()

        If Not IsNothing(us) Then

            'ACL
            If us.ACLList.Count > 0 Then
                For Each ac As ACL In us.ACLList
                    If IsNothing(ac.aclOperation) Then
                        LogManager.logError(Nothing, "Error at User " & us.ID & ": For ACL " & ac.ID & " no ACLOperation is set.", True, True)
                    End If
                Next
            End If

            If Not needsInitialization Then
                btnOverviewDisableUser.Content = If(us.isInactive, "Benutzer aktivieren", "Benutzer deaktivieren")
            End If
        End If
    End Sub

    Public Overrides Sub ActualizeFilter()
        ' The designer has no ACL data, so filtering is skipped in design mode.
        If System.ComponentModel.DesignerProperties.GetIsInDesignMode(Me) Then Return
        MyBase.ActualizeFilter()
        Me.expanderFilter.IsExpanded = True
    End Sub

    Protected Overrides Sub BtnLeftNavClearSearch_Click(sender As Object, e As RoutedEventArgs)
        ' Clears both boxes and filters again only when at least one of them has text. When both
        ' are already empty, the filter is not re-run.
        If Not (CStr(txtSearchGroup.Text) = "" AndAlso CStr(txtSearchUser.Text) = "") Then
            txtSearchGroup.Text = ""
            txtSearchUser.Text = ""
            ActualizeFilter()
        End If
    End Sub

    Public Overrides Sub HandleRibbonButtonEvent(sender As Object, e As RoutedEventArgs)
        Try
            ' Stage one routes by ribbon button type. Stage two hands anything left unhandled to
            ' the base class. Stage three matches the button's Name case-insensitively, and only
            ' when its tag is not empty.
            If Not IsNothing(sender) AndAlso TypeOf sender Is RibbonButtonDranoLor Then
                Dim btn As RibbonButtonDranoLor = sender
                e.Handled = True

                Select Case btn.RibbonButtonType
                    Case ButtonTypeDranolor.DetailNew
                        ' A new printer assignment is created on the positions tab, so that tab is
                        ' selected before the new button is pressed.
                        Me.tabControlManageUsers.SelectedItem = Me.tbItemPositions
                        Me.pressButton(Me.BtnPrintRelNew)

                    Case ButtonTypeDranolor.OverviewCopy
                        Dim copySource As BaseClassData = Me.baseObject
                        ' Asks the base to clone the current object. When baseObject still refers
                        ' to the source afterwards, no copy exists and the copy steps below are
                        ' skipped.
                        Me.SetBaseObject(Nothing, True, True)
                        If ReferenceEquals(copySource, Me.baseObject) Then Exit Select
                        Dim user As Users = Me.baseObject
                        ' Appends the copy marker to the Windows user name and the surname, so the
                        ' copy can be told apart from the source in the list.
                        user.windowsUserName &= " (Kopie)"
                        user.surName &= " (Kopie)"
                        If Not IsNothing(Me.baseObject.ID) Then
                            ' Clears the copy's key so it no longer carries the source user's
                            ' identifier.
                            user.usersID = Nothing
                        End If
                        ' Each child collection is re-parented to the copy: it opens a nested edit
                        ' under the copy, clears its own key and points its user reference at the
                        ' copy. Assignments also drop their stored user ID.
                        For Each aclEntry As ACL In user.ACLList
                            aclEntry.BeginNestedEdit(user, False, True, False)
                            If aclEntry.aclID IsNot Nothing Then aclEntry.aclID = Nothing
                            aclEntry.users = user
                        Next
                        For Each p As PrintRelation In user.printRelationList
                            p.BeginNestedEdit(user, False, True, False)
                            If p.printRelationID IsNot Nothing Then p.printRelationID = Nothing
                            p.users = user
                        Next
                        For Each a As Assignment In user.userToGroupAssignments
                            a.BeginNestedEdit(user, False, True, False)
                            If a.assignmentID IsNot Nothing Then a.assignmentID = Nothing
                            a.usersID = Nothing
                            a.users = user
                        Next
                        e.Handled = True
                    Case ButtonTypeDranolor.OverviewDelete
                        ' Overview delete deactivates the user through the disable button rather
                        ' than removing the record.
                        Me.pressButton(Me.btnOverviewDisableUser)
                        e.Handled = True
                    Case ButtonTypeDranolor.DetailDelete
                        Me.pressButton(Me.BtnPrintRelDel)
                        e.Handled = True
                    Case ButtonTypeDranolor.OverviewEdit, ButtonTypeDranolor.OverviewSave
                        e.Handled = False
                    Case Else
                        e.Handled = False
                End Select
            End If

            If Not e.Handled Then
                MyBase.HandleRibbonButtonEvent(sender, e)
            End If

            If e.Handled Then Exit Sub
            If Not IsNothing(sender) AndAlso Not String.IsNullOrEmpty(sender.tag) Then
                If Not e.Handled Then
                    Select Case sender.Name.ToString.ToUpper
                        ' These names are matched in upper case against the sender's Name, which
                        ' is read late-bound from the Object parameter.
                        Case CStr("rbbtnUserDisableUser").ToUpper
                            Me.pressButton(Me.btnOverviewDisableUser)
                        Case CStr("rbbtnUserSettingsPrinterDelete").ToUpper
                            Me.tabControlManageUsers.SelectedItem = Me.tbItemPositions
                            Me.deletePrintRelation()
                        Case CStr("rbbtnUserSettingsACLDelete").ToUpper
                            Me.deleteACLPosition()
                        Case CStr("rbbtnUserSettingsACLs").ToUpper
                            ' Opens the selected user in a new tab page that shows its ACL view.
                            Me.openObjectTabPage(selectedUser, "ACL")
                    End Select
                End If
            End If
        Catch ex As Exception
            ' Any failure in the handler is logged instead of escaping into the ribbon.
            LogManager.logError(ex, "Aktion ausführen fehlgeschlagen", True, True)
        End Try
    End Sub

    Public Overrides Sub SetBaseObject(baseObject As BaseClassData, Optional cloneObject As Boolean = False, Optional changeTabItem As Boolean = True)
        If IsNothing(baseObject) Then
            ' With no object, such as after a new or cleared selection, the general user settings
            ' tab is shown first.
            Me.tabControlManageUsers.SelectedItem = Me.tabUserSettings
        End If
        MyBase.SetBaseObject(baseObject, cloneObject, changeTabItem)

        ' Rebuilds the available-groups list so it excludes the groups of the newly set user.
        refreshListBoxAllGroups()

        If Not IsNothing(selectedUser) Then
            If IsNothing(selectedUser.RootNameSpace) Then
                ' Users without a namespace get the configured root namespace, so the ACLManager
                ' lookups on them resolve.
                selectedUser.RootNameSpace = GalveToConfig.RootNameSpace
            End If

            If Not selectedUser.assignedToDefaultGroup Then
                ' Every user is kept in the default group of the root namespace; it is added as
                ' soon as the user is loaded into the control.
                selectedUser.addUserToGroup(ACLManager.DefaultGroup(GalveToConfig.RootNameSpace))
            End If
        End If
    End Sub

    Private Sub btnAddGroup_Click(sender As Object, e As RoutedEventArgs) Handles btnAddGroup.Click
        ' Works only when not initializing, in overview edit mode, with a user selected.
        If needsInitialization OrElse Not Me.overViewEditMode OrElse IsNothing(selectedUser) Then Exit Sub
        If lboxAllGroups.SelectedItems.Count > 0 Then
            For Each item In lboxAllGroups.SelectedItems
                If TypeOf item Is UserGroup Then
                    Dim newUserGroup As UserGroup = item
                    If Not selectedUser.assignedGroupList.Contains(newUserGroup) Then
                        ' Looks up, through the user's default indexer, the assignment for this
                        ' group, which may exist in a deleted state. An existing deleted
                        ' assignment is restored with Undelete instead of a second one being
                        ' added.
                        Dim ass As Assignment = selectedUser(newUserGroup)
                        If IsNothing(ass) Then
                            selectedUser.addUserToGroup(newUserGroup)
                        ElseIf ass.isDeleted Then
                            ass.Undelete()
                        End If
                    End If
                End If
            Next
        End If
        ' Pushes the binding value to the target again and refreshes the items, so the assigned
        ' list shows the changes. The available list's selection is then cleared.
        Dim bind As BindingExpression = BindingOperations.GetBindingExpression(lboxAssignedGroups, ItemsControl.ItemsSourceProperty)
        If Not IsNothing(bind) Then
            bind.UpdateTarget()
        End If
        lboxAssignedGroups.Items.Refresh()
        lboxAllGroups.SelectedItems.Clear()

    End Sub

    Private Sub btnRemoveGroup_Click(sender As Object, e As RoutedEventArgs) Handles btnRemoveGroup.Click
        If lboxAssignedGroups.SelectedItems.Count > 0 Then
            ' Walks backwards with a bounds check because removing a group can shrink
            ' SelectedItems during the loop.
            For i As Integer = lboxAssignedGroups.SelectedItems.Count - 1 To 0 Step -1
                If (i >= 0 AndAlso i < lboxAssignedGroups.SelectedItems.Count AndAlso TypeOf lboxAssignedGroups.SelectedItems(i) Is UserGroup) Then
                    selectedUser.removeUserFromGroup(lboxAssignedGroups.SelectedItems(i))
                End If
            Next
        End If
        ' Same re-binding as in btnAddGroup_Click, so the removed groups vanish from the view.
        Dim bind As BindingExpression = BindingOperations.GetBindingExpression(lboxAssignedGroups, ItemsControl.ItemsSourceProperty)
        If Not IsNothing(bind) Then
            bind.UpdateTarget()
        End If
        lboxAssignedGroups.Items.Refresh()
    End Sub

    Private Sub lboxAssignedGroups_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lboxAssignedGroups.SelectionChanged
        adaptGroupEditButtons()
    End Sub

    Private Sub lboxAllGroups_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lboxAllGroups.SelectionChanged
        adaptGroupEditButtons()
    End Sub

    Private Sub adaptGroupEditButtons()
        ' During initialization or outside edit mode the buttons keep their current enabled state.
        ' In edit mode, each button is enabled only while its list has a selection.
        If needsInitialization OrElse Not Me.overViewEditMode Then Exit Sub
        btnAddGroup.IsEnabled = (lboxAllGroups.SelectedItems.Count > 0)
        btnRemoveGroup.IsEnabled = (lboxAssignedGroups.SelectedItems.Count > 0)
    End Sub

    Protected Overrides Sub openHTMLEditor(sender As Object, e As RoutedEventArgs)

    End Sub

    Protected Overrides Sub SelectPositionsToOverview()
        MyBase.SelectPositionsToOverview()
        refreshListBoxAllGroups()
    End Sub

    Private Sub toggleActivateUser()
        ' Flips the active flag in a nested edit, saves at once, then refreshes the labels, the
        ' list sources and the filter, so the button text and the user list match the new state.
        Dim us As Users = Me.baseObject
        If Not IsNothing(us) Then
            us.BeginNestedEdit(Me.baseObject, False, True, False)
            us.isInactive = Not us.isInactive
            us.Save()
            selectDataContext(us)
            loadGUIContexts()
            Me.ActualizeFilter()
        End If
    End Sub

    Private Sub deletePrintRelation()
        If Not IsNothing(selectedUser) Then
            If Not IsNothing(selectedPrintRelation) Then
                ' Deleting a printer assignment turns on overview edit mode before asking for
                ' confirmation.
                Me.overViewEditMode = True
                If MessageBoxResult.OK = MessageBox.Show("Wollen Sie Druckerzuweisung Nr. " & selectedPrintRelation.ID & " löschen?", "", MessageBoxButton.OKCancel) Then
                    If Not IsNothing(selectedPrintRelation) Then
                        ' Short-circuit order: the assignment is removed from the user's list only
                        ' if Delete succeeds and the assignment has either never been saved (ID is
                        ' Nothing, so no Save call) or Save reports exactly 1 record.
                        If selectedPrintRelation.Delete AndAlso (IsNothing(selectedPrintRelation.ID) OrElse selectedPrintRelation.Save() = 1) Then
                            selectedUser.removePrintRelation(selectedPrintRelation)
                        End If
                    End If
                End If
            Else
                LogManager.logError(Nothing, "No PrintRelation selected.", True, True)
            End If
        Else
            LogManager.logError(Nothing, "Cannot delete PrintRelation, ParentObject is not set.", True, True)
        End If
    End Sub

    Private Sub deleteACLPosition()
        Try
            If Not IsNothing(selectedACL) AndAlso Not IsNothing(Me.baseObject) Then
                ' A selected ACL that is already marked deleted is reported as information and
                ' left alone.
                If selectedACL.isDeleted Then
                    LogManager.logInfo(selectedACL.translatedDocumentName & " wurde bereits gelöscht.", True, True)
                    Exit Sub
                Else
                    If Not Me.overViewEditMode Then
                        Me.overViewEditMode = True
                    End If
                    If MessageBoxResult.OK = MessageBox.Show("Wollen Sie ACL Nr. " & selectedACL.ID & " löschen?", "", MessageBoxButton.OKCancel) Then
                        ' The edit is opened under the user so that Delete and Save apply within
                        ' the user's context. The entry leaves the list and the grid refreshes
                        ' only after both succeed.
                        selectedACL.BeginEdit(Me.baseObject)
                        If selectedACL.Delete() Then
                            If selectedACL.Save() Then
                                selectedUser.ACLList.Remove(selectedACL)
                                dgACLs.Items.Refresh()
                            End If
                        End If
                        ' After confirmation, detail edit mode is left whatever the outcome of the
                        ' delete.
                        Me.detailEditMode = False
                    End If
                End If
            Else
                LogManager.logError(Nothing, "No ACL position selected.", True, True)
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Failed to delete ACL.", True, True)
        End Try
    End Sub

    Private Sub adaptEditmodeButtons()
        ' When footer buttons are hidden by system option, both buttons stay collapsed in every
        ' mode. Otherwise the disable button shows outside overview edit mode and the
        ' print-relation delete button shows inside it.
        If SystemOptionsManager.HideFooterButtons Then
            btnOverviewDisableUser.Visibility = Visibility.Collapsed
            BtnPrintRelDel.Visibility = Visibility.Collapsed
        Else
            btnOverviewDisableUser.Visibility = If(Me.overViewEditMode, Visibility.Collapsed, Visibility.Visible)
            BtnPrintRelDel.Visibility = If(Me.overViewEditMode, Visibility.Visible, Visibility.Collapsed)
            btnOverviewDisableUser.IsEnabled = Not Me.overViewEditMode
        End If
        If Me.overViewEditMode Then
            adaptGroupEditButtons()
        End If
    End Sub

    Private Sub OnOverviewEditMode() Handles Me.overViewEditModeChanged 'Binding to Event of parent class
        If TypeOf Me Is UCTabUsers Then
            adaptEditmodeButtons()
        End If
    End Sub

    Private Sub OnDetailEditMode() Handles Me.detailEditModeChanged 'Binding to Event of parent class
        ' Entering detail edit mode switches to the positions tab, because detail editing works on
        ' printer assignments. The tabs are compared by name through a late-bound call on
        ' SelectedItem.
        If Me.detailEditMode AndAlso Not (tabControlManageUsers.SelectedItem.name = tbItemPositions.Name) Then
            Me.tabControlManageUsers.SelectedItem = Me.tbItemPositions
        End If
    End Sub

    Private Sub btnCreateWinUsername_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnCreateWinUsername.Click

        If Not String.IsNullOrEmpty(selectedUser.name) AndAlso Not String.IsNullOrEmpty(selectedUser.surName) Then
            ' Builds the Windows user name from the first letter of the first name, a dot and the
            ' surname: name "Abc" with surname "Xyz" gives "A.Xyz".
            selectedUser.windowsUserName = selectedUser.name.Substring(0, 1) & "." & selectedUser.surName
        Else
            LogManager.logInfoMessageBox("Vorname und Nachname müssen angegeben werden.", "Info", True, True)
        End If
    End Sub

    ''' <summary>
    ''' The current object cast to a user, or Nothing when there is none or it is another type.
    ''' Callers check for Nothing.
    ''' </summary>
    Private ReadOnly Property selectedUser As ACLs.Users
        Get
            If Not IsNothing(Me.baseObject) AndAlso TypeOf Me.baseObject Is ACLs.Users Then
                Return DirectCast(Me.baseObject, ACLs.Users)
            End If
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' The ACL entry selected in the ACL grid, or Nothing when the grid, the selection or the item
    ''' type does not match.
    ''' </summary>
    Private ReadOnly Property selectedACL As ACL
        Get
            If Not IsNothing(dgACLs) AndAlso Not IsNothing(dgACLs.SelectedItem) AndAlso TypeOf dgACLs.SelectedItem Is ACL Then
                Return DirectCast(dgACLs.SelectedItem, ACL)
            End If
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' The print relation selected in the printer grid, or Nothing when nothing suitable is
    ''' selected.
    ''' </summary>
    Private ReadOnly Property selectedPrintRelation As PrintRelation
        Get
            If Not IsNothing(dgPrinterRelations) AndAlso Not IsNothing(dgPrinterRelations.SelectedItem) AndAlso TypeOf dgPrinterRelations.SelectedItem Is PrintRelation Then
                Return DirectCast(dgPrinterRelations.SelectedItem, PrintRelation)
            End If
            Return Nothing
        End Get
    End Property

    Public Overrides ReadOnly Property overViewType As Type
        Get
            ' Tells the base class which record type the overview list holds.
            Return GetType(ACLs.Users)
        End Get
    End Property

    Public Overrides ReadOnly Property positionType As Type
        Get
            ' Detail positions of this tab are print relations, which is why the detail buttons
            ' below map to the printer-assignment buttons.
            Return GetType(PrintRelation)
        End Get
    End Property

    Public Overrides ReadOnly Property panelLinks As Panel
        Get
            ' Each read returns a new panel that is not part of this control's visual tree.
            Return New StackPanel
        End Get
    End Property

    Public Overrides ReadOnly Property datagridOverview As RBCDataGrid
        Get
            ' The following overrides map the base class's layout slots to this control's own
            ' named elements.
            Return dgLeftContent
        End Get
    End Property

    Public Overrides ReadOnly Property datagridPositionsEdit As RBCDataGrid
        Get
            Return dgPrinterRelations
        End Get
    End Property

    Public Overrides ReadOnly Property topFilterElement As UIElement
        Get
            Return GridFilter
        End Get
    End Property

    Public Overrides ReadOnly Property expanderFilter As Expander
        Get
            ' Like panelLinks, every read yields a separate new Expander that is not part of this
            ' control's layout.
            Return New Expander
        End Get
    End Property

    Public Overrides ReadOnly Property panelFilterElements As Panel
        Get
            Return panelCurrentFilters
        End Get
    End Property

    Public Overrides ReadOnly Property textBoxSearchtext As TextBox
        Get
            ' The base search text box is the user search box; the group search box is handled
            ' separately.
            Return txtSearchUser
        End Get
    End Property

    Public Overrides ReadOnly Property buttonClearSearch As Button
        Get
            Return btnClearSearch
        End Get
    End Property

    Public Overrides ReadOnly Property buttonOverviewEdit As Button
        Get
            Return BtnOverviewEdit
        End Get
    End Property

    Public Overrides ReadOnly Property buttonOverviewCancel As Button
        Get
            Return BtnOverviewCancel
        End Get
    End Property

    Public Overrides ReadOnly Property buttonOverviewSave As Button
        Get
            Return BtnOverviewSave
        End Get
    End Property

    Public Overrides ReadOnly Property gridForDetailEditMode As List(Of Grid)
        Get
            Return New List(Of Grid) From {GridDetailEditMode}
        End Get
    End Property

    Public Overrides ReadOnly Property gridForOverviewEditMode As List(Of Grid)
        Get
            ' Both grids become editable together when overview edit mode is switched on.
            Return New List(Of Grid) From {GridOverviewEditMode1, GridOverViewEditMode2}
        End Get
    End Property

    Public Overrides ReadOnly Property overViewEditModeFirstFocus As UIElement
        Get
            ' Focus goes to the name field when overview editing starts.
            Return txtName
        End Get
    End Property

    Public Overrides ReadOnly Property detailEditModeFirstFocus As UIElement
        Get
            Return New TextBox
        End Get
    End Property

    Public Overrides ReadOnly Property expanderPositions As FrameworkElement
        Get
            ' The base expands or collapses positions through this slot, which here is the whole
            ' tab control.
            Return tabControlManageUsers
        End Get
    End Property

    Public Overrides ReadOnly Property buttonDetailNew As Button
        Get
            Return BtnPrintRelNew
        End Get
    End Property

    Public Overrides ReadOnly Property buttonDetailEdit As Button
        Get
            Return BtnPrintRelEdit
        End Get
    End Property

    Public Overrides ReadOnly Property buttonDetailCancel As Button
        Get
            Return BtnPrintRelCancel
        End Get
    End Property

    Public Overrides ReadOnly Property buttonDetailSave As Button
        Get
            Return BtnPrintRelSave
        End Get
    End Property

    Public Overrides ReadOnly Property buttonDetailCopy As Button
        Get
            Return New Button
        End Get
    End Property

    Public Overrides ReadOnly Property gridForTabControl As Grid
        Get
            Return gridGlobal
        End Get
    End Property

    Public Overrides ReadOnly Property tabControlDetails As TabControl
        Get
            Return New TabControl
        End Get
    End Property

    Public Overrides ReadOnly Property expanderOverview As Expander
        Get
            Return New Expander
        End Get
    End Property

    ''' <summary>
    ''' One converter instance shared by all instances of this control.
    ''' </summary>
    Private Shared dataToStatusImgConverter As DataToStatusImageConverter = New DataToStatusImageConverter
End Class
