' Lists the statistics views of the stat schema and the stored procedures of the exe schema in two
' trees, loads a selected view into a grid with user filters, row limit and ordering, and runs a
' selected procedure with parameters read from generated input controls. Tree items carry tags of
' the form prefix.name, and selecting one either builds and runs a SELECT against the view or
' builds the procedure's parameter panel, which runs on Enter. Filter controls keep SQL fragment
' templates in their Tag with a {TEXT} placeholder that fillPlaceholder fills: actualizeFilter
' gathers these into filtersToApply for views, and RecursiveGetFilter gathers them into
' FilterString for procedures. Generating a grid's columns shows the matching filter panels, fills
' the order-by list and decides which ribbon open buttons appear. Ribbon clicks go through
' HandleRibbonButtonEvent for export, printing and opening related tabs.
Imports GalveTo.Configs
Imports System.ComponentModel
Imports System.Linq
Imports System.IO
Imports GalveTo.DBs
Imports System.Data
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Globalization

''' <summary>
''' State is split between the view side (filtersToApply, printFilter, dictOrderByColumns) and the
''' procedure side (FilterString), plus the group tree items built while the two database lists are
''' read.
''' </summary>
Public Class UCTabStatistics
    Inherits L0BasicTabContent

#Region "Membervariablen"
    ''' <summary>
    ''' Captured once from configuration when the control is created, exposed through
    ''' L0RootNameSpace and passed by readDatabaseStatistics to the ACL resource lookup.
    ''' </summary>
    Private _L0RootNameSpace As String = Configs.GalveToConfig.RootNameSpace
    ''' <summary>
    ''' WHERE fragments that actualizeFilter builds from the visible filter controls and
    ''' loadDatabaseView joins with AND; clearFilters empties it, so selecting a view afresh loads
    ''' it unfiltered.
    ''' </summary>
    Private filtersToApply As New List(Of String)
    Private Const PLACEHOLDER_TEXT As String = "{TEXT}"
#End Region

    ''' <summary>
    ''' Set on the first Loaded event that reads the statistics tree, so later Loaded events, for
    ''' example when the tab is shown again, do not rebuild it.
    ''' </summary>
    Private _initialized As Boolean = False
    ''' <summary>
    ''' A leaf tag is this prefix, a dot and the view or procedure name; a group tag is the prefix,
    ''' a dot and the group type. Code recovers the name as the text after the last dot.
    ''' </summary>
    Private Const tagViewPrefix As String = "Statistics.Views"
    Private Const tagProcedurePrefix As String = "Statistics.Procedures"
    ''' <summary>
    ''' Group items created while a tree is read, searched by tag so that all names with the same
    ''' prefix end up under one group; each list is cleared at the start of its read.
    ''' </summary>
    Private statisticsGroupTviList As New List(Of TreeViewItem)
    Private proceduresGroupTviList As New List(Of TreeViewItem)
    'Central Style Definition
    Private styleLeft As Style
    ''' <summary>
    ''' Cell styles for generated columns, filled by readStyles from resources or with plain
    ''' alignment fallbacks and assigned in onAutoGeneratingColumn by column type.
    ''' </summary>
    Private styleCenter As Style
    Private styleRight As Style

