' Provides a WPF tab base in which a grid lists every non-deleted record of `overViewType`, and
' the selected record drives a positions/detail area, a filter expander and footer buttons.
' Subclasses supply those parts through abstract properties. `Init` runs on `Initialized` and
' wires the handlers. It then calls `InitDataGrid`, either at once or when the ACLs are ready, to
' load the list into `dgvOverview`, bind it to the grid and hand it to the `FilterManager`. Grid
' selection flows through `SelectPositionsToOverview` into `baseObject`, whose setter rebinds the
' positions area. Edit-mode overrides and button handlers toggle grids, buttons and expanders,
' then queue `SetTabHeaders` at idle priority so the enabled tabs match the current edit state.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Reflection
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading
Imports GalveTo.ACLControl
Imports GalveTo.ACLs
Imports GalveTo.Configs
Imports GalveTo.DBs

Public MustInherit Class L3DranoLorTabContent
    Inherits L2DetailTabContent

#Region "Events"

    ''' <summary>
    ''' Shared event, so every subscriber hears a raise from any tab instance. It is raised only
    ''' from the scroll handler, when reaching the bottom of the overview loads no additional rows.
    ''' </summary>
    Public Shared Event progressMessageEvent(ByRef msg As DBs.DataBaseManager.ProgressMessage)

#End Region

#Region "Fields"

    ''' <summary>
    ''' Backing value for `messAroundWithExpanders`. `TabSelectionChanged` sets it to False around
    ''' the `Deactivate...EditMode` calls, so re-applying the current mode on a tab switch does not
    ''' expand or collapse the overview or positions expanders.
    ''' </summary>
    Private _messAroundWithExpanders As Boolean = True
    ''' <summary>
    ''' These backing fields are not assigned in this class, so the overridable properties below
    ''' return Nothing unless a subclass overrides them. Code that uses the date pickers,
    ''' import/export buttons or `topFilterElement` therefore checks them for Nothing first.
    ''' </summary>
    Private _datagridPositionsReadOnly As RBCDataGrid
    Private _labelForErrorMsg As Label
    Private _buttonFilterDay As Button
    Private _buttonFilterMonth As Button
    Private _buttonFilterYear As Button
    Private _topFilterElement As UIElement
    Private _datePickerFrom As DatePicker
    Private _datePickerTo As DatePicker
    Private _buttonImportPosition As Button
    Private _buttonExportDocument As Button
    Private _buttonImportDocument As Button


    ''' <summary>
    ''' Elements that `Init` collapses when Read on the Cost resource is not granted. `Init` reads
    ''' the list once, so a subclass must fill it (through the overridable property) before
    ''' `Initialized` fires. Entries of other types than column, Control, TextBlock, StackPanel or
    ''' WrapPanel are left as they are.
    ''' </summary>
    Private _UIElementsRequiringReadCost As List(Of Object) = New List(Of Object)

    ''' <summary>
    ''' `InitDataGrid` reads this flag after loading the data and calls `ActualizeFilter` again when
    ''' it is set.
    ''' </summary>
    Protected dgvOverviewPendingFilter As Boolean = False 'Set True if a filter is attempted before dgvOverview is initialized. Contains the intent to filter dgvOverview.

    Protected config As IConfig

    ''' <summary>
    ''' `ReSetOverview` replaces this collection with a new sorted instance, while
    ''' `refreshDgvOverview` edits it in place. After either change the grid's `ItemsSource` is
    ''' reassigned, because the grid does not follow a replaced field by itself.
    ''' </summary>
    Public WithEvents dgvOverview As ObservableCollection(Of BaseClassData) = New ObservableCollection(Of BaseClassData)

    ''' <summary>
    ''' Lazy caches filled by the `ribbonbuttonsByType` and `buttonsByType` properties, which
    ''' rebuild them only while they are empty.
    ''' </summary>
    Private _ribbonButtonsByType As Dictionary(Of ButtonTypeDranolor, RibbonButtonDranoLor)
    Private _buttonsByType As Dictionary(Of ButtonTypeDranolor, ButtonDranolor)

    ''' <summary>
    ''' Each concrete tab returns its own visual parts here. `Init` dereferences the overview grid,
    ''' tab control, filter and overview expanders, search box and clear button without checks, so
    ''' these must already exist when `Initialized` fires. `expanderPositions` may be any
    ''' FrameworkElement; the Expander-specific behaviour applies only when it really is an
    ''' Expander.
    ''' </summary>
    Public MustOverride ReadOnly Property datagridOverview As RBCDataGrid
    Public MustOverride ReadOnly Property tabControlDetails As TabControl
    Public MustOverride ReadOnly Property expanderFilter As Expander
    Public MustOverride ReadOnly Property expanderPositions As FrameworkElement
    Public MustOverride ReadOnly Property expanderOverview As Expander
    Public MustOverride ReadOnly Property panelFilterElements As Panel
    Public MustOverride ReadOnly Property textBoxSearchtext As TextBox
    Public MustOverride ReadOnly Property buttonClearSearch As Button
    Public MustOverride ReadOnly Property gridForTabControl As Grid
    Public MustOverride ReadOnly Property panelLinks As Panel

    ''' <summary>
    ''' Read by the `Activate`/`Deactivate` edit-mode overrides to decide whether they may change
    ''' `expanderOverview` and the positions expander.
    ''' </summary>
    Protected Overridable ReadOnly Property messAroundWithExpanders As Boolean
        Get
            Return _messAroundWithExpanders
        End Get
    End Property

    Public Overridable ReadOnly Property datagridPositionsReadOnly As RBCDataGrid
        Get
            Return _datagridPositionsReadOnly
        End Get
    End Property

    Public Overridable ReadOnly Property labelForErrorMsg As Label
        Get
            Return _labelForErrorMsg
        End Get
    End Property

    Public Overridable ReadOnly Property buttonFilterDay As Button
        Get
            Return _buttonFilterDay
        End Get
    End Property

    Public Overridable ReadOnly Property buttonFilterMonth As Button
        Get
            Return _buttonFilterMonth
        End Get
    End Property

    Public Overridable ReadOnly Property buttonFilterYear As Button
        Get
            Return _buttonFilterYear
        End Get
    End Property

    Public Overridable ReadOnly Property topFilterElement As UIElement
        Get
            Return _topFilterElement
        End Get
    End Property

    Public Overridable ReadOnly Property datePickerFrom As DatePicker
        Get
            Return _datePickerFrom
        End Get
    End Property

    Public Overridable ReadOnly Property datePickerTo As DatePicker
        Get
            Return _datePickerTo
        End Get
    End Property

    Public Overridable ReadOnly Property buttonImportPosition As Button
        Get
            Return _buttonImportPosition
        End Get
    End Property

    Public Overridable ReadOnly Property buttonExportDocument As Button
        Get
            Return _buttonExportDocument
        End Get
    End Property

    Public Overridable ReadOnly Property buttonImportDocument As Button
        Get
            Return _buttonImportDocument
        End Get
    End Property

    Protected Overridable ReadOnly Property UIElementsRequiringReadCost As List(Of Object)
        Get
            Return _UIElementsRequiringReadCost
        End Get
    End Property

    ''' <summary>
    ''' Assigning Nothing disables the positions area and clears its `DataContext`. Any other value
    ''' enables it and sets `DataContext` first to Nothing and then to the object. Setting a
    ''' dependency property to its current value raises no change, so the reset makes bindings
    ''' re-evaluate even when the same instance is assigned again.
    ''' </summary>
    Public Overrides Property baseObject As BaseClassData
        Get
            Return _baseObject
        End Get
        Set(value As BaseClassData)
            If IsNothing(value) Then
                expanderPositions.IsEnabled = False
                _baseObject = Nothing
                expanderPositions.DataContext = Nothing
            Else
                expanderPositions.IsEnabled = True
                _baseObject = value
                expanderPositions.DataContext = Nothing
                expanderPositions.DataContext = _baseObject
            End If
        End Set
    End Property

#End Region

