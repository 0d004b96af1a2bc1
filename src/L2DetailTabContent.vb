' Abstract WPF tab layer that adds a detail area for editing the positions of the header object
' (baseObject) below the overview. Subclasses supply the detail buttons, the grids to unlock and
' the positions grid, and Init wires them to the handlers here. New, Copy and Edit first put the
' header into edit mode through BeginEdit and ActivateOverviewEditMode, then
' ActivateDetailEditMode unlocks the detail grids and swaps the visible buttons; detail Cancel and
' Save only leave that mode. Overview cancel and a successful overview save cascade into the
' detail handlers, and ribbon or shortcut commands reach the same handlers through pressButton.
' Drag and drop reorders positions through fields that StartDrag sets and the Drop handler reads.
Imports GalveTo.Models
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Reflection
Imports GalveTo.Configs

Public MustInherit Class L2DetailTabContent
    Inherits L1OverViewTabContent

#Region "Declarations"

    ''' <summary>
    ''' Read once from the configuration when the instance is created; refreshContent passes it to
    ''' ObjectCreationManager.RefreshObjectList.
    ''' </summary>
    Private _RootNameSpace As String = GalveToConfig.RootNameSpace
    Public Overrides ReadOnly Property RootNameSpace As String
        Get
            Return _RootNameSpace
        End Get
    End Property

    ''' <summary>
    ''' HandleRibbonButtonType toggles this popup for DetailEditFullText, and only while
    ''' detailEditMode is True; the property is Overridable so a subclass can return its own popup.
    ''' </summary>
    Private _popupDetailLongText As Primitives.Popup
    Public Overridable ReadOnly Property popupDetailLongText As Primitives.Popup
        Get
            Return _popupDetailLongText
        End Get
    End Property

    Protected Const DATEFORMAT As String = "dd.MM.yyyy"

    Protected Const defaultText As String = "In allen Feldern suchen"

    Protected _isDataInitialized As Boolean = False
    ''' <summary>
    ''' Set True only for the span of refreshContent's reload, around the RefreshObjectList call and
    ''' the TabReloaded invocation.
    ''' </summary>
    Protected isRefreshing As Boolean = False

    ''' <summary>
    ''' The members below are supplied by each concrete tab; Init subscribes to the buttons and
    ''' grid, and the edit mode methods toggle them.
    ''' </summary>
    Public MustOverride ReadOnly Property positionType As Type
    Public MustOverride ReadOnly Property buttonDetailNew As Button
    Public MustOverride ReadOnly Property buttonDetailEdit As Button
    Public MustOverride ReadOnly Property buttonDetailCancel As Button
    Public MustOverride ReadOnly Property buttonDetailSave As Button
    Public MustOverride ReadOnly Property buttonDetailCopy As Button

    ''' <summary>
    ''' Every grid in this list is switched recursively by GeneralModifiers.recursiveChangeEditMode
    ''' when detail edit mode is entered or left.
    ''' </summary>
    Public MustOverride ReadOnly Property gridForDetailEditMode As List(Of Grid)
    Public MustOverride ReadOnly Property detailEditModeFirstFocus As UIElement

    ''' <summary>
    ''' The grid showing baseObject.positions; its selection drives Edit and Copy, and its mouse and
    ''' drop events implement reordering.
    ''' </summary>
    Public MustOverride ReadOnly Property datagridPositionsEdit As ZALVOLORDataGrid
#End Region

#Region "Sub Routines"

