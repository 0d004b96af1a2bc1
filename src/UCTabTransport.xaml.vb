' A WPF tab lists transports in a data grid and lets users filter them by origin site, target site
' and completion state. Every filter change, a button press or the first Loaded event rebuilds the
' grid through loadData. Ribbon buttons first go to the base class, then are dispatched by button
' name to change the target site, to complete transports by booking their plates into a stock
' location, or to preview, print, export or mail reports for the sites with ID 1, 2 and 3. While a
' selection dialog is open, the shared isEditMode flag makes loadData skip reloads, so the grid
' rows being edited are not replaced.
Imports System.Data
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports GalveTo.ACLControl
Imports GalveTo.ACLs
Imports GalveTo.Configs
Imports GalveTo.DatabaseLogger
Imports GalveTo.LogManager
Imports GalveTo.RBPrint
Imports ScottPlot

Public Class UCTabTransport
    Inherits BaseTabGalveTo

    ''' <summary>
    ''' Starts True and is set to False once the first load on Loaded has run.
    ''' </summary>
    Private isInit As Boolean = True
    ''' <summary>
    ''' Holds every Site sorted by name; it is filled once in the constructor and shared by both
    ''' filter combo boxes and the ribbon print handler.
    ''' </summary>
    Private _siteList As List(Of Site) = Nothing

    Public Sub New()
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Both combo boxes get the same list instance, so they always offer identical site
        ' entries.
        If IsNothing(_siteList) Then _siteList = ObjectCreationManager.getObjectList(GetType(Site), GalveToConfig.RootNameSpace, False, False, True).Cast(Of Site).ToList.OrderBy(Function(x) x.name).ToList
        cboxFilterOriginSite.ItemsSource = _siteList
        cboxFilterTargetSite.ItemsSource = _siteList
    End Sub

#Region "Properties"
    'Tabellen Einstellung für DataGrid
    Protected Overrides ReadOnly Property dgForTabItem As DataGrid
        Get
            ' Passes the transport grid to the base tab as the grid this tab manages.
            Return Me.dgTransport
        End Get
    End Property
#End Region

#Region "EventHandler"
    ''' <summary>
    ''' Loaded fires once the control is shown, so loadData's IsVisible check passes and the first
    ''' data load happens here.
    ''' </summary>
    Private Sub UCTabStock_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        loadData()
        isInit = False
    End Sub
#End Region

#Region "Data Loading Logic"

    ''' <summary>
    ''' Reload all necessary data and update in the UI
    ''' </summary>
    Public Overrides Function loadData() As Boolean
        Try
            ' While a dialog in this tab has set isEditMode, this returns False without touching
            ' the grid, so filter events cannot swap out the rows being edited.
            If isEditMode Then Return False
            If Not Me.IsVisible Then Return False
            ' Grid dimensions are loaded only once, before the first bind.
            If Not _datagridDimensionsLoaded Then
                loadDataGridDimensions()
            End If
            ' The always-true "1 = 1" lets each filter be added with a plain " AND ...". Example:
            ' box unchecked and origin site 2 selected gives "... WHERE 1 = 1 AND
            ' transport.complete = 0 AND OriginSiteID = 2 ORDER BY TransportID DESC".
            Dim strQuery As String = "SELECT TransportID FROM Transport " &
                                 "WHERE 1 = 1 "
            ' IsChecked is a nullable Boolean, so "= False" is true only for an explicit False; an
            ' indeterminate check box yields Nothing, the filter is skipped, and completed
            ' transports are listed too.
            If chkCompleteTransport.IsChecked = False Then strQuery = strQuery & " AND transport.complete = 0"
            ' CInt throws if SelectedValue cannot be converted to an Integer; the Catch below logs
            ' that and the method returns False.
            If Not IsNothing(cboxFilterOriginSite.SelectedItem) Then strQuery = strQuery & " AND OriginSiteID = " & CInt(cboxFilterOriginSite.SelectedValue)
            If Not IsNothing(cboxFilterTargetSite.SelectedItem) Then strQuery = strQuery & " AND TargetSiteID = " & CInt(cboxFilterTargetSite.SelectedValue)
            ' Newest transports come first.
            strQuery = strQuery & " ORDER BY TransportID DESC"
            ' The query returns only IDs, and the manager builds full Transport objects for them,
            ' reading under ReadCommitted isolation.
            Dim TransportList As List(Of Transport) = ObjectCreationManager.GetObjectsByQuery(GetType(Transport), strQuery, GalveToConfig.RootNameSpace, "", IsolationLevel.ReadCommitted).Cast(Of Transport).ToList

            dgTransport.AutoGenerateColumns = False
            ' Each load binds a new list, so any previous grid selection is lost.
            dgTransport.ItemsSource = TransportList

            logInfo("Tab Transport wurde aktualisiert.", True, True)
            Return True
        Catch ex As Exception
            logError(ex, "Daten laden im Tab Transport fehlgeschlagen.", True, True)
        End Try
        Return False
    End Function

