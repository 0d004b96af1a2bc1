' Shows an information tab with the current user, operating system, product and version data,
' database status, clock offset to the server, system messages and fixed value ranges, and lets
' that text be copied or mailed. Loading fills the labels through refreshContent, and a shared
' ACL-initialized event triggers a second fill once access control becomes ready. Unloading drops
' that subscription. displayedData walks the info grid to rebuild the shown text for the clipboard
' and mail actions, and ribbon buttons are routed to the same actions.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Automation.Peers
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports System.Windows.Threading
Imports GalveTo.ACLs
Imports GalveTo.Configs
Imports GalveTo.DBs
Imports GalveTo.HelperClasses

Public Class UCTabInfo : Inherits L0BasicTabContent
    Public Overrides ReadOnly Property L0RootNameSpace As String = Nothing
    ''' <summary>
    ''' Read once when the control is created; every ACL, config and database lookup in this class
    ''' uses this namespace.
    ''' </summary>
    Private ReadOnly Property defaultRootNameSpace As String = ObjectCreationManager.defaultRootNameSpace

    Private Delegate Sub loadGUIContextDelegate()
    ''' <summary>
    ''' Kept in a field so one delegate instance is used for both subscribing to and unsubscribing
    ''' from the shared event.
    ''' </summary>
    Private ReadOnly aclInitializedHandler As ACLManager.ACLInitializedEventHandler = AddressOf refreshContent

    Public Sub New()
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
    End Sub

    Private Sub Me_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' If access control is not ready yet, the content is filled with a placeholder user now
        ' and refreshed again when the event fires.
        If ACLManager.isACLInitialized(defaultRootNameSpace) Then
            refreshContent()
        Else
            ' Removing first keeps repeated Loaded events from stacking several subscriptions that
            ' would each refresh the tab.
            RemoveHandler ACLManager.ACLInitialized, aclInitializedHandler
            AddHandler ACLManager.ACLInitialized, aclInitializedHandler
            refreshContent()
        End If
    End Sub

    Private Sub Me_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        ' Detaching here stops the shared event from refreshing a control that is no longer shown
        ' and from keeping a reference to it.
        RemoveHandler ACLManager.ACLInitialized, aclInitializedHandler
    End Sub

    Protected Overrides Sub refreshContent()
        ' The ACL event may be raised off the UI thread, so the call is re-run synchronously on
        ' the dispatcher and this invocation ends.
        If Not Me.Dispatcher.CheckAccess() Then
            Try
                Me.Dispatcher.Invoke(New loadGUIContextDelegate(AddressOf refreshContent), DispatcherPriority.Normal)
            Catch tiex As System.Threading.ThreadInterruptedException

            End Try
            Exit Sub
        End If

        Try
            Dim currentNameSpace As String = defaultRootNameSpace
            If ACLManager.isACLInitialized(currentNameSpace) Then
                Dim cur = ACLManager.getCurrentUser(currentNameSpace)
                lblUsername.Content = cur.userInfo
            Else
                lblUsername.Content = "<Nicht initialisiert> (erneut öffnen)"
            End If

            lblOS.Content = My.Computer.Info.OSFullName & " " & My.Computer.Info.OSPlatform & " - " & My.Computer.Info.OSVersion
            lblProductData.Content = My.Application.Info.ProductName.ToString & " " & My.Application.Info.Trademark.ToString & " | " & My.Application.Info.CompanyName.ToString & " | " & Environment.NewLine & My.Application.Info.Copyright.ToString
            lblVersion.Content = My.Application.Info.Version.ToString

            Dim c As IConfig = ConfigManager.getConfig(currentNameSpace)
            Dim isOnline As Boolean = DataBaseManager.isDBOnline(c.IWiWaConnectionString)
            ' Taken as an absolute value, so a server clock that is ahead and one that is behind
            ' are treated the same.
            Dim timedif As Integer = Math.Abs(DataBaseManager.getServerTimeDifferenceInSeconds(currentNameSpace))

            Dim timedifText As String
            lblServertime.Foreground = Brushes.Black
            ' A gap of at most one second counts as in sync, and above 120 seconds it is shown in
            ' minutes. For example, 90 gives "90 Sekunden" and 150 gives 150/60 = 2.5, which
            ' Math.Round rounds to even, giving "2 Minuten". Any gap above one second turns the
            ' text to the invalid colour.
            If Not isOnline OrElse IsNothing(timedif) Then
                timedifText = "-"
            ElseIf timedif <= 1 Then
                timedifText = DateTime.Now.ToLocalTime.ToString & " (synchron)"
            ElseIf timedif > 120 Then
                lblServertime.Foreground = GlobalBrushes.Dranolor.Text.Invalid
                timedifText = "Zeitdifferenz: " & Math.Round(Math.Abs(timedif / 60)) & " Minuten"
            Else
                lblServertime.Foreground = GlobalBrushes.Dranolor.Text.Invalid
                timedifText = "Zeitdifferenz: " & Math.Round(Math.Abs(timedif)) & " Sekunden"
            End If

            lblDatabase.Content = DataBaseManager.DBName(c.IWiWaConnectionString) & " (" & If(Not isOnline, "offline", "online") & ") "
            lblServertime.Content = timedifText
            tbVersionInfo.Text = SystemOptionsManager.SystemMessage
            tbVersionHistory.Text = SystemOptionsManager.SystemMessageHistory

            ' Fixed limits are shown as display values and are not read from configuration.
            lblPlateLengthsMin.Content = 0
            lblPlateSizeXMax.Content = 40000
            lblPlateSizeYMax.Content = 2500
            lblPlateSizeZMax.Content = 800

            lblMaterialTypePriceMin.Content = 0
            lblMaterialTypePriceMax.Content = 25000
            lblDensityMin.Content = 0
            lblDensityMax.Content = 100
            lblCapacityMin.Content = 0
            lblCapacityMax.Content = 100000


        Catch ex As Exception
            LogManager.logError(ex, "Failed to refresh Tab Info", True, True)

        End Try

    End Sub

    Private Sub grpKeyCombos_loaded(sender As Object, e As RoutedEventArgs) Handles grpKeyCombos.Loaded
        ' The legend is built only on the first load, and later Loaded events reuse the existing
        ' child.
        If IsNothing(grpKeyCombos.Child) Then grpKeyCombos.Child = generateKeyComboInfoLegend()
    End Sub

    Public Sub HandleRibbonButtonEvent(sender As Object, e As RoutedEventArgs)
        ' Return if Sender  Is invalid
        If Not IsNothing(sender) AndAlso Not String.IsNullOrEmpty(sender.tag) Then

            '--- Check if Sender is from Menu Bar
            Dim senderName As String = sender.Name.ToString.ToUpper
            ' Names are compared in upper case, so the match ignores case. Pressing the tab's own
            ' buttons runs their click handlers.
            If senderName = "rbbtnMailInfo".ToUpper Then
                pressButton(btnMailInfo)
            ElseIf senderName = "rbbtnCopyInfo".ToUpper Then
                pressButton(btnCopyInfo)
            End If

            '--- Other Ribbon Buttons
            If TypeOf sender Is RibbonButtonDranoLor AndAlso CType(sender, RibbonButtonDranoLor).RibbonButtonType = ButtonTypeDranolor.Refresh Then
                refreshContent()
            ElseIf CType(sender, RibbonButtonDranoLor).RibbonButtonType = ButtonTypeDranolor.OpenWebsite Then
                OpenWebsiteCommand.OpenWebsite("http://software.example/DranoLorNG_Benutzerhandbuch.pdf")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each label tagged "Key" adds a bold caption with no line break, so the next label's content
    ''' ends up on the same line. For example, Key "Version" followed by "1.2" gives "
    ''' &lt;b&gt;Version: &lt;/b&gt;1.2" plus the break. Labels inside StackPanels each get their
    ''' own line, in the grid's child order.
    ''' </summary>
    Private ReadOnly Property displayedData(Optional lineBreak As String = Nothing) As String
        Get
            If String.IsNullOrEmpty(lineBreak) Then lineBreak = Environment.NewLine
            Dim s As String = ""

            For Each child In gridInfo.Children
                If TypeOf child Is Label Then
                    Dim cI As Label = child
                    If cI.Tag = "Key" Then
                        s &= " <b>" & cI.Content & ": </b>"
                    Else
                        s &= child.Content & lineBreak
                    End If
                ElseIf TypeOf child Is StackPanel Then
                    Dim cI As StackPanel = child
                    For Each cciO In cI.Children
                        If TypeOf cciO Is Label Then
                            s &= cciO.Content & lineBreak
                        End If
                    Next
                End If
            Next
            Return s
        End Get
    End Property

    Private Sub btnCopyInfo_Click(sender As Object, e As RoutedEventArgs)
        ' The text is built twice, once for the clipboard and once for the confirmation message,
        ' and it keeps the bold tags in both.
        My.Computer.Clipboard.SetText(displayedData)
        LogManager.logInfoMessageBox("Die Informationen zur Software wurden in die Zwischenablage kopiert:" & Environment.NewLine & displayedData, "Info", True, True)
    End Sub

    Private Sub btnMailInfo_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim subject As String = "GalveTo Versionsinformationen "
            ' The subject names the user only when access control is ready; otherwise it carries
            ' just the machine name.
            If ACLManager.isACLInitialized(defaultRootNameSpace) Then
                Dim cur = ACLManager.getCurrentUser(defaultRootNameSpace)
                subject &= cur.userInfo & " - " & My.Computer.Name
            Else
                subject &= My.Computer.Name
            End If
            ' The mail body is HTML, so "<br/>" plus a newline is passed as the line break between
            ' entries.
            Dim s As String = " <br />Versionsinformationen für " & My.Computer.Name & ": <br /><br />" & displayedData("<br/> " & Environment.NewLine)
            MailAndFaxHelper.CreateMail(Nothing, Nothing, Nothing, subject, CStr(SystemOptionsManager.MailAddressVELNEVIA), s, True, False)
        Catch ex As Exception
            LogManager.logError(ex, "Failed to create Mail", True, True)
        End Try
    End Sub


    Private Sub btnManualUpdateCheck_Click(sender As Object, e As RoutedEventArgs) Handles btnManualUpdateCheck.Click
        OpenRelatedTabPageByTag(GlobalWindow, ACLResource.TagResource.ManualUpdater.ToString, Nothing)
        ' Disabled after opening the updater tab; nothing in this class turns it back on.
        Me.btnManualUpdateCheck.IsEnabled = False
    End Sub
End Class