#Region "Initialization"

    ''' <summary>
    ''' Each entry is added only when its key is missing, so entries already placed by the base
    ''' class or a subclass are kept and not overwritten.
    ''' </summary>
    Protected Overrides Sub loadTooltips()
        MyBase.loadTooltips()
        If Not keysAndTooltips.ContainsKey(ButtonTypeDranolor.DetailNew) Then
            keysAndTooltips.Add(ButtonTypeDranolor.DetailNew, New KeyComboInfo With {
                .TargetButtons = New List(Of Button) From {Me.buttonDetailNew},
                .TooltipHint = "Neu",
                .KeyControlPressed = True,
                .overViewEditMode = True,
                .detailEditMode = False,
                .KeyCode = Key.N
            })
        End If
        ' Same Ctrl+N combination and button as DetailNew; the two entries differ only in the
        ' detailEditMode flag.
        If Not keysAndTooltips.ContainsKey(ButtonTypeDranolor.DetailNewWithSave) Then
            keysAndTooltips.Add(ButtonTypeDranolor.DetailNewWithSave, New KeyComboInfo With {
                .TargetButtons = New List(Of Button) From {Me.buttonDetailNew},
                .TooltipHint = "Neu",
                .KeyControlPressed = True,
                .overViewEditMode = True,
                .detailEditMode = True,
                .KeyCode = Key.N
            })
        End If
        If Not keysAndTooltips.ContainsKey(ButtonTypeDranolor.DetailEdit) Then
            keysAndTooltips.Add(ButtonTypeDranolor.DetailEdit, New KeyComboInfo With {
                .TargetButtons = New List(Of Button) From {Me.buttonDetailEdit},
                .TooltipHint = "Bearbeiten",
                .KeyControlPressed = False,
                .overViewEditMode = True,
                .detailEditMode = False,
                .KeyCode = Key.F2
            })
        End If
        If Not keysAndTooltips.ContainsKey(ButtonTypeDranolor.DetailCancel) Then
            keysAndTooltips.Add(ButtonTypeDranolor.DetailCancel, New KeyComboInfo With {
                .TargetButtons = New List(Of Button) From {Me.buttonDetailCancel},
                .TooltipHint = "Abbrechen",
                .KeyControlPressed = False,
                .overViewEditMode = True,
                .detailEditMode = True,
                .KeyCode = Key.Escape
            })
        End If
        If Not keysAndTooltips.ContainsKey(ButtonTypeDranolor.DetailSave) Then
            keysAndTooltips.Add(ButtonTypeDranolor.DetailSave, New KeyComboInfo With {
                .TargetButtons = New List(Of Button) From {Me.buttonDetailSave},
                .TooltipHint = "Speichern",
                .KeyControlPressed = (SystemOptionsManager.SaveKey = Key.S),
                .overViewEditMode = True,
                .detailEditMode = True,
                .KeyCode = SystemOptionsManager.SaveKey
            })
        End If
    End Sub

    ''' <summary>
    ''' Base initialization runs first so the overview buttons exist and may already have handlers
    ''' before the detail wiring is added.
    ''' </summary>
    Protected Overrides Sub Init()
        MyBase.Init()

        ' Removing before adding leaves exactly one subscription of these handlers even if the
        ' base Init already attached them; RemoveHandler on a handler not attached does nothing.
        RemoveHandler buttonOverviewEdit.Click, AddressOf Me.BtnOverViewEdit_Click
        RemoveHandler buttonOverviewCancel.Click, AddressOf Me.BtnOverviewCancel_Click

        AddHandler buttonOverviewEdit.Click, AddressOf Me.BtnOverViewEdit_Click
        AddHandler buttonOverviewCancel.Click, AddressOf Me.BtnOverviewCancel_Click

        ' These detail and grid subscriptions have no matching RemoveHandler, so a second call of
        ' Init would attach them twice.
        AddHandler buttonDetailNew.Click, AddressOf Me.BtnDetailNew_Click
        AddHandler buttonDetailEdit.Click, AddressOf Me.BtnDetailEdit_Click
        AddHandler buttonDetailCancel.Click, AddressOf Me.BtnDetailCancel_Click
        AddHandler buttonDetailSave.Click, AddressOf Me.BtnDetailSave_Click
        AddHandler buttonDetailCopy.Click, AddressOf Me.BtnDetailCopy_Click

        AddHandler datagridPositionsEdit.SelectionChanged, AddressOf Me.DgPositionEdit_SelectionChanged
        AddHandler datagridPositionsEdit.Drop, AddressOf Me.dgPositionEdit_Drop
        AddHandler datagridPositionsEdit.PreviewMouseLeftButtonDown, AddressOf Me.dgPositionEdit_PreviewMouseLeftButtonDown
        AddHandler datagridPositionsEdit.PreviewMouseMove, AddressOf Me.dgPositionEdit_PreviewMouseMove

        ' With footer buttons hidden, DeactivateDetailEditMode also keeps New, Edit and Copy
        ' hidden, so these actions are then reached only through shortcuts or ribbon commands.
        If SystemOptionsManager.HideFooterButtons Then
            Me.buttonDetailCancel.Visibility = Visibility.Hidden
            Me.buttonDetailEdit.Visibility = Visibility.Hidden
            Me.buttonDetailCopy.Visibility = Visibility.Hidden
            Me.buttonDetailNew.Visibility = Visibility.Hidden
            Me.buttonDetailSave.Visibility = Visibility.Hidden
        End If
    End Sub

