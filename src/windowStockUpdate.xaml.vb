Imports System.Windows
Imports GalveTo.Configs

Partial Public Class windowStockUpdate

    Private _initialIsChecked As Boolean = False
    Private _initialSelected As String = ""
    Private _selectedPlate As Plate
    Public Sub New(ByVal store As Boolean, ByVal tmpUpdate As Plate)
        MyBase.New()
        InitializeComponent()
        _selectedPlate = tmpUpdate
    End Sub

    Private Sub createNewPlate()
        Try
            _selectedPlate.BeginEdit(_selectedPlate)
            ' Only a positive return from Save counts as stored; otherwise nothing is logged and
            ' the lists are not reloaded.
            If _selectedPlate.Save() > 0 Then
                LogManager.logInfo(_selectedPlate.translatedDocumentName & " wurde gespeichert.", True, True)
                loadData()
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Platte konnte nicht erstellt werden.", True, False)
        End Try
    End Sub

    Private Sub UCTabStock_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        loadData()
    End Sub

#Region "Properties"

    Private _result As MessageBoxResult
    Public ReadOnly Property result() As MessageBoxResult
        Get
            Return _result
        End Get
    End Property

#End Region

#Region "Buttons Dialog"

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        ' Save errors are logged inside createNewPlate and not rethrown, so result is still set
        ' and the window closes.
        createNewPlate()
        _result = MessageBoxResult.OK
        closeWindow()
    End Sub

    ''' <summary>
    ''' Also reached by Escape, because btnCancel has IsCancel set.
    ''' </summary>
    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        _result = MessageBoxResult.Cancel
        closeWindow()
    End Sub

    Private Sub closeWindow()
        Me.Close()
    End Sub

#End Region

    Private Sub loadData()
        Try
            ' Only locations whose ProductionLocation is false are offered. Both lists share one
            ' Try, so a failure here also leaves the article list unset.
            Dim locations As List(Of StockLocation) = ObjectCreationManager.getListByFilter("ProductionLocation = 'false'", GetType(StockLocation), GalveToConfig.RootNameSpace).Cast(Of StockLocation).ToList()
            cboxLocations.ItemsSource = locations

            Dim articleList As List(Of Article) = ObjectCreationManager.getObjectList(GetType(Article), GalveToConfig.RootNameSpace, False, False, False).Cast(Of Article).ToList
            cboxStockArticle.ItemsSource = articleList

        Catch ex As Exception
            LogManager.logError(ex, "Daten laden im Tab Lager fehlgeschlagen.", True, False)
        End Try
    End Sub

End Class