#Region "Editview"
    ' Property Definitions
    Private FilterString As String = ""

    ''' <summary>
    ''' Names of the two DataTables that getTableTranslationAndTooltip fills, and the column alias
    ''' that carries the description text; the tree readers look rows up by these names.
    ''' </summary>
    Private Const TB_DESCRIPTION = "TB_DESCRIPTION"
    Private Const TB_TOOLTIP = "TB_TOOLTIP"
    Private Const COL_TRANSLATION = "COL_TRANSLATION"

    Public Overrides ReadOnly Property L0RootNameSpace() As String
        Get
            Return _L0RootNameSpace
        End Get
    End Property
    ' Member Variables
    Private thresholdForPrompt As Integer = 10000

    ''' <summary>
    ''' Same AND-joined fragments as the WHERE clause of the last loadDatabaseView, empty when no
    ''' filter applied; Print and Preview tokenize it and rewrite it into the report's field syntax.
    ''' </summary>
    Private printFilter As String = "" 'Remember Filter values for Reports (Print)

    ''' <summary>
    ''' Maps each raw column name of the loaded view to its German translation; it is the order-by
    ''' combo's items source, cleared in hideFilters and filled in onColumnsGenerated.
    ''' </summary>
    Private dictOrderByColumns As New Dictionary(Of String, String)

    'Initialisierung des Views
    Public Sub New()
        MyBase.new()

        InitializeComponent()

    End Sub

    Private Sub Me_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Try
            ' The statistics tree is read only on the first load and only while it holds at most
            ' one item. Ribbon buttons and styles are refreshed on every load.
            If Not _initialized AndAlso Me.tviDatabaseStatistics.Items.Count <= 1 Then

                _initialized = True
                Me.tbCustomerStatistics.Visibility = Windows.Visibility.Collapsed

                readDatabaseStatistics() 'Connect Statistic Events

            End If
            ' adaptRibbonMenu returns at once unless the control is visible, so calling it on each
            ' Loaded re-evaluates the open buttons once the tab is actually shown.
            adaptRibbonMenu()
            readStyles()
        Catch ex As Exception
            LogManager.logError(ex, "Fehler beim Laden der Statistiken.", True)
        End Try
    End Sub
    ''' <summary>
    ''' Reads Styles from app resources.
    ''' </summary>
    Private Sub readStyles()
        ' Resources are looked up only while some style is still missing. A style that the
        ' resources do not provide is replaced below by a minimal style with the matching
        ' horizontal alignment, so all three are set once this method returns.
        If IsNothing(styleLeft) OrElse IsNothing(styleCenter) OrElse IsNothing(styleRight) Then
            styleLeft = Me.TryFindResource("BaseStyle.DatagridCell.Statistics.Left")
            styleCenter = Me.TryFindResource("BaseStyle.DatagridCell.Statistics.Center")
            styleRight = Me.TryFindResource("BaseStyle.DatagridCell.Statistics.Right")
        End If
        If IsNothing(styleLeft) Then
            styleLeft = New Style
            styleLeft.Setters.Add(New Setter(Control.HorizontalAlignmentProperty, HorizontalAlignment.Left))
        End If
        If IsNothing(styleCenter) Then
            styleCenter = New Style
            styleCenter.Setters.Add(New Setter(Control.HorizontalAlignmentProperty, HorizontalAlignment.Center))
        End If
        If IsNothing(styleRight) Then
            styleRight = New Style
            styleRight.Setters.Add(New Setter(Control.HorizontalAlignmentProperty, HorizontalAlignment.Right))
        End If
    End Sub

    ''' <summary>
    ''' Router function for all output events.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Public Sub HandleRibbonButtonEvent(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' The open actions use the procedure grid whenever it is visible and otherwise the view
        ' grid. CSV export picks its grid by the selected tab, and Print and Preview always use
        ' the view grid and its tag.
        Try
            ' Carries a TabPage tag into OpenRelatedTabPage for the "All" variants of the open
            ' buttons, which read the sender's Tag.
            Dim tempButton As New Button() 'For opening related Tabs
            Dim dataGrid As DataGrid = dgDatabaseView
            If dgDatabaseViewProc.IsVisible Then
                dataGrid = dgDatabaseViewProc
            End If
            ' Only buttons of the tab's own ribbon button type are routed; their RibbonButtonType
            ' picks the action and anything else is ignored.
            If Not IsNothing(sender) AndAlso TypeOf (sender) Is RibbonButtonDranoLor Then
                Select Case CType(sender, RibbonButtonDranoLor).RibbonButtonType
                    Case ButtonTypeDranolor.CSVExport
                        'Export the data to a CSV file.
                        If Me.tbDatabaseStatistics.IsSelected Then

                            ' Extract the statistics name from lblCaptionStat.Content
                            Dim statisticsName As String = If(Not String.IsNullOrEmpty(lblCaptionStat.Content) AndAlso lblCaptionStat.Content.ToString().Contains(":"),
                                             lblCaptionStat.Content.ToString().Split(":"(0))(0),
                                             "")

                            ' Extract the current date
                            Dim currentDate = DateTime.Now.ToString("yyyy-MM-dd_HH-mm-ss")

                            ' Format the file name
                            Dim statNameForFileName As String = $"Statistik-{statisticsName}-{currentDate}.csv"

                            ' The file name takes the caption text before its first colon, so a
                            ' caption "Lager: 250 Ergebnisse" gives "Statistik-Lager-", then the
                            ' timestamp, then ".csv". A caption without a colon leaves the name
                            ' part empty.
                            HelperClasses.CSVHelper.exportDataToCSV(dgDatabaseView, statNameForFileName)
                        ElseIf Me.tbDatabaseProcedures.IsSelected Then
                            ' Unlike the statistics branch, the procedure export is skipped with
                            ' an info log when the procedure grid has no rows, as is the case
                            ' before the procedure has been run.
                            If dgDatabaseViewProc.Items.Count > 0 Then
                                ' Extract the procedure name from lblCaptionProc.Content
                                Dim procedureName As String = If(Not String.IsNullOrEmpty(lblCaptionProc.Content) AndAlso lblCaptionProc.Content.ToString().Contains(":"),
                         lblCaptionProc.Content.ToString().Split(":"(0))(0),
                         "")

                                ' Extract the current date
                                Dim currentDate = DateTime.Now.ToString("yyyy-MM-dd_HH-mm-ss")

                                ' Format the file name
                                Dim procNameForFileName As String = $"Prozedur-{procedureName}-{currentDate}.csv"
                                HelperClasses.CSVHelper.exportDataToCSV(dgDatabaseViewProc, procNameForFileName)
                            Else
                                LogManager.logInfo("Keine exportierbaren Daten in der Prozedur vorhanden.")
                            End If
                        End If
                        ' Export and Refresh mark the click handled; the print, preview and open
                        ' branches leave the event as it was.
                        e.Handled = True
                    Case ButtonTypeDranolor.Refresh 'actualize only
                        ' refreshContent empties and collapses both tree roots, and the readers
                        ' refill a root only while it is empty.
                        Me.refreshContent()
                        e.Handled = True
                    Case ButtonTypeDranolor.Print 'display or print only
                        If Not IsNothing(Me.dgDatabaseView) AndAlso Not IsNothing(Me.dgDatabaseView.Tag) Then
                            'Convert Filter to Filter with Tablenames that can be used by the invoking method.
                            '"{" + Tag + "." + Fieldname + " " + CompareType + "Value" + Seperator
                            Dim tempFilterText As String = ""

                            ' Each token of the stored filter is rewritten for the report: a field
                            ' becomes {viewTag.field}, comparison operators and AND/OR get spaces
                            ' around them, and % wildcards in values become *. A field token
                            ' articleNo on view tag StockList becomes {StockList.articleNo}.
                            ' Tokens of other types are dropped.
                            If Not String.IsNullOrEmpty(Me.printFilter) Then
                                Dim tokenizer As New Tokenizer(printFilter)
                                Dim tokens = tokenizer.Tokenize()

                                For Each token In tokens
                                    If TypeOf token Is FieldToken Then
                                        tempFilterText += "{" & dgDatabaseView.Tag & "." & token.ToString & "}"
                                    ElseIf TypeOf token Is CompareToken Then
                                        tempFilterText += " " + token.ToString + " "
                                    ElseIf TypeOf token Is ValueToken Then
                                        tempFilterText += token.ToString.Replace("%", "*")
                                    ElseIf TypeOf token Is AndToken Or TypeOf token Is OrToken Then
                                        tempFilterText += " " + token.ToString + " "
                                    End If
                                Next
                            End If
                            ' The last argument is False here and True in the Preview branch,
                            ' which otherwise matches. A False result means no report was
                            ' produced, and the message tells the user that each statistic needs
                            ' its own report.
                            If Not RBPrint.PrintManager.PrintStatistics(Me.dgDatabaseView.Tag, tempFilterText, Me.lblCaptionStat.Content, False) Then
                                LogManager.logInfoMessageBox("Die Statistik '" & Me.dgDatabaseView.Tag.ToString & "' konnte nicht gedruckt werden. " & Environment.NewLine & "Für jede Statistik, die gedruckt werden soll, muss ein separater Report (Ausdruck) vorhanden sein.", "Info")
                            End If
                        End If
                    Case ButtonTypeDranolor.Preview
                        'Convert Filter to Filter with Tablenames that can be used by the invoking method.
                        '"{" + Tag + "." + Fieldname + " " + CompareType + "Value" + Seperator
                        Dim tempFilterText As String = ""
                        ' Preview builds the same report filter as Print, but does so before it
                        ' checks that the view grid and its tag exist.
                        If Not String.IsNullOrEmpty(Me.printFilter) Then
                            Dim tokenizer As New Tokenizer(printFilter)
                            Dim tokens = tokenizer.Tokenize()

                            For Each token In tokens
                                If TypeOf token Is FieldToken Then
                                    tempFilterText += "{" & dgDatabaseView.Tag & "." & token.ToString & "}"
                                ElseIf TypeOf token Is CompareToken Then
                                    tempFilterText += " " + token.ToString + " "
                                ElseIf TypeOf token Is ValueToken Then
                                    tempFilterText += token.ToString.Replace("%", "*")
                                ElseIf TypeOf token Is AndToken Or TypeOf token Is OrToken Then
                                    tempFilterText += " " + token.ToString + " "
                                End If
                            Next
                        End If
                        If Not IsNothing(Me.dgDatabaseView) AndAlso Not IsNothing(Me.dgDatabaseView.Tag) Then
                            If Not RBPrint.PrintManager.PrintStatistics(Me.dgDatabaseView.Tag, tempFilterText, Me.lblCaptionStat.Content, True) Then
                                LogManager.logInfoMessageBox("Die Statistik-Druckvorschau '" & Me.dgDatabaseView.Tag.ToString & "' konnte nicht erstellt werden. " & Environment.NewLine & "Für jede Statistik, die gedruckt werden soll, muss ein separater Report (Ausdruck) vorhanden sein.", "Info")
                            End If
                        End If
                    Case ButtonTypeDranolor.OpenStockLocation 'open on related tab; displayed due to filters selection, check availability only
                        ' A button whose Name contains "All" opens every distinct stockLocationID
                        ' of the loaded view, provided the column exists. Other buttons open only
                        ' the selected row's location, and a missing column there raises an error
                        ' that the outer Catch logs.
                        If Not String.IsNullOrEmpty(sender.Name) AndAlso sender.Name.Contains("All") Then
                            If CType(dataGrid.ItemsSource, DataView).Table.Columns.Contains("stockLocationID") Then
                                ' Builds, for example,
                                ' "TabPage=StockLocation;stockLocationID=3;stockLocationID=8" from
                                ' two distinct locations in the view.
                                tempButton.Tag = "TabPage=StockLocation" + getIDString("stockLocationID")
                                Me.OpenRelatedTabPage(tempButton, e)
                            End If
                        Else
                            If dataGrid.IsVisible AndAlso dataGrid.Items.Count > 0 _
                               AndAlso Not IsNothing(dataGrid.SelectedItem) _
                            Then
                                ' The selected item is a DataRowView, so Item(column) reads the
                                ' cell of the selected row.
                                OpenRelatedTabPageByTag(GlobalWindow, "TabPage=StockLocation;stockLocationID=" + dataGrid.SelectedItem.Item("stockLocationID").ToString, Nothing)
                            End If
                        End If
                    Case ButtonTypeDranolor.OpenArticle 'open on related tab; displayed due to filters selection, check availability only
                        If Not String.IsNullOrEmpty(sender.Name) AndAlso sender.Name.Contains("All") Then
                            ' Falls back to articleNo when the grid's table has no articleID
                            ' column. The single-row path below applies the same rule to the
                            ' selected row's table.
                            If CType(dataGrid.ItemsSource, DataView).Table.Columns.Contains("articleID") Then
                                tempButton.Tag = "TabPage=Article" + getIDString("articleID")
                                Me.OpenRelatedTabPage(tempButton, e)
                            Else
                                tempButton.Tag = "TabPage=Article" + getIDString("articleNo")
                                Me.OpenRelatedTabPage(tempButton, e)
                            End If
                        Else
                            If dataGrid.IsVisible AndAlso dataGrid.Items.Count > 0 _
                               AndAlso Not IsNothing(dataGrid.SelectedItem) _
                            Then
                                ' Checks the selected row's table for articleID, so a view that
                                ' has only article numbers opens the article tab by number.
                                If CType(dataGrid.SelectedItem, DataRowView).Row.Table.Columns.Contains("articleID") Then
                                    OpenRelatedTabPageByTag(GlobalWindow, "TabPage=Article;articleID=" + dataGrid.SelectedItem.Item("articleID").ToString, Nothing)
                                Else
                                    OpenRelatedTabPageByTag(GlobalWindow, "TabPage=Article;articleNo=" + dataGrid.SelectedItem.Item("articleNo").ToString, Nothing)
                                End If
                            End If
                        End If
                    Case ButtonTypeDranolor.OpenPlate 'open on related tab; displayed due to filters selection, check availability only
                        If Not String.IsNullOrEmpty(sender.Name) AndAlso sender.Name.Contains("All") Then
                            ' Plates open on the PlateList tab, with the same
                            ' All-versus-selected-row split as the other open buttons.
                            If CType(dataGrid.ItemsSource, DataView).Table.Columns.Contains("plateID") Then
                                tempButton.Tag = "TabPage=PlateList" + getIDString("plateID")
                                Me.OpenRelatedTabPage(tempButton, e)
                            End If
                        Else
                            If dataGrid.IsVisible AndAlso dataGrid.Items.Count > 0 _
                               AndAlso Not IsNothing(dataGrid.SelectedItem) _
                            Then
                                OpenRelatedTabPageByTag(GlobalWindow, "TabPage=PlateList;plateID=" + dataGrid.SelectedItem.Item("plateID").ToString, Nothing)
                            End If
                        End If
                    Case ButtonTypeDranolor.OpenWebsite
                        'Open parcel tracking website
                        If CType(sender, RibbonButtonDranoLor).Name.ToUpper.Equals("rbbtnStatisticsOpenPaketTrace".ToUpper) Then
                            If dataGrid.IsVisible AndAlso dataGrid.Items.Count > 0 _
                                       AndAlso Not IsNothing(dataGrid.SelectedItem) Then
                                Dim delivery As DataRow = CType(dataGrid.SelectedItem, DataRowView).Row

                                ' Needs both PackageNumber and DeliveryService columns and
                                ' non-null values in the selected row; URLHelper turns the pair
                                ' into a tracking address, and an empty address is reported to the
                                ' user.
                                If delivery.Table.Columns.Contains("PackageNumber") AndAlso delivery.Table.Columns.Contains("DeliveryService") Then
                                    If Not DBNull.Value.Equals(delivery.Item("PackageNumber")) AndAlso Not DBNull.Value.Equals(delivery.Item("DeliveryService")) Then
                                        Dim trackingURL = HelperClasses.URLHelper.getTrackingURL(delivery.Item("PackageNumber"), delivery.Item("DeliveryService"))
                                        If Not String.IsNullOrEmpty(trackingURL) Then
                                            OpenWebsiteCommand.OpenWebsite(trackingURL)
                                        Else
                                            LogManager.logInfo("Daten für Paketverfolgung nicht in Statistik gefunden.", True)
                                        End If
                                    End If
                                End If
                            Else
                                ' Reached when the grid is hidden, empty or has no selected row.
                                LogManager.logInfo("Keine Statistik ausgewählt.", True)
                            End If
                        End If
                End Select
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Failed handling ribbonbuttontype")
        End Try
    End Sub

    ''' <summary>
    ''' Get so called IDString from Statistic.
    ''' </summary>
    ''' <param name="columnName"></param>
    ''' <returns></returns>
    Private Function getIDString(ByVal columnName As String) As String
        ' Collects the distinct non-null values of the column over all rows of the view grid, in
        ' the order first seen, and appends each as ";column=value". Rows with articleID 5, 7, 5
        ' give ";articleID=5;articleID=7". An error such as a missing column is logged at debug
        ' level, and the result is then empty, because the string is built only after the
        ' collecting loop.
        Dim resultString As String = String.Empty
        Try
            Dim resultList As New List(Of String)
            If Not IsNothing(Me.dgDatabaseView) AndAlso Not IsNothing(Me.dgDatabaseView.Items) Then
                For Each statisticItem As DataRowView In dgDatabaseView.Items
                    ' The cell value is converted to String for both the duplicate check and the
                    ' Add, so equal values count once.
                    If Not IsDBNull(statisticItem.Item(columnName)) AndAlso Not resultList.Contains(statisticItem.Item(columnName)) Then
                        resultList.Add(statisticItem.Item(columnName))
                    End If
                Next
                For Each value As String In resultList
                    resultString += ";" + columnName + "=" + value
                Next
            End If
        Catch ex As Exception
            LogManager.logDebug("Error getting IDList Of statistic Using columnName " & columnName & "." & Environment.NewLine & ex.Message)
        End Try
        Return resultString
    End Function

    ''' <summary>
    ''' Clears and collapses both tree roots; readDatabaseStatistics and readExecutableProcedures
    ''' fill a root only while it has no items.
    ''' </summary>
    Protected Overrides Sub refreshContent()

        Me.tviDatabaseStatistics.Items.Clear()
        Me.tviDatabaseStatistics.IsExpanded = False

        Me.tviDatabaseExecutables.Items.Clear()
        Me.tviDatabaseExecutables.IsExpanded = False
    End Sub

    ''' <summary>
    ''' Runs the base search unchanged; createParameterFilters attaches it to the search button of
    ''' each cloned filter panel.
    ''' </summary>
    Protected Overloads Overrides Sub OpenToolbarSearch(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        MyBase.OpenToolbarSearch(sender, e)
    End Sub
#End Region

#Region "Handle Executable Statistics"

    ''' <summary>
    ''' Adds the executable stored procedures beginning with exe.
    ''' </summary>
    Private Sub readExecutableProcedures()
        Try
            ' The group list is rebuilt together with the tree, so group lookups below see only
            ' groups of this read.
            proceduresGroupTviList.Clear()
            If Not Me.tviDatabaseExecutables.IsExpanded Then
                Me.tviDatabaseExecutables.IsExpanded = True
            End If

            ' Builds the procedure tree only when the root is empty, so repeated calls keep the
            ' existing items.
            If Me.tviDatabaseExecutables.Items.Count = 0 Then
                Me.tviDatabaseExecutables.Items.Clear()

                Dim dtProc = DataBaseManager.getProcedureList(GalveToConfig.ConnectionString)
                If Not IsNothing(dtProc) Then

                    ' Each name is wrapped in single quotes so that String.Join can form the IN
                    ' list for getTableTranslationAndTooltip; the quotes are stripped again for
                    ' tags and lookups.
                    Dim procedureNames = (From row In dtProc.Select($"ROUTINE_TYPE = 'PROCEDURE' AND ROUTINE_SCHEMA = '{DataBaseManager.DBScheme.exe.ToString}'") Select "'" & row("ROUTINE_NAME") & "'").Cast(Of String)().ToList()

                    If Not IsNothing(procedureNames) AndAlso procedureNames.Count > 0 Then
                        Dim tableDescription As DataSet = getTableTranslationAndTooltip(procedureNames)
                        For Each procNameOrig In procedureNames
                            Dim procName = procNameOrig.Replace("'", "")
                            ' The text before the first underscore is both the group and the ACL
                            ' type: "Mandates_Open" gives "Mandates", while a name without an
                            ' underscore gives an empty type and stays at the root.
                            Dim fileType = If(procName.Contains("_"), procName.Substring(0, procName.IndexOf("_")), "")
                            Dim toAdd As New TreeViewItem With {
                                .Tag = tagProcedurePrefix & "." & procName,
                                .Header = procName,
                                .MinHeight = 25,
                                .VerticalAlignment = Windows.VerticalAlignment.Center,
                                .VerticalContentAlignment = Windows.VerticalAlignment.Center,
                                .FontWeight = FontWeights.Regular
                            }

                            If Not IsNothing(tableDescription) AndAlso tableDescription.Tables.Count > 0 Then
                                'Get and Apply TranslationText
                                If tableDescription.Tables.Contains(TB_DESCRIPTION) Then
                                    Dim translationRows As DataRow() = tableDescription.Tables.Item(TB_DESCRIPTION).Select($"TABLE_NAME = '{procName}'")
                                    ' The first description row found becomes the header, followed
                                    ' by the type in parentheses when there is one, such as
                                    ' "Translation (Mandates)"; the tooltip below follows the same
                                    ' rule.
                                    If translationRows.Count >= 1 Then
                                        'apply first translation
                                        toAdd.Header = translationRows.First.Item(COL_TRANSLATION) & If(fileType = "", "", " (" & fileType & ")")
                                    End If
                                End If

                                'Get and Apply ToolTipText
                                If tableDescription.Tables.Contains(TB_TOOLTIP) Then
                                    Dim translationRows As DataRow() = tableDescription.Tables.Item(TB_TOOLTIP).Select($"TABLE_NAME = '{procName}'")
                                    If translationRows.Count >= 1 Then
                                        'apply first translation
                                        toAdd.ToolTip = translationRows.First.Item(COL_TRANSLATION) & If(fileType = "", "", " (" & fileType & ")")
                                    End If
                                End If
                            End If

                            If fileType <> "" Then
                                ' Unlike readDatabaseStatistics, every prefixed procedure is
                                ' checked against the read permission for the Statistics tag name,
                                ' an underscore and the type, whether or not such ACL resources
                                ' exist.
                                If Not ACLControl.ACLController.IsGranted(ACLs.ACLOperation.ACLOperationType.Read, $"{ACLs.ACLResource.TagResource.Statistics.ToString}_{fileType}", GalveToConfig.RootNameSpace) Then
                                    ' A denied item jumps past AddHandler, so it stays in the tree
                                    ' disabled and without a selection handler. An allowed item
                                    ' jumps past the denial block instead.
                                    GoTo forbidenRead
                                End If
                            End If

                            AddHandler toAdd.Selected, AddressOf treeViewItemSelected

                            GoTo allowedRead
forbidenRead:
                            LogManager.logDebug($"Read permissions to Procedures with Tag '{fileType}' denied.", True)
                            toAdd.IsEnabled = False

allowedRead:

                            ' Untyped items go straight under the root. Typed items go under the
                            ' one group item per type, which is found by its tag in
                            ' proceduresGroupTviList or created on first use.
                            If fileType = "" Then
                                Me.tviDatabaseExecutables.Items.Add(toAdd)
                            Else
                                Dim groupTviPro As TreeViewItem = Nothing
                                For Each proc In proceduresGroupTviList
                                    If proc.Tag = tagProcedurePrefix & "." & fileType Then
                                        groupTviPro = proc
                                        Exit For
                                    End If
                                Next
                                ' A new group's header is the dictionary translation of the type
                                ' plus "-Prozeduren", replaced below by fixed headers for Mandates
                                ' and Offers.
                                If IsNothing(groupTviPro) Then
                                    'Filtergruppen hinzufügen (Auftragsstatistiken und Angebotsstatistiken)
                                    groupTviPro = New TreeViewItem With {
                                        .Tag = tagProcedurePrefix & "." & fileType,
                                        .Header = GermanDictionary.translate(fileType) & "-Prozeduren",
                                        .Foreground = GlobalBrushes.Dranolor.Blue,
                                        .MinHeight = 25,
                                        .Padding = New Thickness(0, 6, 0, 6),
                                        .VerticalAlignment = Windows.VerticalAlignment.Center,
                                        .FontWeight = FontWeights.Bold,
                                        .VerticalContentAlignment = Windows.VerticalAlignment.Center
                                    }

                                    If fileType = "Mandates" Then
                                        groupTviPro.Header = "Auftrags-Prozeduren"
                                    ElseIf fileType = "Offers" Then
                                        groupTviPro.Header = "Angebots-Prozeduren"
                                    End If

                                    proceduresGroupTviList.Add(groupTviPro)

                                    ' Group items only toggle their expansion when selected;
                                    ' loading happens on the leaf items through
                                    ' treeViewItemSelected.
                                    AddHandler groupTviPro.Selected, AddressOf toggleExpanded
                                    Me.tviDatabaseExecutables.Items.Add(groupTviPro)
                                End If
                                groupTviPro.Items.Add(toAdd)
                            End If
                        Next
                    End If
                    ' Sorting goes through each ItemCollection's view by Header, separately for
                    ' the root and for each group, so groups and ungrouped items are mixed
                    ' alphabetically at the root.
                    Me.tviDatabaseExecutables.Items.SortDescriptions.Clear()
                    Me.tviDatabaseExecutables.Items.SortDescriptions.Add(
                        New System.ComponentModel.SortDescription("Header", System.ComponentModel.ListSortDirection.Ascending)
                    )

                    For Each proc In proceduresGroupTviList
                        proc.Items.SortDescriptions.Clear()
                        proc.Items.SortDescriptions.Add(
                        New System.ComponentModel.SortDescription("Header", System.ComponentModel.ListSortDirection.Ascending)
                    )
                    Next

                    If Not Me.tviDatabaseExecutables.IsExpanded Then
                        Me.tviDatabaseExecutables.IsExpanded = True
                    End If
                End If
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Failed to read database views.", True, True)
        End Try
    End Sub

    ''' <summary>
    ''' Lädt das ausgewählte Statistikansicht im GridView handles Event of TreeMenu.Click()
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub handleTreeViewSelectionChanged(sender As Object, e As RoutedEventArgs) Handles tviDatabaseExecutables.Selected
        ' Handles the Selected event that bubbles up to the procedures root from its descendants,
        ' and acts only while the event is unhandled. It rebuilds the parameter panel for the text
        ' after the last dot of the source's tag and clears the procedure grid's results.
        Try
            'Load
            If Not IsNothing(e) AndAlso Not IsNothing(e.Source) AndAlso Not IsNothing(e.Source.tag) AndAlso Not e.Handled Then
                Dim procedureName As String = CType(e.Source.tag, String)

                ' Reduces "Statistics.Procedures.Mandates_Open" to "Mandates_Open"; a tag without
                ' this prefix is passed on as it is.
                If procedureName.StartsWith(tagProcedurePrefix) Then
                    procedureName = procedureName.Substring(procedureName.LastIndexOf(".") + 1)
                End If

                createParameterFilters(procedureName)

                Me.dgDatabaseViewProc.ItemsSource = Nothing
                e.Handled = True

            End If
        Catch ex As Exception
            LogManager.logError(ex, "Fehler in handleTreeViewSelectionChanged.", True, True)
        End Try
    End Sub

    Private Sub createParameterFilters(procedureName As String)

        ' Accepts either a full tree tag or a bare procedure name: with a tag, only the part after
        ' the last dot is kept.
        If procedureName.StartsWith(tagProcedurePrefix) Then
            procedureName = procedureName.Substring(procedureName.LastIndexOf(".") + 1)
        End If

        'Initialisiert alle
        panelProcParameters.Children.Clear()

        'Retrieve Parameters
        Dim dt = DataBaseManager.getParameterList(GalveToConfig.ConnectionString)
        ' getParameterList returns rows for routine parameters; they are narrowed to this
        ' procedure in the exe schema, and controls are built in the order these rows come.
        If Not IsNothing(dt) Then
            'Create Rows for panelProcParameters

            Dim parameters = dt.Select($"ROUTINE_TYPE = 'PROCEDURE' AND ROUTINE_SCHEMA = '{DataBaseManager.DBScheme.exe.ToString}' AND ROUTINE_NAME = '{procedureName}'")
            Dim paramDescriptions As New DataSet()

            ' Loads parameter descriptions (MS_Description) for the parameters of all objects into
            ' one table. Rows without a description are excluded by the WHERE, so any match means
            ' a user-facing label exists.
            DataBaseManager.DBtoDataSet(
                "   SELECT      t.name AS [table_Name],
                                u.name as [table_scheme],
                                td.value AS [table_desc],
                                c.name AS [param_name],
                                cd.value AS [param_desc] 
                        FROM        sysobjects t
                        INNER JOIN  sys.schemas u
                        On      u.schema_id = t.uid
                        LEFT OUTER JOIN sys.extended_properties td
                        On      td.major_id = t.id
                        And     td.minor_id = 0
                        And     td.name = 'MS_Description'
                        INNER JOIN  sys.parameters c
                        On      c.object_id = t.id
                        LEFT OUTER JOIN sys.extended_properties cd
                        On      cd.major_id = c.object_id
                        And     cd.minor_id = c.parameter_id
                        And     cd.name = 'MS_Description'
                        WHERE  Not cd.value Is null ", "parameterTrans",
                        GalveToConfig.RootNameSpace, GalveToConfig.ConnectionString, paramDescriptions, True, IsolationLevel.ReadCommitted)

            For Each param In parameters
                Dim paramName As String = param("PARAMETER_NAME").Replace("@", "")
                'Get MS_Description for table column
                Dim fromDBTranslationfound As Boolean = False ' als indicator, dass erfolgreich replaced wurde für späteres setzen des Contents eines Labels für die ParameterDescription
                ' Only a stored description replaces the raw parameter name;
                ' fromDBTranslationfound also decides later whether the label of a reused panel is
                ' overwritten.
                If Not IsNothing(paramDescriptions) AndAlso paramDescriptions.Tables.Count > 0 Then
                    ' Nutzer sollen nur die vorhandenen Übersetzungen sehen, die Bezeichnungen aus Indizes sind technisch.
                    Dim rowsFound = paramDescriptions.Tables(0).Select($"TABLE_NAME = '{procedureName}' AND PARAM_NAME = '{param("PARAMETER_NAME")}'")
                    ' The lookup matches the procedure name and the parameter name including its
                    ' @, and the first matching row wins.
                    If rowsFound.Count >= 1 Then 'found translation, apply first of found rows
                        paramName = rowsFound.First.Item("PARAM_DESC")
                        fromDBTranslationfound = True
                    End If
                End If


                Dim controlName As String = param("PARAMETER_NAME").Replace("@", "")
                Dim substringForRangeValue As String = "" ' suchstring zum finden des filters
                ' für parameter des typs int, datetime, decimal wird ein bereich erzeugt, die filter namen signaliseren dies mit "From" und "To".
                If String.Equals(param("DATA_TYPE"), "DateTime", StringComparison.CurrentCultureIgnoreCase) _
                         Or String.Equals(param("DATA_TYPE"), "Int", StringComparison.CurrentCultureIgnoreCase) _
                         Or String.Equals(param("DATA_TYPE"), "decimal", StringComparison.CurrentCultureIgnoreCase) Then
                    ' Range parameters of DateTime, Int or decimal type share one panel:
                    ' "@OrderDateFrom" and "@OrderDateTo" both reduce to controlName "OrderDate",
                    ' with substringForRangeValue "From" or "To" selecting which control of the
                    ' panel serves each. Other names and types keep the full name and an empty
                    ' range marker.
                    If Not controlName.Contains("From") Then
                        If Not controlName.Contains("To") Then
                            substringForRangeValue = ""
                        Else
                            substringForRangeValue = "To"
                        End If
                    Else
                        substringForRangeValue = "From"
                    End If
                    controlName = controlName.Replace("From", "").Replace("To", "")
                End If


                ' die controls enthalten den namen und dataType um sie später auch auslesen zu können.
                ' auf den Controls wird die prozedur ausgelöst
                ' um anstelle der anzeige der spalten bei freien queries die *filter* für die prozeduren oder statistiken anzuzeigen nicht nur in das panelfilters umzuschalten
                ' sondern sowohl die statistiken als auch prozeduren darregestellt werden können, müssen sowohl die filter kopiert als auch die filter aus der statisitk benötigt werden.
                Dim usedExsitingFilters As Boolean = False
                Dim existingViewStackPanel As StackPanel = Nothing
                ' A panel already built here for the other end of a range is reused in place.
                ' Otherwise a statistics filter panel with the same tag is cloned, so the view's
                ' own filter controls stay untouched. usedExsitingFilters keeps a reused panel
                ' from being added twice.
                Dim useStackPanel As StackPanel = VisualTreeHelpers.FindChildByTag(Of StackPanel)(panelProcParameters, controlName)
                If IsNothing(useStackPanel) Then 'copy view statistic filter
                    'find existing stackpanel in statistic contexts
                    useStackPanel = VisualTreeHelpers.FindChildByTag(Of StackPanel)(panelFilters, controlName)
                    If Not IsNothing(useStackPanel) Then
                        existingViewStackPanel = VisualTreeHelpers.XamlClone(Of StackPanel)(useStackPanel)
                    End If
                Else
                    existingViewStackPanel = useStackPanel
                    usedExsitingFilters = True
                End If

                If Not IsNothing(existingViewStackPanel) Then
                    ' The source filter panel may be collapsed by hideFilters, so the clone or
                    ' reused panel is made visible.
                    existingViewStackPanel.Visibility = Windows.Visibility.Visible ' ableitung aus einem stackpanel ist zulässig

                    If fromDBTranslationfound Then
                        Dim paramLabel = VisualTreeHelpers.FindChild(Of Label)(existingViewStackPanel)
                        ' Appends a colon only when the description lacks one: "Kunde" becomes
                        ' "Kunde:", and "Kunde:" stays as it is.
                        paramLabel.Content = paramName & If(paramName.EndsWith(":"), "", ":") 'Doppelpunkt ist entweder bereits enthalten oder muss angefügt werden.
                    End If


                    Dim existingViewFilters As List(Of Object) = VisualTreeHelpers.FindChildren(existingViewStackPanel, GetType(TextBox)) ' ableitung aus einem stackpanel ist zulässig
                    Dim existingDatePickers As List(Of Object)

                    If Not IsNothing(existingViewFilters) Then 'exsiting Textboxes
                        Dim filterFound As Boolean = False ' für Vorkommnisse von Ranges Filter auf verschiedene Spalten würde diese Variable nicht deren Existenz verweigern
                        ' sondern Anzahl der Filter
                        If existingViewFilters.Count > 1 Then
                            ' With several text boxes, the first whose name contains the range
                            ' marker is used, or simply the first one when there is no marker. Its
                            ' name switches from View to ParamProcedure, and its tag loses the
                            ' marker and gets the parameter name in place of the column name.
                            For Each fi As TextBox In existingViewFilters ' Suchen des passenden Filters
                                If String.IsNullOrEmpty(substringForRangeValue) OrElse fi.Name.Contains(substringForRangeValue) Then

                                    fi.Name = fi.Name.Replace("View", "ParamProcedure")
                                    ' String.Replace rejects an empty search string, so without a
                                    ' range marker the first Replace is given a fixed literal
                                    ' instead. With the marker From, a tag such as "OrderDateFrom
                                    ' >= '{TEXT}'" becomes "OrderDate >= '{TEXT}'" and then
                                    ' "@OrderDateFrom >= '{TEXT}'".
                                    fi.Tag = fi.Tag.Replace(If(Not String.IsNullOrEmpty(substringForRangeValue), substringForRangeValue, "BLA"), "").Replace(controlName, param("PARAMETER_NAME"))
                                    filterFound = True
                                    Exit For
                                End If
                            Next
                            ' nur ein filter bei mehreren verfügbaren filtern, welcher einer datumeingabe entspricht. (sonst greift dieser Fall nicht)
                            If Not filterFound AndAlso existingViewFilters.Count > 0 Then
                                existingViewFilters.FirstOrDefault.Name = existingViewFilters.FirstOrDefault.Name.Replace("View", "ParamProcedure")
                                existingViewFilters.FirstOrDefault.Tag = existingViewFilters.FirstOrDefault.Tag.Replace(If(Not String.IsNullOrEmpty(substringForRangeValue), substringForRangeValue, "BLA"), "").Replace(controlName, param("PARAMETER_NAME"))
                            End If

                        ElseIf existingViewFilters.Count = 1 Then 'nur ein Textbox Filtercontrol vorhanden (inkl. enums, dateTime, sonstige Eingaben)
                            ' A single text box, which may hold an enum, date or other input, is
                            ' converted without any search.
                            existingViewFilters.FirstOrDefault.Name = existingViewFilters.FirstOrDefault.Name.Replace("View", "ParamProcedure")
                            existingViewFilters.FirstOrDefault.Tag = existingViewFilters.FirstOrDefault.Tag.Replace(If(Not String.IsNullOrEmpty(substringForRangeValue), substringForRangeValue, "BLA"), "").Replace(controlName, param("PARAMETER_NAME"))
                        End If

                    End If

                    ' handle existing datepicker controls
                    existingDatePickers = VisualTreeHelpers.FindChildren(existingViewStackPanel, GetType(DatePicker))

                    If Not IsNothing(existingDatePickers) Then
                        Dim filterFound As Boolean = False ' für Vorkommnisse von Ranges Filter auf verschiedene Spalten würde diese Variable nicht deren Existenz verweigern
                        ' sondern Anzahl der Filter
                        If existingDatePickers.Count > 1 Then
                            ' Date pickers get a fresh tag "@param = '{TEXT}'" rather than a
                            ' rewritten one, and their name gets Procedure appended. The range
                            ' marker picks the picker in the same way as for text boxes.
                            For Each fi As DatePicker In existingDatePickers ' Suchen des passenden Filters
                                If String.IsNullOrEmpty(substringForRangeValue) OrElse fi.Name.Contains(substringForRangeValue) Then
                                    fi.Name = fi.Name & "Procedure"
                                    fi.Tag = param("PARAMETER_NAME") & " = '" & PLACEHOLDER_TEXT & "'"
                                    filterFound = True
                                    Exit For
                                End If
                            Next
                            ' nur ein filter bei mehreren verfügbaren filtern, welcher einer datumeingabe entspricht. (sonst greift dieser Fall nicht)
                            If Not filterFound AndAlso existingDatePickers.Count > 0 Then
                                existingDatePickers.FirstOrDefault.Name = existingDatePickers.FirstOrDefault.Name & "Procedure"
                                existingDatePickers.FirstOrDefault.Tag = param("PARAMETER_NAME") & " = '" & PLACEHOLDER_TEXT & "'"
                            End If

                        ElseIf existingDatePickers.Count = 1 Then 'nur ein Datepicker Filtercontrol vorhanden
                            existingDatePickers.FirstOrDefault.Name = existingDatePickers.FirstOrDefault.Name & "Procedure"
                            existingDatePickers.FirstOrDefault.Tag = param("PARAMETER_NAME") & " = '" & PLACEHOLDER_TEXT & "'"
                        End If
                    End If

                    Dim useButton As Button = VisualTreeHelpers.FindChild(Of Button)(existingViewStackPanel)

                    If Not IsNothing(useButton) Then
                        'Apply paramProcedure argument
                        useButton.Tag = useButton.Tag.Replace("View", "ParamProcedure")
                        AddHandler useButton.Click, AddressOf OpenToolbarSearch
                    End If

                    ' Cloned panels are added to the parameter panel, while a reused panel is
                    ' already there.
                    If Not usedExsitingFilters Then
                        Me.panelProcParameters.Children.Add(existingViewStackPanel)
                    End If

                Else 'Custom Filter
                    ' No statistics filter exists for this parameter, so a plain panel with a
                    ' label and one input control is built.
                    Dim clonedCustomPanel As New StackPanel()

                    'Assign ControlStyle
                    clonedCustomPanel.Style = CType(Application.Current.TryFindResource("FilterElement.StackPanel"), Style)

                    'Add Label
                    'this is a pure cosmeticle command and has no further functionality
                    Dim defaultLabel As New Label With {.Content = paramName}

                    clonedCustomPanel.Children.Add(defaultLabel)

                    'Add Control
                    If Not param("DATA_TYPE").ToString().ToUpper().Equals("Bit".ToUpper()) Then

                        ' The tag depends on the SQL type: datetime and character types are quoted
                        ' and int is unquoted. Any other type leaves the tag empty, and
                        ' RecursiveGetFilter skips text boxes without a tag.
                        Dim defaultTextBox As New TextBox With {.MinWidth = 100, .Style = CType(Application.Current.TryFindResource("Filter.TextBox"), Style)}

                        'Add Text markup tags to tag
                        Select Case param("DATA_TYPE").toupper()
                            Case "datetime".ToUpper
                                defaultTextBox.Tag = param("PARAMETER_NAME") & " = '" & PLACEHOLDER_TEXT & "'"
                            Case "int".ToUpper
                                defaultTextBox.Tag = param("PARAMETER_NAME") & " = " & PLACEHOLDER_TEXT
                            Case "nvarchar".ToUpper, "varchar".ToUpper, "char".ToUpper 'MaxLength (nvarchar => documentation, varchar => mandates, char => dashboard)
                                defaultTextBox.Tag = param("PARAMETER_NAME") & " = '" & PLACEHOLDER_TEXT & "'"
                            Case Else
                        End Select

                        ' Pressing Enter in a generated text box runs the procedure with the
                        ' current parameter values.
                        AddHandler defaultTextBox.PreviewKeyDown, AddressOf paramProcedure_Enter

                        clonedCustomPanel.Children.Add(defaultTextBox)
                    Else
                        Dim checkBoxProcParam As New CheckBox With {.MinWidth = 100, .VerticalAlignment = VerticalAlignment.Center, .VerticalContentAlignment = VerticalAlignment.Center}

                        ' A bit parameter becomes a check box whose tag has no placeholder, so it
                        ' is added as "@flag = 'true'" when checked and leaves the parameter out
                        ' when unchecked.
                        checkBoxProcParam.Tag = param("PARAMETER_NAME") & " = '" & "true" & "'"

                        clonedCustomPanel.Children.Add(checkBoxProcParam)

                    End If
                    Me.panelProcParameters.Children.Add(clonedCustomPanel)
                End If
            Next

            'Select GroupContainer Procedures for further selection if
            If Not Me.tviDatabaseExecutables.IsExpanded Then
                Me.tviDatabaseExecutables.IsExpanded = True
            End If
        End If
    End Sub

    Private Sub paramProcedure_Enter(ByVal sender As Object, ByVal e As KeyEventArgs)
        ' Marking Enter handled stops the key from going on to other handlers once the procedure
        ' has run.
        If e.Key = Key.Enter Then
            executeProcedures()
            e.Handled = True
        End If
    End Sub

    Private Sub executeProcedures()
        ' The procedure grid's tag holds the tree tag set by treeViewItemSelected, or the bare
        ' name after a run; both forms are accepted by executeSelectedProcedure.
        If Not IsNothing(dgDatabaseViewProc) AndAlso Not IsNothing(dgDatabaseViewProc.Tag) Then
            executeSelectedProcedure(dgDatabaseViewProc.Tag, lblCaptionProc.Content)
        End If
    End Sub

    Private Sub executeSelectedProcedure(ByVal procedureName As String, ByVal procedureDescription As String)
        Try
            If Not String.IsNullOrEmpty(procedureName) Then

                If procedureName.StartsWith(tagProcedurePrefix) Then
                    procedureName = procedureName.Substring(procedureName.LastIndexOf(".") + 1)
                End If
                'Remove Results String
                If procedureDescription.Contains("Ergebnisse") Then
                    ' A caption such as "Name: 3 Ergebnisse" or "Name: Noch nicht ausgeführt, 0
                    ' Ergebnisse" is cut back to "Name", so the new count can be appended after
                    ' the run.
                    procedureDescription = procedureDescription.Split(":")(0)
                End If
                procedureDescription = procedureDescription.Replace("Noch nicht ausgeführt.", "")
                'Add New Filters Step 2 (ParameterFilters)

                'Get Procedure Result but show only if
                Dim resultTable As New DataTable()

                ' For Mandates_Open with a text box tagged "@CustomerID = {TEXT}" holding 42 and a
                ' checked box tagged "@Open = 'true'", the command becomes "EXEC
                ' [exe].Mandates_Open @CustomerID = 42, @Open = 'true', " before the trailing
                ' comma is cut.
                Dim sqlCommand = "EXEC [" & DataBaseManager.DBScheme.exe.ToString & "]." & procedureName
                'add filters Parameters 
                If Me.panelProcParameters.Children.Count > 0 Then
                    ' FilterString is shared state that is reset before each walk; the walk
                    ' appends "fragment, " for each filled control, in panel order.
                    FilterString = ""

                    RecursiveGetFilter(Me.panelProcParameters)

                    sqlCommand &= " " & FilterString
                End If
                'Remove Trailing Comma
                If sqlCommand.Trim.EndsWith(",") Then
                    ' Cutting at the last comma removes both the comma and the space after it.
                    ' With no filled control, the command is just EXEC with the name.
                    sqlCommand = sqlCommand.Substring(0, sqlCommand.LastIndexOf(","))
                End If

                LogManager.logDebug("Execute Procedure with SQL:  " & sqlCommand)

                resultTable = DataBaseManager.ExecuteCommandAndReturnSingleTable(sqlCommand, GalveToConfig.RootNameSpace, IsolationLevel.ReadCommitted)
                If Not IsNothing(resultTable) Then
                    LogManager.logDebug("Execute Procedure with SQL:  " & sqlCommand & " -> " & CStr(resultTable.Rows.Count) & " results.")

                    ' The result is bound as the grid's source, and the tag is set to the bare
                    ' procedure name so that later Enter presses rerun the same procedure.
                    Me.dgDatabaseViewProc.ItemsSource = resultTable.DefaultView
                    Me.lblCaptionProc.Content = procedureDescription & ":  " & CStr(resultTable.Rows.Count) & " Ergebnisse"
                    Me.dgDatabaseViewProc.Tag = procedureName

                    Me.dgDatabaseViewProc.Visibility = Windows.Visibility.Visible

                Else
                    Me.lblCaptionProc.Content = "Tabelle " & procedureName & " konnte nicht gelesen werden."
                End If
            End If

        Catch ex As Exception

            LogManager.logError(ex, "Failed to execute procedure: " & procedureName, True, True)
        End Try
    End Sub

    Private Sub RecursiveGetFilter(ByRef parentElement As Object)
        Dim childrens As UIElementCollection = Nothing
        If Not IsNothing(parentElement) Then
            ' Walks containers depth-first: any Panel, which includes Grid, StackPanel and
            ' DockPanel, recurses into its Children, while GroupBox and Expander recurse into
            ' their content when it is a StackPanel or Grid. Any other element is a leaf and adds
            ' its filled template plus ", " when it is a filled filter control with a tag.
            If parentElement.GetType().Equals(GetType(Grid)) Then
                childrens = CType(parentElement, Grid).Children
            ElseIf GetType(Panel).IsAssignableFrom(parentElement.GetType()) Then
                childrens = CType(parentElement, Panel).Children
            ElseIf parentElement.GetType().Equals(GetType(StackPanel)) Then
                childrens = CType(parentElement, StackPanel).Children
            ElseIf parentElement.GetType().Equals(GetType(DockPanel)) Then 'DockPanel
                childrens = CType(parentElement, DockPanel).Children
            ElseIf parentElement.GetType().Equals(GetType(GroupBox)) Then
                Dim tmpGroupBox As GroupBox = CType(parentElement, GroupBox)
                If tmpGroupBox.Content.GetType().Equals(GetType(StackPanel)) Then
                    childrens = CType(tmpGroupBox.Content, StackPanel).children
                ElseIf tmpGroupBox.Content.GetType().Equals(GetType(Grid)) Then
                    childrens = CType(tmpGroupBox.Content, Grid).children
                End If
            ElseIf parentElement.GetType().Equals(GetType(Expander)) Then
                Dim tmpExpander As Expander = CType(parentElement, Expander)
                If Not IsNothing(tmpExpander.Content) Then
                    If tmpExpander.Content.GetType().Equals(GetType(StackPanel)) Then
                        childrens = CType(tmpExpander.Content, StackPanel).children
                    ElseIf tmpExpander.Content.GetType().Equals(GetType(Grid)) Then
                        childrens = CType(tmpExpander.Content, Grid).children
                    End If
                End If

            End If

            If Not IsNothing(childrens) Then
                For Each child In childrens
                    RecursiveGetFilter(child)
                Next
            Else
                'Nur nach den erforderlichen ControlTypx CheckBox, RadioButton, TextBox, DatePicker, Dockpanels
                ' give the control the Tag to change to Filtercontrols, with flag "*"
                ' can be done with copying controls with  visualTreeHelper
                ' copy controls and name them.
                ' fetch return values
                If parentElement.GetType().Equals(GetType(CheckBox)) Then
                    Dim tmpControl As CheckBox = CType(parentElement, CheckBox)
                    Dim tmpOn As Boolean? = tmpControl.IsChecked
                    ' The combined condition holds only when IsChecked is True, so unchecked and
                    ' indeterminate boxes add nothing; a placeholder in the tag becomes "True".
                    If (Not tmpOn.HasValue OrElse tmpOn.Value) AndAlso
                        Not String.IsNullOrEmpty(tmpControl.Tag) AndAlso
                        tmpOn.HasValue Then
                        FilterString &= tmpControl.Tag.replace(PLACEHOLDER_TEXT, tmpControl.IsChecked.ToString) & ", "

                        Exit Sub
                    End If
                ElseIf parentElement.GetType().Equals(GetType(RadioButton)) Then
                    Dim tmpControl As RadioButton = CType(parentElement, RadioButton)
                    Dim tmpOn As Boolean? = tmpControl.IsChecked
                    If (Not tmpOn.HasValue OrElse tmpOn.Value) AndAlso
                        Not String.IsNullOrEmpty(tmpControl.Tag) AndAlso
                        tmpOn.HasValue Then
                        FilterString &= tmpControl.Tag.replace(PLACEHOLDER_TEXT, tmpControl.IsChecked.ToString) & ", "
                        Exit Sub
                    End If
                ElseIf parentElement.GetType().Equals(GetType(DatePicker)) Then
                    Dim tmpControl As DatePicker = CType(parentElement, DatePicker)
                    ' Requires visible text but takes the value from SelectedDate in a fixed
                    ' year-month-day-time format with milliseconds, so it does not depend on the
                    ' display culture. If the text holds no valid date, the placeholder becomes
                    ' empty.
                    If Not String.IsNullOrEmpty(tmpControl.Text) AndAlso
                        Not String.IsNullOrEmpty(tmpControl.Tag) Then
                        FilterString &= tmpControl.Tag.replace(PLACEHOLDER_TEXT, If(tmpControl.SelectedDate Is Nothing, "", tmpControl.SelectedDate.Value.ToString("yyyy-MM-ddTHH:mm:ss.fff"))) & ", "
                        Exit Sub
                    End If
                ElseIf parentElement.GetType().Equals(GetType(ComboBox)) Then
                    Dim tmpControl As ComboBox = CType(parentElement, ComboBox)
                    If Not IsNothing(tmpControl.SelectedValue) Then
                        ' When the selected value is a string, the box's display Text is inserted,
                        ' not the value; when the selected item is an ObjectType, its typeText is
                        ' inserted.
                        If TypeOf tmpControl.SelectedValue Is String AndAlso
                           Not String.IsNullOrEmpty(tmpControl.SelectedValue) AndAlso
                           Not String.IsNullOrEmpty(tmpControl.Tag) Then

                            FilterString &= fillPlaceholder(tmpControl.Tag, tmpControl.Text) & ", "
                            Exit Sub
                        ElseIf TypeOf (tmpControl.SelectedItem) Is ObjectType Then
                            Dim tmpObj As ObjectType = CType(tmpControl.SelectedValue, ObjectType)
                            FilterString &= fillPlaceholder(tmpControl.Tag, tmpObj.typeText) & ", "
                            Exit Sub
                        End If
                    End If
                ElseIf parentElement.GetType().Equals(GetType(TextBox)) Then
                    Dim tmpControl As TextBox = CType(parentElement, TextBox)
                    ' Whitespace and the hint text count as empty. For unquoted templates a comma
                    ' becomes a point, and the cleaned text is written back into the box before
                    ' filling, so "1,5" is sent as 1.5.
                    If Not String.IsNullOrWhiteSpace(tmpControl.Text) AndAlso tmpControl.Text <> "Suchbegriff eingeben" AndAlso
                        Not String.IsNullOrEmpty(tmpControl.Tag) Then
                        tmpControl.Text = If(CStr(tmpControl.Tag).Contains("'" & PLACEHOLDER_TEXT & "'"), tmpControl.Text, tmpControl.Text.Replace(",", ".")).Trim
                        FilterString &= fillPlaceholder(tmpControl.Tag, tmpControl.Text) & ", "
                        Exit Sub
                    End If
                End If
            End If
        End If
    End Sub

#End Region


#Region "Lowlevel Handling"

    ''' <summary>
    ''' Inserts a filter value into a filter template as a SQL literal.
    ''' </summary>
    Private Function fillPlaceholder(ByVal template As String, ByVal value As String) As String
        ' A null value counts as empty. A quoted template gets the text with each single quote
        ' doubled, so "@Name = '{TEXT}'" with O'Neil gives "@Name = 'O''Neil'".
        Dim text As String = If(value, "")
        If template.Contains("'" & PLACEHOLDER_TEXT & "'") Then
            Return template.Replace(PLACEHOLDER_TEXT, text.Replace("'", "''"))
        End If
        Dim number As Decimal
        ' NumberStyles.Number under the invariant culture accepts "," as a thousands separator, so
        ' "1,5" would parse as 15. This is why callers turn a comma into a point for unquoted templates, so
        ' "1,5" arrives as "1.5" and gives 1.5.
        If Decimal.TryParse(text, NumberStyles.Number, CultureInfo.InvariantCulture, number) Then
            ' An unquoted template gets the parsed decimal in invariant form, so "@Qty = {TEXT}"
            ' with "1.50" gives "@Qty = 1.50", since Decimal keeps its scale.
            Return template.Replace(PLACEHOLDER_TEXT, number.ToString(CultureInfo.InvariantCulture))
        End If
        ' Text that does not parse is quoted and escaped instead, so "@Qty = {TEXT}" with "abc"
        ' gives "@Qty = 'abc'".
        Return template.Replace(PLACEHOLDER_TEXT, "'" & text.Replace("'", "''") & "'")
    End Function

    Private Function getTableTranslationAndTooltip(viewList As List(Of String)) As DataSet
        Dim result As New DataSet()

        ' Runs two queries into one DataSet: MS_Description properties into table TB_DESCRIPTION
        ' and MS_Tooltip properties into TB_TOOLTIP, with each row holding the object name as
        ' TABLE_NAME and the text as COL_TRANSLATION. The items of viewList must already be
        ' quoted, since they are joined straight into the IN list.
        DataBaseManager.DBtoDataSet("SELECT [major_id],[value] as [" & COL_TRANSLATION & "] ,t.name as [TABLE_NAME] FROM [GalveToDB].[sys].[extended_properties] as ext " _
           & " LEFT JOIN sysobjects t on t.id = ext.major_id " _
           & " WHERE ext.name ='MS_Description' " _
           & " AND t.name in (" & String.Join(",", viewList) & ")", TB_DESCRIPTION,
           GalveToConfig.RootNameSpace, GalveToConfig.ConnectionString, result, True, IsolationLevel.ReadCommitted)
        DataBaseManager.DBtoDataSet("SELECT [major_id],[value] as [" & COL_TRANSLATION & "] ,t.name as [TABLE_NAME] FROM [GalveToDB].[sys].[extended_properties] as ext " _
           & " LEFT JOIN sysobjects t on t.id = ext.major_id " _
           & " WHERE ext.name ='MS_Tooltip' " _
           & " AND t.name in (" & String.Join(",", viewList) & ")", TB_TOOLTIP,
           GalveToConfig.RootNameSpace, GalveToConfig.ConnectionString, result, True, IsolationLevel.ReadCommitted)

        Return result

    End Function


    ''' <summary>
    ''' Liest die Datenbankstatistiken.
    ''' </summary>
    Private Sub readDatabaseStatistics()
        Try
            statisticsGroupTviList.Clear()
            'Statistics.  
            'Register Event
            Dim resourceList As List(Of ACLs.ACLResource) = ACLs.ACLManager.ACLResourceList(L0RootNameSpace, False)
            ' True when any ACL resource name starts with the Statistics tag name and an
            ' underscore. Only then are prefixed views checked per type; otherwise all views stay
            ' enabled.
            Dim hasTagSubset As Boolean = resourceList.Any(Function(x) x.name.StartsWith($"{ACLs.ACLResource.TagResource.Statistics.ToString}_"))

            If Not Me.tviDatabaseStatistics.IsExpanded Then
                Me.tviDatabaseStatistics.IsExpanded = True
            End If

            ' The tree is rebuilt only when empty, and hideFilters first collapses the filter
            ' panels and empties the order-by list of any previous view.
            If Me.tviDatabaseStatistics.Items.Count = 0 Then
                hideFilters()
                Me.tviDatabaseStatistics.Items.Clear()
                'Get Statistics list
                Dim dtTables = DataBaseManager.getTableList(GalveToConfig.ConnectionString)
                If Not IsNothing(dtTables) Then
                    ' Views of the stat schema, with names quoted for the description lookup and
                    ' unquoted again inside the loop.
                    Dim viewNames = (From row In dtTables.Select($"TABLE_TYPE = 'View' AND TABLE_SCHEMA = '{DataBaseManager.DBScheme.stat.ToString}'") Select "'" & row("TABLE_NAME") & "'").Cast(Of String)().ToList()

                    Dim tableDescription As DataSet = getTableTranslationAndTooltip(viewNames)

                    For Each viewNameOrig In viewNames
                        Dim viewName = viewNameOrig.Replace("'", "")
                        ' The text before the first underscore sets the group and the permission
                        ' type: "Offers_Open" goes under the Offers group, and a name without an
                        ' underscore stays at the root.
                        Dim fileType = If(viewName.Contains("_"), viewName.Substring(0, viewName.IndexOf("_")), "")
                        Dim toAdd As New TreeViewItem With {
                                .Tag = tagViewPrefix & "." & viewName,
                                .Header = viewName,
                                .MinHeight = 25,
                                .VerticalAlignment = Windows.VerticalAlignment.Center,
                                .VerticalContentAlignment = Windows.VerticalAlignment.Center,
                                .FontWeight = FontWeights.Regular
                            }

                        If Not IsNothing(tableDescription) AndAlso tableDescription.Tables.Count > 0 Then
                            'Get and Apply TranslationText
                            If tableDescription.Tables.Contains(TB_DESCRIPTION) Then
                                Dim translationRows As DataRow() = tableDescription.Tables.Item(TB_DESCRIPTION).Select($"TABLE_NAME = '{viewName}'")
                                If translationRows.Count >= 1 Then
                                    'apply first translation
                                    toAdd.Header = translationRows.First.Item(COL_TRANSLATION)
                                End If
                            End If

                            'Get and Apply ToolTipText
                            If tableDescription.Tables.Contains(TB_TOOLTIP) Then
                                Dim translationRows As DataRow() = tableDescription.Tables.Item(TB_TOOLTIP).Select($"TABLE_NAME = '{viewName}'")
                                If translationRows.Count >= 1 Then
                                    'apply first translation
                                    toAdd.ToolTip = translationRows.First.Item(COL_TRANSLATION)
                                End If
                            End If
                        End If

                        If fileType <> "" Then
                            If hasTagSubset Then
                                ' The permission name is the Statistics tag name, an underscore
                                ' and the type; a denial skips the selection handler and disables
                                ' the item.
                                If Not ACLControl.ACLController.IsGranted(ACLs.ACLOperation.ACLOperationType.Read, $"{ACLs.ACLResource.TagResource.Statistics.ToString}_{fileType}", GalveToConfig.RootNameSpace) Then
                                    GoTo forbidenRead
                                End If
                            End If
                        End If

                        ' This debug line also appears when no permission check ran because
                        ' hasTagSubset is False.
                        If fileType <> "" Then
                            LogManager.logDebug($"Read permissions to Statistics with Tag '{fileType}' granted.", True)
                        End If
                        AddHandler toAdd.Selected, AddressOf treeViewItemSelected

                        GoTo allowedRead

forbidenRead:
                        LogManager.logDebug($"Read permissions to Statistics with Tag '{fileType}' denied.", True)
                        toAdd.IsEnabled = False

allowedRead:

                        If fileType = "" Then
                            Me.tviDatabaseStatistics.Items.Add(toAdd)
                        Else
                            Dim groupTvi As TreeViewItem = Nothing
                            For Each stat In statisticsGroupTviList
                                If stat.Tag = tagViewPrefix & "." & fileType Then
                                    groupTvi = stat
                                    Exit For
                                End If
                            Next


                            ' The group item is created once per type and then found again by its
                            ' tag in statisticsGroupTviList, so all views sharing a type end up
                            ' under one node.
                            If IsNothing(groupTvi) Then
                                'Filtergruppen hinzufügen (Auftragsstatistiken und Angebotsstatistiken)
                                groupTvi = New TreeViewItem With {
                                    .Tag = tagViewPrefix & "." & fileType,
                                    .Header = GermanDictionary.translate(fileType) & "-Statistiken",
                                    .Foreground = GlobalBrushes.Dranolor.Blue,
                                    .MinHeight = 25,
                                    .Padding = New Thickness(0, 6, 0, 6),
                                    .VerticalAlignment = Windows.VerticalAlignment.Center,
                                    .FontWeight = FontWeights.Bold,
                                    .VerticalContentAlignment = Windows.VerticalAlignment.Center
                                }

                                ' Mandates and Offers get fixed German group headers instead of
                                ' the dictionary translation plus "-Statistiken".
                                If fileType = "Mandates" Then
                                    groupTvi.Header = "Auftrags-Statistiken"
                                ElseIf fileType = "Offers" Then
                                    groupTvi.Header = "Angebots-Statistiken"
                                End If

                                statisticsGroupTviList.Add(groupTvi)

                                AddHandler groupTvi.Selected, AddressOf toggleExpanded
                                Me.tviDatabaseStatistics.Items.Add(groupTvi)
                            End If
                            groupTvi.Items.Add(toAdd)
                        End If
                    Next

                    ' Sorting goes by Header through each ItemCollection's view, for the root and
                    ' for each group on its own.
                    Me.tviDatabaseStatistics.Items.SortDescriptions.Clear()

                    Me.tviDatabaseStatistics.Items.SortDescriptions.Add(
                        New System.ComponentModel.SortDescription("Header", System.ComponentModel.ListSortDirection.Ascending)
                    )

                    For Each stat In statisticsGroupTviList
                        stat.Items.SortDescriptions.Clear()
                        stat.Items.SortDescriptions.Add(
                        New System.ComponentModel.SortDescription("Header", System.ComponentModel.ListSortDirection.Ascending)
                    )
                    Next

                    If Not Me.tviDatabaseStatistics.IsExpanded Then
                        Me.tviDatabaseStatistics.IsExpanded = True
                    End If

                End If
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Failed to read database views.", True, True)
        End Try
    End Sub

    ''' <summary>
    ''' Clears all Filteroptions in panelFilters.
    ''' </summary>
    Private Sub clearFilters()
        Try
            'Clear Any Filtervalues
            If Me.tviDatabaseStatistics.Items.Count = 0 Then
                hideFilters()
            End If
            filtersToApply.Clear()

            ' Resets every matching filter control in panelFilters to empty or unchecked, and the
            ' limit box to 100 when it is among the text boxes found. Panel visibility stays as it
            ' is.
            Dim controlTypes As Type() = {GetType(TextBox), GetType(DatePicker), GetType(ComboBox), GetType(CheckBox), GetType(RadioButton)}
            For Each ct In controlTypes
                Dim filters As List(Of Object) = VisualTreeHelpers.FindChildren(panelFilters, ct)
                For Each filter As Object In filters
                    If TypeOf (filter) Is TextBox Then
                        ' The limit box is compared by reference so that it gets the default of
                        ' 100 rows, not an empty text.
                        If CObj(txtLimitTopCount).Equals(CObj(filter)) Then
                            CType(filter, TextBox).Text = CStr(100)
                        Else
                            CType(filter, TextBox).Text = ""
                        End If
                    End If

                    If TypeOf (filter) Is DatePicker Then

                        CType(filter, DatePicker).Text = ""
                    End If

                    If TypeOf (filter) Is ComboBox Then
                        CType(filter, ComboBox).Text = ""
                    End If

                    If TypeOf (filter) Is CheckBox Then
                        CType(filter, CheckBox).IsChecked = False
                    End If

                    If TypeOf (filter) Is RadioButton Then
                        CType(filter, RadioButton).IsChecked = False
                    End If

                Next
            Next
        Catch ex As Exception
            LogManager.logDebug("failed in clearfilters: " + ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Laden einer Datenbankstatistik.
    ''' </summary>
    ''' <param name="viewName"></param>
    Private Sub loadDatabaseView(ByVal viewName As String, ByVal viewDescription As String, ByVal doClearFilters As Boolean)
        If Not String.IsNullOrEmpty(viewName) Then
            If viewName.StartsWith(tagViewPrefix) Then
                viewName = viewName.Split("."c).Last
            End If

            If viewDescription.Contains("Ergebnisse") Then
                viewDescription = CStr(viewDescription.Split(":")(0))
            End If

            Try
                'Get Database View  and Bind to DataGridView

                Dim dsResult As New DataSet
                ' The row count comes from a separate COUNT query. Any result other than exactly
                ' one value counts as 0, which keeps the prompt below from appearing.
                Dim intList As List(Of Integer) = ObjectCreationManager.ExecuteCommandAndReturnIDs("SELECT COUNT (*) FROM [" & DataBaseManager.DBScheme.stat.ToString & "]." & viewName, GalveToConfig.RootNameSpace, IsolationLevel.ReadCommitted)

                Dim queryCount As Integer = If(Not IsNothing(intList) AndAlso intList.Count = 1, intList.First, 0)


                'Get Limit
                Dim queryLimit As Integer = 0

                ' On a fresh selection the filters are cleared, which sets the limit to 100. For a
                ' view of at most 500 rows the limit is then emptied, so the whole view loads. A
                ' refresh keeps the limit the user typed.
                If doClearFilters Then 'doClearFilters: true = set filterFields Empty; false (refresh calle) = don't empty filterfields
                    'Clear Filters
                    clearFilters()
                    If queryCount <= 500 Then
                        txtLimitTopCount.Text = String.Empty
                    End If
                End If
                Dim sqlCommand As String
                ' A positive limit wins: with 12000 rows and a limit of 100 the query is "SELECT
                ' TOP (100) * FROM [stat].name".
                If Int32.TryParse(txtLimitTopCount.Text, queryLimit) AndAlso queryLimit > 0 Then
                    sqlCommand = "SELECT TOP (" & CStr(queryLimit) & ") * FROM [" & DataBaseManager.DBScheme.stat.ToString & "]." & viewName
                Else
                    ' Without a limit and with at least thresholdForPrompt rows, the user must
                    ' confirm first. Cancel leaves the grid, the caption and printFilter as they
                    ' were.
                    If queryCount >= thresholdForPrompt AndAlso queryLimit <= 0 Then
                        If MessageBoxResult.Cancel = MessageBox.Show("Es werden bis zu " & CStr(queryCount) & " Datensätze geladen, sind Sie sicher?", "Über " & CStr(thresholdForPrompt) & " Ergebnisse", MessageBoxButton.OKCancel) Then
                            Exit Sub
                        End If
                    End If
                    sqlCommand = "SELECT * FROM [" & DataBaseManager.DBScheme.stat.ToString & "]." & viewName

                    txtLimitTopCount.Text = String.Empty
                End If

                'Apply Filters
                If filtersToApply.Count > 0 Then
                    ' The same joined text is kept as printFilter, so the reports receive the
                    ' filter that produced the grid.
                    sqlCommand &= " WHERE " + String.Join(" AND ", filtersToApply)
                    Me.printFilter = String.Join(" AND ", filtersToApply)
                Else
                    Me.printFilter = ""
                End If

                'Apply OrderBy
                If Not String.IsNullOrEmpty(cboOrderByColumn1.SelectedValue) Then
                    ' The combo box's SelectedValue is appended verbatim, with the direction taken
                    ' from the ascending radio button.
                    sqlCommand &= " ORDER BY " & cboOrderByColumn1.SelectedValue & " " & If(rdioOrderBy1Asc.IsChecked.GetValueOrDefault, "ASC", "DESC")
                Else
                    ' Without a chosen column the view is ordered by its first and second columns,
                    ' both descending.
                    sqlCommand &= " ORDER BY 1 DESC, 2 DESC" 'Datum, Zeit (in db meist das 2te Feld mit Richtiger Spaltenname in der Datenbank)
                End If

                LogManager.logDebug("Load statistics with SQL: " & Environment.NewLine & "  " & sqlCommand)
                DataBaseManager.DBtoDataSet(sqlCommand, viewName,
                                            GalveToConfig.RootNameSpace, GalveToConfig.ConnectionString, dsResult, False, IsolationLevel.ReadCommitted)

                If Not IsNothing(dsResult) AndAlso dsResult.Tables.Count > 0 Then
                    Me.dgDatabaseView.ItemsSource = Nothing
                    Me.dgDatabaseView.ItemsSource = dsResult.Tables(0).DefaultView

                    ' The caption shows the loaded count and, when a limit cut rows, the total:
                    ' "Lager: 100 Ergebnisse von 12000". When the counts are equal, only the count
                    ' is shown.
                    Me.lblCaptionStat.Content = viewDescription & ": " & CStr(dsResult.Tables(0).Rows.Count) & " Ergebnisse" &
                    If(queryCount <> dsResult.Tables(0).Rows.Count, " von " & CStr(queryCount), "")

                    ' The bare view name becomes the grid's tag, which actualizeFilter requires
                    ' and Print and Preview pass as the report name.
                    Me.dgDatabaseView.Tag = viewName

                    Me.dgDatabaseView.Visibility = Windows.Visibility.Visible

                Else
                    Me.lblCaptionStat.Content = "Tabelle " & viewName & " konnte nicht gelesen werden."
                End If


            Catch ex As Exception
                ' Load errors are only logged at debug level, and the previous grid content
                ' remains.
                LogManager.logDebug("Failed to show database view: " + viewName & Environment.NewLine & ex.Message)
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Hide all filters.
    ''' </summary>
    Private Sub hideFilters()
        For Each filter As Object In panelFilters.Children
            If TypeOf (filter) Is StackPanel Then
                CType(filter, StackPanel).Visibility = Windows.Visibility.Collapsed
            End If
        Next
        ' Reassigning the cleared dictionary and dropping the selection empties the order-by list,
        ' so loadDatabaseView uses the default order until a column is chosen again.
        Me.dictOrderByColumns.Clear()
        Me.cboOrderByColumn1.ItemsSource = dictOrderByColumns
        Me.cboOrderByColumn1.SelectedItem = Nothing


        'Hide Actualize Button
        btnActualize.Visibility = Windows.Visibility.Hidden

        'Hide Clear Filters Button
        Me.btnClearFilters.Visibility = Windows.Visibility.Hidden
    End Sub

    Private Sub onAutoGeneratingColumn(ByVal sender As Object, ByVal e As DataGridAutoGeneratingColumnEventArgs)
        Try
            ' Only text columns are styled; other generated columns, such as check boxes for
            ' Boolean values, keep the default look.
            Dim col As DataGridTextColumn = TryCast(e.Column, DataGridTextColumn)
            If IsNothing(col) Then
                Exit Sub
            End If

            ' Headers are still the raw column names at this point, so a name ending in "time"
            ' shows date and time, and other dates show the date only. The "/" is replaced by the
            ' current culture's date separator.
            If e.PropertyType = GetType(DateTime) Then
                'Datum ohne Uhrzeit
                If col.Header.ToString.ToLower.EndsWith("time") Then
                    col.Binding.StringFormat = "dd/MM/yyyy HH:mm"

                Else
                    col.Binding.StringFormat = "dd/MM/yyyy"

                End If
                col.CellStyle = Me.styleLeft
                'Int-Spalten rechts ausrichten
            ElseIf (e.PropertyType = GetType(Integer) Or e.PropertyType = GetType(Nullable(Of Integer))) Then
                col.CellStyle = Me.styleRight
                'Decimal-Spalten rechts ausrichten
            ElseIf (e.PropertyType = GetType(Decimal)) Then

                ' A decimal whose header names a quantity, such as stockAmount or weight, gets N2
                ' and skips the percent and price checks below.
                If Not IsNothing(col.Header) Then
                    If col.Header.ToString.ToLower.Contains("stock") OrElse col.Header.ToString.ToLower.Contains("amount") _
                    OrElse col.Header.ToString.ToLower.Contains("quantity") OrElse col.Header.ToString.ToLower.Contains("weight") _
                    OrElse col.Header.ToString.ToLower.Contains("index") OrElse col.Header.ToString.ToLower.Contains("shippingunit") _
                    OrElse col.Header.ToString.ToLower.Contains("counted") Then
                        col.Binding.StringFormat = "N2"
                        GoTo formatApplied
                    End If
                End If

                If col.Header.ToString.ToLower.Contains("percentage") OrElse col.Header.ToString.ToLower.Contains("prozent") Then
                    ' The escaped % prints as a literal sign without multiplying by 100 and with
                    ' no decimals, so 12.4 shows as 12%.
                    col.Binding.StringFormat = "{0:#\%}"


                ElseIf col.Header.ToString.ToLower.Contains("price") OrElse col.Header.ToString.ToLower.Contains("cost") Then
                    ' C2 formats with the current culture's currency symbol and two decimals;
                    ' other decimals fall through to N2.
                    col.Binding.StringFormat = "C2"
                Else
                    col.Binding.StringFormat = "N2"
                End If

formatApplied:
                col.CellStyle = Me.styleRight
            Else
                col.CellStyle = Me.styleLeft
                ' Strings and any other types are left-aligned and limited to 300 wide, so long
                ' text does not stretch the grid.
                col.MaxWidth = 300

            End If

        Catch ex As Exception
            LogManager.logError(ex, "Failed setting string format for column " & e.Column.Header.ToString(), True, True)
        End Try
    End Sub

    ''' <summary>
    ''' Eventhandler, der aufgerufen wird nachdem alle Spalten im DataGridView erstellt wurden.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub onColumnsGenerated(sender As Object, e As EventArgs)
        Try
            If TypeOf sender Is DataGrid Then
                ' Filter panels are hidden first and then shown again per column, so after the
                ' loop exactly the panels matching some column are visible.
                Dim dg As RBCDataGrid = CType(sender, RBCDataGrid)
                'Alle Filter-Controls zunächst ausblenden
                hideFilters()
                'Filter anzeigen, die vorhanden sind. Filtername = ColumnName
                Dim filterFound As Boolean = False ' für Vorkommnisse von Ranges Filter auf verschiedene Spalten würde diese Variable nicht deren Existenz verweigern
                ' sondern Anzahl der Filter
                For Each col In dg.Columns
                    For Each filter As Object In panelFilters.Children
                        If TypeOf filter Is StackPanel Then
                            ' A panel is shown when its tag is empty, equals the column name
                            ' case-insensitively, or is OrderBy; filterFound then turns on the
                            ' refresh button.
                            If String.IsNullOrEmpty(CType(filter, StackPanel).Tag.ToString) OrElse CType(filter, StackPanel).Tag.ToString.ToUpper.Equals(col.Header.ToString.ToUpper) OrElse CType(filter, StackPanel).Tag.ToString.ToUpper.Equals("OrderBy".ToUpper) Then
                                CType(filter, StackPanel).Visibility = Windows.Visibility.Visible
                                filterFound = True
                            End If
                        End If
                    Next

                    Try
                        ' The key is the raw column name and the value its translation. Add throws
                        ' for a column name already present, and the empty Catch then skips that
                        ' entry and the binding refresh.
                        dictOrderByColumns.Add(col.Header, GermanDictionary.translate(col.Header.ToString))
                        refreshBinding()
                    Catch ex As Exception
                    End Try
                    ' The header is translated only after the raw name has been recorded;
                    ' SortMemberPath keeps the raw name, which adaptRibbonMenu uses for matching.
                    col.Header = GermanDictionary.translate(col.Header.ToString)
                    'Replace Euro with Euro sign, Replace only Header no binding
                    If col.Header.ToString.Contains(".Euro") Then
                        ' A translated header containing ".Euro" shows a euro sign instead, for
                        ' example "Preis.Euro" becomes "Preis €".
                        col.Header = CType(col.Header.ToString, String).Replace(".Euro", " €")
                    End If

                    'Replace '..' (display in header on later translation) with '/', Replace only Header no binding
                    If col.Header.ToString.Contains("..") Then
                        LogManager.logDebug("Replacing header " & col.Header.ToString & " -> " & col.Header.ToString.Replace("..", "/"))
                        ' ".." in a header shows as "/"; the binding still uses the original
                        ' column name.
                        col.Header = CType(col.Header.ToString, String).Replace("..", "/")
                    End If
                Next

                adaptRibbonMenu()

                ' The refresh button appears only when some filter panel matched; the clear button
                ' always appears once columns exist.
                btnActualize.Visibility = If(filterFound, Windows.Visibility.Visible, Windows.Visibility.Collapsed)
                Me.btnClearFilters.Visibility = Windows.Visibility.Visible
            End If

        Catch ex As Exception
            LogManager.logError(ex, "Failed in onColumnsGenerated", True, True)
        End Try
    End Sub
    ''' <summary>
    ''' Display disabled ribbon buttons and update their visibiltity
    ''' </summary>
    Protected Overridable Sub adaptRibbonMenu()
        Try
            ' Nothing is adapted while the tab is hidden, because the IsVisible checks below would
            ' then hide all open buttons.
            If Not Me.IsVisible Then
                Exit Sub
            End If

            Dim noGrid As Boolean = False
            Dim contextDG As DataGrid = Nothing
            ' When both grids are visible, the procedure grid decides.
            If Me.dgDatabaseView.IsVisible Then
                contextDG = Me.dgDatabaseView
            End If
            If Me.dgDatabaseViewProc.IsVisible Then
                contextDG = Me.dgDatabaseViewProc
            End If

            If IsNothing(contextDG) OrElse Not contextDG.IsVisible OrElse contextDG.Columns.Count = 0 Then
                noGrid = True
            End If

            ' Only buttons whose type name starts with "open", apart from OpenWebsite, are
            ' changed: each is first collapsed and then shown if the current data holds an ID it
            ' can open.
            For Each rbBut As RibbonButtonDranoLor In Me.RibbonButtons("Statistics") 'get all Ribbonbuttons, that are assigned to this TabPage
                If Not IsNothing(rbBut.RibbonButtonType) Then

                    If rbBut.RibbonButtonType.ToString.ToLower.StartsWith("open") AndAlso Not rbBut.RibbonButtonType = ButtonTypeDranolor.OpenWebsite Then
                        rbBut.Visibility = Windows.Visibility.Collapsed
                        If Not noGrid Then
                            ' With the filter panel visible, the visible filter panel tags decide;
                            ' otherwise the grid's columns are checked below.
                            If Not IsNothing(panelFilters) AndAlso panelFilters.IsVisible Then

                                For Each filter As Object In panelFilters.Children
                                    If TypeOf filter Is StackPanel AndAlso CType(filter, Panel).IsVisible AndAlso Not String.IsNullOrEmpty(CType(filter, StackPanel).Tag.ToString) Then

                                        Dim stackPanelTag As String = CType(filter, Panel).Tag

                                        ' The type name without "Open" plus "ID" must equal the
                                        ' tag ignoring case, so OpenArticle matches "articleID".
                                        ' Stock locations, article numbers and plates also match
                                        ' their explicit tags.
                                        If (rbBut.RibbonButtonType.ToString.Replace("Open", "") & "ID").ToLower = stackPanelTag.ToLower Then
                                            rbBut.Visibility = Windows.Visibility.Visible
                                            Exit For
                                        ElseIf rbBut.RibbonButtonType = ButtonTypeDranolor.OpenStockLocation _
                                                AndAlso stackPanelTag.ToLower = "StockLocationID".ToLower Then
                                            rbBut.Visibility = Windows.Visibility.Visible
                                            Exit For
                                        ElseIf rbBut.RibbonButtonType = ButtonTypeDranolor.OpenArticle _
                                                AndAlso stackPanelTag.ToLower = "ArticleNo".ToLower Then
                                            rbBut.Visibility = Windows.Visibility.Visible
                                            Exit For
                                        ElseIf rbBut.RibbonButtonType = ButtonTypeDranolor.OpenPlate _
                                                AndAlso stackPanelTag.ToLower = "plateID".ToLower Then
                                            rbBut.Visibility = Windows.Visibility.Visible
                                            Exit For
                                        End If
                                    End If

                                Next
                            Else
                                ' SortMemberPath is the raw column name even after the header has
                                ' been translated; OpenArticle also accepts an ArticleNo column.
                                For Each col As DataGridColumn In contextDG.Columns
                                    If Not IsNothing(col.SortMemberPath) Then
                                        If (rbBut.RibbonButtonType.ToString.Replace("Open", "") & "ID").ToLower = col.SortMemberPath.ToLower Then
                                            LogManager.logDebug("Displaying open-button for filter: " & col.SortMemberPath)
                                            rbBut.Visibility = Windows.Visibility.Visible
                                            Exit For

                                        ElseIf rbBut.RibbonButtonType = ButtonTypeDranolor.OpenArticle _
                                                AndAlso col.SortMemberPath.ToLower = "ArticleNo".ToLower Then
                                            LogManager.logDebug("Displaying open-button for filter: " & col.SortMemberPath)
                                            rbBut.Visibility = Windows.Visibility.Visible
                                            Exit For
                                        End If
                                    End If
                                Next

                            End If
                        End If
                    End If

                End If
            Next
        Catch ex As Exception
            LogManager.logError(ex, "Failed adapting link ribbonbuttons.", True)
        End Try
    End Sub

    Protected Overridable Sub refreshBinding()
        Try
            If Not IsNothing(Me.cboOrderByColumn1) Then
                ' The order-by items are a plain Dictionary, which raises no change notifications,
                ' so the items view is refreshed by hand after each Add.
                Me.cboOrderByColumn1.Items.Refresh()
                Dim expr As BindingExpression = Me.cboOrderByColumn1.GetBindingExpression(ItemsControl.ItemsSourceProperty)
                If Not IsNothing(expr) Then
                    expr.UpdateTarget()
                End If
            Else
                Throw New Exception("refreshBinding: cboOrderByColumn1 Property not set")
            End If

        Catch ex As Exception
            LogManager.logError(ex, "Failed to refresh binding.", True)
        End Try
    End Sub

    ''' <summary>
    ''' Aktualisieren des angezeigten Filters.
    ''' </summary>
    Private Sub actualizeFilter()
        Try
            ' Rebuilds filtersToApply from the current filter controls and reloads the view under
            ' its stored tag; without a loaded view nothing happens.
            If Not IsNothing(dgDatabaseView) AndAlso Not IsNothing(dgDatabaseView.Tag) Then
                filtersToApply.Clear()
                For Each pan In panelFilters.Children
                    ' Only panels with a tag are read, and only visible controls in them, so
                    ' panels collapsed for columns the view lacks do not filter; labels and the
                    ' order-by combo are skipped.
                    If TypeOf pan Is StackPanel AndAlso Not String.IsNullOrEmpty(CType(pan, Panel).Tag) Then
                        For Each fi In CType(pan, StackPanel).Children
                            If CType(fi, UIElement).IsVisible _
                                AndAlso Not TypeOf fi Is Label _
                                AndAlso Not fi Is Me.cboOrderByColumn1 Then
                                If TypeOf fi Is TextBox AndAlso Not String.IsNullOrEmpty(CType(fi, TextBox).Tag) Then
                                    If Not String.IsNullOrWhiteSpace(CType(fi, TextBox).Text) Then
                                        CType(fi, TextBox).Text = If(CStr(CType(fi, TextBox).Tag).Contains("'" & PLACEHOLDER_TEXT & "'"), CType(fi, TextBox).Text, CType(fi, TextBox).Text.Replace(",", ".")).Trim
                                        ' Reads the cleaned text written back to the box, with a
                                        ' comma already turned into a point for unquoted templates.
                                        filtersToApply.Add(fillPlaceholder(CType(fi, TextBox).Tag, CType(fi, TextBox).Text))
                                    Else
                                        CType(fi, TextBox).Text = ""
                                    End If
                                ElseIf TypeOf fi Is DatePicker AndAlso Not String.IsNullOrWhiteSpace(CType(fi, DatePicker).Text) _
                                    AndAlso Not String.IsNullOrEmpty(CType(fi, DatePicker).Tag) Then
                                    ' A date picker contributes its display Text, which follows
                                    ' the current culture, while the procedure path uses
                                    ' SelectedDate in a fixed format.
                                    filtersToApply.Add(fillPlaceholder(CType(fi, DatePicker).Tag,
                                            CType(fi, DatePicker).Text))
                                ElseIf TypeOf fi Is ComboBox AndAlso Not String.IsNullOrWhiteSpace(CType(fi, ComboBox).Text) _
                                    AndAlso Not String.IsNullOrEmpty(CType(fi, ComboBox).Tag) Then
                                    filtersToApply.Add(fillPlaceholder(CType(fi, ComboBox).Tag, CType(fi, ComboBox).Text))
                                Else
                                    ' Checked check boxes and radio buttons add their tag exactly
                                    ' as it is, without placeholder filling; unchecked ones add
                                    ' nothing.
                                    If If(GetType(Primitives.ToggleButton).IsAssignableFrom(fi.GetType), CType(fi, Primitives.ToggleButton).IsChecked, False) AndAlso
                                        Not String.IsNullOrEmpty(CType(fi, Primitives.ToggleButton).Tag) Then

                                        filtersToApply.Add(CType(fi, Primitives.ToggleButton).Tag)
                                    End If
                                End If
                            End If
                        Next
                    End If
                Next
                LogManager.logDebug("Filters that will be applied: " + String.Join(" AND ", filtersToApply))

                ' The reload keeps the filter values, the typed limit and the ordering. The
                ' caption passed in still holds the count, which loadDatabaseView strips.
                loadDatabaseView(dgDatabaseView.Tag, Me.lblCaptionStat.Content, doClearFilters:=False) 'No ClearFilters

            End If
        Catch ex As Exception
            LogManager.logError(ex, "Statistik aktualisieren fehlgeschlagen.", True)
        End Try
    End Sub
    Private Sub toggleExpanded(sender As Object, e As EventArgs)
        If Not Me.IsVisible Then
            Exit Sub
        End If

        ' Reacts only to tree items with a tag and children, so an empty group is left as it is.
        If Not IsNothing(sender) AndAlso TypeOf sender Is TreeViewItem AndAlso Not String.IsNullOrEmpty(sender.Tag) Then
            If CType(sender, TreeViewItem).Items.Count > 0 Then
                ' IsSelected is True while the item handles its own Selected event, so selecting a
                ' group expands it.
                CType(sender, TreeViewItem).IsExpanded = CType(sender, TreeViewItem).IsSelected
            End If
        End If

    End Sub
    Private Sub treeViewItemSelected(sender As Object, eventA As RoutedEventArgs)

        Try

            If Not Me.IsVisible Then
                Exit Sub
            End If
            If eventA.Handled Then
                Exit Sub
            End If

            If Not IsNothing(sender) AndAlso TypeOf (sender) Is TreeViewItem AndAlso Not String.IsNullOrEmpty(sender.Tag) Then
                ' Marking the event handled stops the bubbling Selected event from reaching parent
                ' handlers registered without handled events, such as toggleExpanded on the group
                ' and handleTreeViewSelectionChanged on the procedures root.
                eventA.Handled = True
                ' The tag prefix decides between loading a view with cleared filters and preparing
                ' a procedure's parameter panel.
                If sender.tag.contains(tagViewPrefix) Then
                    loadDatabaseView(sender.Tag, sender.header, doClearFilters:=True) 'DoClearFilter
                ElseIf sender.tag.contains(tagProcedurePrefix) Then
                    ' The procedure waits with a placeholder caption and its tag stored on the
                    ' grid; it runs when Enter is pressed in a parameter box.
                    Me.lblCaptionProc.Content = sender.header & ": Noch nicht ausgeführt, 0 Ergebnisse"
                    Me.dgDatabaseViewProc.Tag = sender.tag
                    createParameterFilters(Me.dgDatabaseViewProc.Tag)
                End If

                ' Resets the weights in both trees: groups are bold, their children and ungrouped
                ' items regular, and then the selected item is made bold.
                For Each treeView In {Me.tviDatabaseStatistics, Me.tviDatabaseExecutables}
                    For Each child In treeView.Items
                        If TypeOf (child) Is TreeViewItem Then
                            Dim items As TreeViewItem = CType(child, TreeViewItem)
                            If items.Items.Count = 0 Then
                                items.FontWeight = Windows.FontWeights.Regular
                            Else
                                items.FontWeight = Windows.FontWeights.Bold
                                For Each child2 In items.Items
                                    If TypeOf (child2) Is TreeViewItem Then
                                        CType(child2, TreeViewItem).FontWeight = Windows.FontWeights.Regular
                                    End If

                                Next
                            End If

                        End If

                    Next
                Next
                CType(sender, TreeViewItem).FontWeight = FontWeights.Bold
            End If
            adaptRibbonMenu()
            eventA.Handled = True
        Catch ex As Exception
            LogManager.logError(ex, "Failed in Treeviewitem.Selected.", True)
        End Try
    End Sub


    Private Sub treeMenu_SelectedItemChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Object)) Handles treeMenu.SelectedItemChanged
        Try

            'Load
            If Not IsNothing(Me.treeMenu.SelectedItem) Then
                ' The selected tree item's tag decides which content tab DisplayPanel shows.
                DisplayPanel(CType(Me.treeMenu.SelectedItem, TreeViewItem).Tag)
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Failed to select Item", True, True)
        End Try
    End Sub

    Private Sub initializeTreeHandling()
    End Sub

    Private Sub DisplayPanel(ByVal tag As String)
        If Not String.IsNullOrEmpty(tag) Then
            ' Any view or procedure tag is reduced to its prefix, so
            ' "Statistics.Views.Mandates_Open" selects the tab tagged "Statistics.Views".
            If tag.StartsWith(tagViewPrefix) Then
                tag = tagViewPrefix
            End If
            If tag.StartsWith(tagProcedurePrefix) Then
                tag = tagProcedurePrefix
            End If
            Me.gridDisplayContent.Visibility = Windows.Visibility.Visible
            For Each ti As TabItem In Me.tabctrlMenuContent.Items

                ' A tab matches by its own Tag or by the Tag of the Grid it holds; the first match
                ' is selected.
                If (Not String.IsNullOrEmpty(ti.Tag) AndAlso ti.Tag.Equals(tag)) OrElse (TypeOf (ti.Content) Is Grid AndAlso CType(ti.Content, Grid).Tag.Equals(tag)) Then
                    Me.tabctrlMenuContent.SelectedItem = ti
                    Exit For
                End If

            Next
        End If
    End Sub
#End Region

    Private Sub dgDatabaseView_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles dgDatabaseView.IsVisibleChanged
        ' When the view grid hides, the open buttons are recalculated, which may switch them over
        ' to the procedure grid.
        If Not dgDatabaseView.IsVisible Then
            adaptRibbonMenu()
        End If
    End Sub

    Private Sub btnClearFilters_Click(sender As Object, e As RoutedEventArgs) Handles btnClearFilters.Click
        ' Clearing sets the limit to 100, and the reload keeps it because actualizeFilter loads
        ' without clearing, so the view reloads unfiltered with at most 100 rows.
        clearFilters()
        actualizeFilter()
    End Sub

End Class