#End Region

#Region "Button Clicks"

    ''' <summary>
    ''' Marking the routed Click handled stops it from bubbling to ancestors after the base handler
    ''' has run.
    ''' </summary>
    Protected Overrides Sub BtnOverViewEdit_Click(sender As Object, e As Windows.RoutedEventArgs)
        MyBase.BtnOverViewEdit_Click(sender, e)
        If Not IsNothing(e) Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Leaving overview edit mode also leaves detail edit mode; passing Nothing makes the detail
    ''' handler skip its own Handled step.
    ''' </summary>
    Protected Overrides Sub BtnOverviewCancel_Click(sender As Object, e As Windows.RoutedEventArgs)
        MyBase.BtnOverviewCancel_Click(sender, e)
        BtnDetailCancel_Click(Nothing, Nothing)
        If Not IsNothing(e) Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' The detail save cascade runs only when the base save returned a value; a result of Nothing
    ''' skips it and is passed back unchanged.
    ''' </summary>
    Protected Overrides Function BtnOverviewSave_Click(sender As Object, e As Windows.RoutedEventArgs) As Integer?
        Dim success As Integer? = MyBase.BtnOverviewSave_Click(sender, e)
        If success.HasValue Then
            BtnDetailSave_Click(Nothing, Nothing)
        End If
        If Not IsNothing(e) Then
            e.Handled = True
        End If
        Return success
    End Function

    ''' <summary>
    ''' Creates a position of the type declared by the header's positions collection, links it to
    ''' the header, adds and selects it, and opens both edit modes; any failure after the header
    ''' check is logged by the outer Catch.
    ''' </summary>
    Protected Overridable Sub BtnDetailNew_Click(sender As Object, e As Windows.RoutedEventArgs)

        If IsNothing(Me.baseObject) Then
            LogManager.logError(Nothing, "Cannot create new position without header information.", True, True)
            LogManager.logInfo("Es ist keine Zeile ausgewählt.", True, True)
            Exit Sub
        End If

        Try

            If Me.baseObject.editIsLocked Then
                Throw New Exception(baseObject.translatedDocumentName & ": Datensatz ist gesperrt, kann nicht bearbeitet werden.")
            End If

            ' The position type is the single generic argument of the collection's runtime type;
            ' SingleOrDefault yields Nothing for a non-generic collection and throws if there are
            ' several arguments, and either way the outer Catch logs it.
            Dim newItemType As Type = baseObject.positions.GetType.GetGenericArguments().SingleOrDefault()

            ' A collection typed on BaseClassData itself has no concrete position type to
            ' instantiate.
            If Equals(newItemType, GetType(BaseClassData)) Then
                Throw New Exception("Für " & baseObject.tableName & " ist kein Positionstype definiert.")
            End If

            Dim newPosition As BaseClassData = Activator.CreateInstance(newItemType)
            ' Failures while linking the new position to the header are only logged, and the
            ' position is still added below.
            Try
                newPosition.BeginNestedEdit(baseObject, False, True, False)
                newPosition.referencedObject = baseObject
            Catch ex As Exception
                LogManager.logError(ex, "Could not set ID for new position of Object " & baseObject.tableName & System.Environment.NewLine, True, True)
            End Try

            ' The header must be editable before a position can be added; a failed BeginEdit
            ' throws into the outer Catch, so nothing is added.
            If Not Me.overViewEditMode Then
                If Not Me.baseObject.BeginEdit(baseObject) Then
                    Throw New Exception("Kann keine neue Position hinzufügen, das Dokument konnte nicht in den Bearbeitungsmodus versetzt werden.")
                End If
            End If

            ' Ends detail editing of the previously selected position before the selection moves
            ' to the new one.
            If Me.detailEditMode Then
                DeactivateDetailEditMode()
            End If

            ' Add, select and scroll come before the mode switches so the detail fields that are
            ' unlocked belong to the new row.
            Me.baseObject.addPositionItem(newPosition)
            datagridPositionsEdit.SelectedItem = newPosition
            datagridPositionsEdit.ScrollIntoView(newPosition)

            ActivateOverviewEditMode()
            ActivateDetailEditMode()
        Catch ex As Exception
            LogManager.logError(ex, Me.GetType().Name & ": Neue Position kann nicht angelegt werden.", True, True)
        End Try
        If Not IsNothing(e) Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Builds a fresh Binding by copying settings one by one, since a Binding that is already in
    ''' use cannot be changed; Source, ElementName and RelativeSource are copied only when set
    ''' because a Binding accepts just one of these source kinds.
    ''' </summary>
    Public Shared Function CloneBinding(oldBinding As System.Windows.Data.Binding) As System.Windows.Data.Binding
        Dim NewBinding As New System.Windows.Data.Binding
        If Not (oldBinding.Source Is Nothing) Then
            NewBinding.Source = oldBinding.Source
        End If
        NewBinding.AsyncState = oldBinding.AsyncState
        NewBinding.BindingGroupName = oldBinding.BindingGroupName
        NewBinding.BindsDirectlyToSource = oldBinding.BindsDirectlyToSource
        NewBinding.Converter = oldBinding.Converter
        NewBinding.ConverterCulture = oldBinding.ConverterCulture
        NewBinding.ConverterParameter = oldBinding.ConverterParameter
        If Not (oldBinding.ElementName Is Nothing) Then
            NewBinding.ElementName = oldBinding.ElementName
        End If
        NewBinding.FallbackValue = oldBinding.FallbackValue
        NewBinding.IsAsync = oldBinding.IsAsync
        NewBinding.Mode = oldBinding.Mode
        NewBinding.NotifyOnSourceUpdated = oldBinding.NotifyOnSourceUpdated
        NewBinding.NotifyOnTargetUpdated = oldBinding.NotifyOnTargetUpdated
        NewBinding.NotifyOnValidationError = oldBinding.NotifyOnValidationError
        NewBinding.Path = oldBinding.Path
        If Not (oldBinding.RelativeSource Is Nothing) Then
            NewBinding.RelativeSource = oldBinding.RelativeSource
        End If
        NewBinding.StringFormat = oldBinding.StringFormat
        NewBinding.TargetNullValue = oldBinding.TargetNullValue
        NewBinding.UpdateSourceExceptionFilter = oldBinding.UpdateSourceExceptionFilter
        NewBinding.UpdateSourceTrigger = oldBinding.UpdateSourceTrigger
        NewBinding.ValidatesOnDataErrors = oldBinding.ValidatesOnDataErrors
        NewBinding.ValidatesOnExceptions = oldBinding.ValidatesOnExceptions
        NewBinding.XPath = oldBinding.XPath
        Return NewBinding
    End Function

    ''' <summary>
    ''' Works like BtnDetailNew but duplicates the selected row; a locked header or a failed
    ''' BeginEdit is logged and ends the method instead of throwing.
    ''' </summary>
    Protected Overridable Sub BtnDetailCopy_Click(sender As Object, e As Windows.RoutedEventArgs)
        If IsNothing(Me.baseObject) Then
            LogManager.logError(Nothing, "Cannot copy position without header information.", True, True)
            LogManager.logInfo("Es ist keine Zeile ausgewählt.", True, True)
            Exit Sub
        End If

        Try
            If Me.baseObject.editIsLocked Then
                LogManager.logError(Nothing, baseObject.translatedDocumentName & ": Datensatz ist gesperrt, kann nicht bearbeitet werden.", True, True)
                Exit Sub
            End If

            ' Copying is silently ignored while a position is being edited in detail mode.
            If Me.detailEditMode Then
                Exit Sub
            End If

            'Alte Verknüpfung kopieren. Alternativ muss diese bei der Position durch das GUI behandelt werden
            Dim clonedPosition As BaseClassData = DirectCast(TryCast(datagridPositionsEdit.SelectedItem, BaseClassData).Clone, BaseClassData)
            ' The clone above comes from the selected row; with no selection, TryCast yields
            ' Nothing, the Clone call throws and the outer Catch logs it.
            clonedPosition.CreateNewGUIObject(False)
            Try
                clonedPosition.BeginNestedEdit(baseObject, False, True, False)
                clonedPosition.referencedObject = baseObject
            Catch ex As Exception
                LogManager.logError(ex, "Could not set ID for new position of Object " & baseObject.tableName & System.Environment.NewLine, True, True)
            End Try

            If Not Me.overViewEditMode Then
                If Not Me.baseObject.BeginEdit(baseObject) Then
                    LogManager.logError(Nothing, "Kann keine neue Position hinzufügen, das Dokument konnte nicht in den Bearbeitungsmodus versetzt werden.", True, True)
                    Exit Sub
                End If
            End If

            ' Unlike a new position, the copy is selected and the overview enters edit mode, but
            ' detail edit mode is not opened and the grid is not scrolled.
            Me.baseObject.addPositionItem(clonedPosition)
            datagridPositionsEdit.SelectedItem = clonedPosition
            ActivateOverviewEditMode()
        Catch ex As Exception
            LogManager.logError(ex, "Position konnte nicht kopiert werden.", True, True)
        End Try
        If Not IsNothing(e) Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Requires a selected row and an unlocked header; a selected position that is itself locked is
    ''' ignored without a message, since the ElseIf reports only a missing position.
    ''' </summary>
    Protected Overridable Sub BtnDetailEdit_Click(sender As Object, e As Windows.RoutedEventArgs)
        If IsNothing(datagridPositionsEdit.SelectedItem) Then
            LogManager.logError(Nothing, "Kein Datensatz ausgewählt, kann nicht bearbeitet werden.", True, True)
            Exit Sub
        End If

        If Me.baseObject.editIsLocked Then
            LogManager.logError(Nothing, baseObject.translatedDocumentName & ": Datensatz ist gesperrt, kann nicht bearbeitet werden.", True, True)
            Exit Sub
        End If

        Dim pos As BaseClassData = TryCast(datagridPositionsEdit.SelectedItem, BaseClassData)
        If Not IsNothing(pos) AndAlso Not pos.editIsLocked Then
            ' ActivateOverviewEditMode is called only when the header was not already being
            ' edited, right after a successful BeginEdit.
            If Not Me.overViewEditMode Then
                If Not Me.baseObject.BeginEdit(baseObject) Then
                    LogManager.logError(Nothing, "Kann Position nicht editieren, das Dokument konnte nicht in den Bearbeitungsmodus versetzt werden.", True, True)
                    Exit Sub
                End If
                Me.ActivateOverviewEditMode()
            End If
            ActivateDetailEditMode()
        ElseIf IsNothing(pos) Then
            LogManager.logError(Nothing, "Keine Position ausgewählt.", True, True)
        End If
        If Not IsNothing(e) Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Only leaves detail edit mode; no data is reverted here, and changes stay in the objects
    ''' bound to the detail grids.
    ''' </summary>
    Protected Overridable Sub BtnDetailCancel_Click(sender As Object, e As Windows.RoutedEventArgs)
        Me.DeactivateDetailEditMode()
        If Not IsNothing(e) Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Like cancel, this only leaves detail edit mode; nothing is persisted here, and an overview
    ''' save also calls this method after the base save returns a value.
    ''' </summary>
    Protected Overridable Sub BtnDetailSave_Click(sender As Object, e As Windows.RoutedEventArgs)
        DeactivateDetailEditMode()
        If Not IsNothing(e) Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Does nothing while the tab is initializing; otherwise unlocks the detail grids, disables and
    ''' hides New, Edit and Copy, and enables Save and Cancel, showing them unless footer buttons
    ''' are hidden.
    ''' </summary>
    Protected Overridable Sub ActivateDetailEditMode()
        If Not Me.initialization Then

            For Each comp In gridForDetailEditMode
                GeneralModifiers.recursiveChangeEditMode(comp, True)
            Next

            Me.buttonDetailEdit.IsEnabled = False
            Me.buttonDetailEdit.Visibility = Visibility.Hidden
            Me.buttonDetailNew.IsEnabled = False
            Me.buttonDetailNew.Visibility = Visibility.Hidden
            Me.buttonDetailCopy.IsEnabled = False
            Me.buttonDetailCopy.Visibility = Visibility.Hidden
            Me.buttonDetailCancel.IsEnabled = True
            Me.buttonDetailSave.IsEnabled = True
            If Not SystemOptionsManager.HideFooterButtons Then
                Me.buttonDetailSave.Visibility = Visibility.Visible
                Me.buttonDetailCancel.Visibility = Visibility.Visible
            End If
            Me.detailEditMode = True
        End If
    End Sub

    ''' <summary>
    ''' Mirror of ActivateDetailEditMode; when footer buttons are hidden, New, Edit and Copy are
    ''' left in their current state while Save and Cancel are always disabled and hidden.
    ''' </summary>
    Protected Overridable Sub DeactivateDetailEditMode()
        If Not Me.initialization Then

            For Each comp In gridForDetailEditMode
                GeneralModifiers.recursiveChangeEditMode(comp, False)
            Next

            If Not SystemOptionsManager.HideFooterButtons Then
                Me.buttonDetailEdit.IsEnabled = True
                Me.buttonDetailEdit.Visibility = Visibility.Visible
                Me.buttonDetailNew.IsEnabled = True
                Me.buttonDetailNew.Visibility = Visibility.Visible
                Me.buttonDetailCopy.IsEnabled = True
                Me.buttonDetailCopy.Visibility = Visibility.Visible
            End If
            Me.buttonDetailCancel.IsEnabled = False
            Me.buttonDetailSave.IsEnabled = False
            Me.buttonDetailSave.Visibility = Visibility.Hidden
            Me.buttonDetailCancel.Visibility = Visibility.Hidden
            Me.detailEditMode = False
        End If
    End Sub

    ''' <summary>
    ''' The base class gets the first chance; otherwise each command is routed through pressButton
    ''' to the matching button, so the click handlers above run for ribbon and shortcut input too.
    ''' </summary>
    Protected Overrides Function HandleRibbonButtonType(buttontype As ButtonTypeDranolor, Optional commandParameter As Object = Nothing) As Boolean
        If MyBase.HandleRibbonButtonType(buttontype, commandParameter) Then
            Return True
        End If

        Select Case buttontype
            Case ButtonTypeDranolor.OverviewEdit
                Return pressButton(buttonOverviewEdit)
            Case ButtonTypeDranolor.DetailEdit
                Return pressButton(buttonDetailEdit)
            Case ButtonTypeDranolor.OverviewCancel
                Return pressButton(buttonOverviewCancel)
            Case ButtonTypeDranolor.DetailCancel
                Return pressButton(buttonDetailCancel)
            Case ButtonTypeDranolor.OverviewNew
                SetBaseObject(Nothing, False, True)
                Return True
            Case ButtonTypeDranolor.DetailNew, ButtonTypeDranolor.DetailNewWithSave
                Return pressButton(buttonDetailNew)
            Case ButtonTypeDranolor.DetailCopy
                Return pressButton(buttonDetailCopy)
            Case ButtonTypeDranolor.OverviewSave
                Return pressButton(buttonOverviewSave)
            Case ButtonTypeDranolor.DetailSave
                Return pressButton(buttonDetailSave)
            Case ButtonTypeDranolor.DetailEditFullText
                ' Outside detail edit mode this case falls through to Return False, leaving the
                ' popup untouched.
                If detailEditMode Then
                    Return L1OverViewTabContent.toggleLongTextPopup(Me.popupDetailLongText)
                End If
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Runs only when a header object is loaded; any exception is logged and not rethrown.
    ''' </summary>
    Protected Overrides Sub refreshContent()
        Try
            'THIS DOES NOT REFRESH END USER FEATURES!
            If Not IsNothing(Me.baseObject) Then

                Me.isRefreshing = True
                'Do not use blocking refresh here, we are still using all referenced objects! Instead:
                ObjectCreationManager.RefreshObjectList(Me.overViewType, Me.RootNameSpace)

                ' TabReloaded is looked up by reflection as a public instance method on the
                ' runtime type and invoked without arguments, so only a parameterless method fits;
                ' the debug message is logged only when it exists.
                Dim TabReloadedFunction As MethodInfo = Me.GetType().GetMethod("TabReloaded", BindingFlags.Instance Or BindingFlags.Public)
                If Not IsNothing(TabReloadedFunction) Then
                    TabReloadedFunction.Invoke(Me, Nothing)
                    LogManager.logDebug("Tabelle " & Me.baseObject.translatedTableName & " aktualisiert.", True, Nothing)
                End If
                isRefreshing = False
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Failed to refresh content", True, True)
        End Try
    End Sub

    ''' <summary>
    ''' According to alternate data grid data sources on detail edit...
    ''' </summary>
    Private Sub dgPositionEdit_Drop(sender As Object, e As DragEventArgs)

        Dim tgtItem As BaseClassData = Nothing

        ' Finds the row under the drop point; dropping onto empty grid space gives no target, and
        ' nothing is moved.
        Dim DependObjTarget As DependencyObject = UIHelpers.TryFindFromPoint(Of DataGridRow)(Me.datagridPositionsEdit, e.GetPosition(Me.datagridPositionsEdit))

        If Not IsNothing(DependObjTarget) Then

            Dim row As DataGridRow = TryCast(DependObjTarget, DataGridRow)
            If Not IsNothing(row.Item) Then
                tgtItem = DirectCast(row.Item, BaseClassData)
            End If
        End If

        ' Moves only when a target row exists, a drag has recorded an item, and the two differ.
        ' Example: positions A,B,C,D, drag A onto C: removing A gives B,C,D, IndexOf(C) is 1, and
        ' inserting there yields B,A,C,D; dragging D onto B yields A,D,B,C.
        If Not IsNothing(tgtItem) AndAlso Not IsNothing(Me._dgPosDraggedItem) AndAlso Not Me._dgPosDraggedItem.Equals(tgtItem) Then

            ' Removal happens before the index lookup, so tgtIndex refers to the shortened list as
            ' in the example above.
            Me.baseObject.removePositionItem(_dgPosDraggedItem)
            Dim tgtIndex As Integer = Me.baseObject.positions.IndexOf(tgtItem)

            Me.baseObject.insertPositionItem(tgtIndex, _dgPosDraggedItem)
            Me.datagridPositionsEdit.SelectedItem = _dgPosDraggedItem
        End If
    End Sub

    ''' <summary>
    ''' Set by StartDrag for the duration of DoDragDrop and read by the Drop handler; cleared again
    ''' when StartDrag ends.
    ''' </summary>
    Private _dgPosDraggedItem As BaseClassData

    ''' <summary>
    ''' True while StartDrag runs, so further mouse moves during the drag do not start another one.
    ''' </summary>
    Private _dgPosIsDragging As Boolean = False

    ''' <summary>
    ''' Mouse position at the last left button press on the positions grid, used as the origin of
    ''' the drag threshold.
    ''' </summary>
    Private _dgPosDraggingStartPoint As System.Windows.Point

    Private Sub dgPositionEdit_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        ' The start point is recorded only when the grid allows dropping, so turning AllowDrop off
        ' disables reordering.
        If IsNothing(Me.datagridPositionsEdit) OrElse Me.datagridPositionsEdit.AllowDrop Then
            Me._dgPosDraggingStartPoint = e.GetPosition(Me.datagridPositionsEdit)
        End If
    End Sub
    Private Sub dgPositionEdit_PreviewMouseMove(sender As Object, e As MouseEventArgs)
        If IsNothing(Me.datagridPositionsEdit) OrElse Me.datagridPositionsEdit.AllowDrop Then
            If e.LeftButton = MouseButtonState.Pressed AndAlso Me._dgPosIsDragging = False And Not IsNothing(Me._dgPosDraggingStartPoint) Then
                Dim position As Point = e.GetPosition(Me.datagridPositionsEdit)
                ' Horizontal movement must exceed the full system minimum but vertical only half
                ' of it. Example: if both minimums were 4, moving 3 down starts a drag (3 > 2)
                ' while moving 3 sideways does not.
                If (Math.Abs(position.X - Me._dgPosDraggingStartPoint.X) > SystemParameters.MinimumHorizontalDragDistance) OrElse (Math.Abs(position.Y - Me._dgPosDraggingStartPoint.Y) > (SystemParameters.MinimumVerticalDragDistance / 2)) Then
                    StartDrag(e)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' DoDragDrop blocks until the drag ends, and the Drop handler runs inside it, which is why the
    ''' dragged item is stored in a field before the call and cleared only afterwards.
    ''' </summary>
    Private Sub StartDrag(e As MouseEventArgs)
        _dgPosIsDragging = True
        Dim DependObjTarget As DependencyObject = UIHelpers.TryFindFromPoint(Of DataGridRow)(Me.datagridPositionsEdit, e.GetPosition(Me.datagridPositionsEdit))

        If Not IsNothing(DependObjTarget) Then

            Dim row As DataGridRow = TryCast(DependObjTarget, DataGridRow)
            If Not IsNothing(row.Item) Then
                Me._dgPosDraggedItem = DirectCast(row.Item, BaseClassData)
            End If

            Dim DragDropEffects As DragDropEffects = DragDropEffects.Move

            ' The row is passed as drag data, but the Drop handler uses the stored item; after any
            ' completed move, the dragged item is selected again.
            If DragDrop.DoDragDrop(Me.datagridPositionsEdit, DependObjTarget, DragDropEffects) <> DragDropEffects.None AndAlso Not IsNothing(Me._dgPosDraggedItem) Then
                Me.datagridPositionsEdit.SelectedItem = Me._dgPosDraggedItem
            End If
        End If
        ' Cleared on every path, so a later drop without a new drag finds no item and moves
        ' nothing.
        Me._dgPosDraggedItem = Nothing
        _dgPosIsDragging = False
    End Sub

    ''' <summary>
    ''' Marking the routed SelectionChanged handled keeps the grid's selection changes from bubbling
    ''' to ancestor selectors.
    ''' </summary>
    Private Sub DgPositionEdit_SelectionChanged(sender As Object, e As Windows.RoutedEventArgs)
        If Not IsNothing(e) Then
            e.Handled = True
        End If
    End Sub
#End Region

#End Region

End Class