#Region "Initialization"

    Public Sub New()
        MyBase.New()
        ' The configuration is fetched in the constructor, so it is available before `Init` runs.
        config = ConfigManager.getConfig(RootNameSpace)
    End Sub

    ''' <summary>
    ''' `Init` is tied to `Initialized`, so the XAML content behind the abstract properties exists
    ''' when the handlers are attached.
    ''' </summary>
    Private Sub UCTab_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        Init()
    End Sub

    ''' <summary>
    ''' `FindResource` throws when a key is missing, so both filter-button resources must be
    ''' reachable from this control. The order below matters: the `FilterManager` must exist before
    ''' `InitDataGrid` can hand it the list, and the saved column layout is applied last, once the
    ''' columns exist.
    ''' </summary>
    Protected Overrides Sub Init()
        MyBase.Init()
        Dim tmpDataTemplate As Object = Me.FindResource("Dranolor.Filter.Button.DataTemplate")
        Dim tmpStyle As Object = Me.FindResource("Dranolor.Filter.Button.Style")

        dgvOverview = New ObservableCollection(Of BaseClassData)
        If Not IsNothing(dgvOverview) Then
            ' The `FilterManager` is anchored on `topFilterElement` when a subclass provides one
            ' and on `expanderFilter` otherwise. Its filter controls are placed in
            ' `panelFilterElements`.
            filterMng = New FilterManager(Me, If(Not IsNothing(topFilterElement), topFilterElement, expanderFilter), panelFilterElements, RootNameSpace, tmpStyle, tmpDataTemplate, False)
        Else
            LogManager.logError(Nothing, "FilterManager konnte nicht initialisiert werden, da der Dataview nicht geladen wurde.", True, True)
        End If
        expanderPositions.IsEnabled = False

        ' Attached to `KeyUp`, so the search runs on key release. The handler either waits for
        ' Return or filters on every key, depending on the configuration.
        AddHandler textBoxSearchtext.KeyUp, AddressOf TxtSearchtext_KeyDown
        AddHandler datagridOverview.SelectionChanged, AddressOf datagridOverview_SelectionChanged
        AddHandler datagridOverview.Loaded, AddressOf datagridOverview_Loaded
        AddHandler datagridOverview.MouseDoubleClick, AddressOf datagridOverview_DoubleClick
        AddHandler datagridPositionsEdit.MouseDoubleClick, AddressOf datagridPosition_DoubleClick
        ' First scroll hook, on the grid's routed `ScrollChangedEvent`. `InitDataGrid` and
        ' `TabSelectionChanged` later move it onto the inner ScrollViewer once that exists in the
        ' visual tree.
        datagridOverview.AddHandler(ScrollViewer.ScrollChangedEvent, New ScrollChangedEventHandler(AddressOf datagridOverview_Scrollchanged))

        If Not IsNothing(datePickerFrom) AndAlso Not IsNothing(datePickerTo) Then
            AddHandler datePickerFrom.SelectedDateChanged, AddressOf DatePickerFrom_SelectedDateChanged
            AddHandler datePickerTo.SelectedDateChanged, AddressOf DatePickerTo_SelectedDateChanged
        End If
        AddHandler textBoxSearchtext.GotFocus, AddressOf TxtSearchtext_GotFocus
        AddHandler buttonClearSearch.Click, AddressOf BtnLeftNavClearSearch_Click
        If Not IsNothing(buttonImportDocument) Then
            AddHandler buttonImportDocument.Click, AddressOf BtnImportDocument_Click
        End If
        If Not IsNothing(buttonImportPosition) Then
            AddHandler buttonImportPosition.Click, AddressOf BtnImportDocumentPos
        End If
        If Not IsNothing(buttonExportDocument) Then
            AddHandler buttonExportDocument.Click, AddressOf BtnExportDocument
        End If
        AddHandler expanderOverview.Expanded, AddressOf ExpTopNavOverview_Expanded
        AddHandler expanderOverview.Collapsed, AddressOf ExpTopNavOverview_Collapsed
        tabControlDetails.InvalidateMeasure()
        tabControlDetails.InvalidateVisual()
        ' Deferred to `SystemIdle` so the row heights are measured before the positions grid's
        ' MaxHeight is computed from them.
        Dispatcher.BeginInvoke(New InWrongThreadDelegate(AddressOf gridForTabControl_SizeChanged), DispatcherPriority.SystemIdle)
        If IsNothing(TryCast(expanderPositions, Expander)) Then
            AddHandler New Expander().Expanded, AddressOf ExpDetails_Expanded
            AddHandler New Expander().Collapsed, AddressOf ExpDetails_Collapsed
        Else
            AddHandler CType(expanderPositions, Expander).Expanded, AddressOf ExpDetails_Expanded
            AddHandler CType(expanderPositions, Expander).Collapsed, AddressOf ExpDetails_Collapsed
        End If
        AddHandler expanderFilter.Collapsed, AddressOf ExpFilter_Collapsed
        AddHandler expanderFilter.Expanded, AddressOf ExpFilter_Expanded
        AddHandler tabControlDetails.SelectionChanged, AddressOf TabSelectionChanged

        ' Loading depends on ACL data. If it is not ready yet, `InitDataGrid` runs later from
        ' `ACLInitialized`, possibly on another thread, which `InitDataGrid` marshals back to the
        ' UI thread.
        If ACLManager.isACLInitialized(RootNameSpace) Then
            InitDataGrid()
        Else
            AddHandler ACLManager.ACLInitialized, AddressOf InitDataGrid
        End If

        ' All three footer buttons are collapsed here, and the edit-mode overrides check the same
        ' option again so they do not bring the buttons back.
        If SystemOptionsManager.HideFooterButtons Then
            If Not IsNothing(buttonExportDocument) Then buttonExportDocument.Visibility = Visibility.Collapsed
            If Not IsNothing(buttonImportDocument) Then buttonImportDocument.Visibility = Visibility.Collapsed
            If Not IsNothing(buttonImportPosition) Then buttonImportPosition.Visibility = Visibility.Collapsed
        End If

        If UIElementsRequiringReadCost.Count > 0 Then
            If Not ACLController.IsGranted(ACLOperation.ACLOperationType.Read, ACLResource.ACLFunctionalResource.Cost, Configs.GalveToConfig.RootNameSpace) Then
                For Each elm In UIElementsRequiringReadCost
                    ' `DataGridColumn` is not a UIElement, so it is matched first. The
                    ' `IsAssignableFrom` test covers every Control subclass. TextBlock and the two
                    ' panel types are not Controls and need their own checks; other panels such as
                    ' Grid are not collapsed.
                    If TypeOf elm Is DataGridColumn Then
                        CType(elm, DataGridColumn).Visibility = Visibility.Collapsed
                    ElseIf GetType(Control).IsAssignableFrom(elm.GetType) Then
                        CType(elm, Control).Visibility = Visibility.Collapsed
                    ElseIf TypeOf elm Is TextBlock Then
                        CType(elm, TextBlock).Visibility = Visibility.Collapsed
                    ElseIf TypeOf elm Is StackPanel Or TypeOf elm Is WrapPanel Then
                        CType(elm, Panel).Visibility = Visibility.Collapsed
                    End If
                Next
            End If
        End If
        ' Column widths and order are applied only here, which is why a stored or reset layout
        ' takes effect the next time the tab is opened.
        loadDataGridDimensions()
    End Sub

    ''' <summary>
    ''' Can be raised by `ACLInitialized` from a background thread. In that case it re-runs
    ''' synchronously on the dispatcher thread through `Invoke` and returns. An interrupt while
    ''' waiting is swallowed, and the load is then skipped for that call.
    ''' </summary>
    Protected Overridable Sub InitDataGrid()
        If Not Dispatcher.CheckAccess Then
            Try
                Dispatcher.Invoke(New InWrongThreadDelegate(AddressOf InitDataGrid))
            Catch ex As ThreadInterruptedException
            End Try
            Return
        End If

        If IsNothing(dgvOverview) Then
            LogManager.logError(Nothing, "Der Datagridview für die Übersicht musste neu angelegt werden, obwohl er bereits existieren sollte! Die Filterung ist jetzt nicht möglich.", True, True)
        End If

        ' The first load passes True as the third argument of `getObjectList`, and later loads
        ' pass False. `_isDataInitialized` also lets `TabReloaded` reload only after this first
        ' load.
        If Not _isDataInitialized Then
            Me.ReSetOverview(ObjectCreationManager.getObjectList(overViewType, RootNameSpace, True, False, False), True)
            _isDataInitialized = True
        Else
            Me.ReSetOverview(ObjectCreationManager.getObjectList(overViewType, RootNameSpace, False, False, False), True)
        End If

        ' Subscribed after the initial load so that objects added or changed elsewhere are merged
        ' into the list by `refreshDgvOverview`. The list and single-object overloads are matched
        ' by the event signatures.
        AddHandler ObjectCreationManager.ObjectAddedOrChanged, AddressOf refreshDgvOverview
        AddHandler ObjectCreationManager.ObjectListAddedOrChanged, AddressOf refreshDgvOverview
        If Me.dgvOverviewPendingFilter Then
            ActualizeFilter()
        End If

        ' Clears the position selection, then moves the inner-ScrollViewer scroll hook off the
        ' grid.
        datagridPositionsEdit.SelectedIndex = -1
        Dim sv As ScrollViewer = VisualTreeHelpers.FindChild(Of ScrollViewer)(datagridOverview)
        If Not IsNothing(sv) Then
            datagridOverview.RemoveHandler(ScrollViewer.ScrollChangedEvent, New ScrollChangedEventHandler(AddressOf datagridOverview_Scrollchanged))
            AddHandler sv.ScrollChanged, AddressOf datagridOverview_Scrollchanged
        End If

        ' `SelectPositionsToOverview` returns at once while `initialization` is True. Clearing the
        ' flag first and then setting `SelectedIndex` to -1 and back to 0 forces a
        ' `SelectionChanged`, so the first row becomes `baseObject` even when index 0 was already
        ' selected.
        initialization = False
        datagridOverview.SelectedIndex = -1
        datagridOverview.SelectedIndex = 0
        DeactivateOverviewEditMode()
        DeactivateDetailEditMode()
    End Sub
#End Region

#Region "Overview"

    ''' <summary>
    ''' Three paths. A given object is shown. Nothing with `cloneObject` copies the current record
    ''' after a confirmation. Nothing otherwise creates a blank instance of `overViewType`. If the
    ''' current record is modified, the user must answer Yes to discard it; No leaves everything,
    ''' including the tab selection, untouched.
    ''' </summary>
    Public Overrides Sub SetBaseObject(baseObject As BaseClassData, Optional cloneObject As Boolean = False, Optional changeTabItem As Boolean = True)
        If Not IsNothing(Me.baseObject) AndAlso Me.baseObject.isModified Then
            ' Prompt the user whether to discard changes or cancel operation
            Dim messageBoxText As String = "Der aktuelle Datensatz wurde geändert. Wenn Sie diese Aktion durchführen, wird der Datensatz verworfen. Möchten Sie fortfahren?"
            Dim caption As String = Me.baseObject.translatedDocumentName & " - Änderungen verwerfen?"
            Dim result As MessageBoxResult = MessageBox.Show(messageBoxText, caption, MessageBoxButton.YesNo, MessageBoxImage.Exclamation)

            If result = MessageBoxResult.No Then
                Exit Sub
            End If
        End If

        ' Index 1 is the second tab of the detail tab control. The overview selection is cleared
        ' so the shown record is not tied to a grid row.
        If changeTabItem Then tabControlDetails.SelectedIndex = 1
        datagridOverview.SelectedIndex = -1

        If Not IsNothing(baseObject) Then
            Me.baseObject = baseObject
            ' Temporary objects, and objects flagged for editing while the tab is not yet in
            ' overview edit mode, open edit mode immediately through the edit-button handler.
            If baseObject.isTempObject OrElse (baseObject.editMode AndAlso Not overViewEditMode) Then
                BtnOverViewEdit_Click(Nothing, Nothing)
            End If
        Else
            If cloneObject AndAlso Not IsNothing(Me.baseObject) Then
                If MessageBox.Show("Möchten Sie den Datensatz " & Me.baseObject.translatedDocumentName & " wirklich kopieren?", "Datensatz kopieren?", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.No Then
                    LogManager.logDebug("BDUPrompt copy object [NO]: " & Me.baseObject.translatedDocumentName, True, Nothing)
                    Exit Sub
                Else
                    LogManager.logDebug("BDUPrompt copy object [YES]: " & Me.baseObject.translatedDocumentName, True, Nothing)
                End If
                ' The clone replaces the current record. `CreateNewGUIObject` is optional per
                ' type, so a NotImplementedException from it is ignored and the clone is edited as
                ' it is.
                Me.baseObject = Me.baseObject.Clone
                Dim newText As String = "Kopie von " & Me.baseObject.translatedDocumentName
                Try
                    Me.baseObject.CreateNewGUIObject(True)
                Catch ex As NotImplementedException

                End Try
                BtnOverViewEdit_Click(Nothing, Nothing)
            Else
                ' `Activator.CreateInstance` needs a public parameterless constructor on
                ' `overViewType`. `AcceptedChanges` is forwarded to the global handler before edit
                ' mode starts and before `CreateNewGUIObject` initialises the blank object.
                Me.baseObject = CType(Activator.CreateInstance(overViewType), BaseClassData)
                AddHandler Me.baseObject.AcceptedChanges, AddressOf GlobalEventHandler.HandleAcceptedChanges
                BtnOverViewEdit_Click(Nothing, Nothing)
                Try
                    If Not IsNothing(Me.baseObject) Then Me.baseObject.CreateNewGUIObject(True)
                Catch ex As NotImplementedException

                End Try
            End If
        End If
    End Sub
    ''' <summary>
    ''' Merges objects announced by `ObjectCreationManager` into the overview. Only the first
    ''' element's type is checked against `overViewType`, then all items are merged. Example: a list
    ''' holding A (already at index 3) and B (new) first replaces A at index 3, then inserts B at
    ''' index 0, leaving A at index 4.
    ''' </summary>
    Protected Sub refreshDgvOverview(addedObjectList As List(Of BaseClassData))
        Try
            If Not IsNothing(addedObjectList) AndAlso addedObjectList.Count > 0 Then
                If addedObjectList(0).GetType() = overViewType Then
                    If Not Dispatcher.CheckAccess Then
                        Try
                            ' Re-enters this overload on the UI thread with the same list and
                            ' exits this call; an interrupt while waiting is swallowed.
                            Dispatcher.Invoke(New InWrongThreadDelegateBaseObjectList(AddressOf refreshDgvOverview), addedObjectList)
                        Catch ex As ThreadInterruptedException
                        End Try
                        Exit Sub
                    End If

                    For Each bcd In addedObjectList
                        ' `Contains`/`IndexOf` rely on `BaseClassData` equality. A match is
                        ' overwritten in place (a Replace notification), and anything else is
                        ' inserted at the top, not at its ID position.
                        If Me.dgvOverview.Contains(bcd) Then
                            ''refresh content
                            Me.dgvOverview(Me.dgvOverview.IndexOf(bcd)) = bcd
                        Else
                            Me.dgvOverview.Insert(0, bcd)
                        End If
                    Next

                    ' The `FilterManager` gets the merged list as its new unfiltered base, and
                    ' `ItemsSource` is reset through Nothing so the grid rebuilds its rows from
                    ' the changed collection.
                    If Not IsNothing(Me.filterMng) Then Me.filterMng.resetUnFilteredList(Me.dgvOverview.ToList())
                    Me.datagridOverview.ItemsSource = Nothing
                    Me.datagridOverview.ItemsSource = Me.dgvOverview

                End If

            End If
        Catch ex As Exception
            LogManager.logError(ex, "Failed in refreshDgvOverview (handleObjectAddedOrChanged", True, True)
        End Try
    End Sub
    ''' <summary>
    ''' Single-object twin of the list overload, with the same type check, thread hop,
    ''' replace-or-insert-at-top merge and grid rebind. A Nothing argument fails on `GetType` and
    ''' ends up in the logged catch.
    ''' </summary>
    Protected Sub refreshDgvOverview(addedObject As BaseClassData)
        Try
            If addedObject.GetType() = overViewType Then
                If Not Dispatcher.CheckAccess Then
                    Try
                        Dispatcher.Invoke(New InWrongThreadDelegateBaseObject(AddressOf refreshDgvOverview), addedObject)
                    Catch ex As ThreadInterruptedException
                    End Try
                    Exit Sub
                End If
                If Me.dgvOverview.Contains(addedObject) Then
                    ''refresh content
                    Me.dgvOverview(Me.dgvOverview.IndexOf(addedObject)) = addedObject
                Else
                    Me.dgvOverview.Insert(0, addedObject)
                End If

                If Not IsNothing(Me.filterMng) Then
                    Me.filterMng.resetUnFilteredList(Me.dgvOverview.ToList())
                End If
                Me.datagridOverview.ItemsSource = Nothing
                Me.datagridOverview.ItemsSource = Me.dgvOverview

            End If

        Catch ex As Exception
            LogManager.logError(ex, "Failed in refreshDgvOverview (handleObjectAddedOrChanged", True, True)
        End Try

    End Sub
    ''' <summary>
    ''' Replaces the whole overview. When called off the UI thread it re-invokes itself with the
    ''' list only, so `resetUnfilteredList` falls back to True there. Deleted records are dropped
    ''' and the rest sorted by ID descending; Nullable comparison ranks Nothing lowest, so IDs 5,
    ''' Nothing, 9 become 9, 5, Nothing.
    ''' </summary>
    Public Overridable Sub ReSetOverview(listOverview As List(Of BaseClassData), Optional resetUnfilteredList As Boolean = True)
        If Not Dispatcher.CheckAccess Then
            Try
                Dispatcher.Invoke(New reSetOverviewDelegate(AddressOf ReSetOverview), listOverview)
            Catch ex As ThreadInterruptedException
            End Try
            Exit Sub
        End If

        Dim filteredOverview As List(Of BaseClassData) = listOverview.FindAll(Function(x As BaseClassData) Not x.isDeleted)

        Me.dgvOverview = New ObservableCollection(Of BaseClassData)(filteredOverview.AsEnumerable.OrderByDescending(Function(x) x.ID))

        ' With `resetUnfilteredList` False, the `FilterManager` keeps filtering its previous base
        ' list.
        If resetUnfilteredList AndAlso Not IsNothing(Me.filterMng) Then
            Me.filterMng.resetUnFilteredList(Me.dgvOverview.ToList())
        End If

        ' An unsaved edit blocks the rebind. OK cancels the edit through the cancel button before
        ' the grid is rebound; Cancel exits here.
        If Not IsNothing(Me.baseObject) AndAlso Me.overViewEditMode Then
            If MessageBox.Show("Sie haben die vorherige Verarbeitung des Dokuments " & Me.baseObject.translatedDocumentName & " noch nicht abgeschlossen." _
                       & "Wenn Sie fortfahren, wird die vorherige Bearbeitung abgebrochen.", "Dokument wurde noch nicht gespeichert.", _
                       MessageBoxButton.OKCancel, MessageBoxImage.Exclamation) = MessageBoxResult.OK Then
                pressButton(Me.buttonOverviewCancel)
            Else
                Exit Sub
            End If
        End If


        ' Selecting index 0 fires `SelectionChanged`, which loads the top record into
        ' `baseObject`.
        Me.datagridOverview.ItemsSource = Me.dgvOverview
        Me.datagridOverview.SelectedIndex = 0
    End Sub
    ''' <summary>
    ''' Handle Change of selected item in pos overview
    ''' reload position list if necessary
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overridable Sub SelectPositionsToOverview()
        ' Skipped while `initialization` is True; `InitDataGrid` triggers the first call after
        ' clearing the flag.
        If Me.initialization Then Exit Sub
        Dim selectedIndex As Integer = Me.datagridOverview.SelectedIndex
        ' `And` evaluates both sides, but the `OrElse` only reads `ID` when `baseObject` exists.
        ' An empty grid clears a saved or absent record, but keeps an unsaved new record (no ID)
        ' on screen.
        If Not Me.datagridOverview.HasItems And (IsNothing(Me.baseObject) OrElse Me.baseObject.ID.HasValue) Then
            Me.baseObject = Nothing
            Exit Sub
        Else
            If selectedIndex >= 0 AndAlso Me.datagridOverview.Items.Count <> 0 Then
                ' Moving to a different row during overview edit needs confirmation. OK cancels
                ' the edit before switching; Cancel exits and leaves `baseObject` on the edited
                ' record.
                If Not IsNothing(Me.baseObject) AndAlso Not Object.Equals(Me.datagridOverview.Items(selectedIndex), Me.baseObject) AndAlso Me.overViewEditMode Then
                    If MessageBox.Show("Sie haben die vorherige Verarbeitung des Dokuments " & Me.baseObject.translatedDocumentName & " noch nicht abgeschlossen." _
                                   & "Wenn Sie fortfahren, wird die vorherige Bearbeitung abgebrochen.", "Dokument wurde noch nicht gespeichert.", _
                                   MessageBoxButton.OKCancel, MessageBoxImage.Exclamation) = MessageBoxResult.OK Then
                        pressButton(Me.buttonOverviewCancel)
                    Else
                        Exit Sub
                    End If

                End If
                ' The row object becomes the current record, and the ribbon is adapted to it.
                Me.baseObject = CType(Me.datagridOverview.Items(selectedIndex), BaseClassData)
                adaptRibbonMenu()
            End If

        End If
    End Sub
    ''' <summary>
    ''' No-op in the designer. Otherwise it collapses the filter panel, then filters, or records the
    ''' wish when the `FilterManager` does not exist yet, and re-syncs `baseObject` with the
    ''' resulting selection.
    ''' </summary>
    Public Overrides Sub ActualizeFilter()
        If DesignerProperties.GetIsInDesignMode(Me) Then
            Exit Sub
        End If

        Me.expanderFilter.IsExpanded = False

        If Not IsNothing(Me.filterMng) Then
            Me.filterMng.Actualize(False)
        Else
            Me.dgvOverviewPendingFilter = True
        End If

        SelectPositionsToOverview()

    End Sub

    ''' <summary>
    ''' Reloads only after the first load has happened, with the same arguments as the later loads
    ''' in `InitDataGrid`.
    ''' </summary>
    Public Overrides Sub TabReloaded()
        If Me._isDataInitialized Then
            Me.ReSetOverview(ObjectCreationManager.getObjectList(overViewType, RootNameSpace, False, False, False), True)
        End If
    End Sub

    Protected Sub TxtSearchtext_GotFocus(sender As Object, e As RoutedEventArgs)
        LeftNavFilterGotFocus(Me.textBoxSearchtext)
    End Sub

    Protected Sub TxtSearchtext_KeyDown(sender As Object, e As KeyEventArgs)
        ' With the Return-key option, other keys only edit the text. Without it, every key release
        ' refilters.
        If Configs.GalveToConfig.ReturnKeyToStartSearch Then
            If e.Key = Key.Return Then ActualizeFilter()
        Else
            ActualizeFilter()
        End If

    End Sub

    Protected Sub DatePickerTo_SelectedDateChanged(sender As Object, e As SelectionChangedEventArgs)
        ' Date changes made while `initialization` is set do not trigger validation or filtering.
        If initialization Then Exit Sub
        CheckSelectedDates()
        ActualizeFilter()
    End Sub

    Protected Sub DatePickerFrom_SelectedDateChanged(sender As Object, e As SelectionChangedEventArgs)
        If initialization Then Exit Sub
        CheckSelectedDates()
        ActualizeFilter()
    End Sub

    ''' <summary>
    ''' Opens edit mode on a double-click inside a data row of the overview, only outside edit mode.
    ''' Path hits are ignored. The visual parent must be a `DataGridRow` or `ContentPresenter` (cell
    ''' content). `Handled` stops a repeat action from the bubbling event.
    ''' </summary>
    Protected Sub datagridOverview_DoubleClick(sender As Object, e As RoutedEventArgs)
        If Not e.Handled AndAlso Not Me.overViewEditMode AndAlso Not IsNothing(e) AndAlso
       e.Source.name = Me.datagridOverview.Name AndAlso Not IsNothing(e.OriginalSource) Then
            Dim s As System.Windows.DependencyObject = System.Windows.Media.VisualTreeHelper.GetParent(e.OriginalSource)
            If e.OriginalSource.GetType IsNot GetType(System.Windows.Shapes.Path) AndAlso Not IsNothing(s) Then
                If s.GetType Is GetType(DataGridRow) OrElse s.GetType Is GetType(ContentPresenter) Then
                    e.Handled = True
                    Me.pressButton(Me.buttonOverviewEdit)
                End If
            End If

        End If
    End Sub

    Protected Sub datagridPosition_DoubleClick(sender As Object, e As RoutedEventArgs)
        ' Position editing by double-click is possible only while the overview record is in edit
        ' mode and no position is being edited yet.
        If Not (Me.overViewEditMode AndAlso Not Me.detailEditMode) Then Exit Sub
        If Not IsNothing(e) AndAlso
        e.Source.name = Me.datagridPositionsEdit.Name AndAlso Not IsNothing(e.OriginalSource) Then

            ' A Run (text inline) has no visual parent for `VisualTreeHelper`, so such hits are
            ' left without action.
            If TypeOf e.OriginalSource Is System.Windows.Documents.Run Then
                Exit Sub
            End If
            Dim s As System.Windows.DependencyObject = System.Windows.Media.VisualTreeHelper.GetParent(e.OriginalSource)
            If e.OriginalSource.GetType IsNot GetType(System.Windows.Shapes.Path) AndAlso Not IsNothing(s) Then
                If s.GetType Is GetType(DataGridRow) OrElse s.GetType Is GetType(ContentPresenter) Then
                    e.Handled = True
                    Me.pressButton(Me.buttonDetailEdit)
                End If
            End If
        End If
    End Sub

    Protected Overridable Sub datagridOverview_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If e.OriginalSource.name = Me.datagridOverview.Name Then 'WICHTIG: Es kann auch andere selectionchanged-events geben, etwa im SearchInputBusinessDocument!
            ' Marked handled so containers further up do not process the same selection change.
            e.Handled = True
            SelectPositionsToOverview()
        End If

    End Sub

    ''' <summary>
    ''' Runs once the grid is loaded, to sync `baseObject` with its initial selection.
    ''' </summary>
    Private Sub datagridOverview_Loaded()
        SelectPositionsToOverview()
    End Sub

    ''' <summary>
    ''' Loads more rows when the user reaches the bottom, unless a filter is active, since paging
    ''' would bypass the filtered view. Example: the grid shows 100 items and the fetch returns 150,
    ''' so the overview is rebuilt with 150, the previous selection is restored by `IndexOf`, and
    ''' the offset moves up by 1. The same count as before raises the "fully loaded" progress
    ''' message instead.
    ''' </summary>
    Private Sub datagridOverview_Scrollchanged(sender As Object, e As ScrollChangedEventArgs)
        If Not IsNothing(filterMng.ActiveFilters) AndAlso filterMng.ActiveFilters.Count > 0 Then
            e.Handled = True
            Exit Sub
        End If
        Dim oldCount As Integer = If(Not IsNothing(datagridOverview.Items), datagridOverview.Items.Count, 0)

        Dim scrlvwr As ScrollViewer = Nothing
        ' Depending on where the hook is attached, the sender is the ScrollViewer itself or the
        ' DataGrid that contains it.
        If TypeOf sender Is ScrollViewer Then
            scrlvwr = sender
        ElseIf TypeOf sender Is DataGrid Then
            scrlvwr = VisualTreeHelpers.FindChild(Of ScrollViewer)(sender)
        End If
        If Not IsNothing(scrlvwr) Then
            ' A scrollable height of zero means all rows fit, so reaching the bottom carries no
            ' meaning and nothing is loaded.
            If scrlvwr.ScrollableHeight = 0 Then
                Exit Sub
            End If

            If scrlvwr.VerticalOffset = scrlvwr.ScrollableHeight Then
                Dim newol As List(Of BaseClassData) = ObjectCreationManager.getObjectList(overViewType, RootNameSpace, False, True, False)
                If Not oldCount = newol.Count Then

                    Dim previousSelection As Object = datagridOverview.SelectedItem
                    ReSetOverview(newol)
                    If Not IsNothing(previousSelection) AndAlso datagridOverview.Items.IndexOf(previousSelection) >= 0 Then
                        datagridOverview.SelectedIndex = datagridOverview.Items.IndexOf(previousSelection)
                    End If
                    ' Moving one unit back up takes the viewer off the bottom, so the next scroll
                    ' to the end raises the load again.
                    scrlvwr.ScrollToVerticalOffset(scrlvwr.VerticalOffset - 1)
                Else
                    RaiseEvent progressMessageEvent(New DBs.DataBaseManager.ProgressMessage With {.message = "Tabelle " & DataBaseManager.translateTableName(overViewType.Name.ToString, "") & " wurden vollständig geladen.", .current = newol.Count, .total = newol.Count})
                End If
            End If
        End If
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Clears the placeholder text on focus and restores black, upright text. Text other than
    ''' `defaultText` is left untouched.
    ''' </summary>
    Public Sub LeftNavFilterGotFocus(ByRef txtFilter As TextBox)
        'Bei Click in Suchbox Suchtext löschen
        If txtFilter.Text = defaultText Then
            txtFilter.Text = ""
            txtFilter.Foreground = Brushes.Black
            Dim gstyle As System.Windows.FontStyle = FontStyles.Normal
            txtFilter.FontStyle = gstyle
        End If
    End Sub
    ''' <summary>
    ''' On the manual-delivery tab, the detail Edit, Cancel, New and Copy buttons are refused with
    ''' an info message and return False. `DetailNewWithSave` and `DetailArticleNew` hit an empty
    ''' Case and continue to normal handling. After that the base class gets the first chance, and
    ''' only unhandled types reach the local cases.
    ''' </summary>
    Protected Overrides Function HandleRibbonButtonType(buttontype As ButtonTypeDranolor, Optional commandParameter As Object = Nothing) As Boolean
        If Not IsNothing(tabControlDetails) AndAlso Not IsNothing(tabControlDetails.SelectedItem) AndAlso tabControlDetails.SelectedItem.name.Contains("tbItemManualDelivery") Then
            Select Case buttontype
                Case ButtonTypeDranolor.DetailNewWithSave, ButtonTypeDranolor.DetailArticleNew
                Case ButtonTypeDranolor.DetailEdit
                    LogManager.logInfo("Diese Funktion ist während der manuellen Lieferung deaktiviert.", True, True)
                    Return False
                Case ButtonTypeDranolor.DetailCancel
                    LogManager.logInfo("Diese Funktion ist während der manuellen Lieferung deaktiviert.", True, True)
                    Return False
                Case ButtonTypeDranolor.DetailNew
                    LogManager.logInfo("Diese Funktion ist während der manuellen Lieferung deaktiviert.", True, True)
                    Return False
                Case ButtonTypeDranolor.DetailCopy
                    LogManager.logInfo("Diese Funktion ist während der manuellen Lieferung deaktiviert.", True, True)
                    Return False
            End Select
        End If


        If MyBase.HandleRibbonButtonType(buttontype, commandParameter) Then
            Return True
        Else
            Select Case buttontype
                ' Steps back with wrap-around, at most once per tab, and stops on the first
                ' visible and enabled tab. Example: four tabs, tab 0 selected, tab 3 hidden; the
                ' loop visits 3 and then selects 2. If no tab qualifies, the loop ends on the
                ' starting index.
                Case ButtonTypeDranolor.TabDetailBackward, ButtonTypeDranolor.TabDetailBackwardEditMode
                    Dim selIdx As Integer = tabControlDetails.SelectedIndex
                    For i As Integer = 0 To tabControlDetails.Items.Count - 1
                        If selIdx = 0 Then
                            selIdx = tabControlDetails.Items.Count - 1
                        Else
                            selIdx -= 1
                        End If

                        Dim item As TabItem = CType(tabControlDetails.Items.GetItemAt(selIdx), TabItem)
                        If item.IsVisible AndAlso item.IsEnabled Then
                            Exit For
                        End If
                    Next
                    tabControlDetails.SelectedIndex = selIdx
                    Return True
                ' Mirror of the backward case: it steps forward with wrap from the last tab to 0,
                ' skipping hidden or disabled tabs.
                Case ButtonTypeDranolor.TabDetailForward, ButtonTypeDranolor.TabDetailForwardEditMode
                    Dim selIdx As Integer = tabControlDetails.SelectedIndex
                    For i As Integer = 0 To tabControlDetails.Items.Count - 1
                        If selIdx = tabControlDetails.Items.Count - 1 Then
                            selIdx = 0
                        Else
                            selIdx += 1
                        End If
                        Dim item As TabItem = CType(tabControlDetails.Items.GetItemAt(selIdx), TabItem)
                        If item.IsVisible AndAlso item.IsEnabled Then
                            Exit For
                        End If
                    Next
                    tabControlDetails.SelectedIndex = selIdx
                    Return True
                ' Jumps to the extra-fields tab only if it is visible and enabled, yet reports the
                ' key as handled in either case.
                Case ButtonTypeDranolor.TabDetailExtraField, ButtonTypeDranolor.TabDetailExtraFieldEditMode
                    For Each item As TabItem In tabControlDetails.Items
                        If item.Name = "tbItemDetailsExtraFields" Then
                            If item.IsVisible AndAlso item.IsEnabled Then
                                tabControlDetails.SelectedItem = item
                            End If
                        End If
                    Next
                    Return True
                Case ButtonTypeDranolor.StorePresets
                    storeDataGridDimensions()
                    Return True
                Case ButtonTypeDranolor.ResetPresets
                    resetDataGridDimensions()
                    Return True
                ' Opens the filter and focuses the search box only when the filter is collapsed
                ' and no edit mode is active. Otherwise the case falls through to the final
                ' `Return False`. Both logical and keyboard focus are set, and the placeholder
                ' text is cleared.
                Case ButtonTypeDranolor.Search
                    If Not expanderFilter.IsExpanded AndAlso Not detailEditMode AndAlso Not overViewEditMode Then
                        expanderFilter.IsExpanded = True
                        System.Windows.Input.FocusManager.SetFocusedElement(Me, textBoxSearchtext)
                        textBoxSearchtext.Focus()
                        LeftNavFilterGotFocus(textBoxSearchtext)
                        Return True
                    End If
                Case ButtonTypeDranolor.ColorSchemeInfo
                    Return displayColorLegend()
                Case ButtonTypeDranolor.CSVExport
                    exportDataToCSV()
                    Return True

                Case Else
            End Select

        End If
        Return False
    End Function

    ''' <summary>
    ''' The base class runs first. A non-zero `keysAndTooltips.Count` counts as True. A key type of
    ''' 0 means the key has no ribbon mapping; a mapped key is handled when `HandleRibbonButtonType`
    ''' reports success.
    ''' </summary>
    Public Overrides Sub GlobalKeyPress(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown
        MyBase.GlobalKeyPress(sender, e)


        If Not e.Handled AndAlso Not IsNothing(keysAndTooltips) AndAlso keysAndTooltips.Count Then
            Dim btntype As ButtonTypeDranolor = findKeyType(e)

            If btntype <> 0 Then
                LogManager.logDebug(If(Me.GetType, "No type").ToString() & " - GlobalKeyPress:   " & btntype.ToString(), True, Nothing)
                e.Handled = HandleRibbonButtonType(btntype)
            End If

            If Not e.Handled Then
                Select Case e.Key
                    ' Escape closes the open filter panel when no edit is in progress.
                    Case Key.Escape
                        If expanderFilter.IsExpanded AndAlso Not Me.detailEditMode AndAlso Not Me.overViewEditMode Then
                            expanderFilter.IsExpanded = False
                            e.Handled = True
                        End If
                End Select
            End If

        End If
    End Sub


    ''' <summary>
    ''' Runs only while the tab is visible. Each ribbon button whose type name contains "open" (any
    ''' case) takes its enabled state from the link button of the same type in `panelLinks`. Ribbon
    ''' buttons without a matching link button keep the state the base class gave them.
    ''' </summary>
    Protected Overrides Sub adaptRibbonMenu()
        MyBase.adaptRibbonMenu()
        If Me.IsVisible Then
            For Each rbb As RibbonButtonDranoLor In ribbonbuttonsByType.Values
                'ACL-Update for the open-xy-buttontypes
                If rbb.RibbonButtonType.ToString.ToLower.Contains("open") Then
                    Dim resource As Type = Me.overViewType

                    If Me.buttonsByType.ContainsKey(rbb.RibbonButtonType) Then
                        rbb.IsEnabled = Me.buttonsByType(rbb.RibbonButtonType).isLinkActive
                    End If

                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Built from the direct children of `panelLinks`, where the first link button of each type
    ''' wins. The scan repeats on every read while the dictionary is still empty.
    ''' </summary>
    Protected ReadOnly Property buttonsByType As Dictionary(Of ButtonTypeDranolor, ButtonDranolor)
        Get
            If IsNothing(_buttonsByType) Then _buttonsByType = New Dictionary(Of ButtonTypeDranolor, ButtonDranolor)
            If _buttonsByType.Count = 0 AndAlso Not IsNothing(panelLinks) Then
                For Each elm In panelLinks.Children
                    If TypeOf elm Is ButtonDranolor AndAlso Not _buttonsByType.ContainsKey(CType(elm, ButtonDranolor).ButtonType) Then
                        _buttonsByType.Add(CType(elm, ButtonDranolor).ButtonType, CType(elm, ButtonDranolor))
                    End If
                Next
            End If
            Return _buttonsByType
        End Get
    End Property

    ''' <summary>
    ''' Default indexer: `Me(type)` returns the link button of that type, or Nothing when the panel
    ''' has none.
    ''' </summary>
    Protected Default ReadOnly Property buttonByType(butType As ButtonTypeDranolor) As ButtonDranolor
        Get
            If buttonsByType.ContainsKey(butType) Then
                Return buttonsByType(butType)
            End If
            Return Nothing
        End Get
    End Property


    ''' <summary>
    ''' Filled from the ribbon buttons registered for the current record's table, and only once a
    ''' `baseObject` exists. After the first non-empty fill the cache is kept, so a later record of
    ''' another table reuses the same buttons.
    ''' </summary>
    Protected ReadOnly Property ribbonbuttonsByType As Dictionary(Of ButtonTypeDranolor, RibbonButtonDranoLor)
        Get
            If IsNothing(_ribbonButtonsByType) Then _ribbonButtonsByType = New Dictionary(Of ButtonTypeDranolor, RibbonButtonDranoLor)
            If _ribbonButtonsByType.Count = 0 AndAlso Not IsNothing(baseObject) Then
                For Each rbb As RibbonButtonDranoLor In Me.RibbonButtons(baseObject.tableName)
                    If Not _ribbonButtonsByType.ContainsKey(rbb.RibbonButtonType) Then _ribbonButtonsByType.Add(rbb.RibbonButtonType, rbb)
                Next
            End If
            Return _ribbonButtonsByType
        End Get
    End Property

    Protected ReadOnly Property ribbonbuttonByType(butType As ButtonTypeDranolor) As RibbonButtonDranoLor
        Get
            If ribbonbuttonsByType.ContainsKey(butType) Then
                Return ribbonbuttonsByType(butType)
            End If
            Return Nothing
        End Get
    End Property


#End Region

#Region "Detail"

#Region "Filter"

    ''' <summary>
    ''' Colours both pickers by whether the range is valid. Both texts must parse with `DATEFORMAT`.
    ''' From on or before To turns them green and exits. From after To logs an info and falls
    ''' through to the invalid brush. A parse error is logged and also ends in the invalid brush. An
    ''' empty picker leaves the colours unchanged.
    ''' </summary>
    Private Sub CheckSelectedDates()
        Try
            If IsNothing(datePickerFrom) OrElse IsNothing(datePickerTo) Then
                LogManager.logError(Nothing, "Kann selektiertes Filterdatum nicht prüfen, referenzierte Felder Datum-Von / Datum-Zu nicht definiert.", True, True)
                Exit Sub
            ElseIf String.IsNullOrEmpty(datePickerFrom.Text) OrElse String.IsNullOrEmpty(datePickerTo.Text) Then
                Exit Sub
            Else
                Dim dateFrom As Date = Date.ParseExact(datePickerFrom.Text, DATEFORMAT, Nothing)
                Dim dateTo As Date = Date.ParseExact(datePickerTo.Text, DATEFORMAT, Nothing)
                ' `< 0 Or = 0` is the same as From ≤ To, so equal dates count as valid.
                If Date.Compare(dateFrom, dateTo) < 0 Or Date.Compare(dateFrom, dateTo) = 0 Then
                    datePickerFrom.Foreground = GlobalBrushes.Dranolor.Text.ValidGreen
                    datePickerTo.Foreground = GlobalBrushes.Dranolor.Text.ValidGreen
                    Exit Sub
                Else
                    LogManager.logInfo("Datum 2 ist älter als Datum 1.", True, True)

                End If
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Datumsformat nicht valide. Fehler beim Vergleichen der Datumswerte:  ", True, True)
        End Try
        ''hier wird gesehen, ob neues Datum ist valide.
        datePickerFrom.Foreground = GlobalBrushes.Dranolor.Text.Invalid
        datePickerTo.Foreground = GlobalBrushes.Dranolor.Text.Invalid
    End Sub

    ''' <summary>
    ''' Fills the pickers with a range ending tomorrow. A non-zero difference counts back from now:
    ''' -31 gives today minus 31 days to tomorrow. Zero gives yesterday to tomorrow and writes 1
    ''' back through the ByRef argument. `dateTo` serves only as the base for From; To is always
    ''' tomorrow.
    ''' </summary>
    Private Sub SetDateSpan(ByRef difference As Integer)
        If Not IsNothing(datePickerFrom) AndAlso Not IsNothing(datePickerTo) Then
            Dim dateFrom As Date
            Dim dateTo As Date
            If Not difference = 0 Then
                dateTo = Date.Now
                dateFrom = dateTo.AddDays(difference)
            Else
                dateTo = Date.Today
                dateFrom = dateTo.AddDays(-1)
                difference = 1
            End If

            datePickerFrom.Text = dateFrom.ToString(DATEFORMAT)
            datePickerTo.Text = Date.Today.AddDays(1).ToString(DATEFORMAT)
        End If
    End Sub

#End Region

#Region "Expander-und Tab-Verhalten"

    ''' <summary>
    ''' Caps the grid that contains the positions grid at the measured height of layout row 2, so
    ''' the positions grid scrolls within its own area. A row height of 0 (not measured yet) removes
    ''' the cap. The cap applies only when the layout grid has at least three rows, and failures are
    ''' only logged at debug level.
    ''' </summary>
    Protected Sub gridForTabControl_SizeChanged()
        Try
            Dim selectedGridParent As Grid = VisualTreeHelpers.FindFirstParent(Of Grid)(Me.datagridPositionsEdit.Parent)

            If Not IsNothing(gridForTabControl) AndAlso gridForTabControl.RowDefinitions.Count >= 3 Then
                selectedGridParent = VisualTreeHelpers.FindFirstParent(Of Grid)(Me.datagridPositionsEdit)
                If Not IsNothing(selectedGridParent) Then
                    selectedGridParent.MaxHeight = If(gridForTabControl.RowDefinitions(2).ActualHeight > 0, gridForTabControl.RowDefinitions(2).ActualHeight, Double.PositiveInfinity)
                End If
            End If
            tabControlDetails.InvalidateMeasure()
            tabControlDetails.InvalidateVisual()

        Catch ex As Exception
            LogManager.logDebug("gridForTabControl_SizeChanged failed to adapt Max Height: " & ex.Message, True, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Marked handled so the routed `Collapsed` event does not bubble into other expanders'
    ''' handlers.
    ''' </summary>
    Protected Sub ExpFilter_Collapsed(sender As Object, e As RoutedEventArgs)
        If initialization Then
            e.Handled = True
            Exit Sub 'Wird für diverse Defaults eingesetzt 
        End If
        e.Handled = True

    End Sub

    ''' <summary>
    ''' Opening the filter collapses the positions expander. Focus moves to the search box at
    ''' `SystemIdle`, after layout has made the box visible.
    ''' </summary>
    Protected Sub ExpFilter_Expanded(sender As Object, e As RoutedEventArgs)
        If initialization Then
            e.Handled = True
            Exit Sub 'Wird für diverse Defaults eingesetzt 
        End If
        If TypeOf expanderPositions Is Expander Then
            CType(expanderPositions, Expander).IsExpanded = False
        End If
        e.Handled = True
        Application.Current.Dispatcher.BeginInvoke(New InWrongThreadDelegate(AddressOf setTextBoxFocusDelegate), DispatcherPriority.SystemIdle)

    End Sub

    ''' <summary>
    ''' Re-queues itself on the application dispatcher when called from another thread. The box gets
    ''' focus only if it exists and is visible.
    ''' </summary>
    Protected Sub setTextBoxFocusDelegate()
        If Not Application.Current.Dispatcher.CheckAccess Then
            Try
                Application.Current.Dispatcher.BeginInvoke(New InWrongThreadDelegate(AddressOf setTextBoxFocusDelegate), DispatcherPriority.SystemIdle)
            Catch ex As ThreadInterruptedException
            End Try
            Exit Sub
        End If
        If Not IsNothing(textBoxSearchtext) AndAlso textBoxSearchtext.IsVisible Then
            textBoxSearchtext.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Collapsing the overview while the positions expander is open stores the current star weight
    ''' of row 2 and then gives row 2 that weight, so the positions area fills the space. A
    ''' non-Expander positions element is treated as a fresh Expander, which is never expanded, so
    ''' both rows go to Auto.
    ''' </summary>
    Protected Sub ExpTopNavOverview_Collapsed(sender As Object, e As RoutedEventArgs)
        If initialization Then
            e.Handled = True
            Exit Sub 'Wird für diverse Defaults eingesetzt 
        End If

        If If(TypeOf expanderPositions Is Expander, CType(expanderPositions, Expander), New Expander).IsExpanded Then
            If gridForTabControl.RowDefinitions(2).Height.IsStar Then
                originalRow2Height = gridForTabControl.RowDefinitions(2).Height.Value
            End If
            gridForTabControl.RowDefinitions(0).Height = New GridLength(1, GridUnitType.Auto)
            datagridOverview.RowDetailsVisibilityMode = DataGridRowDetailsVisibilityMode.Collapsed
            gridForTabControl.RowDefinitions(2).Height = New GridLength(originalRow2Height, GridUnitType.Star)
            tabControlDetails.InvalidateMeasure()
            tabControlDetails.InvalidateVisual()
            Dispatcher.BeginInvoke(New InWrongThreadDelegate(AddressOf gridForTabControl_SizeChanged), DispatcherPriority.SystemIdle)
        Else
            gridForTabControl.RowDefinitions(0).Height = New GridLength(1, GridUnitType.Auto)
            gridForTabControl.RowDefinitions(2).Height = New GridLength(1, GridUnitType.Auto)
        End If

        e.Handled = True
    End Sub

    ''' <summary>
    ''' With positions open, rows 0 and 2 share the space 2 to `originalRow2Height`. The default 3
    ''' gives the overview 2/5 and the positions 3/5, and row details are hidden. With positions
    ''' closed, the overview takes the space and shows row details for the selected row.
    ''' </summary>
    Protected Sub ExpTopNavOverview_Expanded(sender As Object, e As RoutedEventArgs)
        If initialization Then
            e.Handled = True
            Exit Sub 'Wird für diverse Defaults eingesetzt 
        End If

        If expanderOverview.IsExpanded Then
            If If(TypeOf expanderPositions Is Expander, CType(expanderPositions, Expander), New Expander).IsExpanded Then
                gridForTabControl.RowDefinitions(0).Height = New GridLength(2, GridUnitType.Star)
                datagridOverview.RowDetailsVisibilityMode = DataGridRowDetailsVisibilityMode.Collapsed
                gridForTabControl.RowDefinitions(2).Height = New GridLength(originalRow2Height, GridUnitType.Star)
                Dispatcher.BeginInvoke(New InWrongThreadDelegate(AddressOf gridForTabControl_SizeChanged), DispatcherPriority.SystemIdle)
            Else
                gridForTabControl.RowDefinitions(0).Height = New GridLength(2, GridUnitType.Star)
                datagridOverview.RowDetailsVisibilityMode = DataGridRowDetailsVisibilityMode.VisibleWhenSelected
                gridForTabControl.RowDefinitions(2).Height = New GridLength(1, GridUnitType.Auto)
            End If
            e.Handled = True
        End If

    End Sub

    ''' <summary>
    ''' Opening positions splits the space with the overview (2 to the stored weight) when the
    ''' overview is open; otherwise positions get 2* and the overview row shrinks to Auto.
    ''' </summary>
    Protected Sub ExpDetails_Expanded(sender As Object, e As RoutedEventArgs)
        If expanderOverview.IsExpanded Then
            gridForTabControl.RowDefinitions(0).Height = New GridLength(2, GridUnitType.Star)
            datagridOverview.RowDetailsVisibilityMode = DataGridRowDetailsVisibilityMode.Collapsed
            gridForTabControl.RowDefinitions(2).Height = New GridLength(originalRow2Height, GridUnitType.Star)
        Else
            gridForTabControl.RowDefinitions(0).Height = New GridLength(1, GridUnitType.Auto)
            gridForTabControl.RowDefinitions(2).Height = New GridLength(2, GridUnitType.Star)
        End If
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Yields the first valid row-2 star weight, with 3 as the fallback. The setter keeps only the
    ''' first value strictly between 0 and 10. Example: collapsing at 4* stores 4; a later 6* is
    ''' ignored; a first value of 12 is rejected and the getter keeps returning 3.
    ''' </summary>
    Protected Property originalRow2Height As Double
        Get
            If _originalRow2Height.HasValue AndAlso _originalRow2Height.Value > 0 AndAlso _originalRow2Height.Value < 10 Then
                Return _originalRow2Height.Value
            End If
            Return 3
        End Get
        Set(value As Double)
            If Not _originalRow2Height.HasValue AndAlso Not IsNothing(value) AndAlso value > 0 AndAlso value < 10 Then
                _originalRow2Height = value
            End If
        End Set
    End Property

    Dim _originalRow2Height As Double? = Nothing
    ''' <summary>
    ''' Stores the current star weight of row 2 before resizing, because collapsing changes row 2 to
    ''' Auto and the weight is needed when positions are reopened.
    ''' </summary>
    Protected Sub ExpDetails_Collapsed(sender As Object, e As RoutedEventArgs)
        If gridForTabControl.RowDefinitions(2).Height.IsStar Then
            originalRow2Height = gridForTabControl.RowDefinitions(2).Height.Value
        End If
        If expanderOverview.IsExpanded Then
            gridForTabControl.RowDefinitions(0).Height = New GridLength(2, GridUnitType.Star)
            datagridOverview.RowDetailsVisibilityMode = DataGridRowDetailsVisibilityMode.VisibleWhenSelected
            gridForTabControl.RowDefinitions(2).Height = New GridLength(1, GridUnitType.Auto)
        Else
            gridForTabControl.RowDefinitions(0).Height = New GridLength(1, GridUnitType.Auto)
            gridForTabControl.RowDefinitions(2).Height = New GridLength(1, GridUnitType.Auto)
        End If

        e.Handled = True
    End Sub

    ''' <summary>
    ''' After the base edit logic, tab headers are updated at idle. The empty name keeps an already
    ''' selected details tab; otherwise `tbItemDetails` is selected.
    ''' </summary>
    Protected Overrides Sub BtnOverViewEdit_Click(sender As Object, e As RoutedEventArgs)
        MyBase.BtnOverViewEdit_Click(sender, e) 'Basisaktionen ausführen

        If Not IsNothing(tabControlDetails) AndAlso Not IsNothing(tabControlDetails.SelectedItem) AndAlso CType(tabControlDetails.SelectedItem, TabItem).Name.StartsWith("tbItemDetails") Then
            LogManager.logDebug("Not switching tabheader to tbItemDetails because one of them is already selected ", True, Nothing)
            Dispatcher.BeginInvoke(New SetTabHeadersDelegate(AddressOf SetTabHeaders), DispatcherPriority.SystemIdle, "")
        Else
            Dispatcher.BeginInvoke(New SetTabHeadersDelegate(AddressOf SetTabHeaders), DispatcherPriority.SystemIdle, "tbItemDetails")
        End If

    End Sub

    Protected Overrides Sub BtnOverviewCancel_Click(sender As Object, e As RoutedEventArgs)
        MyBase.BtnOverviewCancel_Click(sender, e) 'Basisaktionen ausführen
        ' If cancelling cleared the current record, the still-selected grid row of the overview
        ' type becomes current again, unless it is marked deleted.
        If baseObject Is Nothing AndAlso Not IsNothing(datagridOverview.SelectedItem) AndAlso datagridOverview.SelectedItem.GetType.Equals(Me.overViewType) Then
            If Not CType(datagridOverview.SelectedItem, BaseClassData).isDeleted Then
                baseObject = CType(datagridOverview.SelectedItem, BaseClassData)
            End If
        End If
        Dispatcher.BeginInvoke(New SetTabHeadersDelegate(AddressOf SetTabHeaders), DispatcherPriority.SystemIdle, "tbItemOverview")


    End Sub

    Protected Overrides Function BtnOverviewSave_Click(sender As Object, e As RoutedEventArgs) As Integer?
        Try
            If Not IsNothing(Me.baseObject) Then
                Dim wasInsertMode As Boolean = Not (Me.baseObject.ID.HasValue)

                wasInsertMode = Not (Me.baseObject.ID.HasValue)

                ' Queued at Normal priority, so focus moves to the first edit field after this
                ' handler and the base save have finished.
                Application.Current.Dispatcher.BeginInvoke(New InWrongThreadDelegate(AddressOf setOverviewEditModeFirstFocus), DispatcherPriority.Normal)

                Dim positemCreatedId As Integer? = MyBase.BtnOverviewSave_Click(sender, e) 'Basisaktionen ausführen

                ' Tab headers are recomputed only when the save left the record unmodified, which
                ' the code uses as the sign that it succeeded. The base result is returned
                ' unchanged; a missing record or an exception gives Nothing.
                If Not IsNothing(baseObject) AndAlso Not baseObject.isModified Then
                    Dispatcher.BeginInvoke(New SetTabHeadersDelegate(AddressOf SetTabHeaders), DispatcherPriority.SystemIdle, "")
                End If


                Return positemCreatedId

            Else
                LogManager.logError(Nothing, "Cannot save, baseObject not set.", True, True)
            End If
        Catch e1 As Exception
            LogManager.logError(e1, "Error saving object.", True, True)
        End Try
        Return Nothing
    End Function

    Protected Overrides Sub BtnDetailNew_Click(sender As Object, e As RoutedEventArgs)
        MyBase.BtnDetailNew_Click(sender, e)
        ' `ApplicationIdle` lets the base create the new position before the positions tab is
        ' enabled and selected.
        Dispatcher.BeginInvoke(New SetTabHeadersDelegate(AddressOf SetTabHeaders), DispatcherPriority.ApplicationIdle, "tbItemPositions")
    End Sub

    Protected Overrides Sub BtnDetailEdit_Click(sender As Object, e As RoutedEventArgs)

        MyBase.BtnDetailEdit_Click(sender, e) 'Basisaktionen ausführen

        Dim selectedObjectPos As BaseClassData = (TryCast(Me.datagridPositionsEdit.SelectedItem, BaseClassData))

        ' The positions tab is brought forward only when the selected position exists and is not
        ' locked for editing.
        If Not IsNothing(selectedObjectPos) AndAlso Not selectedObjectPos.editIsLocked Then
            Application.Current.Dispatcher.BeginInvoke(New SetTabHeadersDelegate(AddressOf SetTabHeaders), DispatcherPriority.ApplicationIdle, "tbItemPositions")
        End If
        If Not IsNothing(e) Then e.Handled = True
    End Sub

    Protected Overrides Sub BtnDetailCancel_Click(sender As Object, e As RoutedEventArgs)
        MyBase.BtnDetailCancel_Click(sender, e) 'Basisaktionen ausführen

        ' The empty name recomputes enabled tabs without forcing a selection.
        Application.Current.Dispatcher.BeginInvoke(New SetTabHeadersDelegate(AddressOf SetTabHeaders), DispatcherPriority.ApplicationIdle, "")
        If Not IsNothing(e) Then e.Handled = True
    End Sub

    Protected Overrides Sub BtnDetailSave_Click(sender As Object, e As RoutedEventArgs)
        ' Focus is queued first, so it runs after the save. The selected position's validation
        ' error, if any, is shown as an info before the base save runs.
        Application.Current.Dispatcher.BeginInvoke(New InWrongThreadDelegate(AddressOf setDetaileditModeFirstFocus), DispatcherPriority.ApplicationIdle)

        Dim selectedDetail = TryCast(Me.datagridPositionsEdit.SelectedItem, BaseClassData)
        If Not IsNothing(selectedDetail) AndAlso Not String.IsNullOrEmpty(selectedDetail.Error) Then
            LogManager.logInfo(selectedDetail.Error, True, True)
        End If

        MyBase.BtnDetailSave_Click(sender, e)

        Application.Current.Dispatcher.BeginInvoke(New SetTabHeadersDelegate(AddressOf SetTabHeaders), DispatcherPriority.ApplicationIdle, "")

        If Not IsNothing(e) Then e.Handled = True
    End Sub

    ''' <summary>
    ''' Same thread hop as the search-box focus, here at `ApplicationIdle`. The target is focused
    ''' only when visible.
    ''' </summary>
    Protected Overridable Sub setDetaileditModeFirstFocus()
        If Not Application.Current.Dispatcher.CheckAccess Then
            Try
                Application.Current.Dispatcher.BeginInvoke(New InWrongThreadDelegate(AddressOf setDetaileditModeFirstFocus), DispatcherPriority.ApplicationIdle)
            Catch ex As ThreadInterruptedException
            End Try
            Exit Sub
        End If
        If Not IsNothing(detailEditModeFirstFocus) AndAlso detailEditModeFirstFocus.IsVisible Then
            detailEditModeFirstFocus.Focus()
        End If
    End Sub

    Protected Sub BtnImportDocument_Click(sender As Object, e As RoutedEventArgs)

        If Not IsNothing(e) Then e.Handled = True
    End Sub

    ''' <summary>
    ''' `WithEvents` ties `positionPopup_closing` to the popup's `Closing` event.
    ''' `DeactivateOverviewEditMode` closes the popup when it is still loaded.
    ''' </summary>
    Dim WithEvents positionPopup As HelperClasses.PopupWindow
    Protected Sub BtnImportDocumentPos(sender As Object, e As RoutedEventArgs)

    End Sub

    Protected Sub positionPopup_closing() Handles positionPopup.Closing
        ' A positive dialog result or the popup's `useResult` flag takes the record from
        ' `UCSearchBD`. Otherwise, if the popup asks for a reload, the import handler is called
        ' again with the stored sender.
        If (positionPopup.DialogResult.HasValue AndAlso positionPopup.DialogResult.GetValueOrDefault) OrElse positionPopup.useResult Then
            Me.baseObject = UCSearchBD.resultObject
        Else
            If positionPopup.reloadWindow Then BtnImportDocumentPos(currentSender, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Read by `positionPopup_closing`: the source of the chosen record and the sender passed when
    ''' reopening the import.
    ''' </summary>
    Dim UCSearchBD As UCSearchBusinessDocument
    Dim currentSender As Object
    Protected Sub BtnExportDocument(sender As Object, e As RoutedEventArgs)
        If Not IsNothing(e) Then e.Handled = True
    End Sub

    Protected Overridable Sub openHTMLEditor(sender As Object, e As RoutedEventArgs)

    End Sub
#End Region

#Region "Filter"

    ''' <summary>
    ''' A difference of 0 makes `SetDateSpan` select yesterday to tomorrow.
    ''' </summary>
    Protected Sub datePickerFilterDay()
        Dim dayDifference As Integer = 0 'Heute
        SetDateSpan(dayDifference)
    End Sub

    Protected Sub datePickerFilterMonth()
        Dim dayDifference As Integer = -31
        SetDateSpan(dayDifference)
    End Sub

    Protected Sub datePickerFilterYear()
        Dim dayDifference As Integer = -365
        SetDateSpan(dayDifference)
    End Sub
#End Region

    ''' <summary>
    ''' Refilters only when there was text to clear, so clicking the clear button on an empty box
    ''' does nothing.
    ''' </summary>
    Protected Overridable Sub BtnLeftNavClearSearch_Click(sender As Object, e As RoutedEventArgs)
        If textBoxSearchtext.Text <> "" Then
            textBoxSearchtext.Text = ""
            ActualizeFilter()
        End If
    End Sub

    ''' <summary>
    ''' `SelectionChanged` bubbles up from grids and other selectors inside the tabs, so only events
    ''' whose original source is a TabControl, or calls without args, are handled. The current edit
    ''' modes are applied again for the newly shown tab. Deactivation runs with expander changes
    ''' switched off, so a tab switch does not reopen or close panels.
    ''' </summary>
    Protected Sub TabSelectionChanged(sender As Object, e As RoutedEventArgs)
        If IsNothing(e) OrElse IsNothing(e.OriginalSource) OrElse TypeOf e.OriginalSource Is TabControl Then
            If Me.detailEditMode Then
                Me.ActivateDetailEditMode()
            Else
                Me._messAroundWithExpanders = False
                Me.DeactivateDetailEditMode()
                Me._messAroundWithExpanders = True
            End If
            If Me.overViewEditMode Then
                Me.ActivateOverviewEditMode()
            Else
                Me._messAroundWithExpanders = False
                DeactivateOverviewEditMode()
                Me._messAroundWithExpanders = True
            End If
            ' The inner ScrollViewer of the overview grid may only exist after the tab is shown,
            ' so the scroll hook is moved onto it here as well.
            Dim sv As ScrollViewer = VisualTreeHelpers.FindChild(Of ScrollViewer)(Me.datagridOverview)
            If Not IsNothing(sv) Then
                Me.datagridOverview.RemoveHandler(ScrollViewer.ScrollChangedEvent, New ScrollChangedEventHandler(AddressOf datagridOverview_Scrollchanged))
                AddHandler sv.ScrollChanged, AddressOf datagridOverview_Scrollchanged
            End If
            If Not IsNothing(e) Then e.Handled = True

            Me.Dispatcher.BeginInvoke(New InWrongThreadDelegate(AddressOf gridForTabControl_SizeChanged), DispatcherPriority.ApplicationIdle)

        End If
    End Sub

    Protected Delegate Sub SetTabHeadersDelegate(selectTabItemName As String)

    ''' <summary>
    ''' Sets which tabs are enabled and visible for the current edit state, then selects the named
    ''' tab when it is enabled and visible (name compared without case). In overview edit, only
    ''' details and positions tabs are enabled. In detail edit, only positions tabs are. Outside
    ''' edit, all tabs are enabled except manual delivery, which is hidden.
    ''' </summary>
    Protected Sub SetTabHeaders(selectTabItemName As String)
        Try
            If Not Application.Current.Dispatcher.CheckAccess Then
                Try
                    Application.Current.Dispatcher.BeginInvoke(New SetTabHeadersDelegate(AddressOf SetTabHeaders), DispatcherPriority.ApplicationIdle, selectTabItemName)
                Catch ex As ThreadInterruptedException

                End Try
                Exit Sub
            End If
            Dim selectedTab As TabItem = tabControlDetails.SelectedItem
            ' Manual delivery is exclusive: every other tab is disabled. The manual-delivery tab
            ' is shown and selected only during overview edit; otherwise it is hidden, and if it
            ' was selected, the first tab is selected instead.
            If selectTabItemName.Contains("tbItemManualDelivery") Then
                For Each item As TabItem In tabControlDetails.Items
                    If item.Name = selectTabItemName Then
                        If overViewEditMode Then
                            item.Visibility = Visibility.Visible
                            item.IsSelected = True
                            item.IsEnabled = True
                        Else
                            item.Visibility = Visibility.Collapsed
                            If item.IsSelected Then tabControlDetails.SelectedIndex = 0
                            item.IsEnabled = False
                        End If
                    Else
                        item.IsEnabled = False
                    End If
                Next
            Else
                For Each item As TabItem In tabControlDetails.Items
                    If Not (item.Name = selectTabItemName AndAlso selectTabItemName.Contains("tbItemManualDelivery")) Then
                        If overViewEditMode Then
                            item.IsEnabled = item.Name.Contains("tbItemDetails") Or item.Name.Contains("tbItemPositions")

                            If detailEditMode Then
                                item.IsEnabled = item.Name.Contains("tbItemPositions")
                            End If
                        Else
                            If item.Name.Contains("tbItemManualDelivery") Then
                                item.Visibility = Visibility.Collapsed
                                item.IsEnabled = False
                                If item.IsSelected Then tabControlDetails.SelectedIndex = 0
                            Else
                                item.IsEnabled = True
                            End If
                        End If
                    End If
                Next
            End If
            If Not String.IsNullOrEmpty(selectTabItemName) Then
                For Each item As TabItem In tabControlDetails.Items
                    If item.Name.Equals(selectTabItemName, StringComparison.CurrentCultureIgnoreCase) AndAlso item.IsEnabled AndAlso item.IsVisible Then
                        item.IsSelected = True
                        Exit Sub
                    End If
                Next
            End If

            ' Fallback when no selection is usable. Every enabled, visible tab is selected in
            ' turn, so the last such tab in order ends up selected.
            If IsNothing(tabControlDetails.SelectedItem) OrElse tabControlDetails.SelectedItem.isenabled = False OrElse tabControlDetails.SelectedItem.isvisible = False Then
                For Each item As TabItem In tabControlDetails.Items
                    If item.IsEnabled AndAlso item.IsVisible Then item.IsSelected = True
                Next
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Tab-Header ändern fehlgeschlagen.", True, True)
        End Try
    End Sub

    ''' <summary>
    ''' Signature used to marshal `ReSetOverview` to the UI thread with its list argument only.
    ''' </summary>
    Public Delegate Sub reSetOverviewDelegate(listOverview As List(Of BaseClassData))

    Protected Delegate Sub txtCost_LostFocusDelegate(sender As Object, e As RoutedEventArgs)

#End Region

#Region "Ribbon"


    ''' <summary>
    ''' Both grids are disabled so the selection cannot change under an open position edit. Import
    ''' of positions is hidden, the overview collapses when allowed, the positions expander opens,
    ''' and the first edit field is focused at idle. The selected position is scrolled into view
    ''' before the base logic runs; the rest is skipped during initialization.
    ''' </summary>
    Protected Overrides Sub ActivateDetailEditMode()
        TryToGetSelectedRowIntoView(datagridPositionsEdit)

        MyBase.ActivateDetailEditMode()

        If initialization Then Exit Sub

        datagridPositionsEdit.IsEnabled = False
        datagridOverview.IsEnabled = False
        If Not IsNothing(buttonImportPosition) Then buttonImportPosition.IsEnabled = False
        If Not IsNothing(buttonImportPosition) Then buttonImportPosition.Visibility = Visibility.Collapsed
        If messAroundWithExpanders Then
            expanderOverview.IsExpanded = False
        End If
        Dim exp As Expander = TryCast(expanderPositions, Expander)
        If Not IsNothing(exp) Then exp.IsExpanded = True
        Application.Current.Dispatcher.BeginInvoke(New InWrongThreadDelegate(AddressOf setDetaileditModeFirstFocus), DispatcherPriority.ApplicationIdle)
    End Sub

    ''' <summary>
    ''' Re-enables both grids. The position import button returns unless the footer buttons are
    ''' hidden by the system options.
    ''' </summary>
    Protected Overrides Sub DeactivateDetailEditMode()
        TryToGetSelectedRowIntoView(datagridPositionsEdit)

        MyBase.DeactivateDetailEditMode()

        If initialization Then Exit Sub

        datagridPositionsEdit.IsEnabled = True
        datagridOverview.IsEnabled = True
        If Not SystemOptionsManager.HideFooterButtons Then

            If Not IsNothing(buttonImportPosition) Then buttonImportPosition.IsEnabled = True
            If Not IsNothing(buttonImportPosition) Then buttonImportPosition.Visibility = Visibility.Visible
        End If

    End Sub

    ''' <summary>
    ''' The overview grid is locked during the record edit. Document import is offered only for a
    ''' new, unsaved record (no ID), and export is hidden. The filter is disabled and position
    ''' import enabled. The `AllowDrop` binding target is refreshed so it re-reads its source for
    ''' the new edit state.
    ''' </summary>
    Protected Overrides Sub ActivateOverviewEditMode()

        TryToGetSelectedRowIntoView(datagridOverview)
        MyBase.ActivateOverviewEditMode()

        If initialization Then Exit Sub

        datagridOverview.IsEnabled = False

        If Not IsNothing(buttonImportDocument) AndAlso Not IsNothing(baseObject) Then
            If Not baseObject.ID.HasValue AndAlso Not SystemOptionsManager.HideFooterButtons Then
                buttonImportDocument.IsEnabled = True
                buttonImportDocument.Visibility = Visibility.Visible
            End If
        End If
        If Not IsNothing(buttonExportDocument) Then buttonExportDocument.IsEnabled = False 'task 89335
        If Not IsNothing(buttonExportDocument) Then buttonExportDocument.Visibility = Visibility.Collapsed

        If messAroundWithExpanders Then
            expanderOverview.IsExpanded = False
            Dim exp As Expander = TryCast(expanderPositions, Expander)
            If Not IsNothing(exp) Then exp.IsExpanded = True
        End If
        If Not IsNothing(expanderFilter) Then expanderFilter.IsEnabled = False
        If Not IsNothing(buttonImportPosition) Then buttonImportPosition.IsEnabled = True
        Dim be = datagridPositionsEdit.GetBindingExpression(DataGrid.AllowDropProperty)
        If Not IsNothing(be) Then be.UpdateTarget()

    End Sub

    ''' <summary>
    ''' Scrolls so the selected row is at the top. The offset passed is `SelectedIndex`, which
    ''' equals a row position when the viewer scrolls by items, as a DataGrid does by default.
    ''' Without a generated row container, the viewer is scrolled directly. Errors are only logged
    ''' at debug level.
    ''' </summary>
    Private Sub TryToGetSelectedRowIntoView(dataGridToCheckFor As DataGrid)
        Try
            If IsNothing(dataGridToCheckFor) OrElse IsNothing(dataGridToCheckFor.SelectedItem) Then Exit Sub
            Dim rowToCheckFor As DataGridRow = CType(dataGridToCheckFor.ItemContainerGenerator.ContainerFromItem(dataGridToCheckFor.SelectedItem), DataGridRow)
            If Not IsNothing(rowToCheckFor) Then
                Dim scv_ As ScrollViewer = VisualTreeHelpers.FindChild(Of ScrollViewer)(dataGridToCheckFor)
                Dim listChilds As List(Of Object) = VisualTreeHelpers.FindChildren(scv_, GetType(Primitives.ScrollBar))

                If Not IsNothing(listChilds) Then
                    For Each ch_ In listChilds
                        Dim sb As Primitives.ScrollBar = ch_
                        If sb.Orientation = Orientation.Vertical Then
                            Dim maxval As Integer = dataGridToCheckFor.Items.Count
                            Dim val As Double = sb.Value
                            Dim maxValSb As Double = sb.Maximum
                            Dim selIdx As Double = dataGridToCheckFor.SelectedIndex
                            scv_.ScrollToVerticalOffset(selIdx)
                        End If
                    Next
                End If
            Else
                Dim scv_ As ScrollViewer = VisualTreeHelpers.FindChild(Of ScrollViewer)(dataGridToCheckFor)
                If Not IsNothing(scv_) Then
                    scv_.ScrollToVerticalOffset(dataGridToCheckFor.SelectedIndex)
                End If
            End If
        Catch ex As Exception
            LogManager.logDebug("Error trying to scroll to selected Row. " & ex.Message, True, Nothing)
        End Try
    End Sub
    ''' <summary>
    ''' Mirrors the overview activation: the overview grid is re-enabled, document import hidden,
    ''' export shown unless the footer buttons are hidden, the filter re-enabled, position import
    ''' disabled, the overview expanded when allowed, and `AllowDrop` re-read. An open position
    ''' popup is closed because it belongs to the finished edit.
    ''' </summary>
    Protected Overrides Sub DeactivateOverviewEditMode()
        TryToGetSelectedRowIntoView(datagridPositionsEdit)
        MyBase.DeactivateOverviewEditMode()

        If initialization Then Exit Sub
        datagridOverview.IsEnabled = True

        datagridPositionsEdit.GetBindingExpression(ItemsControl.ItemsSourceProperty)

        If Not IsNothing(buttonImportDocument) Then buttonImportDocument.IsEnabled = False
        If Not IsNothing(buttonImportDocument) Then buttonImportDocument.Visibility = Visibility.Collapsed
        If Not SystemOptionsManager.HideFooterButtons Then

            If Not IsNothing(buttonExportDocument) Then buttonExportDocument.IsEnabled = True
            If Not IsNothing(buttonExportDocument) Then buttonExportDocument.Visibility = Visibility.Visible
        End If

        If Not IsNothing(expanderFilter) Then expanderFilter.IsEnabled = True
        If Not IsNothing(buttonImportPosition) Then buttonImportPosition.IsEnabled = False

        If messAroundWithExpanders Then
            expanderOverview.IsExpanded = True
        End If

        Dim b = datagridPositionsEdit.GetBindingExpression(DataGrid.AllowDropProperty)
        If Not IsNothing(b) Then b.UpdateTarget()

        If Not IsNothing(positionPopup) AndAlso positionPopup.IsLoaded Then
            positionPopup.Close()
        End If
    End Sub

#End Region

#Region "Dranolor Extensiom"
    ''' <summary>
    ''' Writes an empty layout list under the tab's type name and saves the configuration. The user
    ''' is told the effect only when saving succeeds; the new layout shows the next time the tab
    ''' opens, since layouts are applied only in `Init`.
    ''' </summary>
    Protected Function resetDataGridDimensions() As Boolean
        Try
            'Prepare Storage
            Configs.GalveToConfig.saveDataGridDimensions(Me.GetType.Name, New List(Of String))

            'Save
            If ConfigManager.saveConfig(GetType(Configs.GalveToConfig)) Then
                LogManager.logInfoMessageBox("Die Tabellenanordnung wurde zurückgesetzt und wird beim nächsten Öffnen dieser Seite gezeigt.", "Tabellenanordnung zurücksetzen", True, True)
                Return True
            End If
        Catch e As Exception
            LogManager.logError(e, "Failed to reset DataGrid Dimensions", True, True)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Stores each column with a header as two lines, width and display index. Example: for a tab
    ''' class `OrderTab`, header "Art.-Nr." and actual width 119.6, the lines are
    ''' "OrderTab.Overview.Art-Nr.Width=120" and "OrderTab.Overview.Art-Nr.Index=2". Dots,
    ''' semicolons and angle brackets are removed from headers so they cannot break the key format.
    ''' </summary>
    Private Function storeDataGridDimensionsForDataGrid(dg As RBCDataGrid, dataGridLabel As String) As Boolean

        Try
            Dim dgRootKey As String = Me.GetType.Name & "." & dataGridLabel
            Dim lstCurrentLayout As List(Of String) = New List(Of String)
            For Each col As DataGridColumn In dg.Columns
                If Not String.IsNullOrEmpty(col.Header) AndAlso Not IsNothing(col.ActualWidth) AndAlso col.ActualWidth >= 0 Then
                    Dim columnKey As String = col.Header.ToString.Replace(".", "").Replace(";", "").Replace("<", "").Replace(">", "")
                    Dim columnWidth As String = "Width=" & Math.Round(col.ActualWidth)
                    Dim columnIndex As String = "Index=" & col.DisplayIndex

                    lstCurrentLayout.Add(dgRootKey & "." & columnKey & "." & columnWidth)
                    lstCurrentLayout.Add(dgRootKey & "." & columnKey & "." & columnIndex)
                End If
            Next
            Configs.GalveToConfig.saveDataGridDimensions(dgRootKey, lstCurrentLayout)
            'Save
            Return ConfigManager.saveConfig(GetType(Configs.GalveToConfig))
        Catch e As Exception
            LogManager.logError(e, "Failed to store DataGrid Dimensions for " & dataGridLabel, True, True)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' `And` evaluates both sides, so the positions layout is stored even when the overview fails.
    ''' The result is True only if both saves succeed.
    ''' </summary>
    Protected Function storeDataGridDimensions() As Boolean
        Try
            Return storeDataGridDimensionsForDataGrid(Me.datagridOverview, "Overview") And
                storeDataGridDimensionsForDataGrid(Me.datagridPositionsEdit, "Positions")
        Catch e As Exception
            LogManager.logError(e, "Failed to store DataGrid Dimensions", True, True)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Applies the stored lines to the columns by matching each line against every header-derived
    ''' prefix. Example: "OrderTab.Overview.Art-Nr.Width=120" sets that column's width to 120, while
    ''' "...Index=7" on a six-column grid is skipped and logged. Widths of zero or less are not
    ''' applied, and headers that become equal after stripping share the same values.
    ''' </summary>
    Private Sub loadDataGridDimensionsForDataGrid(dg As RBCDataGrid, dataGridLabel As String)
        Try
            Dim dgRootKey As String = Me.GetType.Name & "." & dataGridLabel
            For Each strDimensionLine In Configs.GalveToConfig.getDataGridDimensions(dgRootKey)
                If strDimensionLine.StartsWith(dgRootKey & ".") Then
                    For Each col As DataGridColumn In dg.Columns
                        If Not String.IsNullOrEmpty(col.Header) Then
                            Dim columnKey As String = col.Header.ToString.Replace(".", "").Replace(";", "").Replace("<", "").Replace(">", "")
                            Dim columnWidth As String = dgRootKey & "." & columnKey & ".Width="
                            Dim doubleWidth As Double
                            If Not String.IsNullOrEmpty(col.Header) AndAlso strDimensionLine.StartsWith(columnWidth) AndAlso
                            Double.TryParse(strDimensionLine.Substring(columnWidth.Length).Replace(";", ""), doubleWidth) AndAlso doubleWidth > 0 Then
                                col.Width = doubleWidth

                            End If

                            Dim columnIndex As String = dgRootKey & "." & columnKey & ".Index="
                            If Not String.IsNullOrEmpty(col.Header) AndAlso strDimensionLine.StartsWith(columnIndex) Then
                                Dim intIndex As Integer
                                If Integer.TryParse(strDimensionLine.Substring(columnIndex.Length).Replace(";", ""), intIndex) AndAlso intIndex >= 0 AndAlso intIndex < dg.Columns.Count Then
                                    col.DisplayIndex = intIndex
                                Else
                                    LogManager.logDebug("Cannot set displayindex for Column " & columnIndex & " because indexvalue is out of range: " & intIndex, True, Nothing)
                                End If
                            End If
                        End If

                    Next
                End If
            Next
        Catch e As Exception
            LogManager.logError(e, "Failed to apply Datagrid Width Presets for Datagrid" & dataGridLabel, True, True)
        End Try
    End Sub

    ''' <summary>
    ''' Each grid catches its own errors, so a faulty overview layout does not prevent the positions
    ''' layout from being applied.
    ''' </summary>
    Protected Sub loadDataGridDimensions()
        Try
            loadDataGridDimensionsForDataGrid(Me.datagridOverview, "Overview")
            loadDataGridDimensionsForDataGrid(Me.datagridPositionsEdit, "Positions")
        Catch e As Exception
            LogManager.logError(e, "Failed to apply Datagrid Width Presets", True, True)
        End Try
    End Sub

    Protected Function exportDataToCSV() As Boolean
        Dim success As Boolean = False
        Return success
    End Function

    Protected Sub OpenToolbarSearchForArticleDiscounts(sender As Object, e As RoutedEventArgs)

    End Sub


#End Region

End Class
