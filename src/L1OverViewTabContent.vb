' Provides the abstract base for tab pages that show one overview record, held in baseObject, and
' switch it between a read-only and an edit state. Key presses and ribbon or button clicks are
' turned into ButtonTypeDranolor values and routed through HandleRibbonButtonType. That method
' presses the footer edit, cancel and save buttons, or calls SetBaseObject, refresh, delete or the
' color legend. The footer handlers call ActivateOverviewEditMode and DeactivateOverviewEditMode,
' which switch the derived class's grids and buttons and set the overViewEditMode dependency
' property, whose setter rearranges the ribbon through adaptRibbonMenu. Derived classes supply the
' buttons, grids, record type and root namespace, and the footer buttons reach their handlers only
' after Init has attached them.
Imports System.ComponentModel
Imports System.Reflection
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media

''' <summary>
''' Derived tab pages implement the MustOverride members below. The edit and delete flow in this
''' class works only on the controls and types those members return.
''' </summary>
Public MustInherit Class L1OverViewTabContent
    Inherits L0BasicTabContent

#Region "Members"

    ''' <summary>
    ''' Defaults to False. WPF runs the change callback only when the effective value really
    ''' changes, so setting the same value twice raises detailEditModeChanged once.
    ''' </summary>
    Public Shared ReadOnly detailEditModeProperty As DependencyProperty =
DependencyProperty.Register(name:="detailEditMode",
                            propertyType:=GetType(Boolean),
                            ownerType:=GetType(L1OverViewTabContent),
                            typeMetadata:=New FrameworkPropertyMetadata(False,
                                                                        New PropertyChangedCallback(AddressOf ondetailEditModePropertyChanged)))
    ''' <summary>
    ''' Eventtype for detailEditModeChanged-Event.
    ''' </summary>
    ''' <param name="editMode">If true, the detail-UI of the class has been setup for editing.</param>
    Public Shared Event detailEditModeChanged(ByVal editMode As Boolean)
    ''' <summary>
    ''' Raised per instance by ActivateOverviewEditMode (True) and DeactivateOverviewEditMode
    ''' (False). The two Shared events, by contrast, fire for property changes on any instance.
    ''' </summary>
    Public Event editModeChangedNotShared(ByVal editMode As Boolean)

    ''' <summary>
    ''' Same pattern as detailEditModeProperty. Writing this value through the CLR wrapper also
    ''' rearranges the ribbon.
    ''' </summary>
    Public Shared ReadOnly overViewEditModeProperty As DependencyProperty =
DependencyProperty.Register(name:="overViewEditMode",
                            propertyType:=GetType(Boolean),
                            ownerType:=GetType(L1OverViewTabContent),
                            typeMetadata:=New FrameworkPropertyMetadata(False,
                                                                        New PropertyChangedCallback(AddressOf onoverViewEditModePropertyChanged)))
    ''' <summary>
    ''' Eventtype for overViewEditModeChanged-Event.
    ''' </summary>
    ''' <param name="editMode">If true, the overview-UI of the class has been setup for editing.</param>
    Public Shared Event overViewEditModeChanged(ByVal editMode As Boolean)
    ''' <summary>
    ''' Shared across all instances, so the static BaseClassData events get their handlers only
    ''' once, from the first instance whose Init runs.
    ''' </summary>
    Private Shared sharedInitDone As Boolean = False

