' Provides a base WPF user control for tab pages, with shared helpers for ribbon lookup, opening
' related tabs, keyboard shortcuts and shortcut legends. The ribbon helpers fetch the host
' window's ribbon tabs through myRibbonTabs and collect controls of one exact type from their
' groups. Button clicks go through OpenRelatedTabPage and key presses through GlobalKeyPress; both
' end in HandleRibbonButtonType, which subclasses override to add their own button types. The
' shared keysAndTooltips table drives key matching, tooltip texts and both legend builders. Tab
' opening either passes a data object to the window or builds a "TabPage=" tag string.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Ribbon
Imports System.Windows.Input


Public Class L0BasicTabContent
    Inherits UserControl

    ''' <summary>
    ''' Overwritten on every read of GlobalWindow, so it holds the last lookup result rather than a
    ''' lasting cache.
    ''' </summary>
    Private _globalwindow As IfrmMain
    ''' <summary>
    ''' Cache behind RibbonButtonsDranolor; it is rebuilt only when it is Nothing or empty.
    ''' </summary>
    Protected _rbDranolorList As List(Of RibbonButtonDranoLor)
#Region "Basics and helper"

    Private _L0RootNameSpace As String


    ''' <summary>
    ''' Overridable so a derived tab can supply its own value; OpenToolbarSearch passes it as the
    ''' namespace argument of the toolbar search.
    ''' </summary>
    Public Overridable ReadOnly Property L0RootNameSpace As String
        Get
            Return Me._L0RootNameSpace
        End Get
    End Property

    ''' <summary>
    ''' Attached to the tunnelling PreviewKeyDown event but has an empty body, so it leaves every
    ''' key unhandled.
    ''' </summary>
    Private Sub PreviewKeyDown_doTabStopInsteadOfEnter(sender As Object, e As KeyEventArgs) Handles Me.PreviewKeyDown
    End Sub

    ''' <summary>
    ''' Meant as a PreviewTextInput handler: setting e.Handled to True drops the typed text before
    ''' it reaches the control.
    ''' </summary>
    Protected Sub prevTextInputInteger(sender As Object, e As TextCompositionEventArgs)
        e.Handled = Not HelperClasses.StringHelper.areAllValidNumericChars(e.Text)

        If TypeOf sender Is TextBox Then
            ' Text that the helper reports as format info is rejected in a TextBox, even if it
            ' passed the numeric check.
            If HelperClasses.StringHelper.isFormatInfo(e.Text) Then
                e.Handled = True
            End If
            ' The separator check runs last, so a separator sign is let through even when one of
            ' the earlier checks rejected it.
            If (HelperClasses.StringHelper.isSeparatorSign(e.Text)) Then
                e.Handled = False
            End If
        End If


    End Sub

    ''' <summary>
    ''' Prefers the window that contains the control. When there is none, for example because the
    ''' control is not yet attached to a window, it searches the visual tree for an IfrmMain
    ''' ancestor. The result may be Nothing, which callers check for.
    ''' </summary>
    Public ReadOnly Property GlobalWindow As IfrmMain
        Get
            Me._globalwindow = Window.GetWindow(Me)
            If IsNothing(Me._globalwindow) Then
                Me._globalwindow = VisualTreeHelpers.FindParent(Of IfrmMain)(Me)
            End If
            Return Me._globalwindow
        End Get
    End Property

    ''' <summary>
    ''' Default property: returns a new list on each call with every RibbonRadioButton in the groups
    ''' of the tabs matching tag. The type test is exact, so subclasses of RibbonRadioButton are
    ''' left out.
    ''' </summary>
    Protected Default ReadOnly Property RibbonRadioButtons(tag As String) As List(Of RibbonRadioButton)
        Get
            Dim lReturn As New List(Of RibbonRadioButton)
            For Each rtItem As RibbonTab In Me.myRibbonTabs(tag)
                ' Each item of a ribbon tab is cast to RibbonGroupDranoLor by the loop, so a tab
                ' holding any other item type throws here.
                For Each rgItem As RibbonGroupDranoLor In rtItem.Items
                    For Each obj As Object In rgItem.Items
                        If Not IsNothing(obj) AndAlso obj.[GetType]().Equals(GetType(RibbonRadioButton)) Then
                            lReturn.Add(DirectCast(obj, RibbonRadioButton))
                        End If
                    Next
                Next
            Next

            Return lReturn
        End Get
    End Property
    ''' <summary>
    ''' Works like the radio button property, but collects items whose runtime type is exactly
    ''' CheckBox. It returns a fresh list on every call.
    ''' </summary>
    Protected ReadOnly Property RibbonCheckBoxes(tag As String) As List(Of CheckBox)
        Get
            Dim lReturn As New List(Of CheckBox)
            For Each rtItem As RibbonTab In Me.myRibbonTabs(tag)
                For Each rgItem As RibbonGroupDranoLor In rtItem.Items
                    For Each obj As Object In rgItem.Items
                        If Not IsNothing(obj) AndAlso obj.[GetType]().Equals(GetType(CheckBox)) Then
                            lReturn.Add(DirectCast(obj, CheckBox))
                        End If
                    Next
                Next
            Next

            Return lReturn
        End Get
    End Property

    ''' <summary>
    ''' Collects the RibbonButtonDranoLor items of all tabs, asking myRibbonTabs with a Nothing tag.
    ''' The list is kept after the first non-empty build, so buttons added to the ribbon later are
    ''' not picked up. If the first build finds nothing, it is retried on every read.
    ''' </summary>
    Protected ReadOnly Property RibbonButtonsDranolor As List(Of RibbonButtonDranoLor)
        Get
            If IsNothing(Me._rbDranolorList) OrElse Me._rbDranolorList.Count = 0 Then
                Me._rbDranolorList = New List(Of RibbonButtonDranoLor)
                For Each rtItem As RibbonTab In Me.myRibbonTabs(Nothing)
                    For Each rgItem As RibbonGroupDranoLor In rtItem.Items
                        For Each obj As Object In rgItem.Items
                            If Not IsNothing(obj) AndAlso obj.[GetType]().Equals(GetType(RibbonButtonDranoLor)) Then
                                Me._rbDranolorList.Add(DirectCast(obj, RibbonButtonDranoLor))
                            End If
                        Next
                    Next
                Next
            End If

            Return Me._rbDranolorList
        End Get
    End Property

    ''' <summary>
    ''' Uncached version of the button collection, filtered by tag; each call walks the ribbon
    ''' again.
    ''' </summary>
    Protected ReadOnly Property RibbonButtons(tag As String) As List(Of RibbonButtonDranoLor)
        Get
            Dim lReturn As New List(Of RibbonButtonDranoLor)
            For Each rtItem As RibbonTab In Me.myRibbonTabs(tag)
                For Each rgItem As RibbonGroupDranoLor In rtItem.Items
                    For Each obj As Object In rgItem.Items
                        If Not IsNothing(obj) AndAlso obj.[GetType]().Equals(GetType(RibbonButtonDranoLor)) Then
                            lReturn.Add(DirectCast(obj, RibbonButtonDranoLor))
                        End If
                    Next
                Next
            Next

            Return lReturn
        End Get
    End Property

    ''' <summary>
    ''' Shortcut for the tag-filtered collection with a Nothing tag. It is not cached, unlike
    ''' RibbonButtonsDranolor.
    ''' </summary>
    Protected ReadOnly Property RibbonButtons As List(Of RibbonButtonDranoLor)
        Get
            Return Me.RibbonButtons(Nothing)
        End Get
    End Property

    Protected Delegate Sub InWrongThreadDelegate()
    Protected Delegate Sub InWrongThreadDelegateBaseObject(baseObject As BaseClassData)
    Protected Delegate Sub InWrongThreadDelegateBaseObjectList(baseObjectList As List(Of BaseClassData))


    ''' <summary>
    ''' Returns False instead of throwing. A missing GlobalWindow shows up as a
    ''' NullReferenceException, which is logged like any other failure.
    ''' </summary>
    Protected Function openObjectTabPage(objectToOpen As BaseClassData, Optional ByVal tag As String = Nothing) As Boolean
        Try
            GlobalWindow.OpenTabPage(objectToOpen, tag)
            Return True
        Catch ex As Exception
            GalveTo.LogManager.logError(ex, "Failed to open tab.", True, True)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Returns True whenever no exception occurs, even if nothing was opened because the tag was
    ''' empty, the window was Nothing or the tag ended in "=". Only an exception from
    ''' CreateTabContent, which is logged, gives False.
    ''' </summary>
    Protected Function OpenRelatedTabPageByTag(ByRef globalWindow As IfrmMain, tag As String, Optional ByVal objectToSet As BaseClassData = Nothing) As Boolean
        Dim success As Boolean = False
        Try

            If Not String.IsNullOrEmpty(tag) AndAlso Not IsNothing(globalWindow) Then

                ' A tag ending in "=" has a parameter name but no value. For example,
                ' "TabPage=Customer;CustomerID=" from OpenRelatedTabPage with a Nothing
                ' CommandParameter is logged and skipped.
                If Not tag.EndsWith("=") Then

                    globalWindow.CreateTabContent(tag, objectToSet)

                Else

                    GalveTo.LogManager.logDebug("Cannot open tab with this tag because no parameter given: " & tag.ToString(), True, Nothing)
                End If

            End If

            Return True

        Catch ex As Exception
            GalveTo.LogManager.logError(ex, "Aufruf des Dranolor_Ribbon von Tabpage fehlgeschlagen.", True, True)
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Convenience overload that targets the current host window and passes no object.
    ''' </summary>
    Protected Sub OpenRelatedTabPageByTag(tag As String)
        Me.OpenRelatedTabPageByTag(Me.GlobalWindow, tag, Nothing)
    End Sub

    ''' <summary>
    ''' Click handler with three stages, each returning early once it acts. First, a ButtonDranolor
    ''' with a ButtonType is offered to HandleRibbonButtonType. Second, a ButtonDranolor whose
    ''' CommandParameter is a BaseClassData opens that object's tab. Third, the control's Tag string
    ''' is turned into a tab tag.
    ''' </summary>
    Protected Sub OpenRelatedTabPage(sender As Object, e As RoutedEventArgs)
        If sender IsNot Nothing AndAlso TypeOf (sender) Is ButtonDranolor Then
            If Not IsNothing(CType(sender, ButtonDranolor).ButtonType) Then
                ' If the override returns False, the click continues to the object and Tag
                ' handling below.
                If HandleRibbonButtonType(CType(sender, ButtonDranolor).ButtonType, CType(sender, ButtonDranolor).CommandParameter) Then
                    Return
                End If
            End If
        End If
        ' The control check accepts any Control subclass; other senders, such as plain content
        ' elements, are ignored.
        If GetType(Control).IsAssignableFrom(sender.GetType()) Then
            Dim ctrl As Control = CType(sender, Control)

            If TypeOf ctrl Is ButtonDranolor Then
                If Not IsNothing(CType(ctrl, ButtonDranolor).CommandParameter) Then
                    If GetType(BaseClassData).IsAssignableFrom(CType(ctrl, ButtonDranolor).CommandParameter.GetType) Then
                        Dim baseobj As BaseClassData = CType(CType(ctrl, ButtonDranolor).CommandParameter, BaseClassData)
                        Me.openObjectTabPage(baseobj, Nothing)
                        Return
                    End If
                End If
            End If

            ' A Nothing Tag becomes "", which the next check treats as nothing to open.
            Dim sAllTags As String = If(Not IsNothing(ctrl.Tag), ctrl.Tag.ToString(), "")

            If Not String.IsNullOrEmpty(sAllTags) Then

                ' A tag that already contains "TabPage" is taken as a complete tab tag and is
                ' passed on unchanged.
                If sAllTags.Contains("TabPage") Then
                    Me.OpenRelatedTabPageByTag(Me.GlobalWindow, sAllTags, Nothing)

                ElseIf sAllTags.Contains(";") Then
                    ' sender is typed Object, so CommandParameter is bound at run time. Because &
                    ' binds more loosely than +, the tag and the parameter are concatenated, for
                    ' example "A;B" and 7 give "TabPage=A;B7".
                    Me.OpenRelatedTabPageByTag(Me.GlobalWindow, "TabPage=" + sAllTags & sender.CommandParameter, Nothing)

                    'Das OpenTab für einen gekapselten Panel wird über das Control, das darunter liegt gesteuert.
                Else
                    ' Tags containing "|" open nothing here. A plain tag builds a name-and-ID tag:
                    ' Tag "Customer" with CommandParameter 42 gives
                    ' "TabPage=Customer;CustomerID=42".
                    If Not sAllTags.Contains("|") Then
                        Me.OpenRelatedTabPageByTag(Me.GlobalWindow, "TabPage=" + sAllTags + ";" + sAllTags + "ID=" & sender.CommandParameter, Nothing)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Raises the button's Click routed event directly, so its Click handlers run without a real
    ''' mouse click. It returns False for a Nothing button or when a handler throws; the exception
    ''' is logged.
    ''' </summary>
    Protected Function pressButton(buttonToClick As Button) As Boolean
        If Not IsNothing(buttonToClick) Then
            Try

                buttonToClick.RaiseEvent(New RoutedEventArgs(Button.ClickEvent))
                Return True
            Catch ex As Exception
                LogManager.logError(ex, "Failed to press button", True, True)
            End Try
        End If
        Return False
    End Function

#End Region

#Region "Keys (Shortcuts) and Tooltips"

#Region "Klasse KeyComboInfo"

    ''' <summary>
    ''' One shortcut entry. It holds the key, whether Ctrl must be held, the hint text and two
    ''' edit-mode flags. Key matching in findKeyTypeWithoutOverViewModes ignores both edit-mode
    ''' flags.
    ''' </summary>
    Public Structure KeyComboInfo
        Public KeyCode As Key
        Private _TargetButtons As List(Of Button)

        ''' <summary>
        ''' Creates the list on first read. Because this is a structure, a copy read out of the
        ''' dictionary keeps its new list to itself; the stored entry is not changed.
        ''' </summary>
        Public Property TargetButtons As List(Of Button)
            Get
                If IsNothing(Me._TargetButtons) Then
                    Me._TargetButtons = New List(Of Button)
                End If


                Return Me._TargetButtons
            End Get
            Set(value As List(Of Button))
                Me._TargetButtons = value
            End Set
        End Property

        Public TargetRibbonButtons As List(Of ButtonTypeDranolor)
        Public TooltipHint As String
        Public KeyControlPressed As Boolean
        Public overViewEditMode As Boolean
        Public detailEditMode As Boolean

        ''' <summary>
        ''' Builds the display form of the shortcut: KeyControlPressed True with Key.N gives "[STRG]
        ''' + [N]", while Key.F2 alone gives "[F2]".
        ''' </summary>
        Public ReadOnly Property TooltipKeyCombo As String
            Get
                Return If(Me.KeyControlPressed, "[STRG] + ", "") + "[" + Me.KeyCode.ToString() + "]"
            End Get
        End Property

        ''' <summary>
        ''' The hint followed by the key combination, for example "Neu [STRG] + [N]".
        ''' </summary>
        Public ReadOnly Property TooltipInfo As String
            Get
                Return Me.TooltipHint + " " + Me.TooltipKeyCombo
            End Get
        End Property
    End Structure
#End Region

    ''' <summary>
    ''' Shared table that maps each button type to its shortcut; it is read by key matching and by
    ''' both legend builders. As a Shared initializer it runs once, so the SystemOptionsManager keys
    ''' are read at that moment. Entries that leave out the mode flags get False. Several button
    ''' types share a key, for example F6, F7, F8 and F11.
    ''' </summary>
    Public Shared keysAndTooltips As Dictionary(Of ButtonTypeDranolor, KeyComboInfo) =
        New Dictionary(Of ButtonTypeDranolor, KeyComboInfo) From {
            {ButtonTypeDranolor.OverviewNew, New KeyComboInfo With {.TooltipHint = "Neu",
                                            .KeyControlPressed = True,
                                            .overViewEditMode = False,
                                            .detailEditMode = False,
                                            .KeyCode = Key.N}},
            {ButtonTypeDranolor.OverviewEdit, New KeyComboInfo With {.TooltipHint = "Bearbeiten",
                                            .KeyControlPressed = False,
                                            .overViewEditMode = False,
                                            .detailEditMode = False,
                                            .KeyCode = Key.F2}},
            {ButtonTypeDranolor.OverviewCancel, New KeyComboInfo With {.TooltipHint = "Abbrechen",
                                            .KeyControlPressed = False,
                                            .overViewEditMode = True,
                                            .detailEditMode = False,
                                            .KeyCode = Key.Escape}},
            {ButtonTypeDranolor.OverviewCopy, New KeyComboInfo With {.TooltipHint = "Kopieren",
                                            .KeyControlPressed = True,
                                            .overViewEditMode = False,
                                            .detailEditMode = False,
                                            .KeyCode = Key.J}},
            {ButtonTypeDranolor.OverviewSave, New KeyComboInfo With {.TooltipHint = "Speichern",
                                            .KeyControlPressed = (SystemOptionsManager.SaveKey = Key.S),
                                            .overViewEditMode = True,
                                            .detailEditMode = False,
                                            .KeyCode = SystemOptionsManager.SaveKey}},
            {ButtonTypeDranolor.OverviewEditFullText, New KeyComboInfo With {.TooltipHint = "Dokument-Langtext bearbeiten",
                                            .KeyControlPressed = False,
                                            .overViewEditMode = True,
                                            .detailEditMode = False,
                                            .KeyCode = Key.F8}},
            {ButtonTypeDranolor.DetailEditFullText, New KeyComboInfo With {.TooltipHint = "Positions-Langtext bearbeiten",
                                            .KeyControlPressed = False,
                                            .overViewEditMode = True,
                                            .detailEditMode = True,
                                            .KeyCode = Key.F8}},
            {ButtonTypeDranolor.Refresh, New KeyComboInfo With {.TooltipHint = "Aktualisieren",
                                            .overViewEditMode = False,
                                            .detailEditMode = False,
                                            .KeyControlPressed = False,
                                            .KeyCode = Key.F5}},
            {ButtonTypeDranolor.ViewPrintTab, New KeyComboInfo With {.TooltipHint = "Druckansicht öffnen",
                                            .KeyControlPressed = True,
                                            .KeyCode = Key.P}},
            {ButtonTypeDranolor.PrintDeliveryNote, New KeyComboInfo With {.TooltipHint = "Lieferschein drucken",
                                            .KeyControlPressed = True,
                                            .KeyCode = Key.L}},
            {ButtonTypeDranolor.Search, New KeyComboInfo With {.TooltipHint = "Suchen",
                                            .KeyControlPressed = False,
                                            .overViewEditMode = False,
                                            .detailEditMode = False,
                                            .KeyCode = SystemOptionsManager.SearchKey}},
            {ButtonTypeDranolor.ArticleInfo, New KeyComboInfo With {.TooltipHint = "Artikelinfo",
                                            .KeyControlPressed = False,
                                            .overViewEditMode = False,
                                            .detailEditMode = False,
                                            .KeyCode = SystemOptionsManager.ArticleInfoKey}},
            {ButtonTypeDranolor.Close, New KeyComboInfo With {.TooltipHint = "Tab schließen",
                                            .KeyControlPressed = True,
                                            .overViewEditMode = False,
                                            .detailEditMode = False,
                                            .KeyCode = Key.F4}},
            {ButtonTypeDranolor.TabDetailBackward, New KeyComboInfo With {.TooltipHint = "Auf den vorherigen Detail-Tab wechseln",
                                            .KeyControlPressed = False,
                                            .overViewEditMode = False,
                                            .detailEditMode = False,
                                            .KeyCode = Key.F6}},
            {ButtonTypeDranolor.TabDetailForward, New KeyComboInfo With {.TooltipHint = "Auf den nächsten Detail-Tab wechseln",
                                            .KeyControlPressed = False,
                                            .overViewEditMode = False,
                                            .detailEditMode = False,
                                            .KeyCode = Key.F7}},
            {ButtonTypeDranolor.TabDetailExtraField, New KeyComboInfo With {.TooltipHint = "Auf den Extrafelder Tab wechseln",
                                            .KeyControlPressed = False,
                                            .overViewEditMode = False,
                                            .detailEditMode = False,
                                            .KeyCode = Key.F11}},
              {ButtonTypeDranolor.TabDetailBackwardEditMode, New KeyComboInfo With {.TooltipHint = "Auf den vorherigen Detail-Tab wechseln",
                                            .KeyControlPressed = False,
                                            .overViewEditMode = True,
                                            .detailEditMode = False,
                                            .KeyCode = Key.F6}},
            {ButtonTypeDranolor.TabDetailForwardEditMode, New KeyComboInfo With {.TooltipHint = "Auf den nächsten Detail-Tab wechseln",
                                            .KeyControlPressed = False,
                                            .overViewEditMode = True,
                                            .detailEditMode = False,
                                            .KeyCode = Key.F7}},
            {ButtonTypeDranolor.TabDetailExtraFieldEditMode, New KeyComboInfo With {.TooltipHint = "Auf den Extrafelder Tab wechseln",
                                            .KeyControlPressed = False,
                                            .overViewEditMode = True,
                                            .detailEditMode = False,
                                            .KeyCode = Key.F11}}
            }

    ''' <summary>
    ''' Keys that never map to a button type, even if a table entry used one of them.
    ''' </summary>
    Protected Shared ignoredKeys As List(Of Key) = New List(Of Key) From {Key.Tab, Key.Snapshot,
                                                                       Key.LeftCtrl, Key.RightCtrl,
                                                                       Key.LeftAlt, Key.RightAlt,
                                                                       Key.Scroll}


    ''' <summary>
    ''' Runs on the bubbling KeyDown event and skips keys a child control already handled. The key
    ''' counts as consumed only when HandleRibbonButtonType returns True, so unhandled types keep
    ''' bubbling.
    ''' </summary>
    Public Overridable Sub GlobalKeyPress(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If Not e.Handled AndAlso Not IsNothing(keysAndTooltips) AndAlso keysAndTooltips.Count <> 0 Then
            Dim pressedType As ButtonTypeDranolor = findKeyTypeWithoutOverViewModes(e)
            If pressedType <> ButtonTypeDranolor.None Then
                LogManager.logDebug(If(Me.GetType().Name, "No type").ToString() & " - Click (Key):   " & pressedType.ToString(), True, Nothing)
                e.Handled = HandleRibbonButtonType(pressedType, Nothing)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds a plain-text legend with one line per distinct key combination. Only the first entry
    ''' the dictionary returns for a combination is kept, so only one of the two F8 entries appears.
    ''' If a configured key is F3, "/Textbaustein einfügen" is added to its hint.
    ''' </summary>
    Public Shared Function generateKeyComboInfoLegendText() As String
        Dim sReturn As String = ""


        Dim counter As Integer = 0
        Dim keylist As List(Of String) = New List(Of String)()
        For Each kvp As L0BasicTabContent.KeyComboInfo In keysAndTooltips.Values
            If Not keylist.Contains(kvp.TooltipKeyCombo) Then
                sReturn = sReturn + kvp.TooltipHint + If(kvp.TooltipKeyCombo.Contains("F3"), "/Textbaustein einfügen", "") + ": "
                sReturn = sReturn + kvp.TooltipKeyCombo + Environment.NewLine

                keylist.Add(kvp.TooltipKeyCombo)
                counter = counter + 1
            End If
        Next
        Return sReturn
    End Function

    ''' <summary>
    ''' Grid version of the text legend, using the same de-duplication and F3 suffix. Column 0 holds
    ''' the hint and column 1 the key combination, with one auto-height row of at least 28 units per
    ''' distinct combination.
    ''' </summary>
    Public Shared Function generateKeyComboInfoLegend() As Grid
        Dim legendGrid As Grid = New Grid()
        Dim counter As Integer = 0
        Dim keylist As List(Of String) = New List(Of String)()

        ' On a freshly created grid this is always true; it adds two auto-width columns, at least
        ' 150 and 50 wide.
        If legendGrid.ColumnDefinitions.Count < 2 Then
            legendGrid.ColumnDefinitions.Add(New ColumnDefinition With {.MinWidth = 150, .Width = GridLength.Auto})
            legendGrid.ColumnDefinitions.Add(New ColumnDefinition With {.MinWidth = 50, .Width = GridLength.Auto})
        End If


        For Each kvp As L0BasicTabContent.KeyComboInfo In L0BasicTabContent.keysAndTooltips.Values
            If Not keylist.Contains(kvp.TooltipKeyCombo) Then

                ' The counter only grows after a row has been used, so exactly one row is added
                ' per legend line.
                If legendGrid.RowDefinitions.Count <= counter Then
                    legendGrid.RowDefinitions.Add(New RowDefinition With {.MinHeight = 28, .Height = GridLength.Auto})
                End If

                Dim lblDes As Label = New Label() With {.Content = kvp.TooltipHint + (If(kvp.TooltipKeyCombo.Contains("F3"), "/Textbaustein einfügen", "") + ":")}
                Dim lblKey As Label = New Label() With {.Content = kvp.TooltipKeyCombo, .Foreground = GlobalBrushes.Dranolor.Blue}

                Grid.SetRow(lblDes, counter)
                Grid.SetColumn(lblDes, 0)
                legendGrid.Children.Add(lblDes)

                Grid.SetRow(lblKey, counter)
                Grid.SetColumn(lblKey, 1)
                legendGrid.Children.Add(lblKey)

                keylist.Add(kvp.TooltipKeyCombo)
                counter = counter + 1
            End If
        Next

        Return legendGrid
    End Function


    ''' <summary>
    ''' Base dispatcher for button types from clicks and shortcuts; True means the action was taken
    ''' and the event should count as handled. Close returns True even without a host window. Filter
    ''' needs a string parameter, which is used as the tab tag; otherwise it falls through to False.
    ''' Any type not listed here returns False.
    ''' </summary>
    Protected Overridable Function HandleRibbonButtonType(buttontype As ButtonTypeDranolor, Optional commandParameter As Object = Nothing) As Boolean
        Select Case buttontype
            Case ButtonTypeDranolor.Close
                If Not IsNothing(Me.GlobalWindow) Then
                    Me.GlobalWindow.CloseMyTab(Me)
                End If
                Return True
            Case ButtonTypeDranolor.Filter
                If Not IsNothing(commandParameter) AndAlso TypeOf commandParameter Is String Then
                    Me.OpenRelatedTabPageByTag(Me.GlobalWindow, commandParameter.ToString(), Nothing)
                    Return True
                End If
            Case ButtonTypeDranolor.Refresh
                ' Calls the overridable refresh hook, which does nothing unless a subclass
                ' overrides it.
                Me.refreshContent()
                Return True
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Hook for the Refresh shortcut and button; the base does nothing.
    ''' </summary>
    Protected Overridable Sub refreshContent()
    End Sub

    ''' <summary>
    ''' Maps a key event to a button type using only the key and the Ctrl flag; the mode flags are
    ''' not checked. Ctrl counts as pressed only when Control is the only modifier, so Ctrl+Shift+N
    ''' does not match the Ctrl+N entry.
    ''' </summary>
    Public Shared Function findKeyTypeWithoutOverViewModes(e As KeyEventArgs) As ButtonTypeDranolor
        Dim ctrlPressed As Boolean = e.KeyboardDevice.Modifiers = ModifierKeys.Control

        If IsNothing(keysAndTooltips) OrElse keysAndTooltips.Count = 0 Then

            Return ButtonTypeDranolor.None
        ElseIf L0BasicTabContent.ignoredKeys.Contains(e.Key) Then
            Return ButtonTypeDranolor.None
        Else

            ' When several types share a key, ordering by the enum value picks the lowest one; for
            ' F8 that is whichever of the two full-text types has the smaller value. If nothing
            ' matches, FirstOrDefault returns the enum's default value.
            Dim TooltipKey As ButtonTypeDranolor = (From kvp In keysAndTooltips Order By kvp.Key Where kvp.Value.KeyCode = e.Key And kvp.Value.KeyControlPressed = ctrlPressed Select kvp.Key).FirstOrDefault()

            If TooltipKey = ButtonTypeDranolor.None Then
                Return ButtonTypeDranolor.None
            Else

                ' Checks again that entries which require Ctrl only match when Control is the sole
                ' modifier; for example, Ctrl+N gives OverviewNew, while N alone gives None.
                If keysAndTooltips(TooltipKey).KeyControlPressed And Not e.KeyboardDevice.Modifiers = ModifierKeys.Control Then
                    Return ButtonTypeDranolor.None
                Else

                    Return TooltipKey
                End If
            End If
        End If

    End Function
#End Region

    ''' <summary>
    ''' Opens the toolbar search for this tab's L0RootNameSpace, passing the sender. Subclasses may
    ''' override it to search elsewhere.
    ''' </summary>
    Protected Overridable Sub OpenToolbarSearch(sender As Object, e As RoutedEventArgs)

        HelperClasses.DataSearchhelper.OpenToolbarSearch(sender, Nothing, Me.L0RootNameSpace, Nothing)
    End Sub

    ''' <summary>
    ''' Asks the host window for the ribbon tabs matching tag. When there is no window, or the
    ''' window returns Nothing, it returns an empty list, so the collection properties above can
    ''' loop without null checks.
    ''' </summary>
    Protected Overridable ReadOnly Property myRibbonTabs(tag As String) As List(Of RibbonTabDranoLor)
        Get
            If Not IsNothing(Me.GlobalWindow) Then
                Dim ribs As List(Of RibbonTabDranoLor) = Me.GlobalWindow.GetMyRibbonTabs(tag)
                If Not IsNothing(ribs) Then

                    Return ribs
                End If
            End If

            Return New List(Of RibbonTabDranoLor)
        End Get
    End Property
End Class