#End Region

#Region "EventHandling"

    ''' <summary>
    ''' EventHandler for handling all ribbon button calls
    ''' </summary>
    ''' <param name="sender">The ribbon button</param>
    ''' <param name="e">Not in use</param>
    Public Sub HandleRibbonButtonEvent(sender As Object, e As RoutedEventArgs)
        Try
            'Wenn sender i. Allg. übergeben wurde, den Typ über den erzeugenden Enum bestimmen 
            If Not IsNothing(sender) AndAlso TypeOf sender Is RibbonButtonDranoLor Then
                Dim rb As RibbonButtonDranoLor = DirectCast(sender, RibbonButtonDranoLor)
                If HandleRibbonButtonType(rb.RibbonButtonType, Nothing) Then
                    LogManager.logDebug(rb.RibbonButtonType.ToString & " handled by base class.", True, Nothing)
                    e.Handled = True
                    Exit Sub
                End If
            End If

            ' Find returns Nothing when a site ID is not in the list, and that Nothing is passed
            ' on to the print calls unchanged.
            Dim selectedSite1 As Site = _siteList.Find(Function(x) x.siteID = 1)
            Dim selectedSite2 As Site = _siteList.Find(Function(x) x.siteID = 2)
            Dim selectedSite3 As Site = _siteList.Find(Function(x) x.siteID = 3)
            ' sender is late-bound here, so the button needs a non-empty Tag and a Name. Names are
            ' compared in upper case, which makes the match case-insensitive.
            If Not IsNothing(sender) AndAlso Not String.IsNullOrEmpty(sender.tag) AndAlso Not e.Handled Then
                Select Case sender.Name.ToString.ToUpper
                    Case "rbbtTransportChangeTarget".ToUpper
                        changeTransportTargetSite()
                    Case "rbbtTransportComplete".ToUpper
                        'Platte als abgeschlossenen Transport verlassen
                        finishTransportToTargetSite()
                    Case "rbbtnTransportPreviewSite1".ToUpper
                        ' A report is requested only when the grid shows at least one transport;
                        ' the grid rows themselves are not passed to PrintManager.
                        If dgTransport.Items.Count > 0 Then
                            PrintManager.PreviewDocument(ReportName.TransportPrint, selectedSite1, "")
                        End If
                    Case "rbbtnTransportPrintSite1".ToUpper
                        If dgTransport.Items.Count > 0 Then
                            PrintManager.PrintDocument(ReportName.TransportPrint, PrintType.Print, selectedSite1, False, Nothing, False, True)
                        End If
                    Case "rbbtnTransportPDFSite1".ToUpper
                        If dgTransport.Items.Count > 0 Then
                            PrintManager.PrintDocument(ReportName.TransportPDF, PrintType.PDF, selectedSite1, False, Nothing, False, True)
                        End If
                    Case "rbbtnTransportPreviewSite2".ToUpper
                        If dgTransport.Items.Count > 0 Then
                            PrintManager.PreviewDocument(ReportName.TransportPrint, selectedSite2, "")
                        End If
                    Case "rbbtnTransportPrintSite2".ToUpper
                        If dgTransport.Items.Count > 0 Then
                            PrintManager.PrintDocument(ReportName.TransportPrint, PrintType.Print, selectedSite2, False, Nothing, False, True)
                        End If
                    Case "rbbtnTransportPDFSite2".ToUpper
                        If dgTransport.Items.Count > 0 Then
                            PrintManager.PrintDocument(ReportName.TransportPDF, PrintType.PDF, selectedSite2, False, Nothing, False, True)
                        End If
                    Case "rbbtnTransportPreviewSite3".ToUpper
                        If dgTransport.Items.Count > 0 Then
                            PrintManager.PreviewDocument(ReportName.TransportPrint, selectedSite3, "")
                        End If
                    Case "rbbtnTransportPrintSite3".ToUpper
                        If dgTransport.Items.Count > 0 Then
                            PrintManager.PrintDocument(ReportName.TransportPrint, PrintType.Print, selectedSite3, False, Nothing, False, True)
                        End If
                    Case "rbbtnTransportPDFSite3".ToUpper
                        If dgTransport.Items.Count > 0 Then
                            PrintManager.PrintDocument(ReportName.TransportPDF, PrintType.PDF, selectedSite3, False, Nothing, False, True)
                        End If
                    ' Mailing exists only for site 1.
                    Case "rbbtnTransportMailSite1".ToUpper
                        If dgTransport.Items.Count > 0 Then
                            PrintManager.PrintDocument(ReportName.TransportPDF, PrintType.EMail, selectedSite1, False, Nothing, False, True)
                        End If
                End Select
            End If
        Catch ex As Exception
            logError(ex, "Aktion ausführen fehlgeschlagen", True, True)
        End Try
    End Sub

    Private Sub finishTransportToTargetSite()
        Dim selectedTransports As List(Of Transport) = Nothing

        ' The permission check runs before anything else; on denial nothing is changed and no
        ' dialog opens.
        If Not ACLController.IsGranted(ACLOperation.ACLOperationType.Edit, ACLResource.TagResource.Transport.ToString) Then
            logAccessDenied(Nothing, "Bearbeiten von Transport verweigert.", True)
            Exit Sub
        End If

        Try
            ' Only allowed in the active-only view; with completed transports shown, a message box
            ' is displayed instead.
            If Not chkCompleteTransport.IsChecked = True Then
                If IsNothing(dgTransport.SelectedItem) OrElse dgTransport.SelectedItems.Count = 0 Then
                    logInfo("Es wurde keine Platte ausgewählt.", True, True)
                    Exit Sub
                Else
                    selectedTransports = dgTransport.SelectedItems.Cast(Of Transport).ToList
                End If
                ' Every selected transport must share the first one's target site. For targets 2,
                ' 2, 3 the action aborts and nothing is saved.
                If selectedTransports.Any(Function(x) x.targetSiteID <> selectedTransports.First.targetSiteID) Then
                    logInfo("Die ausgewählten Transporte haben unterschiedliche Ziel-Standorte.", True, True)
                    Exit Sub
                End If
                isEditMode = True 'Halte Neu Eingabe bis Ziellager ausgewählt ist
                ' The dialog offers locations of the first selected transport's target site. All
                ' selected transports share that target site, so every plate gets that one location.
                Dim winSelectStockLocationDialog As New WindowSelectStockLocation(selectedTransports.First.targetSiteID, False)
                ' ShowDialog blocks until the dialog closes; isEditMode is cleared right after,
                ' whether OK or cancel was chosen.
                winSelectStockLocationDialog.ShowDialog()
                isEditMode = False

                If winSelectStockLocationDialog.result = MessageBoxResult.OK Then
                    Dim selectedStockLocation As StockLocation = winSelectStockLocationDialog.SelectedStockLocation
                    For Each currentTransport As Transport In selectedTransports
                        ' The plate is saved before its transport is marked complete. If a save
                        ' throws, the loop stops: earlier transports stay saved and later ones
                        ' stay untouched.
                        currentTransport.plate.BeginNestedEdit(currentTransport.plate, False, True, False)
                        currentTransport.plate.transport = False
                        currentTransport.plate.stockLocation = selectedStockLocation
                        currentTransport.plate.siteID = currentTransport.targetSiteID
                        ' Save returns a nullable count; Nothing or 0 are both treated as failure.
                        If Not currentTransport.plate.Save().GetValueOrDefault > 0 Then
                            Throw New Exception("Platten-Transport konnte nicht in abgeschlossen versetzt werden.")
                        End If
                        currentTransport.BeginNestedEdit(currentTransport, False, True, False)
                        currentTransport.complete = True
                        If Not currentTransport.Save().GetValueOrDefault > 0 Then
                            Throw New Exception("Transport-Datensatz konnte nicht bearbeitet werden.")
                        End If
                    Next
                    ' Reloading after the loop drops the now-completed transports from the
                    ' active-only view.
                    loadData()
                    logInfo("Bei " & selectedTransports.Count & " Platten auf Transport-Ziel auf " & selectedStockLocation.name & " gebucht.", True, True)
                Else
                    logInfo("Vom Benutzer abgebrochen: Platte Transport abschließen.", True, True)
                End If
            Else
                MessageBox.Show("Änderung nicht möglich. Bitte zeigen Sie nur die aktiven Transporte an und versuchen die Änderung erneut.")
            End If
        Catch ex As Exception
            logError(ex, "Fehlgeschlagen: Platte Transport abschließen.", True, True)
            ' Also resets the flag when the exception came from the dialog itself, before the
            ' normal reset ran.
            isEditMode = False
        Finally
            ' Cancels the edit of any transport still in edit mode, such as one whose Save failed.
            If Not IsNothing(selectedTransports) Then
                For Each currentTransport As Transport In selectedTransports
                    If Not IsNothing(currentTransport) Then
                        If currentTransport.editMode Then currentTransport.CancelEdit(currentTransport)
                    End If
                Next
            End If
        End Try
    End Sub

    Private Sub changeTransportTargetSite()
        Try
            ' Unlike completion, this checks the view before the permission. Transports with
            ' different target sites may be selected together because all get the new site.
            If Not chkCompleteTransport.IsChecked = True Then
                If Not ACLController.IsGranted(ACLOperation.ACLOperationType.Edit, ACLResource.TagResource.Transport.ToString) Then
                    logAccessDenied(Nothing, "Bearbeiten von Transport verweigert.", True)
                    Exit Sub
                End If
                Dim selectedTransports As List(Of Transport)
                If IsNothing(dgTransport.SelectedItem) OrElse dgTransport.SelectedItems.Count = 0 Then
                    logInfo("Es wurde keine Platte ausgewählt.", True, True)
                    Exit Sub
                Else
                    selectedTransports = dgTransport.SelectedItems.Cast(Of Transport).ToList
                End If
                isEditMode = True 'Halte Neu Eingabe bis Ziellager ausgewählt ist
                Dim winSelectSiteDialog As New windowSelectSite()
                winSelectSiteDialog.ShowDialog()

                If winSelectSiteDialog.result = MessageBoxResult.OK Then
                    Dim selectedSite As Site = winSelectSiteDialog.SelectedSite
                    For Each currentTransport In selectedTransports
                        currentTransport.BeginNestedEdit(currentTransport, False, True, False)
                        currentTransport.targetSiteID = selectedSite.siteID
                        ' A failed save cancels that transport's edit before throwing; transports
                        ' saved earlier in the loop keep the new target.
                        If Not currentTransport.Save().GetValueOrDefault > 0 Then
                            currentTransport.CancelEdit(currentTransport)
                            Throw New Exception("Transport-Datensatz konnte nicht erstellt werden.")
                        End If
                    Next
                    ' Cleared before loadData, because loadData returns early while isEditMode is
                    ' True; Finally clears it again for the cancel and error paths.
                    isEditMode = False
                    loadData()
                    logInfo("Bei " & selectedTransports.Count & " Platten  Transport-Ziel auf " & selectedSite.siteID & " - " & selectedSite.name & " geändert.", True, True)
                Else
                    logInfo("Vom Benutzer abgebrochen: Platte Transport-Ziel ändern.", True, True)
                End If
            Else
                MessageBox.Show("Änderung nicht möglich. Bitte zeigen Sie nur die aktiven Transporte an und versuchen die Änderung erneut.")
            End If
        Catch ex As Exception
            logError(ex, "Fehlgeschlagen: Platte Transport-Ziel ändern", True, True)
        Finally
            isEditMode = False
        End Try
    End Sub
#Region "Filter"
    Private Sub btnFilter_Click(sender As Object, e As RoutedEventArgs) Handles btnFilter.Click
        loadData()
    End Sub

    ''' <summary>
    ''' Clearing each combo raises SelectionChanged and thus a reload, this line reloads again, and
    ''' unchecking the box raises Unchecked for one more reload, so up to four loads run.
    ''' </summary>
    Private Sub btnClearFilter_Click(sender As Object, e As RoutedEventArgs) Handles btnClearFilter.Click
        cboxFilterOriginSite.SelectedItem = Nothing
        cboxFilterTargetSite.SelectedItem = Nothing
        loadData()
        If chkCompleteTransport.IsChecked Then chkCompleteTransport.IsChecked = False
    End Sub

    ''' <summary>
    ''' Selecting a site filters at once; btnFilter only reloads with the current settings.
    ''' </summary>
    Private Sub cboxFilterOriginSite_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboxFilterOriginSite.SelectionChanged
        loadData()
    End Sub

    Private Sub cboxFilterTargetSite_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboxFilterTargetSite.SelectionChanged
        loadData()
    End Sub
    ''' <summary>
    ''' Checked and Unchecked both reload, so completed transports appear or disappear as soon as
    ''' the box changes.
    ''' </summary>
    Private Sub chkCompleteTransport_Checked(sender As Object, e As RoutedEventArgs) Handles chkCompleteTransport.Checked
        loadData()
    End Sub
    Private Sub chkCompleteTransport_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkCompleteTransport.Unchecked
        loadData()
    End Sub
#End Region

#End Region
End Class
