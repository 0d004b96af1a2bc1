' Shows a modal list of sites sorted by name with the first one preselected, and reports the
' user's choice through result and SelectedSite. Callers should read SelectedSite only when result
' is OK.
Imports System.Windows


Public Class windowSelectSite

    Private _result As MessageBoxResult
    Public ReadOnly Property result() As MessageBoxResult
        Get
            Return _result
        End Get
    End Property

    Private _siteList As List(Of Site)
    Public Sub New()
        InitializeComponent()
        ' A new instance starts with _siteList as Nothing, so the list is loaded here. Fewer than
        ' three sites is logged as an error, but the dialog still shows them.
        If (IsNothing(_siteList)) OrElse (_siteList.Count < 3) Then
            Me._siteList = (From s As Site In (ObjectCreationManager.getObjectList(GetType(Site), Configs.GalveToConfig.RootNameSpace, False, False, True))).ToList.OrderBy(Function(x) x.name).ToList
            If (_siteList.Count < 3) Then LogManager.logError(Nothing, "Es wurden nicht alle Standorte in die Liste geladen.", True, True)
        End If
        Me.lboxSite.ItemsSource = Me._siteList
        ' If the list is empty, nothing is selected, and OK only logs an error.
        Me.lboxSite.SelectedIndex = 0
    End Sub

    Public ReadOnly Property SelectedSite As Site
        Get
            Return CType(Me.lboxSite.SelectedItem, Site)
        End Get
    End Property

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        If (Not IsNothing(Me.lboxSite.SelectedItem)) Then
            Me._result = MessageBoxResult.OK
            Me.closeWindow()
        Else
            LogManager.logError(Nothing, "Kein Standort ausgewählt.", True, True)
        End If
    End Sub

    ''' <summary>
    ''' Closing the window any other way leaves result at None, so callers should treat anything but
    ''' OK as a cancel.
    ''' </summary>
    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Me._result = MessageBoxResult.Cancel
        Me.closeWindow()
    End Sub

    Private Sub closeWindow()
        Me.Close()
    End Sub

End Class
