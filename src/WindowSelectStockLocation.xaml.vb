' A dialog that lists one site's stock locations, filtered by the production-location flag and
' sorted by name, and lets the user pick one. The caller constructs it, shows it, then reads
' result and SelectedStockLocation.
Imports System.ComponentModel
Imports System.Windows
Imports GalveTo.Configs

Public Class WindowSelectStockLocation
    ''' <summary>
    ''' Stays MessageBoxResult.None when the window is closed without OK or Cancel.
    ''' </summary>
    Private _result As MessageBoxResult

    Sub New(ByVal siteId As Integer,
            ByVal isProductionLocation As Boolean)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' The Boolean is concatenated as its text form, True or False, inside quotes.
        Dim listStockLocations As List(Of StockLocation) = ObjectCreationManager.getListByFilter("siteID =" & siteId & " AND ProductionLocation = '" & isProductionLocation & "'", GetType(StockLocation), GalveToConfig.RootNameSpace).Cast(Of StockLocation).ToList
        listStockLocations = listStockLocations.OrderBy(Function(x) x.name).ToList

        lboxStockLocation.ItemsSource = listStockLocations

        ' Preselects the first location in name order.
        lboxStockLocation.SelectedIndex = 0
    End Sub

    Public ReadOnly Property result As MessageBoxResult
        Get
            Return _result
        End Get
    End Property

    Public ReadOnly Property SelectedStockLocation As StockLocation
        Get
            Return lboxStockLocation.SelectedItem
        End Get
    End Property

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        If Not IsNothing(lboxStockLocation.SelectedItem) Then
            _result = MessageBoxResult.OK

            closeWindow()

        Else
            ' Without a selection the window stays open and result is unchanged.
            LogManager.logError(Nothing, "Kein Lagerort ausgewählt.", True, True)

        End If

    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        _result = MessageBoxResult.Cancel

        closeWindow()
    End Sub

    Private Sub closeWindow()
        Me.Close()
    End Sub
End Class
