' Serves as the abstract base for tab pages that show records, mostly plates, in a DataGrid, and
' holds the actions a page runs on the grid's selection: editing, reserving, un-reserving,
' archiving, deleting and sending plates into transport. Each derived page supplies the grid
' through dgForTabItem and the reload through loadData. Most actions read SelectedItems, cast them
' to Plate, ask the user, save each plate and then call loadData. Filters from elsewhere are
' pushed into tagged input controls below _topFilterElement by a recursive walk. Column widths and
' order are saved to and restored from the config under keys built from the concrete type name,
' and shared ribbon buttons are routed through HandleRibbonButtonType.
Imports GalveTo.Configs
Imports GermanDictionary
Imports System.ComponentModel
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Threading
Imports System.Windows.Data
Imports System.Windows.Media
Imports System.Windows.Controls
Imports GalveTo.Dictionaries

''' <summary>
''' A derived page must override dgForTabItem and loadData. loadData runs after successful saves
''' here, after SetFilters on a loaded page and on Refresh, so the override decides how a change
''' becomes visible.
''' </summary>
Public MustInherit Class BaseTabGalveTo
    Inherits UserControl

    ''' <summary>
    ''' Set True while the edit, reservation or un-reservation steps run, and reset in Finally
    ''' blocks. Derived code can read it to tell that such an action is in progress.
    ''' </summary>
    Protected isEditMode As Boolean = False
    ''' <summary>
    ''' Cache that is refilled on every read of GlobalWindow, so it holds the last host found, or
    ''' Nothing.
    ''' </summary>
    Protected _globalwindow As IfrmMain
    ''' <summary>
    ''' Root of the filter controls. The base returns Nothing, which makes SetFilters log and
    ''' return, so a page with filters has to override it.
    ''' </summary>
    Protected Overridable ReadOnly Property _topFilterElement As Grid = Nothing
    ''' <summary>
    ''' Set True only by loadDataGridDimensions. It is set even if the inner load logged an error,
    ''' because that method catches its own exceptions.
    ''' </summary>
    Protected _datagridDimensionsLoaded As Boolean = False

    ''' <summary>
    ''' Prefix expected in a control's Tag. A control matches a filter when its Tag contains
    ''' "FilterTag:" followed by the filter's tag, compared without regard to case.
    ''' </summary>
    Private Const FILTERTAG As String = "FilterTag"
    ''' <summary>
    ''' Grid whose selection every plate action reads and whose columns the dimension presets save
    ''' and apply.
    ''' </summary>
    Protected MustOverride ReadOnly Property dgForTabItem As DataGrid
    ''' <summary>
    ''' Reload hook. Every caller in this class ignores the Boolean it returns.
    ''' </summary>
    MustOverride Function loadData() As Boolean

    ''' <summary>
    ''' Resolves the host on every read instead of trusting the cache. The Window that contains this
    ''' control is taken as IfrmMain. If there is none, for example before the page is attached, the
    ''' visual tree is searched for an IfrmMain parent.
    ''' </summary>
    Public ReadOnly Property GlobalWindow As IfrmMain
        Get
            _globalwindow = Window.GetWindow(Me)
            If IsNothing(_globalwindow) Then
                _globalwindow = VisualTreeHelpers.FindParent(Of IfrmMain)(Me)
            End If
            Return _globalwindow
        End Get
    End Property

    ''' <summary>
    ''' Asks the main window to open a tab described by tag, e.g. "TabPage=Article;ArticleID=42". A
    ''' tag ending in "=" has an empty last parameter and is only logged. Returns True also when tag
    ''' or window is missing or the tag was declined, and False only when CreateTabContent throws.
    ''' </summary>
    Protected Function OpenRelatedTabPageByTag(ByRef globalWindow As IfrmMain, tag As String, Optional objectToSet As BaseClassData = Nothing) As Boolean
        Try
            If Not String.IsNullOrEmpty(tag) AndAlso Not IsNothing(globalWindow) Then
                If Not tag.EndsWith("=") Then
                    globalWindow.CreateTabContent(tag, objectToSet)

                Else
                    LogManager.logDebug("Cannot open tab with this tag because no parameter given: " & tag.ToString, True, Nothing)

                End If

            End If
            Return True

        Catch ex As Exception
            LogManager.logError(ex, "Aufruf des Dranolor_Ribbon von Tabpage fehlgeschlagen.", True, True)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' getAllResults is not read here. Two pending filters that share a tag end up joined in one
    ''' TextBox: "A" and "B" give "A|B", because the second pass appends. CheckBox, RadioButton,
    ''' DatePicker and ComboBox keep only the last value.
    ''' </summary>
    Public Overridable Sub SetFilters(pendingFilters As List(Of FilterManager.Filter), getAllResults As Boolean)

        If IsNothing(_topFilterElement) Then
            LogManager.logDebug(Me.Name & ": Can't set filters, no top filterelement defined.", True, Nothing)
            Exit Sub
        End If

        ' Values left from an earlier call are cleared first, as the TextBox branch appends.
        For Each filter As FilterManager.Filter In pendingFilters
            ' Passing Nothing as the value makes every matching control take the clearing branch.
            RecursivSetOrRemoveFilter(_topFilterElement, filter.Tag, Nothing)
        Next
        For Each filter As FilterManager.Filter In pendingFilters
            Dim tag As String = filter.Tag
            ' A filter whose Value is Nothing leaves its controls cleared, because the recursive
            ' call treats Nothing as remove.
            Dim result As Object = filter.Value
            ' Locals are passed because the recursive method takes its arguments ByRef. It does
            ' not reassign them, so filter.Value gets back the value passed in, converted to
            ' String, and Tag stays the same.
            RecursivSetOrRemoveFilter(_topFilterElement, tag, result, True)
            filter.Value = CStr(result)
            filter.Tag = tag
        Next
        ' A page already shown reloads with the new filters; a new one loads them when Loaded.
        If Me.IsLoaded Then loadData()

    End Sub

    ''' <summary>
    ''' Walks the content under parentElement depth-first. Any Panel, and any Expander or GroupBox
    ''' whose Content is a Panel, is descended into. Only the remaining leaves that carry a Tag are
    ''' tested. A matching leaf gets setFilterValue, or is cleared when that is Nothing. Other
    ''' containers, such as a Border or a ScrollViewer, are treated as leaves, so their content is
    ''' not searched.
    ''' </summary>
    Private Sub RecursivSetOrRemoveFilter(ByRef parentElement As Object, ByRef fLabel As String, ByRef setFilterValue As Object, Optional keepFilter As Boolean = False)
        ' The current culture's CompareInfo performs the case-insensitive substring test on each
        ' Tag.
        Dim cultureInfo As Globalization.CultureInfo = System.Threading.Thread.CurrentThread.CurrentCulture
        Dim children As UIElementCollection = Nothing
        If Not IsNothing(parentElement) Then
            If parentElement.GetType().Equals(GetType(Grid)) = True Then
                children = CType(parentElement, Grid).Children
            ElseIf GetType(Panel).IsAssignableFrom(parentElement.GetType) Then
                children = CType(parentElement, Panel).Children
            ElseIf parentElement.GetType().Equals(GetType(StackPanel)) = True Then
                children = CType(parentElement, StackPanel).Children
            ElseIf parentElement.GetType().Equals(GetType(DockPanel)) = True Then
                children = CType(parentElement, DockPanel).Children
            ElseIf parentElement.GetType().Equals(GetType(Expander)) AndAlso Not IsNothing(parentElement.content) Then
                Dim expander As Expander = CType(parentElement, Expander)

                If expander.Content.GetType().Equals(GetType(StackPanel)) = True Then
                    children = CType(expander.Content, StackPanel).children
                ElseIf GetType(Panel).IsAssignableFrom(expander.Content.GetType) Then
                    children = CType(expander.Content, Panel).children


                ElseIf expander.Content.GetType.Equals(GetType(Grid)) Then
                    children = CType(expander.Content, Grid).children
                End If
            ElseIf parentElement.GetType().Equals(GetType(GroupBox)) Then
                Dim gbox As GroupBox = CType(parentElement, GroupBox)
                If gbox.Content.GetType().Equals(GetType(StackPanel)) OrElse gbox.Content.GetType.Equals(GetType(Grid)) Then
                    children = CType(gbox.Content, Panel).children
                ElseIf GetType(Panel).IsAssignableFrom(gbox.Content.GetType) Then
                    children = CType(gbox.Content, Panel).children
                End If
            End If


            ' Containers pass keepFilter on unchanged, so every leaf in one walk follows the same
            ' set, append or clear rule.
            If Not IsNothing(children) Then
                For Each child In children
                    RecursivSetOrRemoveFilter(child, fLabel, setFilterValue, keepFilter)
                Next
            Else
                ' Leaves without a Tag are skipped before any type test.
                If Not IsNothing(parentElement.Tag) Then
                    If parentElement.GetType().Equals(GetType(CheckBox)) Then
                        'CHECKBOX
                        Dim cb As CheckBox = CType(parentElement, CheckBox)
                        ' IndexOf >= 0 is a substring test, so a filter tag "Name" also matches a
                        ' control tagged "FilterTag:NameShort". Several controls can match one
                        ' filter, and each of them is set.
                        If cultureInfo.CompareInfo.IndexOf(cb.Tag, FILTERTAG &
                                                               ":" & fLabel, CompareOptions.IgnoreCase) >= 0 Then
                            If Not IsNothing(setFilterValue) Then
                                Dim value As String = CType(setFilterValue, String)
                                ' The parsed result goes into IsChecked through the ByRef
                                ' argument. Text other than "True" or "False" (in any case) sets
                                ' IsChecked to False.
                                Boolean.TryParse(value, cb.IsChecked)
                            Else
                                ' IsChecked is a nullable Boolean, and only True unchecks. An
                                ' indeterminate box, whose value is Nothing, stays as it is.
                                If cb.IsChecked Then
                                    'Alle Filter entfernen
                                    cb.IsChecked = False
                                End If
                            End If

                        End If
                    ElseIf parentElement.GetType().Equals(GetType(RadioButton)) Then
                        'RADIOBUTTON
                        Dim rb As RadioButton = CType(parentElement, RadioButton)
                        If cultureInfo.CompareInfo.IndexOf(rb.Tag, FILTERTAG &
                                                               ":" & fLabel, CompareOptions.IgnoreCase) >= 0 Then
                            If Not IsNothing(setFilterValue) Then
                                Dim value As String = CType(setFilterValue, String)
                                ' Setting a RadioButton True unchecks the others in its group, so
                                ' when several matching buttons are set True, the one reached last
                                ' in the tree stays checked.
                                Boolean.TryParse(value, rb.IsChecked)
                            Else
                                If rb.IsChecked Then
                                    'Alle Filter entfernen
                                    rb.IsChecked = False
                                End If
                            End If

                        End If
                    ElseIf parentElement.GetType().Equals(GetType(DatePicker)) Then
                        'DatePicker
                        Dim dp As DatePicker = CType(parentElement, DatePicker)
                        If cultureInfo.CompareInfo.IndexOf(dp.Tag, FILTERTAG &
                                                                  ":" & fLabel, CompareOptions.IgnoreCase) >= 0 Then
                            If Not IsNothing(setFilterValue) Then
                                ' The value is written as text, so the DatePicker's own date
                                ' parsing reads it.
                                dp.Text = setFilterValue.ToString
                            Else
                                If Not String.IsNullOrEmpty(dp.Text) Then
                                    'Alle Filter entfernen
                                    dp.Text = ""
                                End If
                            End If

                        End If
                    ElseIf parentElement.GetType().Equals(GetType(TextBox)) Then
                        'TEXTBOX
                        Dim tb As TextBox = CType(parentElement, TextBox)
                        If cultureInfo.CompareInfo.IndexOf(tb.Tag, FILTERTAG & ":" &
                                                               fLabel, CompareOptions.IgnoreCase) >= 0 Then
                            If Not IsNothing(setFilterValue) Then
                                ' keepFilter is True when SetFilters writes values. An empty box
                                ' given "A" then "B" ends as "A|B".
                                If keepFilter Then
                                    'If filter is allready set, keep it and add the new value
                                    If String.IsNullOrEmpty(tb.Text) Then
                                        tb.Text = setFilterValue.ToString
                                    Else
                                        tb.Text &= "|" & setFilterValue.ToString
                                    End If
                                Else
                                    tb.Text = setFilterValue.ToString
                                End If

                            Else
                                ' Clearing only touches a box that has text, so an already empty
                                ' box gets no change notification.
                                If Not String.IsNullOrEmpty(tb.Text) Then
                                    'Alle Filter entfernen
                                    tb.Text = ""
                                End If
                            End If

                        End If
                    ElseIf parentElement.GetType().Equals(GetType(ComboBox)) Then
                        'COMBO BOX
                        Dim cb As ComboBox = CType(parentElement, ComboBox)
                        If cultureInfo.CompareInfo.IndexOf(cb.Tag, FILTERTAG &
                                                               ":" & fLabel, CompareOptions.IgnoreCase) >= 0 Then
                            If Not IsNothing(setFilterValue) Then
                                ' SelectedValue is compared with Equals, so the text "17" does not
                                ' match an item whose value is the Integer 17. The retry below
                                ' covers that case. A value that matches neither leaves
                                ' SelectedItem Nothing.
                                cb.SelectedValue = setFilterValue.ToString
                                ' A numeric SelectedValuePath (e.g. articleID) holds Integers, not text.
                                If IsNothing(cb.SelectedItem) AndAlso Integer.TryParse(setFilterValue.ToString, Nothing) Then cb.SelectedValue = CInt(setFilterValue)
                            Else
                                'Alle Filter entfernen
                                cb.SelectedValue = Nothing
                            End If

                        End If

                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens one edit dialog for all selected rows together. Every row has to be a Plate, and
    ''' Plate.arePlatesInListEqual has to accept the list. A row of another type makes Cast throw,
    ''' which is logged. Returns True only when the dialog ends with OK, after the page has
    ''' reloaded. It returns False when there is no grid, no selection, unequal plates, a cancel or
    ''' an error.
    ''' </summary>
    Protected Function editPlate(canChangeArticleAndPrice As Boolean) As Boolean

        Try
            If IsNothing(dgForTabItem) Then
                Return False
            End If

            ' Both a SelectedItem and a non-empty SelectedItems are required before any cast.
            If dgForTabItem.SelectedItem Is Nothing OrElse dgForTabItem.SelectedItems.Count = 0 Then
                LogManager.logInfo("Es wurde keine Platte ausgewählt.", True, True)
                Return False
            End If

            Dim plateList As List(Of Plate) = dgForTabItem.SelectedItems.Cast(Of Plate).ToList
            If Not Plate.arePlatesInListEqual(plateList) Then
                LogManager.logInfo("Massenverarbeitung von Platten nicht möglich: Platten sind nicht identisch.", True, True)
                Return False
            End If

            ' Set just before the dialog opens. The Finally resets it on every exit path,
            ' including the returns after it.
            Me.isEditMode = True

            '2. editPlateWindow öffnen
            Dim epw As New windowEditPlate(False, canChangeArticleAndPrice, Nothing)

            '3. editiert die Platte: 
            epw.OpenEdit(plateList, canChangeArticleAndPrice)

            '4. soll die GUI aktualisiert werden? prüfen,
            '-1- wenn mit MessageBoxResult.OK beendet, wurde die Platte bearbeitet und gespeichert -> Aktualisieren
            If epw.result = MessageBoxResult.OK Then
                'Aktualisieren:
                loadData()

                Return True

                '-2- wenn mit MessageBoxResult.Cancel beendet, wurde nichts gemacht-> nix machen
            Else
                LogManager.logInfo("Benutzer hat Platte bearbeiten abgebrochen.", True, True)

                Return False

            End If

        Catch ex As Exception
            LogManager.logError(ex, "Platte bearbeiten fehlgeschlagen.", True, True)

        Finally
            Me.isEditMode = False

        End Try

    End Function

    ''' <summary>
    ''' Clears reservedComment on the selected plates after the user confirms. This happens only
    ''' when all of them carry the same text: two plates reserved as "X" and one as "Y" are refused.
    ''' Each plate is put into nested edit, blanked and saved. A Save result other than 1 throws and
    ''' ends the loop, and the Catch then rolls back the plates still in edit mode.
    ''' </summary>
    Protected Function deleteReservation() As Boolean

        Dim plateList As List(Of Plate) = Nothing
        Try
            If IsNothing(dgForTabItem) Then
                Return False
            End If

            If dgForTabItem.SelectedItem Is Nothing OrElse dgForTabItem.SelectedItems.Count = 0 Then
                LogManager.logInfo("Es wurde keine Platte ausgewählt.", True, True)
                Return False
            End If

            plateList = dgForTabItem.SelectedItems.Cast(Of Plate).ToList
            Me.isEditMode = True

            '1. Reservierungstext checken:
            Dim res As String = plateList.First.reservedComment
            For Each pl As Plate In plateList
                If pl.reservedComment <> res Then

                    LogManager.logInfo("Reservierung entfernen nicht möglich: Es sind Platten mit unterschiedlichen Reservierungstexten ausgewählt!", True, True)
                    Return False

                End If
            Next

            '3. Reservierung löschen (Metadata direkt auf leeren String setzen)
            If MessageBoxResult.OK = MessageBox.Show("Soll die Reservierung ''" & plateList.First.reservedComment & "'' für " & plateList.Count & " Platte(n) wirklich gelöscht werden?", "Reservierung löschen", MessageBoxButton.OKCancel) Then

                'Ja, reservierung löschen:
                For Each pl As Plate In plateList
                    pl.BeginNestedEdit(pl, False, True, False)
                    pl.reservedComment = ""

                    ' The success message is logged once per saved plate, each time with the full
                    ' count of the selection.
                    Select Case pl.Save
                        Case 1
                            LogManager.logInfo("Reservierung wurde für " & plateList.Count & " Platte(n) gelöscht.", True, True)
                        Case Else
                            Throw New Exception("Reservierung für " & plateList.Count & " Platte(n) löschen fehlgeschlagen.")
                    End Select
                Next

                Return True

            Else
                LogManager.logInfo("Benutzer hat Reservierung löschen abgebrochen.", True, True)

            End If

        Catch ex As Exception
            LogManager.logError(ex, "Fehlgeschlagen: Reservierung löschen.", True, True)
            ' plateList can still be Nothing here if the exception came before it was built, and
            ' cancelEditOfPlates accepts that.
            cancelEditOfPlates(plateList)

        Finally
            Me.isEditMode = False

        End Try
    End Function

    ''' <summary>
    ''' Hands the selected plates to windowReservePlate and reports by its result, which is read
    ''' right after construction with no ShowDialog call here. This method neither saves nor reloads
    ''' the grid.
    ''' </summary>
    Protected Function reservePlate() As Boolean

        Try
            ' Unlike editPlate, the grid is not tested for Nothing first. A missing grid raises an
            ' exception, which the Catch logs, and the method returns False.
            If dgForTabItem.SelectedItem Is Nothing OrElse dgForTabItem.SelectedItems.Count = 0 Then

                LogManager.logInfo("Es wurde keine Platte ausgewählt.", True, True)
                Return False

            Else
                Dim plateList As List(Of Plate) = dgForTabItem.SelectedItems.Cast(Of Plate).ToList
                Me.isEditMode = True

                Dim rpw As New windowReservePlate(plateList)
                Me.isEditMode = False

                If rpw.result = MessageBoxResult.OK Then
                    LogManager.logInfo("Benutzer hat Reservierung gespeichert.", True, True)
                    Return True

                Else
                    LogManager.logInfo("Benutzer hat reservieren abgebrochen.", True, True)

                End If

            End If

        Catch ex As Exception
            LogManager.logError(ex, "Fehlgeschlagen: reservieren.", True, True)

        Finally
            Me.isEditMode = False

        End Try

    End Function

    ''' <summary>
    ''' Archives the selected rows without a deletion reason through archivePlateList. A row that is
    ''' not a Plate makes Cast throw, which is logged, and the method returns False.
    ''' </summary>
    Protected Function archivePlates() As Boolean
        Try
            If dgForTabItem.SelectedItems Is Nothing OrElse dgForTabItem.SelectedItems.Count = 0 Then
                LogManager.logInfo("Es wurde keine Platte ausgewählt.", True, True)
                Return False
            End If

            Dim plateList As List(Of Plate) = dgForTabItem.SelectedItems.Cast(Of Plate).ToList
            Return archivePlateList(plateList, Nothing)

        Catch ex As Exception
            LogManager.logError(ex, Me.Name.ToString & ": Platte archivieren fehlgeschlagen", True, True)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Deleting is archiving with a reason. The user needs the Delete right on the Plate resource
    ''' and must type a non-blank reason, which archivePlateList stores with a "[Gelöscht] " prefix.
    ''' A cancelled InputBox returns an empty string and so counts as no reason.
    ''' </summary>
    Protected Function archivePlateAsDeleted() As Boolean


        Try
            If Not ACLControl.ACLController.IsGranted(ACLs.ACLOperation.ACLOperationType.Delete, ACLs.ACLResource.TagResource.Plate.ToString) Then
                LogManager.logAccessDenied(Nothing, "Platte löschen verweigert.", True)
                Return False
            End If

            If dgForTabItem.SelectedItem Is Nothing OrElse dgForTabItem.SelectedItems.Count = 0 Then
                LogManager.logInfo("Es wurde keine Platte ausgewählt.", True, True)
                Return False
            End If

            Dim plateList As List(Of Plate) = dgForTabItem.SelectedItems.Cast(Of Plate).ToList

            Dim comment As String = InputBox(plateList.Count & " Platten sollen gelöscht werden. Bitte geben Sie eine Begründung an.", "Platten löschen")
            If Not String.IsNullOrWhiteSpace(comment) Then
                Return archivePlateList(plateList, comment)

            Else
                LogManager.logInfo("Löschen von Platten ohne Begründung nicht möglich.", True, True)

            End If

        Catch ex As Exception
            LogManager.logError(ex, "Platte löschen fehlgeschlagen", True, True)

        End Try

        Return False

    End Function

    ''' <summary>
    ''' Marks every plate archived after one confirmation, sets or clears deletedComment and saves
    ''' each plate. After each save it writes a stock rotation of type Deleted when a reason was
    ''' given, otherwise Archived. A Nothing or empty deletedComment chooses the wording
    ''' "archiviert", anything else "gelöscht". A Save result other than 1 throws and ends the loop,
    ''' so earlier plates stay saved with their rotations and later plates are not touched.
    ''' </summary>
    Protected Function archivePlateList(plateList As List(Of Plate), Optional deletedComment As String = Nothing) As Boolean
        Dim deletedString As String = If(String.IsNullOrEmpty(deletedComment), "archiviert", "gelöscht")
        Try
            Dim msg As String = "Soll die Platte " & deletedString & " werden?"
            ' The list itself must not be Nothing, or Count throws. That error is caught and
            ' logged, and the Finally accepts Nothing.
            If plateList.Count = 0 Then
                LogManager.logInfo("Es wurden keine Platten ausgewählt.", True, True)
                Return False
            End If
            ' One plate gets the singular question. Three plates give "Sollen 3 Platten archiviert
            ' werden?".
            If plateList.Count > 1 Then
                msg = "Sollen " & plateList.Count & " Platten " & deletedString & " werden?"

            End If

            LogManager.logDebug(msg, True, Nothing)

            If MessageBoxResult.OK = MessageBox.Show(msg, "Platte " & deletedString, MessageBoxButton.OKCancel) Then
                For Each plate As Plate In plateList
                    plate.BeginNestedEdit(plate, False, True, False)

                    plate.archived = True
                    If Not String.IsNullOrEmpty(deletedComment) Then
                        plate.deletedComment = "[Gelöscht] " & deletedComment
                    Else
                        ' Archiving without a reason also wipes any earlier deletion reason.
                        plate.deletedComment = ""
                    End If

                    ' The rotation type below is chosen from the comment just written: a
                    ' "[Gelöscht] ..." text gives Deleted and an empty one gives Archived. The
                    ' rotation is created only after the plate saved with 1.
                    Select Case plate.Save
                        Case 1
                            LogManager.logDebug(plate.translatedDocumentName & "  " & deletedString, True, Nothing)

                            'Add StockRotation
                            ObjectCreationManager.createAndSaveStockRotation(plate, If(String.IsNullOrEmpty(plate.deletedComment), ObjectType.StockRotationTypes.Archived, ObjectType.StockRotationTypes.Deleted), plate.stockLocation, Nothing)

                        Case Else
                            Throw New Exception(plate.translatedDocumentName & " " & deletedString & " fehlgeschlagen.")
                    End Select

                Next
                ' The grid reloads once after all plates, not after each plate.
                loadData()
                If plateList.Count = 1 Then
                    LogManager.logInfo(plateList.First.translatedDocumentName & " wurde archiviert.", True, True)

                Else
                    LogManager.logInfo(plateList.Count & " Platten wurden archiviert.", True, True)

                End If
                Return True

            Else
                LogManager.logInfo("Benutzer hat Platte " & deletedString & " abgebrochen.", True, True)

            End If
        Catch ex As Exception
            LogManager.logError(ex, "Platte " & deletedString & " fehlgeschlagen", True, True)
        Finally
            'Reset Edit
            ' The Finally runs on every exit, early returns included, and rolls back any plate
            ' still in edit mode.
            cancelEditOfPlates(plateList)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Cancels the edit of every plate of the list that is still in edit mode.
    ''' </summary>
    Private Shared Sub cancelEditOfPlates(plateList As List(Of Plate))
        ' Accepts Nothing, since callers may get here before a list exists. Passing the plate
        ' itself to CancelEdit matches the BeginNestedEdit(plate, ...) calls in the callers.
        If Not IsNothing(plateList) Then
            For Each plate As Plate In plateList
                If plate.editMode Then
                    plate.CancelEdit(plate)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Sends the selected plates into transport to a site picked in windowSelectSite. The target
    ''' must differ from the configured SiteID and from each plate's own site, or an exception is
    ''' thrown. For each plate a Transport record is saved first and then the plate with transport =
    ''' True, and each Save must return more than 0. On error, plates still in edit mode are
    ''' cancelled, while plates and records saved earlier in the loop remain.
    ''' </summary>
    Protected Function transferInTransport() As Boolean

        Dim plateList As List(Of Plate) = Nothing
        Try
            If dgForTabItem.SelectedItem Is Nothing OrElse dgForTabItem.SelectedItems.Count = 0 Then
                LogManager.logInfo("Es wurde keine Platte ausgewählt.", True, True)
                Return False
            Else
                plateList = dgForTabItem.SelectedItems.Cast(Of Plate).ToList

                Dim swin As New windowSelectSite
                ' The dialog is modal, so the result below is read only after the user has closed
                ' it.
                swin.ShowDialog()

                If swin.result = MessageBoxResult.OK Then
                    'Verschieben:
                    Dim site As Site = swin.SelectedSite

                    ' Checked once before the loop, so selecting the configured site stops the
                    ' whole action before any plate is edited.
                    If site.siteID = Configs.GalveToConfig.SiteID Then
                        Throw New Exception("Transport nicht möglich: Der Ursprungs- und Zielort sind identisch : " & site.siteID)
                    End If

                    For Each plate As Plate In plateList

                        'Check origin != target
                        If site.siteID = plate.siteID Then
                            Throw New Exception(plate.translatedDocumentName & " Transport nicht möglich: Der Ursprungs- und Zielort sind identisch: " & plate.siteID)
                        End If

                        'Platte passend in Transport verschieben:
                        plate.BeginNestedEdit(plate, False, True, False)
                        plate.transport = True

                        ' A plate with no stock location, or one at a production location, moves
                        ' back to its recorded previous location. When no previous location
                        ' exists, the plate keeps its current stock location.
                        If IsNothing(plate.stockLocation) OrElse plate.stockLocation.productionLocation Then
                            'Move from productionlocation:
                            'If no previous stockLocation is defined, the production location is not a target for a transport:
                            If Not IsNothing(plate.previousStockLocation) Then
                                LogManager.logDebug(plate.translatedDocumentName & " was in production, moving back to previous stocklocation " & plate.previousStockLocation.translatedFullDocumentName, True, Nothing)
                                plate.stockLocation = plate.previousStockLocation
                                plate.previousStockLocation = Nothing

                            End If

                        End If

                        'Neuen Transport erstellen
                        Dim newTransport As New Transport
                        newTransport.BeginNestedEdit(newTransport, False, True, False)
                        newTransport.plate = plate
                        ' The origin is taken from the stock location after the move above. A
                        ' plate still without one makes this line throw, and the Catch then
                        ' cancels the edit.
                        newTransport.originSiteID = plate.stockLocation.siteID
                        newTransport.targetSiteID = site.siteID
                        newTransport.complete = False
                        ' The Transport is saved before the plate, so a failed plate save leaves a
                        ' saved Transport record behind that the Catch does not undo.
                        If newTransport.Save > 0 Then
                            'Ferig
                        Else
                            Throw New Exception("Transport-Datensatz konnte nicht erstellt werden.")

                        End If

                        If plate.Save > 0 Then
                            'Fertig ->
                        Else
                            Throw New Exception("Platte konnte nicht in Transport versetzt werden.")

                        End If
                    Next
                    loadData()

                    LogManager.logInfo(plateList.Count & " Platten wurden in Transport nach " & site.name & " versetzt.", True, True)
                    Return True

                Else
                    LogManager.logInfo("Vom Benutzer abgebrochen: Platte in Transport verschieben.", True, True)

                End If

            End If

        Catch ex As Exception
            LogManager.logError(ex, "Platte(n) in Transport verschieben fehlgeschlagen.", True, True)

            ' Errors while cancelling are swallowed so that the first error stays the one
            ' reported. Here CancelEdit receives editedByObject, whereas cancelEditOfPlates passes
            ' the plate.
            Try
                If Not IsNothing(plateList) Then
                    For Each plate As Plate In plateList
                        If plate.editMode Then
                            plate.CancelEdit(plate.editedByObject)
                        End If
                    Next
                End If

            Catch
                'Cancel edit
            End Try

        End Try
        Return False

    End Function

    ''' <summary>
    ''' Routes the ribbon buttons that all pages share. It returns False for a button type it does
    ''' not know, so the caller can fall back to its own handling. It returns True for a known type
    ''' even when that action did nothing, and False when the action threw.
    ''' </summary>
    Protected Function HandleRibbonButtonType(buttontype As ButtonTypeDranolor, Optional commandParameter As Object = Nothing) As Boolean
        Try
            Select Case buttontype
                Case ButtonTypeDranolor.StorePresets
                    storeDataGridDimensions()

                Case ButtonTypeDranolor.ResetPresets
                    resetDataGridDimensions()

                Case ButtonTypeDranolor.ColorSchemeInfo
                    displayColorLegend()

                Case ButtonTypeDranolor.OpenArticle
                    ' A Plate row opens its own article and a Transport row the article of its
                    ' plate, e.g. ArticleID 42 gives "TabPage=Article;ArticleID=42". An ID that
                    ' converts to an empty string ends the tag in "=", and OpenRelatedTabPageByTag
                    ' declines it.
                    If Not IsNothing(dgForTabItem.SelectedItem) AndAlso TypeOf (dgForTabItem.SelectedItem) Is Plate Then
                        OpenRelatedTabPageByTag(GlobalWindow, "TabPage=Article;ArticleID=" & CType(dgForTabItem.SelectedItem, Plate).articleID)
                    End If

                    If Not IsNothing(dgForTabItem.SelectedItem) AndAlso TypeOf (dgForTabItem.SelectedItem) Is Transport Then
                        OpenRelatedTabPageByTag(GlobalWindow, "TabPage=Article;ArticleID=" & CType(dgForTabItem.SelectedItem, Transport).plate.articleID)
                    End If

                Case ButtonTypeDranolor.OpenStockLocation
                    ' Same pattern as OpenArticle, but the tag carries the stock location ID of
                    ' the plate.
                    If Not IsNothing(dgForTabItem.SelectedItem) AndAlso TypeOf (dgForTabItem.SelectedItem) Is Plate Then
                        OpenRelatedTabPageByTag(GlobalWindow, "TabPage=StockLocation;StockLocationID=" & CType(dgForTabItem.SelectedItem, Plate).stockLocationID)
                    End If

                    If Not IsNothing(dgForTabItem.SelectedItem) AndAlso TypeOf (dgForTabItem.SelectedItem) Is Transport Then
                        OpenRelatedTabPageByTag(GlobalWindow, "TabPage=StockLocation;StockLocationID=" & CType(dgForTabItem.SelectedItem, Transport).plate.stockLocationID)
                    End If

                Case ButtonTypeDranolor.Refresh
                    loadData()

                Case Else
                    Return False

            End Select
            Return True
        Catch ex As Exception
            LogManager.logError(ex, "Failed to handle ribbonbutton event.", True, True)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Opens a non-modal window that lists the row colours for the selected entry's table. The row
    ''' style is looked up as resource "RowStyle.&lt;page Tag&gt;" first, then as
    ''' "RowStyle.&lt;tableName&gt;". If neither exists, no window opens and the method returns
    ''' False. The height is 30 per legend line with MinHeight as the floor, so 14 lines give 420.
    ''' </summary>
    Protected Overridable Function displayColorLegend() As Boolean

        Try
            Dim selEntry As BaseClassData
            ' A selection that is not a BaseClassData makes this cast throw, which is logged, and
            ' the method returns False.
            selEntry = CType(dgForTabItem.SelectedItem, BaseClassData)

            If IsNothing(selEntry) Then
                Return False
            End If

            Dim rowStyle As Style = Nothing
            ' selEntry is known not to be Nothing here, so name is the table name and translated
            ' ends in " - ".
            Dim name As String = If(Not IsNothing(selEntry), selEntry.tableName, Me.Tag)
            Dim translated As String = If(Not IsNothing(selEntry), selEntry.translatedTableName & " - ", "")

            If Not String.IsNullOrEmpty(Me.Tag) Then
                rowStyle = CType(Application.Current.TryFindResource("RowStyle." & Me.Tag), Style)
            End If

            If IsNothing(rowStyle) Then
                rowStyle = CType(Application.Current.TryFindResource("RowStyle." & name), Style)
            End If

            If Not IsNothing(rowStyle) Then
                Dim sp As New StackPanel
                sp.Orientation = Orientation.Vertical
                sp.Margin = New Thickness(10)

                Dim win As New Window With {
                    .Content = sp,
                    .Title = translated & "Farblegende",
                    .Width = 500,
                    .MinHeight = 300,
                    .Icon = CType(TryFindResource("Bitmap.Info.Small"), ImageSource)
                }

                ' createLabelsForStyleTriggers fills the StackPanel it is given and returns the
                ' same panel, already set as the window content.
                sp = CType(createLabelsForStyleTriggers(rowStyle, sp), StackPanel)
                sp.Margin = New Thickness(10)

                win.Height = Math.Max(sp.Children.Count * 30, win.MinHeight)

                win.Show()

                Return True
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Failed to display colorscheme.", True, True)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Builds one legend Label for each DataTrigger of rowStyle that has a colour resource. The
    ''' text joins a table name (positionLabel, or the page Tag translated) with a translated key
    ''' made from the binding path and the trigger value. Other trigger types are skipped, as are
    ''' setters whose colour resource is missing. A text already present in sp is not added again,
    ''' so several setters or triggers that produce the same text give one line.
    ''' </summary>
    Protected Function createLabelsForStyleTriggers(rowStyle As Style, sp As StackPanel, Optional positionLabel As String = "")

        If IsNothing(rowStyle) OrElse IsNothing(sp) Then
            Return sp
        End If

        For Each iTrigger As TriggerBase In rowStyle.Triggers

            If TypeOf iTrigger Is DataTrigger Then

                Dim t As DataTrigger = CType(iTrigger, DataTrigger)
                If Not IsNothing(t.Setters) Then
                    Dim newlabel As New Label()

                    Dim dtb As System.Windows.Data.Binding = CType(t.Binding, System.Windows.Data.Binding)

                    Dim fullfilterstring As String = ""
                    ' The dictionary key follows the trigger value. Nothing gives the path plus
                    ' the _isnull suffix, True the bare path, and False the path plus _not. A
                    ' number gives the path plus its digits, so path "state" with value 2 gives
                    ' "state2". Any other value gives the bare path.
                    If IsNothing(t.Value) Then
                        fullfilterstring = dtb.Path.Path & GermanDictionary.Suffixes._isnull.ToString
                    ElseIf t.Value.ToString = "True" Then
                        fullfilterstring = dtb.Path.Path
                    ElseIf t.Value.ToString = "False" Then
                        fullfilterstring = dtb.Path.Path & GermanDictionary.Suffixes._not.ToString
                    ElseIf IsNumeric(t.Value.ToString) Then
                        'Zahlen
                        fullfilterstring = dtb.Path.Path & t.Value.ToString
                    Else
                        fullfilterstring = dtb.Path.Path
                    End If



                    Dim i As Integer = 0
                    For Each setter As Setter In t.Setters
                        Try

                            i += 1

                            ' The colour comes from the resource "GalveTo.Document.<path>" (with
                            ' ".Not." for False triggers), not from the setter. The setter only
                            ' decides whether it is used as foreground or background.
                            Dim colorBrush As Brush
                            ' Only a "False" trigger uses the ".Not." key. Triggers on one path
                            ' with Nothing, numeric or text values therefore all get the same
                            ' colour.
                            If Not IsNothing(t.Value) AndAlso t.Value.ToString = "False" Then
                                colorBrush = CType(Application.Current.TryFindResource("GalveTo.Document.Not." & dtb.Path.Path), Brush)
                            Else
                                colorBrush = CType(Application.Current.TryFindResource("GalveTo.Document." & dtb.Path.Path), Brush)
                            End If

                            If Not IsNothing(colorBrush) Then
                                ' Setters are matched by property name. Any other property, e.g.
                                ' FontWeight, still produces a label, but without that colour.
                                If setter.Property.Name = Control.ForegroundProperty.Name Then
                                    newlabel.Foreground = colorBrush.Clone
                                ElseIf setter.Property.Name = Control.BackgroundProperty.Name Then
                                    newlabel.Background = colorBrush.Clone
                                End If

                                ' A missing background is filled with white. A background whose
                                ' brush text equals the foreground's, e.g. both "#FFFF0000", is
                                ' also replaced with white so the text stays readable.
                                If IsNothing(newlabel.Background) Then
                                    newlabel.Background = Brushes.White

                                End If

                                If newlabel.Foreground.ToString = newlabel.Background.ToString Then
                                    newlabel.Background = Brushes.White

                                End If

                                ' An empty positionLabel falls back to the page Tag translated as
                                ' a table name.
                                Dim dictname As String = If(String.IsNullOrEmpty(positionLabel), DBs.DataBaseManager.translateTableName(Me.Tag, ""), positionLabel)

                                newlabel.Content = " ■ " & dictname & " - " & GermanDictionary.translate(fullfilterstring)

                                Dim itemAlreadyExists As Boolean = False
                                For Each child In sp.Children
                                    ' Duplicates are found by displayed text. The Contains check
                                    ' afterwards only catches the same Label instance.
                                    If TypeOf child Is Label AndAlso CType(child, Label).Content.ToString.Equals(newlabel.Content) Then
                                        itemAlreadyExists = True

                                    End If

                                Next

                                If itemAlreadyExists = False AndAlso Not sp.Children.Contains(newlabel) Then
                                    sp.Children.Add(newlabel)
                                End If

                            End If

                        Catch ex As Exception
                            ' A failing setter is logged at debug level and skipped; the remaining
                            ' setters and triggers still run.
                            LogManager.logDebug("Failed to read row color info: " & ex.ToString, True, Nothing)

                        End Try
                    Next

                End If

            End If

        Next

        Return sp

    End Function

    ''' <summary>
    ''' Saves an empty preset list under this page's type name and then persists the config. It
    ''' returns True only if saving the config succeeds. The grid on screen keeps its current
    ''' layout, and the message tells the user the reset shows the next time the page opens.
    ''' </summary>
    Protected Function resetDataGridDimensions() As Boolean
        Try
            'Remove Datagrid Presets for this Tab:
            GalveToConfig.saveDataGridDimensions(Me.GetType.Name, New List(Of String))

            If ConfigManager.saveConfig(GetType(GalveToConfig)) Then
                LogManager.logInfoMessageBox("Die Tabellenanordnung wurde zurückgesetzt und wird beim nächsten Öffnen dieser Seite gezeigt.", "Tabellenanordnung zurücksetzen", True, True)
                Return True
            End If

        Catch ex As Exception
            LogManager.logError(ex, "Failed to reset DataGrid Dimensions", True, True)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Records two entries for each column that has a header:
    ''' "&lt;Type&gt;.&lt;label&gt;.&lt;header&gt;.Width=&lt;rounded width&gt;" and
    ''' "...Index=&lt;DisplayIndex&gt;". The header loses ".", ";", "&lt;" and "&gt;" so the dotted
    ''' key structure holds, e.g. header "Art.-Nr." on page MyTab becomes
    ''' "MyTab.Overview.Art-Nr.Width=120". A header that is not text makes CStr throw, which is
    ''' logged, and the method returns False.
    ''' </summary>
    Private Function storeDataGridDimensionsForDataGrid(dg As DataGrid, dataGridLabel As String) As Boolean
        Try
            Dim tabKey As String = Me.GetType.Name & "." & dataGridLabel
            Dim l As New List(Of String)
            For Each col As DataGridColumn In dg.Columns
                If Not String.IsNullOrEmpty(CStr(col.Header)) AndAlso Not IsNothing(col.ActualWidth) AndAlso col.ActualWidth >= 0 Then
                    Dim key As String = col.Header.ToString.Replace(".", "").Replace(";", "").Replace("<", "").Replace(">", "")
                    ' Math.Round uses banker's rounding here, so 119.6 is stored as 120 and 120.5
                    ' as 120.
                    Dim newWidth As String = "Width=" & Math.Round(col.ActualWidth)
                    Dim newIndex As String = "Index=" & col.DisplayIndex
                    l.Add(tabKey & "." & key & "." & newWidth)
                    l.Add(tabKey & "." & key & "." & newIndex)

                End If

            Next

            ' The whole list for this key is written at once, so columns that no longer have a
            ' header drop out of the preset.
            GalveToConfig.saveDataGridDimensions(tabKey, l)

            Return ConfigManager.saveConfig(GetType(GalveToConfig))

        Catch ex As Exception
            LogManager.logError(ex, "Failed to store DataGrid Dimensions for " & dataGridLabel, True, True)
        End Try
        Return False

    End Function

    Protected Function storeDataGridDimensions() As Boolean

        Try
            If storeDataGridDimensionsForDataGrid(dgForTabItem, "Overview") Then
                'Hilfreicher Hinweis
                LogManager.logInfo("Anordnung wurde gespeichert.", True, True)
                Return True
            End If

        Catch ex As Exception
            LogManager.logError(ex, "Failed to store DataGrid Dimensions", True, True)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' For each stored entry under "&lt;Type&gt;.&lt;label&gt;.", it scans every column. A Width=
    ''' entry is applied if its number is above 0, and an Index= entry if it lies between 0 and
    ''' Columns.Count - 1. Setting one DisplayIndex shifts other columns, so the final order depends
    ''' on the order in which the entries are applied. The scan tests entries times columns, e.g. 20
    ''' entries over 10 columns make 200 key tests.
    ''' </summary>
    Private Sub loadDataGridDimensionsForDataGrid(dg As DataGrid, dataGridLabel As String)
        Try
            Dim tabKey As String = Me.GetType.Name & "." & dataGridLabel
            For Each key As String In GalveToConfig.getDataGridDimensions(tabKey)
                If key.StartsWith(tabKey & ".") Then
                    For Each col As DataGridColumn In dg.Columns
                        If Not String.IsNullOrEmpty(CStr(col.Header)) Then
                            Dim headerkey As String = col.Header.ToString.Replace(".", "").Replace(";", "").Replace("<", "").Replace(">", "")
                            ' The trailing ".Width=" keeps header "Nam" from matching an entry of
                            ' header "Name".
                            Dim widthKey As String = tabKey & "." & headerkey & ".Width="
                            Dim newWidth As Double
                            If Not String.IsNullOrEmpty(CStr(col.Header)) AndAlso key.StartsWith(widthKey) AndAlso Double.TryParse(key.Substring(widthKey.Length).Replace(";", ""), newWidth) Then
                                If newWidth > 0 Then
                                    col.Width = newWidth
                                End If
                            End If
                            Dim indexKey As String = tabKey & "." & headerkey & ".Index="
                            Dim newIndex As Integer
                            If Not String.IsNullOrEmpty(CStr(col.Header)) AndAlso key.StartsWith(indexKey) Then
                                If Integer.TryParse(key.Substring(indexKey.Length).Replace(";", ""), newIndex) AndAlso newIndex >= 0 AndAlso newIndex < dg.Columns.Count Then
                                    col.DisplayIndex = newIndex
                                Else
                                    ' This branch also runs for an Index value that does not
                                    ' parse; newIndex then shows 0 in the log.
                                    LogManager.logDebug("Cannot set displayindex for Column " & indexKey & " because indexvalue is out of range: " & newIndex, True, Nothing)
                                End If

                            End If
                        End If
                    Next

                End If

            Next


        Catch ex As Exception
            LogManager.logError(ex, "Failed to apply Datagrid Width Presets for Datagrid" & dataGridLabel, True, True)
        End Try
    End Sub

    ''' <summary>
    ''' Applies the stored "Overview" presets to dgForTabItem. When it runs is up to the derived
    ''' page, which can check _datagridDimensionsLoaded to apply them only once.
    ''' </summary>
    Protected Sub loadDataGridDimensions()
        Try
            loadDataGridDimensionsForDataGrid(dgForTabItem, "Overview")

            _datagridDimensionsLoaded = True

        Catch ex As Exception
            LogManager.logError(ex, "Failed to apply Datagrid Width Presets", True, True)
        End Try

    End Sub

End Class
