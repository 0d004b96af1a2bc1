' A WPF tab for managing user groups: a tree lists the groups, and selecting one makes it the base
' object whose assigned users and ACL positions are edited. The many overrides hand the shared
' base class the controls it drives; where this tab has no matching control, a fresh unattached
' instance is returned instead. Loading waits until the ACL manager reports it is initialized,
' then binds the list and combo boxes and subscribes to edit-mode events, while
' needsInitialization keeps the user-button handlers idle until that finishes. User assignment,
' group and ACL deletion, and group copying act on the selected group and then refresh bindings or
' lists. Ribbon presses go through HandleRibbonButtonEvent, which handles this tab's cases and
' passes the rest to the base class.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media.Animation
Imports System.ComponentModel
Imports System.Threading
Imports System.Windows.Threading

Public Class UCTabUserGroup

    ''' <summary>
    ''' Used by loadGroupsAndUsers to re-invoke itself on the dispatcher thread when it is called
    ''' from another thread.
    ''' </summary>
    Public Delegate Sub loadUsersAndGroupsDelegate()

    ''' <summary>
    ''' Yields baseObject only when it is a UserGroup, and Nothing otherwise, so callers must handle
    ''' Nothing.
    ''' </summary>
    Private ReadOnly Property selectedGroup() As ACLs.UserGroup
        Get
            If Not IsNothing(baseObject) AndAlso TypeOf baseObject Is ACLs.UserGroup Then
                Return baseObject
            Else
                Return Nothing
            End If
        End Get
    End Property


    ''' <summary>
    ''' The row selected in the positions grid, but only when it is an ACL; it is Nothing if the
    ''' grid is not created yet or nothing suitable is selected.
    ''' </summary>
    Private ReadOnly Property selectedACL() As ACLs.ACL
        Get
            If Not IsNothing(dgPositionEdit) AndAlso Not IsNothing(dgPositionEdit.SelectedItem) AndAlso TypeOf (dgPositionEdit.SelectedItem) Is ACLs.ACL Then
                Return dgPositionEdit.SelectedItem
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Also used by resetOverviewFilterDeleted to fetch the group list from ObjectCreationManager.
    ''' </summary>
    Public Overrides ReadOnly Property overViewType As Type
        Get
            Return GetType(ACLs.UserGroup)
        End Get
    End Property

    Public Overrides ReadOnly Property positionType As Type
        Get
            Return GetType(ACLs.ACL)
        End Get
    End Property

    ''' <summary>
    ''' A new StackPanel is built on every read, so it is never part of the visual tree and anything
    ''' added to it is not displayed.
    ''' </summary>
    Public Overrides ReadOnly Property panelLinks As Panel
        Get
            Return (New StackPanel)
        End Get
    End Property

    Public Overrides ReadOnly Property datagridOverview As RBCDataGrid
        Get
            Return dgLeftContent
        End Get
    End Property

    Public Overrides ReadOnly Property datagridPositionsEdit As RBCDataGrid
        Get
            Return dgPositionEdit
        End Get
    End Property

    Public Overrides ReadOnly Property expanderFilter As Expander
        Get
            Return (New Expander)
        End Get
    End Property

    Public Overrides ReadOnly Property topFilterElement As UIElement
        Get
            Return GridFilter
        End Get
    End Property
    Public Overrides ReadOnly Property panelFilterElements As Panel
        Get
            Return panelCurrentFilters
        End Get
    End Property

    Public Overrides ReadOnly Property textBoxSearchtext As TextBox
        Get
            Return txtSearchGroup
        End Get
    End Property
    Public Overrides ReadOnly Property buttonClearSearch As Button
        Get
            Return New Button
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

    ''' <summary>
    ''' The base class receives a one-element list holding the grid that is toggled for detail edit
    ''' mode.
    ''' </summary>
    Public Overrides ReadOnly Property gridForDetailEditMode As List(Of Grid)
        Get
            Return New List(Of Grid) From {GridDetailEditMode}
        End Get
    End Property

    Public Overrides ReadOnly Property gridForOverviewEditMode As List(Of Grid)
        Get
            Return New List(Of Grid) From {GridOverviewEditMode}
        End Get
    End Property

    Public Overrides ReadOnly Property overViewEditModeFirstFocus As UIElement
        Get
            Return Me.txtName
        End Get
    End Property

    Public Overrides ReadOnly Property detailEditModeFirstFocus As UIElement
        Get
            Return New TextBox
        End Get
    End Property

    ' Kept, so the handlers L2 adds and the ribbon's presses reach the same buttons.
    Private ReadOnly _buttonDetailNew As New Button, _buttonDetailEdit As New Button, _buttonDetailCancel As New Button, _buttonDetailSave As New Button, _buttonDetailCopy As New Button

    Public Overrides ReadOnly Property buttonDetailNew As Button
        Get
            Return _buttonDetailNew
        End Get
    End Property

    Public Overrides ReadOnly Property buttonDetailEdit As Button
        Get
            Return _buttonDetailEdit
        End Get
    End Property

    Public Overrides ReadOnly Property buttonDetailCancel As Button
        Get
            Return _buttonDetailCancel
        End Get
    End Property

    Public Overrides ReadOnly Property buttonDetailSave As Button
        Get
            Return _buttonDetailSave
        End Get
    End Property

    Public Overrides ReadOnly Property buttonDetailCopy As Button
        Get
            Return _buttonDetailCopy
        End Get
    End Property

    Public Overrides ReadOnly Property tabControlDetails As TabControl
        Get
            Return New TabControl
        End Get
    End Property

    ''' <summary>
    ''' The base class gets the tab control here, typed as FrameworkElement, rather than an
    ''' Expander.
    ''' </summary>
    Public Overrides ReadOnly Property expanderPositions As FrameworkElement
        Get
            Return tabControlManageGroups
        End Get
    End Property

    Public Overrides ReadOnly Property expanderOverview As Expander
        Get
            Return New Expander
        End Get
    End Property

    Public Overrides ReadOnly Property gridForTabControl As Grid
        Get
            Return Me.gridGlobal
        End Get
    End Property

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub

    ''' <summary>
    ''' True until loading has finished; loadGUIContexts sets it True again while it rebinds the
    ''' lists, so btnAddUser and adaptGroupEditButtons do nothing during that time.
    ''' </summary>
    Private needsInitialization As Boolean = True


    ''' <summary>
    ''' If the ACL manager is already initialized and loading is still pending, loading runs now; if
    ''' it is not initialized yet, loading is deferred to the ACLInitialized event; if both are
    ''' done, nothing happens.
    ''' </summary>
    Private Sub UCTabConfiguration_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Ihr Code für das Laden des Tabs  

        If Not DesignerProperties.GetIsInDesignMode(Me) Then

            ' Returning here skips both the load and the event subscription for this Loaded event.
            If Not Me.IsVisible Then
                'avoid a worst case situation: if a UCTab Control is inside another UCTab Control.
                Exit Sub
            End If


            If ACLs.ACLManager.isACLInitialized(Configs.GalveToConfig.RootNameSpace) AndAlso needsInitialization Then
                loadGroupsAndUsers()
            ElseIf Not ACLs.ACLManager.isACLInitialized(Configs.GalveToConfig.RootNameSpace) Then
                AddHandler ACLs.ACLManager.ACLInitialized, AddressOf loadGroupsAndUsers
            End If

        End If

    End Sub


    ''' <summary>
    ''' May be reached from the ACLInitialized event on a non-UI thread, so it first checks
    ''' dispatcher access before touching any control.
    ''' </summary>
    Private Sub loadGroupsAndUsers()
        If Not DesignerProperties.GetIsInDesignMode(Me) Then
            If Not Me.Dispatcher.CheckAccess Then
                'avoid the warning 
                '"This type of CollectionView does not support changes to its SourceCollection from a thread different from the Dispatcher thread" 
                'when selecting an object in OrganisationTree from a different thread than the GUI-Thread
                Try
                    ' If the sleep is interrupted, the exception is swallowed and the Invoke below
                    ' is skipped, so no load happens on that call.
                    System.Threading.Thread.Sleep(100)
                    ' Invoke is synchronous; the re-entered call has dispatcher access and takes
                    ' the Else branch.
                    Me.Dispatcher.Invoke(New loadUsersAndGroupsDelegate(AddressOf loadGroupsAndUsers), System.Windows.Threading.DispatcherPriority.Normal)
                Catch ex As System.Threading.ThreadInterruptedException

                End Try
            Else
                ' Button states are adjusted on every call, even when the tree is already filled
                ' and loading is skipped.
                adaptEditmodeButtons()
                ' An empty tree serves as the load-once guard: once loadGUIContexts binds groups
                ' into treeGroups, later calls only adjust the buttons.
                If IsNothing(Me.treeGroups) OrElse Me.treeGroups.Items.Count <= 0 Then
                    Me.expTreeView.IsExpanded = False
                    Me.loadGUIContexts()


                    ' These subscriptions are made inside the guard, so they are added only on
                    ' calls that actually load the lists.
                    AddHandler L1OverViewTabContent.overViewEditModeChanged, AddressOf adaptEditmodeButtons
                    AddHandler L1OverViewTabContent.detailEditModeChanged, AddressOf handleDetailEditModeChanged
                    AddHandler txtSearchGroup.KeyDown, AddressOf TxtSearchtext_KeyDown
                    needsInitialization = False
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Depth-first search for the container of o. ContainerFromItem returns Nothing for items whose
    ''' containers are not generated, for example collapsed branches, so those subtrees are skipped.
    ''' Example: for an item two levels deep, the top-level lookup misses, the loop finds its
    ''' parent's container and the recursive call on that container returns the match. Nothing is
    ''' returned when no level contains it.
    ''' </summary>
    Public Function FindTviFromObjectRecursive(ByRef ic As ItemsControl,
                                                ByRef o As Object) As TreeViewItem

        'Search for the object model in first level children (recursively)
        Dim tvi As TreeViewItem = ic.ItemContainerGenerator.ContainerFromItem(o)
        If tvi IsNot Nothing Then Return tvi

        'Loop through user object model
        For Each i In ic.Items

            'Get the TreeViewItem associated with the iterated object model
            Dim tvi2 As TreeViewItem = ic.ItemContainerGenerator.ContainerFromItem(i)
            If tvi2 Is Nothing Then Continue For

            'Search in this user object models TreeViewItem
            tvi = FindTviFromObjectRecursive(tvi2, o)
            If tvi IsNot Nothing Then Return tvi
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Binds the user list, the operation, resource and superior combo boxes and the group tree to
    ''' the ACL manager's lists for RootNameSpace.
    ''' </summary>
    Private Sub loadGUIContexts()
        If Not DesignerProperties.GetIsInDesignMode(Me) Then
            needsInitialization = True

            If Not IsNothing(lboxAllUsers) Then
                Me.lboxAllUsers.ItemsSource = ACLs.ACLManager.userList(RootNameSpace, True)
                ' Selections expose userGroupID as their value, and each user is shown by
                ' fullName.
                Me.lboxAllUsers.SelectedValuePath = "userGroupID"
                Me.lboxAllUsers.DisplayMemberPath = "fullName"


                Me.cboxACLOperation.ItemsSource = ACLs.ACLManager.ACLOperationList(RootNameSpace, False)
                Me.cboxACLResource.ItemsSource = ACLs.ACLManager.ACLResourceList(RootNameSpace, False)
                Me.cboxSuperior.ItemsSource = ACLs.ACLManager.userGroupList(RootNameSpace)

                ' On first load selectedGroup is usually Nothing, in which case selectDataContext
                ' does nothing.
                selectDataContext(selectedGroup)
            End If

            If Not IsNothing(treeGroups) Then
                Me.treeGroups.ItemsSource = ACLs.ACLManager.userGroupList(RootNameSpace)
                ' The tree's SelectedValue becomes the group's name.
                Me.treeGroups.SelectedValuePath = "name"
            End If

            needsInitialization = False
        End If
    End Sub

    ''' <summary>
    ''' Does not set a DataContext: for a group and a non-empty user list it clears the user
    ''' selection and logs an error for each of the group's ACLs that has no operation. With no
    ''' group or an empty list it does nothing.
    ''' </summary>
    Private Sub selectDataContext(ByRef group As ACLs.UserGroup)
        If Not IsNothing(group) AndAlso Me.lboxAllUsers.Items.Count <> 0 Then

            Me.lboxAllUsers.SelectedItems.Clear()

            If group.ACLList.Count > 0 Then
                For Each p As ACLs.ACL In group.ACLList
                    If IsNothing(p.aclOperation) Then
                        LogManager.logError(Nothing, "Error at Group " & group.ID & ": For ACL " & p.ID & " no ACLOperation is set.", True, True)
                    End If
                Next
            End If

        End If

    End Sub

    ''' <summary>
    ''' Selecting a group makes it the base object, so selectedGroup and the bound details follow
    ''' it, and the operation and resource lists are reloaded from the ACL manager on each
    ''' selection.
    ''' </summary>
    Private Sub treeGroups_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object)) Handles treeGroups.SelectedItemChanged
        If Not IsNothing(treeGroups.SelectedItem) Then
            Dim g As ACLs.UserGroup = treeGroups.SelectedItem
            Me.baseObject = TryCast(treeGroups.SelectedItem, BaseClassData)

            Me.cboxACLOperation.ItemsSource = ACLs.ACLManager.ACLOperationList(RootNameSpace, False)
            Me.cboxACLResource.ItemsSource = ACLs.ACLManager.ACLResourceList(RootNameSpace, False)

        End If
    End Sub

    ''' <summary>
    ''' Only acts after loading, in overview edit mode, with a group selected; otherwise the click
    ''' is ignored.
    ''' </summary>
    Private Sub btnAddUser_Click(sender As Object, e As RoutedEventArgs) Handles btnAddUser.Click
        If Not Me.needsInitialization AndAlso Me.overViewEditMode AndAlso Not IsNothing(selectedGroup) Then
            Try
                If Me.lboxAllUsers.SelectedItems.Count > 0 Then

                    Dim user As ACLs.Users

                    For Each selectedUser In lboxAllUsers.SelectedItems

                        If TypeOf selectedUser Is ACLs.Users Then

                            user = selectedUser
                            ' Users already listed in the group are skipped. Otherwise the user's
                            ' existing assignment to the group is looked up through the default
                            ' indexer: none means a new assignment, a deleted one is undeleted,
                            ' and a live one is left alone.
                            If Not user.assignedGroupList.Contains(selectedGroup) Then
                                Dim assi As ACLs.Assignment = user(selectedGroup)
                                If IsNothing(assi) Then
                                    selectedGroup.addUserToGroup(user)
                                Else
                                    If assi.isDeleted Then
                                        assi.Undelete()
                                    End If
                                End If
                            End If
                        End If

                    Next

                    ' Clearing the selection raises SelectionChanged, which re-runs
                    ' adaptGroupEditButtons and disables the add button again.
                    lboxAllUsers.SelectedItems.Clear()
                End If

                ' The assigned-users list is re-read from its binding source so new or undeleted
                ' assignments appear; this also runs when no user was selected.
                Dim usersBinding As BindingExpression = System.Windows.Data.BindingOperations.GetBindingExpression(lboxAssignedUsers, ItemsControl.ItemsSourceProperty)

                If Not IsNothing(usersBinding) Then
                    usersBinding.UpdateTarget()
                End If
            Catch ex As Exception
                LogManager.logError(ex, "Failed to add user to group", True, True)
            End Try
        End If
    End Sub

    Private Sub lboxAssignedUsers_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lboxAssignedUsers.SelectionChanged
        Me.adaptGroupEditButtons()
    End Sub

    Private Sub lboxAllusers_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lboxAllUsers.SelectionChanged
        Me.adaptGroupEditButtons()
    End Sub

    ''' <summary>
    ''' Leaving edit mode does not touch the add and remove buttons; they are only re-evaluated when
    ''' entering it.
    ''' </summary>
    Private Sub OnOverviewEditMode() Handles Me.overViewEditModeChanged
        If Me.overViewEditMode Then
            adaptGroupEditButtons()
        End If
    End Sub


    ''' <summary>
    ''' The group tree is locked while a group is being edited so the selection cannot change
    ''' mid-edit, and the assignment lists are editable only in edit mode.
    ''' </summary>
    Private Sub adaptEditmodeButtons()

        Me.treeGroups.IsEnabled = Not Me.overViewEditMode
        Me.lboxAssignedACLs.IsEnabled = Me.overViewEditMode
        Me.lboxAssignedUsers.IsEnabled = Me.overViewEditMode
        ' With footer buttons hidden, the New and Delete buttons are collapsed rather than
        ' toggled.
        If SystemOptionsManager.HideFooterButtons Then
            btnGroupNew.Visibility = Visibility.Collapsed
            BtnOverviewDelete.Visibility = Visibility.Collapsed
        Else
            btnGroupNew.IsEnabled = Not Me.overViewEditMode
            BtnOverviewDelete.IsEnabled = Me.overViewEditMode
        End If

        If Me.overViewEditMode Then
            Me.adaptGroupEditButtons()
        End If

    End Sub


    ''' <summary>
    ''' Add is enabled only with users picked in the full list, and remove only with users picked in
    ''' the assigned list; outside edit mode or before loading the buttons keep their current state.
    ''' </summary>
    Private Sub adaptGroupEditButtons()

        If Not Me.needsInitialization AndAlso Me.overViewEditMode Then

            Me.btnAddUser.IsEnabled = Me.lboxAllUsers.SelectedItems.Count > 0
            Me.btnRemoveUser.IsEnabled = Me.lboxAssignedUsers.SelectedItems.Count > 0

        End If

    End Sub

    ''' <summary>
    ''' Re-reads the assigned-users binding source and then refreshes the list's view so item
    ''' changes are redrawn.
    ''' </summary>
    Private Sub updateListBoxBindings()
        Dim usersBinding As BindingExpression = System.Windows.Data.BindingOperations.GetBindingExpression(lboxAssignedUsers, ItemsControl.ItemsSourceProperty)

        If Not IsNothing(usersBinding) Then
            usersBinding.UpdateTarget()
        End If

        Me.lboxAssignedUsers.Items.Refresh()

    End Sub


    Private Sub btnRemoveUser_Click(sender As Object, e As RoutedEventArgs) Handles btnRemoveUser.Click
        Try
            If Me.lboxAssignedUsers.SelectedItems.Count > 0 Then
                ' The index is rechecked against the current count on every pass, since removing a
                ' user can shrink SelectedItems while the loop runs; going from the end keeps the
                ' remaining lower indices valid.
                For i As Integer = Me.lboxAssignedUsers.SelectedItems.Count - 1 To 0 Step -1
                    If i >= 0 AndAlso i < Me.lboxAssignedUsers.SelectedItems.Count AndAlso TypeOf Me.lboxAssignedUsers.SelectedItems(i) Is ACLs.Users Then
                        selectedGroup.removeUserFromGroup(Me.lboxAssignedUsers.SelectedItems(i))
                    End If
                Next

                Me.lboxAssignedUsers.SelectedItems.Clear()

            End If
            ' Refreshes the view so removed users disappear even though the bound collection
            ' object is the same.
            Me.lboxAssignedUsers.Items.Refresh()

        Catch ex As Exception
            LogManager.logError(ex, "Failed to remove user from group", True, True)
        End Try
    End Sub

    Public Overrides Sub HandleRibbonButtonEvent(sender As Object, e As RoutedEventArgs)
        Try
            If Not IsNothing(sender) AndAlso TypeOf sender Is RibbonButtonDranoLor Then

                Dim rb As RibbonButtonDranoLor = sender

                ' Marked handled up front; the Case Else branch resets this so unknown button
                ' types fall through to the base class.
                e.Handled = True

                Select Case rb.RibbonButtonType
                    Case ButtonTypeDranolor.OverviewCopy
                        ' SetBaseObject with cloneObject is expected to replace baseObject with a
                        ' copy; if the reference is unchanged, no copy was made and the remaining
                        ' steps are skipped.
                        Dim copySource As BaseClassData = baseObject
                        Me.SetBaseObject(Nothing, cloneObject:=True)
                        If ReferenceEquals(copySource, baseObject) Then Exit Select

                        Dim g As ACLs.UserGroup = baseObject
                        ' For example a group named Admins becomes "Admins (Kopie)".
                        g.name = g.name + " (Kopie)"

                        ' Clearing the IDs of the group, its ACLs and its assignments makes them
                        ' be saved as new records instead of overwriting the originals.
                        If Not IsNothing(baseObject.ID) Then
                            g.userGroupID = Nothing
                        End If

                        For Each p As ACLs.ACL In g.ACLList
                            p.BeginNestedEdit(g, False, True, False)
                            If p.aclID.HasValue Then
                                p.aclID = Nothing
                            End If
                            ' Each copied ACL is re-pointed to the clone so it no longer belongs
                            ' to the source group.
                            p.userGroup = g

                        Next
                        For Each p As ACLs.Assignment In g.userToGroupAssignments
                            p.BeginNestedEdit(g, False, True, False)
                            If p.assignmentID.HasValue Then
                                p.assignmentID = Nothing
                            End If
                            ' Assignments lose their reference ID and point to the cloned group
                            ' object instead, so saving ties them to the new group.
                            p.referencedID = Nothing
                            p.referencedObject = g
                        Next

                        e.Handled = True

                    Case ButtonTypeDranolor.OverviewNew
                        Me.SetBaseObject(Nothing)

                    Case ButtonTypeDranolor.OverviewEdit
                        Me.pressButton(BtnOverviewEdit)

                    Case ButtonTypeDranolor.OverviewSave
                        Me.pressButton(BtnOverviewSave)

                    Case ButtonTypeDranolor.OverviewCancel
                        Me.pressButton(BtnOverviewCancel)

                    Case ButtonTypeDranolor.OverviewDelete
                        Me.pressButton(BtnOverviewDelete)

                    Case ButtonTypeDranolor.DetailDelete
                        Me.deleteACLPosition()

                    Case Else
                        e.Handled = False
                End Select


            End If

            ' Only cases this tab did not handle reach the base class; anything handled by either
            ' ends the method here.
            If e.Handled = False Then
                MyBase.HandleRibbonButtonEvent(sender, e)
            End If
            If e.Handled Then
                Exit Sub
            End If

            ' Reached only for buttons nobody handled: the ACL settings button, matched by name
            ' case-insensitively and needing a non-empty Tag, opens the ACL page for the selected
            ' group.
            If Not IsNothing(sender) AndAlso Not String.IsNullOrEmpty(sender.tag) AndAlso Not e.Handled AndAlso sender.Name.ToString.ToUpper = "rbbtnGroupSettingsACLs".ToUpper Then
                Me.openObjectTabPage(Me.selectedGroup, "ACL")
            End If


        Catch ex As Exception
            LogManager.logError(ex, "Aktion ausführen fehlgeschlagen", True, True)
        End Try
    End Sub


    ''' <summary>
    ''' Locks the group tree while a detail position is being edited.
    ''' </summary>
    Private Sub handleDetailEditModeChanged(editMode As Boolean)
        Me.treeGroups.IsEnabled = Not editMode
    End Sub

    Public Overrides Sub ActualizeFilter()
        MyBase.ActualizeFilter()
    End Sub


    ''' <summary>
    ''' A group can only be deleted when it has no members and no ACLs; otherwise a message states
    ''' the blocking count, e.g. "3 Mitglieder". Deletion also requires confirming the dialog.
    ''' </summary>
    Protected Overrides Sub BtnOverviewDelete_Click(sender As Object, e As RoutedEventArgs)
        Try

            If Me.selectedGroup.assignedUserList.Count > 0 Then
                LogManager.logInfoMessageBox("Gruppe kann nicht gelöscht werden, da sie " & Me.selectedGroup.assignedUserList.Count & " Mitglieder hat.", "Info", True, True)
            ElseIf Me.selectedGroup.ACLList.Count > 0 Then
                LogManager.logInfoMessageBox("Gruppe kann nicht gelöscht werden, da sie " & Me.selectedGroup.ACLList.Count & " ACLs zugeordnet hat.", "Info", True, True)

            ElseIf MessageBoxResult.OK = MessageBox.Show("Soll die Gruppe " + Me.selectedGroup.name + " unwideruflich gelöscht werden?", "Gruppe löschen", MessageBoxButton.OKCancel) Then

                Me.baseObject.BeginEdit(Me.baseObject)
                Me.baseObject.Delete()

                ' A Save result of 0 or more counts as success; only then is the overview reloaded
                ' and the superior list rebuilt without the deleted group.
                If Me.baseObject.Save >= 0 Then
                    ' refresh list.

                    resetOverviewFilterDeleted()

                    cboxSuperior.ItemsSource = ACLs.ACLManager.userGroupList(RootNameSpace)
                End If
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Failed to delete Usergroup.", True, True)
        End Try

    End Sub


    ''' <summary>
    ''' After the base refresh, the main window's ACL data is reloaded so its menu reflects changed
    ''' group rights.
    ''' </summary>
    Protected Overrides Sub refreshContent()
        MyBase.refreshContent()

        'refresh Menu
        If Not IsNothing(GlobalWindow) AndAlso TypeOf GlobalWindow Is frmBDEMain Then
            DirectCast(GlobalWindow, frmBDEMain).reloadACL()
        End If


    End Sub

    ''' <summary>
    ''' Fetches a fresh group list and resets the overview, including its unfiltered list, so a
    ''' deleted group no longer shows even after filters change.
    ''' </summary>
    Private Sub resetOverviewFilterDeleted()


        Dim ocl As List(Of BaseClassData)
        ocl = ObjectCreationManager.getObjectList(overViewType, RootNameSpace, False, False, False)
        Me.ReSetOverview(ocl, resetUnfilteredList:=True)

    End Sub

    Protected Overrides Sub BtnLeftNavClearSearch_Click(sender As Object, e As RoutedEventArgs)
        ' The filter is only re-run when at least one search box had text.
        If txtSearchGroup.Text <> "" OrElse txtSearchUser.Text <> "" Then
            txtSearchGroup.Text = ""
            txtSearchUser.Text = ""
            ActualizeFilter()
        End If
    End Sub

    ''' <summary>
    ''' Deletes the ACL selected in the positions grid of the current group, after confirmation.
    ''' </summary>
    Private Sub deleteACLPosition()
        Try
            If Not IsNothing(Me.baseObject) AndAlso Not IsNothing(selectedACL) Then

                ' An ACL already marked deleted is reported and left alone.
                If selectedACL.isDeleted Then
                    LogManager.logInfo(selectedACL.translatedDocumentName + " wurde bereits gelöscht.", True, True)
                    Exit Sub
                End If

                ' Deleting a position switches the overview into edit mode first.
                If Not overViewEditMode Then
                    overViewEditMode = True
                End If


                If MessageBoxResult.OK = MessageBox.Show("Wollen Sie ACL Nr. " & selectedACL.ID & " löschen?", "ACL löschen", MessageBoxButton.OKCancel) Then
                    selectedACL.BeginEdit(Me.baseObject)
                    ' The ACL is dropped from the group's positions only when Delete succeeds and
                    ' Save returns a value other than 0.
                    If selectedACL.Delete() Then
                        If selectedACL.Save <> 0 Then
                            Me.baseObject.removePositionItem(selectedACL)
                        End If
                    End If

                    ' After a confirmed dialog, detail edit mode is switched off whatever the
                    ' outcome of Delete and Save.
                    detailEditMode = False

                End If

            Else
                LogManager.logError(Nothing, "No ACL position selected.", True, True)

            End If
        Catch ex As Exception
            LogManager.logError(ex, "Failed to delete ACL.", True, True)
        End Try

    End Sub

    ''' <summary>
    ''' If the base save returns Nothing, the comparison is not True and the superior list is not
    ''' rebuilt.
    ''' </summary>
    Protected Overrides Function BtnOverviewSave_Click(sender As Object, e As RoutedEventArgs) As Integer?
        Dim res As Integer? = MyBase.BtnOverviewSave_Click(sender, e)

        If res >= 0 Then
            ' Rebuilds the superior-group choices so a newly saved or renamed group can be picked.
            cboxSuperior.ItemsSource = ACLs.ACLManager.userGroupList(RootNameSpace)
        End If

        Return res
    End Function

    Private Sub btnCreateACLDescription_Click(sender As Object, e As RoutedEventArgs) Handles btnCreateACLDescription.Click

        If Not IsNothing(selectedACL) Then
            ' Generates the description of the selected ACL; without a selected ACL the click does
            ' nothing.
            selectedACL.generateDescription()
        End If
    End Sub

    Private Sub btnGroupNew_Click(sender As Object, e As RoutedEventArgs) Handles btnGroupNew.Click
        ' Starts a new group the same way as the ribbon's OverviewNew case.
        Me.SetBaseObject(Nothing)
    End Sub

    Private Sub btnClearUserSearch_Click(sender As Object, e As RoutedEventArgs) Handles btnClearUserSearch.Click
        ' Unlike the shared clear-search handler, this re-runs the filter even when the box was
        ' already empty.
        Me.txtSearchUser.Text = ""
        ActualizeFilter()
    End Sub

    Private Sub btnClearGroupSearch_Click(sender As Object, e As RoutedEventArgs) Handles btnClearGroupSearch.Click
        Me.txtSearchGroup.Text = ""
        ActualizeFilter()
    End Sub
End Class