#End Region

    Protected Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' The three footer buttons are wired in Init, shown or hidden by the edit-mode methods, and
    ''' registered as tooltip targets in loadTooltips.
    ''' </summary>
    Public MustOverride ReadOnly Property buttonOverviewEdit As Button
    Public MustOverride ReadOnly Property buttonOverviewCancel As Button
    Public MustOverride ReadOnly Property buttonOverviewSave As Button
    ''' <summary>
    ''' Receives keyboard focus when edit mode starts and again just before saving. It may be
    ''' Nothing.
    ''' </summary>
    Public MustOverride ReadOnly Property overViewEditModeFirstFocus As UIElement
    ''' <summary>
    ''' Each grid is passed to recursiveChangeEditMode, which switches its descendants between
    ''' editable and read-only.
    ''' </summary>
    Public MustOverride ReadOnly Property gridForOverviewEditMode As List(Of Grid)
    ''' <summary>
    ''' New records are created from this type with Activator.CreateInstance, so it must derive from
    ''' BaseClassData and have a public parameterless constructor. Its Name also labels the color
    ''' legend and selects the print ribbon tabs.
    ''' </summary>
    Public MustOverride ReadOnly Property overViewType As Type
    ''' <summary>
    ''' Called by reflection from refreshContent after the table data has been refreshed.
    ''' </summary>
    Public MustOverride Sub TabReloaded()
    ''' <summary>
    ''' Passed to the data refresh, the state lookup of the color legend, the toolbar search and the
    ''' error text of a denied edit.
    ''' </summary>
    Public MustOverride ReadOnly Property RootNameSpace As String


    ''' <summary>
    ''' Popup to show full overview Text
    ''' </summary>
    ''' <returns></returns>
    Public Overridable ReadOnly Property popupOverviewLongText() As Popup
        Get
            ' Returns the backing field, which this class never assigns. Unless a derived class
            ' overrides the property, OverviewEditFullText receives Nothing and does nothing.
            Return _popupOverviewLongText
        End Get
    End Property

    Private _popupOverviewLongText As Popup

    ''' <summary>
    ''' Lets loadTooltips run only once per instance, even though Loaded can fire again whenever the
    ''' control re-enters the visual tree.
    ''' </summary>
    Protected tooltipsLoaded As Boolean = False


    Protected pendingFilters As New List(Of FilterManager.Filter)
    ''' <summary>
    ''' While this is Nothing, SetFilters and ActualizeFilter do nothing.
    ''' </summary>
    Public filterMng As FilterManager

    ''' <summary>
    ''' While True, ActivateOverviewEditMode and DeactivateOverviewEditMode return at once. This
    ''' class never clears it, so a derived class has to set it to False before the edit states take
    ''' effect.
    ''' </summary>
    Protected initialization As Boolean = True

    ''' <summary>
    ''' Backing field of baseObject. Assign through the property instead, so that DataContext
    ''' follows.
    ''' </summary>
    Protected WithEvents _baseObject As BaseClassData

    ''' <summary>
    ''' Finds the ribbon button type assigned to the pressed key combination.
    ''' </summary>
    ''' <param name="e"></param>
    ''' <returns></returns>
    Protected Function findKeyType(ByVal e As KeyEventArgs) As ButtonTypeDranolor

        ' With no key table there is nothing to match, so every key maps to None.
        If IsNothing(keysAndTooltips) OrElse keysAndTooltips.Count = 0 Then
            Return ButtonTypeDranolor.None
        ElseIf ignoredKeys.Contains(e.Key) Then
            Return ButtonTypeDranolor.None
        Else
            ' A table entry matches only when its key code and both of its mode flags equal the
            ' current state. For example, an entry registered with overViewEditMode False does not
            ' fire while the overview is being edited. Ordering by the enum key makes the lowest
            ' button type win when several entries share a key.
            Dim foundType As ButtonTypeDranolor = keysAndTooltips.OrderBy(Function(kvp) kvp.Key).Where(Function(kvp) kvp.Value.KeyCode = e.Key And kvp.Value.overViewEditMode = overViewEditMode And kvp.Value.detailEditMode = detailEditMode).Select(Function(kvp) kvp.Key).FirstOrDefault()

            ' FirstOrDefault yields the enum's zero value when nothing matches, and that is
            ' reported as None.
            If foundType = 0 Then
                Return ButtonTypeDranolor.None
            ElseIf keysAndTooltips(foundType).KeyControlPressed And Not e.KeyboardDevice.Modifiers = ModifierKeys.Control Then
                Return ButtonTypeDranolor.None
            Else
                Return foundType
            End If
        End If

    End Function

    ''' <summary>
    ''' The parameter hides the field of the same name. Only the argument reaches the filter
    ''' manager.
    ''' </summary>
    Public Overridable Sub SetFilters(ByVal pendingFilters As List(Of FilterManager.Filter), ByVal getAllResults As Boolean)
        If Not IsNothing(filterMng) Then
            filterMng.SetFilter(pendingFilters, getAllResults)
        End If
    End Sub

    Public Overridable Sub ActualizeFilter()
        If Not IsNothing(filterMng) Then
            filterMng.Actualize(False)
        End If
    End Sub

    Public Overrides Sub GlobalKeyPress(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        ' Events already handled by a child control are left alone, so a text box that consumes a
        ' key keeps it.
        If Not e.Handled AndAlso Not IsNothing(keysAndTooltips) AndAlso keysAndTooltips.Count <> 0 Then
            Dim keyType As ButtonTypeDranolor = findKeyType(e)
            If keyType <> 0 Then
                LogManager.logDebug(If(CObj(Me.GetType()), "No type").ToString & " - GlobalKeyPress:   " & keyType.ToString, True, Nothing)
                ' e.Handled takes the dispatch result, so keys whose type is not handled keep
                ' bubbling.
                e.Handled = HandleRibbonButtonType(keyType, Nothing)
            End If
        End If
    End Sub

    Protected Overrides Function HandleRibbonButtonType(buttontype As ButtonTypeDranolor, Optional commandParameter As Object = Nothing) As Boolean

        Try
            ' The base class gets the first chance. Once it reports the type handled, nothing
            ' below runs.
            If MyBase.HandleRibbonButtonType(buttontype, commandParameter) Then
                Return True
            End If

            ' Types whose enum name starts with "Open", and CreateMail, need a current record.
            ' Without one they are reported as not handled.
            If (buttontype.ToString.StartsWith("Open") Or buttontype = ButtonTypeDranolor.CreateMail) AndAlso IsNothing(baseObject) Then
                Return False
            End If

            Select Case buttontype
                Case ButtonTypeDranolor.OverviewEdit
                    Return pressButton(buttonOverviewEdit)
                Case ButtonTypeDranolor.OverviewCancel
                    Return pressButton(buttonOverviewCancel)
                Case ButtonTypeDranolor.OverviewCopy
                    ' The current record is captured before SetBaseObject replaces baseObject, so
                    ' the code can later tell whether a copy was actually made.
                    Dim copySource As BaseClassData = baseObject
                    ' A copy request passes Nothing with cloneObject True. SetBaseObject then
                    ' clones the current object, or creates a new one if there is none. The info
                    ' message is logged only once the copy has been made.
                    SetBaseObject(Nothing, True, True)
                    If Not IsNothing(copySource) AndAlso Not ReferenceEquals(copySource, baseObject) Then
                        LogManager.logInfo("Sie bearbeiten eine Kopie von " & copySource.translatedDocumentName, True, True)
                    End If
                    Return True
                Case ButtonTypeDranolor.OverviewNew
                    ' A new record is refused while the overview is being edited, and returning
                    ' False leaves the key unhandled.
                    If overViewEditMode Then
                        Return False
                    End If
                    SetBaseObject(Nothing, False, True)
                    Return True
                Case ButtonTypeDranolor.OverviewSave
                    ' Outside edit mode, Save falls through to the final Return False.
                    If overViewEditMode Then
                        Return pressButton(buttonOverviewSave)
                    End If
                Case ButtonTypeDranolor.OverviewEditFullText
                    ' The full-text popup toggles only while the overview is being edited and no
                    ' detail row is in edit mode.
                    If overViewEditMode AndAlso Not detailEditMode Then
                        Return toggleLongTextPopup(popupOverviewLongText)
                    End If
                Case ButtonTypeDranolor.NewAppointment
                    openNewAppointment(referencedObject:=baseObject)
                    Return True
                Case ButtonTypeDranolor.NewTicket
                    Return True
                Case ButtonTypeDranolor.NewTicketPosition
                    openNewTicketPosition(referencedObject:=baseObject)
                    Return True
                Case ButtonTypeDranolor.CallCustomer, ButtonTypeDranolor.CallVendor
                    Return CallCentralPhoneOfBusinessClassDocument()
                Case ButtonTypeDranolor.Refresh
                    ' Reloading is refused in edit mode so that unsaved input is not overwritten.
                    ' The key still counts as handled, so it does not bubble.
                    If Not overViewEditMode Then
                        refreshContent()
                    Else
                        LogManager.logInfo("Aktualisieren mit [F5]-Taste ist im Bearbeitungsmodus nicht möglich.", True, True)
                    End If
                    Return True
                Case ButtonTypeDranolor.ColorSchemeInfo
                    Return displayColorLegend()
                Case ButtonTypeDranolor.ViewPrintTab
                    ' Ribbon tabs are looked up by the overview type's name, and each visible tab
                    ' of the Print group is selected.
                    For Each currentribbonTab As RibbonTabDranoLor In myRibbonTabs(overViewType.Name)
                        If currentribbonTab.TabGroup = RibbonTabDranoLor.TabGroups.Print AndAlso currentribbonTab.IsVisible Then
                            currentribbonTab.IsSelected = True
                        End If
                    Next
                    Return True
                Case ButtonTypeDranolor.OverviewDelete
                    ' The delete handler is called directly with Nothing for sender and arguments.
                    ' It does its own checks and confirmation.
                    BtnOverviewDelete_Click(Nothing, Nothing)
                    Return True
                Case ButtonTypeDranolor.OpenPhoneCall
                    Return OpenRelatedTabPageByTag(GlobalWindow, "TabPage=PhoneCall;", Nothing)
                ' This case and the cases below have no body, so these types reach the final
                ' Return False and the caller leaves the event unhandled.
                Case ButtonTypeDranolor.OpenCustomer, ButtonTypeDranolor.OpenCustomerDashboard
                Case ButtonTypeDranolor.DetailNew
                Case ButtonTypeDranolor.DetailNewWithSave
                Case ButtonTypeDranolor.DetailArticleNew
                Case ButtonTypeDranolor.DetailCancel
                Case ButtonTypeDranolor.DetailEdit
                Case ButtonTypeDranolor.DetailDelete
                Case ButtonTypeDranolor.DetailSave
                Case ButtonTypeDranolor.DetailCopy
                Case ButtonTypeDranolor.DetailEditFullText
                Case ButtonTypeDranolor.NewDocument
                Case ButtonTypeDranolor.ArticleInfo
                Case ButtonTypeDranolor.CreateMail
                Case ButtonTypeDranolor.Close
                Case ButtonTypeDranolor.CSVExport
                Case ButtonTypeDranolor.Filter
                Case ButtonTypeDranolor.Search
                Case ButtonTypeDranolor.ViewELO
                Case ButtonTypeDranolor.PrintDeliveryNote
                Case ButtonTypeDranolor.OpenArticle
                Case ButtonTypeDranolor.OpenWebsite
            End Select
        Catch ex As Exception
            ' An exception is logged and the type then counts as not handled.
            LogManager.logError(ex, "Failed in function HandleRibbonButtonType", True, True)
        End Try

        Return False

    End Function

    Protected Overridable Sub BtnOverviewDelete_Click(sender As Object, e As RoutedEventArgs)
        ' Deleting needs a selected record that allows moving or deleting. Otherwise the user only
        ' gets an info box.
        If IsNothing(baseObject) Then
            LogManager.logInfoMessageBox("Kein Datensatz zum Löschen ausgewählt.", "Info", True, True)
            Exit Sub
        End If

        If Not baseObject.canMoveOrDelete Then
            LogManager.logInfoMessageBox(baseObject.translatedDocumentName & " kann nicht gelöscht werden.", "Info", True, True)
            Exit Sub
        End If

        ' Only on OK is the record put into edit, marked deleted and saved, in that order. The
        ' record stays assigned to baseObject afterwards.
        If MessageBoxResult.OK = MessageBox.Show("Soll " & baseObject.translatedDocumentName & " wirklich gelöscht werden?", "Datensatz löschen", MessageBoxButton.OKCancel) Then
            baseObject.BeginEdit(baseObject)
            baseObject.Delete()
            baseObject.Save()
        End If
    End Sub

    ''' <summary>
    ''' Opens or closes the longtext popup by toggling the button its IsOpen property is bound to.
    ''' </summary>
    ''' <param name="popupLongtext"></param>
    ''' <returns></returns>
    Protected Shared Function toggleLongTextPopup(ByVal popupLongtext As Popup) As Boolean

        Try
            If Not IsNothing(popupLongtext) Then
                Dim isOpenBinding As Binding = BindingOperations.GetBinding(popupLongtext, Popup.IsOpenProperty)

                ' Without an ElementName binding there is no button to find, and the method
                ' returns False.
                If Not IsNothing(isOpenBinding) AndAlso Not String.IsNullOrEmpty(isOpenBinding.ElementName) Then
                    Dim popupParent As UIElement = CType(VisualTreeHelper.GetParent(popupLongtext), UIElement)

                    If Not IsNothing(popupParent) Then
                        ' The toggle button is searched by the binding's element name below the
                        ' popup's visual parent.
                        Dim toggleButton As ToggleButton = VisualTreeHelpers.FindChild(Of ToggleButton)(popupParent, isOpenBinding.ElementName)

                        If Not IsNothing(toggleButton) Then
                            toggleButton.IsChecked = Not toggleButton.IsChecked
                        End If

                        ' When the popup is open after the toggle and hosts a TextBox, focus moves
                        ' into it so typing goes straight into the long text.
                        If popupLongtext.IsOpen AndAlso Not IsNothing(popupLongtext.Child) AndAlso TypeOf popupLongtext.Child Is TextBox Then
                            CType(popupLongtext.Child, TextBox).Focus()
                        End If

                        ' True is returned once the popup's parent was found, whether or not a
                        ' toggle button was located.
                        Return True
                    End If
                End If
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Failed to open/close longtext popup", True, True)
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Shared entry point for ribbon button and ButtonDranolor clicks. Both paths end in
    ''' HandleRibbonButtonType and copy its result into e.Handled.
    ''' </summary>
    Public Overridable Sub HandleRibbonButtonEvent(sender As Object, e As RoutedEventArgs)
        Try
            If Not IsNothing(sender) Then
                ' Ribbon buttons are only dispatched when they carry a non-empty Tag.
                ' ButtonDranolor clicks need no Tag.
                If TypeOf sender Is RibbonButtonDranoLor AndAlso Not String.IsNullOrEmpty(sender.tag) Then
                    Dim ribbonButton As RibbonButtonDranoLor = CType(sender, RibbonButtonDranoLor)
                    ' The sender is cast after the type test, and the debug line records the tag,
                    ' the name and the button type before the dispatch.
                    LogManager.logDebug(ribbonButton.Tag.ToString & "-Buttonclick:   " & If(Not String.IsNullOrEmpty(ribbonButton.Name), ribbonButton.Name, "") & " " & If(Not IsNothing(ribbonButton.RibbonButtonType), ribbonButton.RibbonButtonType.ToString, ""), True, Nothing)
                    e.Handled = HandleRibbonButtonType(ribbonButton.RibbonButtonType, ribbonButton.CommandParameter)
                ElseIf TypeOf sender Is ButtonDranolor Then
                    Dim clickedButton As ButtonDranolor = CType(sender, ButtonDranolor)
                    LogManager.logDebug("ButtonDranolor clicked: " & If(Not String.IsNullOrEmpty(clickedButton.Name), clickedButton.Name, "") & " " & If(Not IsNothing(clickedButton.ButtonType), clickedButton.ButtonType.ToString, ""), True, Nothing)
                    e.Handled = HandleRibbonButtonType(clickedButton.ButtonType, clickedButton.CommandParameter)
                End If
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Failed handling RibbonButtonEvent", True, True)
        End Try
    End Sub

    ''' <summary>
    ''' Only a write through this wrapper calls adaptRibbonMenu. A binding or a direct SetValue on
    ''' the dependency property changes the value without adapting the ribbon.
    ''' </summary>
    Public Property detailEditMode As Boolean
        Get
            Return GetValue(detailEditModeProperty)
        End Get
        Set(value As Boolean)
            SetValue(detailEditModeProperty, value)
            adaptRibbonMenu()
        End Set
    End Property

    Private Shared Sub ondetailEditModePropertyChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)

        ' The Shared event carries only the new value, not d, so listeners cannot tell which
        ' instance changed.
        RaiseEvent detailEditModeChanged(e.NewValue)

    End Sub
    ''' <summary>
    ''' As with detailEditMode, the ribbon is adapted only when the value is written through this
    ''' wrapper.
    ''' </summary>
    Public Property overViewEditMode As Boolean
        Get
            Return GetValue(overViewEditModeProperty)
        End Get
        Set(value As Boolean)
            SetValue(overViewEditModeProperty, value)
            adaptRibbonMenu()
        End Set
    End Property
    Private Shared Sub onoverViewEditModePropertyChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)

        ' Raised for any instance. The per-instance notice is editModeChangedNotShared.
        RaiseEvent overViewEditModeChanged(e.NewValue)

    End Sub

    ''' <summary>
    ''' Builds a non-modal window that explains the row colors: labels taken from a row style's
    ''' DataTriggers, then each state color, each object type color, and finally the red marker for
    ''' deleted rows. It returns True only if the window was shown.
    ''' </summary>
    Protected Overridable Function displayColorLegend() As Boolean

        Dim methodReturnValue As Boolean = False

        Try

            Dim ribbonbuttonStyleList, rowStyle As System.Windows.Style

            ribbonbuttonStyleList = Nothing
            rowStyle = Nothing

            Dim overviewButtonstyle As Style = Nothing
            Dim positionLabel As String = "Position"

            ' Colors are looked up for the record's table. Without a record, the control's Tag
            ' stands in as the table name.
            Dim TableToDoColors As String = If(Not IsNothing(baseObject), baseObject.tableName, Me.Tag)
            Dim header As String = If(Not IsNothing(baseObject), baseObject.translatedTableName & " - ", "")

            ' Row styles are tried in order: "RowStyle." plus the Tag, then "RowStyle." plus the
            ' table name, then "RowStyle.StateColor". For example, with Tag "Order" and no
            ' matching resource, the table name is tried next.
            If Not String.IsNullOrEmpty(Me.Tag) Then
                ribbonbuttonStyleList = Application.Current.TryFindResource("RowStyle." & Me.Tag)
            End If

            If IsNothing(ribbonbuttonStyleList) Then
                ribbonbuttonStyleList = Application.Current.TryFindResource("RowStyle." & TableToDoColors)
            End If

            If IsNothing(ribbonbuttonStyleList) Then
                ribbonbuttonStyleList = Application.Current.TryFindResource("RowStyle." & "StateColor")
            End If

            If IsNothing(baseObject) Then
            End If

            Dim createdWindowStateTriggerRowStyle As Boolean = False
            Dim createdWindowStateTriggerOverViewButton As Boolean = False
            Dim createdWindowStateTriggerDetailButton As Boolean = False

            ' Without any row style, no window is created and the method returns False.
            If Not IsNothing(ribbonbuttonStyleList) Then

                Dim testpanel As New StackPanel
                testpanel.Orientation = Orientation.Vertical

                testpanel.Margin = New Thickness(10)

                Dim testwin As New Window
                testwin.Content = testpanel
                testwin.Title = header & "Farblegende"
                testwin.Width = 500
                testwin.MinHeight = 300

                testwin.Icon = Me.TryFindResource("Bitmap.Info.Small")

                ' The helper adds labels for the row style's DataTriggers to the panel and returns
                ' that panel.
                testpanel = createLabelsForStyleTriggers(ribbonbuttonStyleList, testpanel)


                Dim stateListToDoColors As List(Of State) = State.getFullStateList(TableToDoColors, RootNameSpace)

                ' A separator is added only when the table has states, so an empty section leaves
                ' no stray line.
                If stateListToDoColors.Count > 0 Then
                    testpanel.Children.Add(New Separator With {.BorderThickness = New Thickness(1), .BorderBrush = Brushes.Gray, .Margin = New Thickness(0, 5, 0, 5)})
                Else

                End If

                For Each currentState As State In stateListToDoColors
                    Try

                        Dim currentstate_testnewlabel As New Label


                        ' Each state label shows its color as the background. A clone is used so
                        ' the label does not share the state's brush instance.
                        currentstate_testnewlabel.Background = If(currentState.hasColor, currentState.stateColorBrush.Clone, Brushes.Transparent)
                        currentstate_testnewlabel.Content = " " & ChrW(&H25A0) & "  " & "Status " & " - " & GermanDictionary.translate(currentState.stateTextTranslated)

                        If Not testpanel.Children.Contains(currentstate_testnewlabel) Then
                            testpanel.Children.Add(currentstate_testnewlabel)
                        End If

                    Catch ex As Exception
                        LogManager.logDebug("Failed to read row color info for state: " & ex.ToString, True, Nothing)
                    End Try

                Next

                ' Object types are read with the root namespace from the global configuration, not
                ' with this tab's RootNameSpace.
                Dim ObjectTypesForColor As List(Of ObjectType) = ObjectType.getTypeListForTypeGroup(TableToDoColors, Configs.GalveToConfig.RootNameSpace, False)
                If ObjectTypesForColor.Count > 0 Then
                    testpanel.Children.Add(New Separator With {.BorderThickness = New Thickness(1), .BorderBrush = Brushes.Gray, .Margin = New Thickness(0, 5, 0, 5)})
                Else
                End If

                For Each currentObjectType As ObjectType In ObjectTypesForColor
                    Try

                        Dim currentObjectType_testnewlabel As New Label


                        ' Type colors go to the foreground, with black as the fallback when a type
                        ' has no brush.
                        currentObjectType_testnewlabel.Foreground = If(Not IsNothing(currentObjectType.typeColorBrush), currentObjectType.typeColorBrush.Clone, Brushes.Black)
                        currentObjectType_testnewlabel.Content = " " & ChrW(&H25A0) & " " & If(Not IsNothing(baseObject), baseObject.translatedTableName, TableToDoColors) & " Typ " & " - " & GermanDictionary.translate(currentObjectType.typeText)

                        If Not testpanel.Children.Contains(currentObjectType_testnewlabel) Then
                            testpanel.Children.Add(currentObjectType_testnewlabel)
                        End If

                    Catch ex As Exception
                        LogManager.logDebug("Failed to read row color info for ObjectType: " & ex.ToString, True, Nothing)
                    End Try

                Next

                testpanel.Children.Add(New Separator With {.BorderThickness = New Thickness(1), .BorderBrush = Brushes.Gray, .Margin = New Thickness(0, 5, 0, 5)})

                testpanel = createLabelsForStyleTriggers(overviewButtonstyle, testpanel, positionLabel)
                testpanel = createLabelsForStyleTriggers(rowStyle, testpanel, positionLabel)

                ' The closing separator is skipped when the last child is already a separator, so
                ' two lines never follow each other.
                If Not TypeOf testpanel.Children.Item(testpanel.Children.Count - 1) Is Separator Then
                    testpanel.Children.Add(New Separator With {.BorderThickness = New Thickness(1), .BorderBrush = Brushes.Gray, .Margin = New Thickness(0, 5, 0, 5)})
                End If
                ' The deleted marker is a red square followed by an oblique red caption, placed
                ' side by side in a horizontal panel.
                Dim deletedLabel As New Label
                deletedLabel.Content = " " & ChrW(&H25A0)
                deletedLabel.Foreground = Brushes.Red
                Dim testnewlabelDeleted As New Label
                testnewlabelDeleted.Foreground = Brushes.Red
                testnewlabelDeleted.FontStyle = FontStyles.Oblique
                testnewlabelDeleted.Content = "Gelöscht"

                Dim StackPanelDeleted As New StackPanel With {.Orientation = Orientation.Horizontal}
                StackPanelDeleted.Children.Add(deletedLabel)
                StackPanelDeleted.Children.Add(testnewlabelDeleted)

                testpanel.Children.Add(StackPanelDeleted)


                testpanel.Margin = New Thickness(10)
                ' The window allows about 30 pixels per panel child but is never shorter than
                ' MinHeight. For example, 12 children give 360 and 8 children give 300.
                testwin.Height = Math.Max(testpanel.Children.Count * 30, testwin.MinHeight)


                ' Show does not block, so the legend stays open while the user keeps working in
                ' the tab.
                testwin.Show()

                methodReturnValue = True
            Else
                'No Ribbonbutton style found!
            End If
        Catch ex As Exception

            LogManager.logError(ex, "Failed to display colorscheme.", True, True)
        End Try

        Return methodReturnValue

    End Function

    ''' <summary>
    ''' Create Label for every StyleTrigger Setter in the given rowStyle.
    ''' </summary>
    ''' <param name="rowStyle">The Style conatining the wished StyleTrigger.
    ''' Triggerproperties has to depend on bound due data properties.</param>
    ''' <param name="sp">The stackpanel where the labels should be added.</param>
    ''' <param name="positionLabel">An optional additional label to identify the grid if no additional data are displayed.</param>
    ''' <returns>The stackpanel with new Boollabels</returns>
    ''' <remarks></remarks>
    Protected Function createLabelsForStyleTriggers(rowStyle As System.Windows.Style, sp As StackPanel, _
                                            Optional positionLabel As String = "") As Object

        ' A missing style or panel returns the panel unchanged, so callers can chain calls without
        ' checking.
        If IsNothing(rowStyle) OrElse IsNothing(sp) Then
            Return sp
        End If


        For Each ThisTrigger As TriggerBase In rowStyle.Triggers


            If TypeOf ThisTrigger Is DataTrigger Then

                With CType(ThisTrigger, DataTrigger)


                    If Not IsNothing(.Setters) Then

                        Dim newLabel As New Label
                        Dim tmpValueBinding = CType(.Binding, System.Windows.Data.Binding)

                        Dim labelContent As String = ""

                        ' The key depends on the trigger value: Nothing appends the _isnull
                        ' suffix, "True" uses the bare path, "False" appends the _not suffix, and
                        ' a number is appended as-is. For example, path "Priority" with value 2
                        ' gives "Priority2". Any other value uses the bare path.
                        If IsNothing(.Value) Then
                            labelContent = tmpValueBinding.Path.Path & GermanDictionary.Suffixes._isnull.ToString

                        ElseIf .Value.ToString = "True" Then
                            labelContent = tmpValueBinding.Path.Path

                        ElseIf .Value.ToString = "False" Then
                            labelContent = tmpValueBinding.Path.Path & GermanDictionary.Suffixes._not.ToString

                        ElseIf IsNumeric(.Value.ToString) Then
                            labelContent = tmpValueBinding.Path.Path & .Value.ToString

                        Else
                            labelContent = tmpValueBinding.Path.Path

                        End If

                        Dim setterCounter As Integer = 0

                        ' One label is shared by all setters of a trigger. A trigger that sets
                        ' both foreground and background colors the same label, and the second
                        ' setter only updates the label already added.
                        For Each ThisSetter As Setter In .Setters
                            Try
                                setterCounter = setterCounter + 1

                                Dim tmpBrush As Brush

                                ' A brush resource named after the path takes precedence over the
                                ' setter's own value. False triggers look under the
                                ' "Dranolor.Document.Not." prefix instead.
                                If Not IsNothing(.Value) AndAlso .Value.ToString = "False" Then
                                    tmpBrush = CType(Application.Current.TryFindResource("Dranolor.Document.Not." & tmpValueBinding.Path.Path), Brush)
                                Else

                                    tmpBrush = CType(Application.Current.TryFindResource("Dranolor.Document." & tmpValueBinding.Path.Path), Brush)
                                End If


                                ' The setter's own brush is used only when no named brush resource
                                ' exists and the setter value is a Brush.
                                If IsNothing(tmpBrush) AndAlso GetType(Brush).IsAssignableFrom(ThisSetter.Value.GetType) Then
                                    tmpBrush = ThisSetter.Value

                                    If IsNothing(tmpBrush) AndAlso Not IsNothing(baseObject) Then
                                        tmpBrush = CType(Application.Current.TryFindResource("Dranolor." & baseObject.tableName & "." & tmpValueBinding.Path.Path), Brush)
                                    End If

                                End If

                                ' Setters that yield no brush add no label.
                                If Not IsNothing(tmpBrush) Then
                                    ' The brush goes to the foreground or the background depending
                                    ' on which property the setter targets. Setters for other
                                    ' properties leave the label's colors at their defaults.
                                    If ThisSetter.Property.Name = Control.ForegroundProperty.Name Then
                                        newLabel.Foreground = tmpBrush.Clone
                                    ElseIf ThisSetter.Property.Name = Control.BackgroundProperty.Name Then
                                        newLabel.Background = tmpBrush.Clone
                                    End If


                                    If IsNothing(newLabel.Background) Then
                                        newLabel.Background = Brushes.White
                                    End If


                                    ' When foreground and background render to the same brush
                                    ' text, for example both "#FFFF0000", the background turns
                                    ' white so the caption stays readable.
                                    If newLabel.Foreground.ToString = newLabel.Background.ToString Then
                                        newLabel.Background = Brushes.White
                                    End If


                                    Dim positionLabel2 As String
                                    ' Without an explicit position label, the translated name of
                                    ' the overview type identifies the row source.
                                    If String.IsNullOrEmpty(positionLabel) Then
                                        positionLabel2 = DBs.DataBaseManager.translateTableName(overViewType.Name.ToString, "")
                                    Else
                                        positionLabel2 = positionLabel
                                    End If

                                    With positionLabel2
                                        newLabel.Content = " " & ChrW(&H25A0) & " " & .ToString & " - " & GermanDictionary.translate(labelContent)

                                        Dim labelAlreadyAdded As Boolean = False


                                        ' Labels are compared by their text. The same trigger text
                                        ' from several setters or styles therefore appears only
                                        ' once in the legend.
                                        For Each contentElement In sp.Children
                                            If TypeOf contentElement Is Label Then
                                                If CType(contentElement, Label).Content.ToString().Equals(newLabel.Content) Then
                                                    labelAlreadyAdded = True
                                                End If
                                            End If
                                        Next

                                        If labelAlreadyAdded = False AndAlso Not sp.Children.Contains(newLabel) Then
                                            sp.Children.Add(newLabel)
                                        End If

                                    End With

                                End If

                            Catch ex As Exception
                                LogManager.logDebug("Failed to read row color info: " & ex.ToString, True, Nothing)
                            End Try
                        Next

                    End If

                End With
            End If
        Next

        ' The same panel that was passed in is returned, with any new labels added.
        Return sp


    End Function
    ''' <summary>
    ''' The overwiew data of the derived class. 
    ''' </summary>
    Public Overridable Property baseObject As BaseClassData
        Get
            Return Me._baseObject
        End Get
        Set(value As BaseClassData)

            ' Nothing clears both the record and the DataContext, so bindings show empty values.
            If IsNothing(value) Then
                Me._baseObject = Nothing
                Me.DataContext = Nothing
            Else
                Me._baseObject = value
                ' DataContext is cleared before it is reassigned. Setting it to the same instance
                ' would raise no change, so without this step bindings would not refresh when the
                ' same record is assigned again.
                Me.DataContext = Nothing
                Me.DataContext = Me._baseObject
            End If

        End Set
    End Property

    ''' <summary>
    ''' Adds a new appointment to the calendar. The appointment can be related to a given BaseClassData.
    ''' </summary>
    ''' <param name="targetDate">Optional.</param>
    ''' <param name="subject"></param>
    ''' <param name="details"></param>
    ''' <param name="referencedObject"></param>
    ''' <param name="assignedUsers"></param>
    Protected Sub openNewAppointment(Optional ByVal targetDate As DateTime = Nothing, Optional ByRef subject As String = Nothing, _
                                   Optional ByRef details As String = "", Optional ByRef referencedObject As BaseClassData = Nothing, _
                                   Optional ByRef assignedUsers As List(Of GalveTo.ACLs.Users) = Nothing)


    End Sub
    ''' <summary>
    ''' Adds a new ticket in the help desk. 
    ''' </summary>
    ''' <param name="targetDate">Optional.</param>
    ''' <param name="subject"></param>
    ''' <param name="details"></param>
    ''' <param name="referencedObject"></param>
    ''' <param name="assignedUsers"></param>
    Protected Sub openNewTicket(Optional ByVal targetDate As DateTime = Nothing, Optional ByRef subject As String = "Kein Betreff", _
                                   Optional ByRef details As String = "", Optional ByRef referencedObject As BaseClassData = Nothing, _
                                   Optional ByRef assignedUsers As List(Of GalveTo.ACLs.Users) = Nothing)


    End Sub

    ''' <summary>
    ''' Adds a new ticket in the help desk. 
    ''' </summary>
    ''' <param name="targetDate">Optional.</param>
    ''' <param name="subject">Optional</param>
    ''' <param name="details">Optional</param>
    ''' <param name="referencedObject">Optional</param>
    Protected Sub openNewTicketPosition(Optional ByRef targetDate As DateTime = Nothing, Optional ByRef subject As String = "Kein Betreff", _
                                   Optional ByRef details As String = "", Optional ByRef referencedObject As BaseClassData = Nothing)


    End Sub


    ''' <summary>
    ''' Three paths lead to the new record. A given record is taken as-is. With Nothing and
    ''' cloneObject, the current record is copied. Otherwise a new instance of overViewType is
    ''' created. The last two paths also enter edit mode.
    ''' </summary>
    Public Overridable Sub SetBaseObject(ByVal baseObject As BaseClassData, Optional ByVal cloneObject As Boolean = False, Optional ByVal changeTabItem As Boolean = True)

        ' A modified current record must be discarded explicitly, and answering No aborts every
        ' path.
        If Not IsNothing(Me.baseObject) AndAlso Me.baseObject.isModified Then

            If MessageBox.Show("Der aktuelle Datensatz wurde geändert. Wenn Sie diese Aktion durchführen, wird der Datensatz verworfen. Möchten Sie fortfahren?", "Änderungen verwerfen?", MessageBoxButton.YesNo) = MessageBoxResult.No Then
                Exit Sub
            End If

        End If


        If Not IsNothing(baseObject) Then
            ' A given record is only assigned. It does not enter edit mode here.
            Me.baseObject = baseObject
        ElseIf cloneObject AndAlso Not IsNothing(Me.baseObject) Then
            LogManager.logDebug("Clone object: " & Me.baseObject.translatedDocumentName, True)

            ' Copying asks for a second confirmation, and declining leaves the current record
            ' untouched.
            If (System.Windows.MessageBox.Show("Möchten Sie den Datensatz " & Me.baseObject.translatedDocumentName & " wirklich kopieren?", "Datensatz kopieren?", System.Windows.MessageBoxButton.YesNo, MessageBoxImage.Question) = Windows.MessageBoxResult.No) Then

                'BDU-Info:  
                LogManager.logDebug("BDUPrompt copy object [NO]:  " & Me.baseObject.translatedDocumentName, True)

                Exit Sub
            Else
                'BDU-Info:  
                LogManager.logDebug("BDUPrompt copy object [YES]: " & Me.baseObject.translatedDocumentName, True)

                ' The clone replaces the record before the edit handler runs, so the edit and ACL
                ' checks apply to the copy.
                Me.baseObject = Me.baseObject.CloneForNewGUI(True, Nothing)

                BtnOverViewEdit_Click(Nothing, Nothing)

                Try
                    ' Types that throw NotImplementedException from CreateNewGUIObject are still
                    ' accepted as copies.
                    Me.baseObject.CreateNewGUIObject(True)
                Catch ex As System.NotImplementedException

                End Try
            End If
        Else
            ' This branch is also reached when cloneObject is True but there is no current record.
            Me.baseObject = CType(System.Activator.CreateInstance(overViewType), BaseClassData)

            ' Only records created on this path get the global AcceptedChanges handler here.
            AddHandler Me.baseObject.AcceptedChanges, AddressOf GlobalEventHandler.HandleAcceptedChanges
            BtnOverViewEdit_Click(Nothing, Nothing)
            Try
                Me.baseObject.CreateNewGUIObject(True)
            Catch ex As System.NotImplementedException

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Opens the tabpage of referencedObject. 
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Protected Sub OpenReferencedObjectInTabPage(sender As Object, e As RoutedEventArgs)

        ' The record must name a referenced ID with a value and a referenced table. Otherwise
        ' nothing opens.
        If Not IsNothing(baseObject) AndAlso Not IsNothing(baseObject.referencedID) Then


            Dim referenceIDName As String
            Dim referencedParams As String

            With baseObject.referencedID


                If .HasValue AndAlso Not String.IsNullOrEmpty(baseObject.referencedTable) Then

                    referenceIDName = ""

                    Select Case baseObject.referencedTable
                        Case "Mandate"
                            referenceIDName = "MandateID"
                        Case Else
                            referenceIDName = baseObject.referencedTable & "ID"
                    End Select

                    referencedParams = ""

                    ' For example, table "Customer" with ID 42 gives
                    ' "TabPage=Customer;CustomerID=42".
                    referencedParams = "TabPage=" & baseObject.referencedTable & ";" & referenceIDName & "=" & baseObject.referencedID


                    Try


                        ' createTabContent is called late-bound on the hosting window. If that
                        ' window lacks it or the call fails, the exception is logged.
                        Dim ownerWindow As Object = Window.GetWindow(Me)
                        ownerWindow.createTabContent(referencedParams)

                    Catch ex As Exception
                        LogManager.logError(ex, "Could not open reference of object " & baseObject.translatedDocumentName & ": Reference " & referencedParams & "did fail.", True, True)
                    End Try
                Else
                    'No lead.
                End If
            End With

        End If


    End Sub

    ''' <summary>
    ''' Calls the Central Phone of the Business Objects. 
    ''' </summary>   
    Protected Function CallCentralPhoneOfBusinessClassDocument() As Boolean

        Dim methodReturnValue As Boolean = False

        Return methodReturnValue

    End Function
    Protected Overrides Sub OpenToolbarSearch(sender As Object, e As RoutedEventArgs)
        ' The search gets the current record and this tab's root namespace.
        HelperClasses.DataSearchhelper.OpenToolbarSearch(sender, baseObject, RootNameSpace, Nothing)

    End Sub

    ''' <summary>
    ''' Opens the UCSearch as Popup and returns the selected ID as Integer or Nothing.
    ''' </summary>
    ''' <param name="tableName">The Name of shown DB table.</param>
    ''' <param name="title">The title of the popup window.</param>
    ''' <returns></returns>
    Protected Function openSearchPopupAndReturnID(tableName As String, title As String, Optional filterOptions As UCSearch.FilterOption() = Nothing) As Integer?
        ' The TextBox is never shown. UCSearch receives it, and the chosen ID is read back from
        ' its Text after the dialog closes.
        Dim HelpTextBox As New TextBox
        Try

            Dim win As New Window With {
                .WindowStartupLocation = WindowStartupLocation.CenterOwner,
                .Title = title
            }
            Dim ucs As New UCSearch(tableName, HelpTextBox, win, "", "", Nothing, "", filterOptions)

            win.Icon = CType(Application.Current.TryFindResource("Bitmap.Search.Small"), ImageSource)
            win.Height = 500
            win.Width = 900

            win.Content = ucs

            ' ShowDialog blocks until the search window closes.
            win.ShowDialog()

            ' An ID is returned only when the dialog result is True and the text is not empty.
            If win.DialogResult.HasValue AndAlso win.DialogResult = True AndAlso Not String.IsNullOrEmpty(HelpTextBox.Text) Then
                ' Non-numeric text makes Parse throw. The catch logs it, and the method returns
                ' Nothing.
                Return Integer.Parse(HelpTextBox.Text)
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Failed in doing UCSearch for table " & tableName, True, True)

        End Try
        ' In a function returning Integer?, Nothing means no selection.
        Return Nothing
    End Function

    ''' <summary>
    ''' Eigentlicher Notification-Handler: Öffnet notificationpopup
    ''' </summary>
    ''' <param name="ObjectToNotify">Das Objekt, über das die Notification erfolgt.</param>
    ''' <remarks></remarks>
    Protected Sub OpenNotificationPopup(ByVal ObjectToNotify As BaseClassData)
        Try
            ' Objects without notification text get no popup.
            If Not IsNothing(ObjectToNotify) AndAlso Not String.IsNullOrEmpty(ObjectToNotify.notificationText) Then
                Dim NotificationPopup As New popupDraggable
                ' The popup opens at the mouse position and StaysOpen keeps it open when the user
                ' clicks elsewhere. The UCNotificationText control receives the popup.
                NotificationPopup.Placement = PlacementMode.Mouse
                Dim UserNotificationText As UserControl = New UCNotificationText(ObjectToNotify, NotificationPopup)

                NotificationPopup.MaxHeight = 400
                NotificationPopup.Child = UserNotificationText
                NotificationPopup.StaysOpen = True
                NotificationPopup.IsOpen = True
                NotificationPopup.Visibility = Visibility.Visible
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Error showing notification popup. ", True, True)
        End Try
    End Sub

    Protected Overridable Sub OpenPopupNewObject(sender As Object, e As System.Windows.RoutedEventArgs)
        Try
            If Not IsNothing(sender) Then
                'check if a tag is given
                If sender.Tag.ToString().Contains(";") Then
                    Dim myParams() As String = sender.Tag.split(";")
                    If myParams.Count = 2 Then
                        Dim myType As String = myParams(0).ToLower
                    End If
                End If

            End If
        Catch ex As Exception
            LogManager.logError(ex, "Error showing CreateNew popup. ", True, True)
        End Try
    End Sub


    Protected Function CreateNewBusinessDocument(ByVal documentType As Type) As Boolean

        Dim methodReturnValue As Boolean = False

        Return methodReturnValue

    End Function

    ''' <summary>
    ''' Runs once per instance. First the three footer buttons are registered as targets of their
    ''' key entries, then each target button gets its entry's tooltip text. The key table must
    ''' contain OverviewEdit, OverviewCancel and OverviewSave entries, because the indexer has no
    ''' fallback.
    ''' </summary>
    Protected Overridable Sub loadTooltips()
        If tooltipsLoaded = False Then

            Dim keyComboInfo As KeyComboInfo

            keyComboInfo = keysAndTooltips(ButtonTypeDranolor.OverviewEdit)
            keyComboInfo.TargetButtons.Add(buttonOverviewEdit)

            keyComboInfo = keysAndTooltips(ButtonTypeDranolor.OverviewCancel)
            keyComboInfo.TargetButtons.Add(buttonOverviewCancel)

            keyComboInfo = keysAndTooltips(ButtonTypeDranolor.OverviewSave)
            keyComboInfo.TargetButtons.Add(buttonOverviewSave)
            ' Entries without a TargetButtons list are skipped.
            For Each kvp In keysAndTooltips.Keys
                keyComboInfo = keysAndTooltips(kvp)
                If Not IsNothing(keyComboInfo.TargetButtons) Then

                    keyComboInfo = keysAndTooltips(kvp)
                    For Each targetButton As Button In keyComboInfo.TargetButtons
                        If Not IsNothing(targetButton) Then
                            targetButton.ToolTip = keysAndTooltips(kvp).TooltipInfo
                        End If
                    Next
                End If

            Next
            ' Ribbon buttons get a tooltip only when their type is non-zero, appears in the key
            ' table and has non-empty tooltip text.
            For Each currentRibbonButton As RibbonButtonDranoLor In RibbonButtonsDranolor

                If IsNothing(currentRibbonButton) _
                    OrElse currentRibbonButton.RibbonButtonType = 0 OrElse Not keysAndTooltips.ContainsKey(currentRibbonButton.RibbonButtonType) Then
                    'No lead
                Else
                    keyComboInfo = keysAndTooltips(currentRibbonButton.RibbonButtonType)

                    If Not String.IsNullOrEmpty(keyComboInfo.TooltipInfo) Then
                        currentRibbonButton.ToolTip = keysAndTooltips(currentRibbonButton.RibbonButtonType).TooltipInfo
                    End If

                End If
            Next
            ' Setting the flag keeps a later Loaded event from adding the footer buttons to
            ' TargetButtons a second time.
            tooltipsLoaded = True
        End If
    End Sub


    ''' <summary>
    ''' Each call adds another set of click handlers, so Init should run only once per instance.
    ''' </summary>
    Protected Overridable Sub Init()


        AddHandler buttonOverviewEdit.Click, AddressOf BtnOverViewEdit_Click
        AddHandler buttonOverviewCancel.Click, AddressOf BtnOverviewCancel_Click
        AddHandler buttonOverviewSave.Click, AddressOf BtnOverviewSave_Click


        ' The Shared event handlers are bound to the instance whose Init runs first, and that
        ' instance handles notifications for all instances.
        If Not sharedInitDone Then

            'Add handler for openNotificationPopupEvent:
            AddHandler BaseClassData.openNotificationPopupEvent, AddressOf OpenNotificationPopup
            'Add handler for openObjectTabPageEvent
            AddHandler BaseClassData.openObjectTabPageEvent, AddressOf openObjectTabPage

            sharedInitDone = True
        End If
        ' When footer buttons are hidden, edit, save and cancel are reachable only through keys
        ' and the ribbon.
        If SystemOptionsManager.HideFooterButtons Then

            buttonOverviewCancel.Visibility = Visibility.Collapsed
            buttonOverviewSave.Visibility = Visibility.Collapsed
            buttonOverviewEdit.Visibility = Visibility.Collapsed
        End If
    End Sub


    Private Sub UCTabContent_Loaded(sender As Object, e As EventArgs) Handles Me.Loaded


        ' A missing record, or a saved record (ID has a value) that is not being edited, shows the
        ' read-only state. A new unsaved record, or one already in edit mode, reopens the edit
        ' state.
        If IsNothing(baseObject) OrElse (baseObject.ID.HasValue = True And overViewEditMode = False) Then
            DeactivateOverviewEditMode()

        Else
            ActivateOverviewEditMode()
        End If

        ' Tooltips need the key table and ribbon buttons, so they are loaded after the mode is
        ' set.
        loadTooltips()

        'Tooltips and keyboard info should only be once progrss during the runtime.

    End Sub


    Protected Overridable Sub adaptRibbonMenu()


        ' Hidden tabs leave the ribbon alone, so only the visible tab page controls the shared
        ' ribbon.
        If IsVisible Then
            Dim ActiveTab As RibbonTabDranoLor = Nothing
            ' In edit mode, the Main, None, Print and View tabs are disabled, and the Edit tab is
            ' enabled, shown and selected.
            If overViewEditMode Then
                For Each currentribbonTab As RibbonTabDranoLor In myRibbonTabs(String.Empty)

                    Select Case currentribbonTab.TabGroup
                        Case RibbonTabDranoLor.TabGroups.None, RibbonTabDranoLor.TabGroups.Main, RibbonTabDranoLor.TabGroups.Print, RibbonTabDranoLor.TabGroups.View
                            currentribbonTab.IsEnabled = False
                        Case RibbonTabDranoLor.TabGroups.Edit
                            currentribbonTab.IsEnabled = True
                            currentribbonTab.Visibility = Visibility.Visible
                            currentribbonTab.IsSelected = True
                            ' While a detail row is edited, only DetailEditMode groups stay
                            ' enabled. Otherwise every group except those is enabled.
                            If detailEditMode Then
                                For Each rg As RibbonGroupDranoLor In currentribbonTab.Items

                                    Select Case rg.RibbonGroupType
                                        Case RibbonGroupDranoLor.RibbonGroupTypes.DetailEditMode
                                            rg.IsEnabled = True
                                        Case Else
                                            rg.IsEnabled = False

                                    End Select
                                Next
                                ' Ends the Select after the detail groups have been switched, so
                                ' the Else branch is skipped.
                                Exit Select
                            Else

                                For Each rg As RibbonGroupDranoLor In currentribbonTab.Items

                                    Select Case rg.RibbonGroupType
                                        Case RibbonGroupDranoLor.RibbonGroupTypes.DetailEditMode
                                            rg.IsEnabled = False
                                        Case Else
                                            rg.IsEnabled = True

                                    End Select
                                Next
                            End If
                    End Select
                    If currentribbonTab.IsSelected Then
                        ActiveTab = currentribbonTab
                    End If
                Next

            ElseIf overViewEditMode = False Then
                ' Outside edit mode, every tab except the Edit group is shown and enabled, and the
                ' Edit tab is collapsed.
                For Each currentribbonTab As RibbonTabDranoLor In myRibbonTabs(String.Empty)

                    Select Case currentribbonTab.TabGroup
                        Case RibbonTabDranoLor.TabGroups.Main
                            currentribbonTab.Visibility = Visibility.Visible
                            currentribbonTab.IsEnabled = True
                        Case RibbonTabDranoLor.TabGroups.None, RibbonTabDranoLor.TabGroups.Print, RibbonTabDranoLor.TabGroups.View
                            currentribbonTab.Visibility = Visibility.Visible
                            currentribbonTab.IsEnabled = True
                        Case RibbonTabDranoLor.TabGroups.Edit
                            currentribbonTab.Visibility = Visibility.Collapsed
                            currentribbonTab.IsEnabled = False
                    End Select
                    If currentribbonTab.IsSelected Then
                        ActiveTab = currentribbonTab
                    End If
                Next

            End If
            ' If the tab that was selected is now disabled or collapsed, the first visible and
            ' enabled tab is selected instead, so the ribbon never rests on an unusable tab.
            If Not IsNothing(ActiveTab) Then
                If Not ActiveTab.IsEnabled Or ActiveTab.Visibility <> Visibility.Visible Then
                    For Each currentribbonTab As RibbonTabDranoLor In myRibbonTabs(String.Empty)
                        If currentribbonTab.IsVisible AndAlso currentribbonTab.IsEnabled Then
                            currentribbonTab.IsSelected = True
                            Exit For
                        End If
                    Next

                End If
            End If
        End If

    End Sub

    Protected Overrides ReadOnly Property myRibbonTabs(ByVal tableName As String) As List(Of RibbonTabDranoLor)
        Get
            ' An empty table name asks the main window for the tabs keyed by the parent element's
            ' Tag. A named table goes to the base class.
            If String.IsNullOrEmpty(tableName) Then
                If Not IsNothing(GlobalWindow) Then

                    Dim allRibbonTabs = GlobalWindow.GetMyRibbonTabs(Me.Parent.GetValue(FrameworkElement.TagProperty))

                    If Not IsNothing(allRibbonTabs) Then
                        Return allRibbonTabs
                    End If
                End If
            Else
                Return MyBase.myRibbonTabs(tableName)
            End If
            ' When no tabs are found, an empty list is returned, so callers' loops just do
            ' nothing.
            Return New List(Of RibbonTabDranoLor)
        End Get
    End Property


    Protected Overridable Sub BtnOverViewEdit_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' Entering edit mode needs a record that is not locked against editing.
            If IsNothing(baseObject) Then
                LogManager.logInfo("Keine Zeile zum Editieren ausgewählt.", True, True)
                Exit Sub
            Else

                If baseObject.editIsLocked Then


                    LogManager.logError(Nothing, baseObject.translatedDocumentName & ": Datensatz ist gesperrt, kann nicht bearbeitet werden.", True, True)
                    Exit Sub
                End If
                ' BeginEdit is called only when the record is not yet in edit mode, so entering
                ' twice does not restart the edit.
                If Not (Not baseObject.ID.HasValue And baseObject.editMode = True) AndAlso baseObject.editMode = False Then
                    ' A False result means the record could not be put into edit, and the state
                    ' stays read-only.
                    If baseObject.BeginEdit(baseObject) = False Then

                        LogManager.logError(Nothing, "Das Dokument konnte nicht in den Bearbeitungsmodus versetzt werden, möglicherweise wird es bereits an anderer Stelle bearbeitet.", True, True)
                        Exit Sub
                    End If
                End If

                If IsNothing(baseObject.RootNameSpace) Then
                    LogManager.logDebug("BaseObject of type " & baseObject.tableName & " does not have any RootNameSpace set, changing it to DranolorNG.", True)
                End If

                ' Records without a root namespace are checked against the default root namespace.
                Dim CurrentRootNameSpace As String = If(Not IsNothing(baseObject.RootNameSpace), baseObject.RootNameSpace, ObjectCreationManager.defaultRootNameSpace)

                ' Edit permission is checked per table and namespace. A denial is thrown so that
                ' the catch below logs it in one place.
                If ACLControl.ACLController.IsGranted(ACLs.ACLOperation.ACLOperationType.Edit, baseObject.tableName, CurrentRootNameSpace) Then
                    ActivateOverviewEditMode()

                Else
                    ' The error text tells a denied edit of a saved record apart from a denied
                    ' creation of a new one.
                    If Not IsNothing(baseObject) AndAlso baseObject.ID.HasValue Then
                        Throw New UnauthorizedAccessException("Permission to edit " & baseObject.tableName & " object (RNS:" & RootNameSpace & ") denied.")
                    Else

                        Throw New UnauthorizedAccessException("Permission to create new " & baseObject.tableName & " object (RNS:" & RootNameSpace & ") denied.")
                    End If
                End If
            End If
        Catch ex As Exception

            If TypeOf ex Is UnauthorizedAccessException Then
                LogManager.logError(ex, "Schreibzugriff auf " & baseObject.tableName & " verweigert. " & Environment.NewLine, True, True)

                ' A denied new record is dropped, so the tab does not keep an unsaved object that
                ' cannot be edited.
                If Not baseObject.ID.HasValue Then
                    'This was a try to create a new object.
                    baseObject = Nothing
                End If

            Else
                LogManager.logError(ex, "Could not edit object of type " & baseObject.tableName & ". " & Environment.NewLine, True, True)
            End If


        End Try

    End Sub

    Protected Overridable Function BtnOverviewSave_Click(sender As Object, e As RoutedEventArgs) As Integer?

        ' Moving focus away first lets the focused control's binding push its pending value into
        ' the record before Error is checked.
        FocusNextElement()
        ' Error must be empty. Any validation text aborts the save, keeps edit mode and returns
        ' Nothing.
        Select Case baseObject.Error
            Case ""

            Case Else

                LogManager.logError(Nothing, "Fehler beim Speichern: " & baseObject.Error, True, True)
                Return Nothing
        End Select

        ' The modified flag is read before Save, which may reset it.
        Dim OldModificationState As Boolean = baseObject.isModified

        If Not IsNothing(overViewEditModeFirstFocus) Then overViewEditModeFirstFocus.Focus()

        ' A value from Save counts as success and leaves edit mode. Nothing keeps the overview in
        ' edit mode so the user can correct the input.
        Dim methodReturnValue As Integer? = baseObject.Save
        Dim showSavedPrompt As Boolean = False

        If methodReturnValue.HasValue Then


            If OldModificationState Then

                'BDU-Info:  
                'Wenn die Daten kommitted wurden → BDU-Info: Daten des Benutzers wurden geändert

                If showSavedPrompt AndAlso (System.Windows.MessageBox.Show(baseObject.translatedDocumentName & " wurde gespeichert.", "Datensatz gespeichert.", MessageBoxButton.OK, MessageBoxImage.Information) = Windows.MessageBoxResult.OK) Then


                    LogManager.logDebug("BDUPrompt object saved: " & baseObject.translatedDocumentName, True)

                End If
            End If

            DeactivateOverviewEditMode()


        End If
        ' e is Nothing when the handler is called without routed arguments.
        If Not IsNothing(e) Then
            e.Handled = True
        End If

        Return methodReturnValue
    End Function

    ''' <summary>
    ''' Actualizes the current table.
    ''' Should only occur at main tabcontent.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub refreshContent()


        Try
            If Not IsNothing(baseObject) Then
                ' The list holds the record's table name and an empty string, and both are passed
                ' to the data refresh.
                Call DBs.DataBaseManager.RefreshData(RootNameSpace, New List(Of String) From {baseObject.tableName, ""}, False)
                ' TabReloaded is public and MustOverride, so the lookup finds the derived
                ' implementation.
                Dim reloadMethod As System.Reflection.MethodInfo = Me.GetType().GetMethod("TabReloaded", BindingFlags.Public Or BindingFlags.Instance)

                If Not IsNothing(reloadMethod) Then
                    reloadMethod.Invoke(Me, Nothing)
                    LogManager.logDebug("Tabelle " & baseObject.translatedTableName & " aktualisiert.", True)
                End If
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Failed to refresh content", True, True)
        End Try

    End Sub

    Protected Overridable Sub BtnOverviewCancel_Click(sender As Object, e As RoutedEventArgs)


        If Not IsNothing(baseObject) Then
            ' Modified records need confirmation. Answering No returns without leaving edit mode.
            If baseObject.isModified = True Then

                'BDU-Info: Prompt
                'Abbrechen mit Änderungen 
                'BDU-Prompt: "Die Daten wurden geändert. Möchten Sie die Änderungen verwerfen?"
                If MessageBox.Show("Die Daten wurden geändert. Möchten Sie die Änderungen verwerfen?", "Änderungen verwerfen?", MessageBoxButton.YesNo, MessageBoxImage.Question) = Windows.MessageBoxResult.Yes Then
                    'Beim Cancel werden die ursprünglichen Daten wieder hergestellt.

                    baseObject.CancelEdit(baseObject)


                Else
                    'BDU-Info: Prompt
                    'Abbrechen mit Änderungen abgebrochen.
                    Exit Sub

                End If
            Else
                'BDU-Info: Prompt
                'Abbrechen 
                baseObject.CancelEdit(baseObject)

            End If
        End If
        ' After cancelling, edit mode ends and the record is cleared, so the tab shows no record.
        DeactivateOverviewEditMode()
        baseObject = Nothing
    End Sub

    ''' <summary>
    ''' Skipped while initialization is True. Otherwise the grids become editable, the save and
    ''' cancel buttons replace the edit button, and the mode flag is set.
    ''' </summary>
    Protected Overridable Sub ActivateOverviewEditMode()

        If Not initialization Then

            For Each edtctrl As FrameworkElement In gridForOverviewEditMode

                Dim newState As Boolean = True
                ' recursiveChangeEditMode with True switches each descendant of the grid to
                ' editable.
                recursiveChangeEditMode(edtctrl, newState)


                Dim gridControl As Grid = edtctrl
                Dim i As Integer = 0


            Next

            buttonOverviewEdit.IsEnabled = False
            buttonOverviewEdit.Visibility = Visibility.Collapsed
            buttonOverviewCancel.IsEnabled = True
            buttonOverviewSave.IsEnabled = True

            ' Save and cancel are only enabled when footer buttons are hidden, so the keys and
            ' ribbon still work.
            If Not SystemOptionsManager.HideFooterButtons Then
                buttonOverviewSave.Visibility = Visibility.Visible
                buttonOverviewCancel.Visibility = Visibility.Visible

            End If
            ' Writing through the wrapper adapts the ribbon and raises the Shared
            ' overViewEditModeChanged event.
            Me.overViewEditMode = True


            ' Focus is queued at SystemIdle so that layout has finished and the newly editable
            ' controls can take focus.
            Application.Current.Dispatcher.BeginInvoke(New InWrongThreadDelegate(AddressOf setOverviewEditModeFirstFocus), System.Windows.Threading.DispatcherPriority.SystemIdle)
            RaiseEvent editModeChangedNotShared(True)

        End If
    End Sub
    Protected Sub setOverviewEditModeFirstFocus()
        ' Called off the UI thread, the method posts itself to the dispatcher and returns.
        If (Not Application.Current.Dispatcher.CheckAccess()) Then


            Try
                Application.Current.Dispatcher.BeginInvoke(New InWrongThreadDelegate(AddressOf setOverviewEditModeFirstFocus), System.Windows.Threading.DispatcherPriority.SystemIdle)
                Return
            Catch ex As ThreadInterruptedException
                ' No Lead
            End Try


        Else

            ' Only a visible element is focused. A collapsed first-focus element is left alone.
            If Not IsNothing(overViewEditModeFirstFocus) AndAlso overViewEditModeFirstFocus.IsVisible Then
                overViewEditModeFirstFocus.Focus()
            End If
        End If

    End Sub
    Protected Sub FocusNextElement()
        Dim request = New TraversalRequest(FocusNavigationDirection.Next)
        ' Focus moves to the next element in tab order, starting from this control.
        MoveFocus(request)

    End Sub
    ''' <summary>
    ''' The mirror of ActivateOverviewEditMode, also skipped while initialization is True. The grids
    ''' become read-only, and save and cancel collapse whatever the footer setting is.
    ''' </summary>
    Protected Overridable Sub DeactivateOverviewEditMode()

        If Not initialization Then
            For Each editctrl As FrameworkElement In gridForOverviewEditMode
                Dim newState As Boolean = False
                recursiveChangeEditMode(editctrl, newState)

                Dim cntct As Grid = editctrl
            Next

            buttonOverviewEdit.IsEnabled = True

            If Not SystemOptionsManager.HideFooterButtons Then
                ' The edit button is shown again only when footer buttons are not hidden.
                buttonOverviewEdit.Visibility = Visibility.Visible
            End If
            buttonOverviewCancel.IsEnabled = False
            buttonOverviewSave.IsEnabled = False
            buttonOverviewSave.Visibility = Visibility.Collapsed
            buttonOverviewCancel.Visibility = Visibility.Collapsed


            ' Writing through the wrapper adapts the ribbon and raises the Shared
            ' overViewEditModeChanged event.
            Me.overViewEditMode = False

            RaiseEvent editModeChangedNotShared(False)

        End If
    End Sub


    Protected Sub selectAllText(sender As Object, e As System.Windows.RoutedEventArgs)
        If ((TypeOf sender Is TextBox)) Then
            ' Text is selected only in editable TextBoxes that have no selection yet, so a
            ' selection the user already made is kept.
            If Not CType(sender, TextBox).IsReadOnly AndAlso CType(sender, TextBox).SelectionLength = 0 Then

                CType(sender, TextBox).SelectAll()

            Else
                Return

            End If
        Else
            Return
        End If
    End Sub


End Class
