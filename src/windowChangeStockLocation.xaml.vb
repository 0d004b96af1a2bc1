Imports System.Windows
Imports GalveTo.Configs

''' <summary>
''' Escape and Enter reach btnCancel and btnOK through IsCancel and IsDefault.
''' Moves the given plates to a stock location of this site: a production location when
''' moveToProduction is True (the old location is kept as previousStockLocation), else another
''' storage location. Each move is saved and recorded as a stock rotation.
''' </summary>
Public Class windowChangeStockLocation

    ''' <summary>
    ''' This stays MessageBoxResult.None when the window is closed through the title bar instead of
    ''' OK or Cancel.
    ''' </summary>
    Private _result As MessageBoxResult
    Private _moveToProduction As Boolean
    Private _plateList As List(Of Plate)

    Public Sub New(moveToProduction As Boolean, plates As List(Of Plate))
        InitializeComponent()
        _moveToProduction = moveToProduction
        _plateList = plates
        Me.Title = If(moveToProduction, "Produktionsort auswählen", "Lagerort auswählen")

        ' Only non-archived locations of the configured site, production or storage as asked.
        Dim listStockLocations As List(Of StockLocation) = ObjectCreationManager.getListByFilter("ProductionLocation = '" & moveToProduction & "' AND Archived = 'false' AND SiteID = " & GalveToConfig.SiteID, GetType(StockLocation), GalveToConfig.RootNameSpace).Cast(Of StockLocation).ToList
        ' The list is sorted by name, and the first entry is preselected. If the site has no
        ' matching location, nothing is selected and OK reports that no location was chosen.
        lboxTransportLocation.ItemsSource = listStockLocations.OrderBy(Function(x) x.name).ToList
        lboxTransportLocation.SelectedIndex = 0
    End Sub

    Public ReadOnly Property result As MessageBoxResult
        Get
            Return _result
        End Get
    End Property

    Public ReadOnly Property SelectedStockLocation As StockLocation
        Get
            ' SelectedItem is an Object and is converted to StockLocation on return.
            Return lboxTransportLocation.SelectedItem
        End Get
    End Property

    Private Function moveAndSavePlates() As Boolean
        Try
            If IsNothing(SelectedStockLocation) Then
                Throw New Exception("Es wurde kein Lagerort ausgewählt.")
            End If

            For Each flatPlate As Plate In _plateList
                ' The Finally block cancels the edits after every attempt, so each click on OK
                ' starts new edits here.
                If Not flatPlate.editMode Then flatPlate.BeginNestedEdit(flatPlate, False, True, False)

                ' The old location is read before it is overwritten. It becomes the source of the
                ' stock rotation, and for production moves it is also kept on the plate.
                Dim oldLocation As StockLocation = flatPlate.stockLocation
                If _moveToProduction Then
                    flatPlate.previousStockLocation = oldLocation
                End If
                flatPlate.stockLocation = SelectedStockLocation

                ' Each plate is saved and recorded before the next one is touched. The loop stops
                ' at the first plate that fails, and the plates before it have already been saved
                ' and recorded.
                If flatPlate.Save > 0 Then
                    ObjectCreationManager.createAndSaveStockRotation(flatPlate, If(_moveToProduction, ObjectType.StockRotationTypes.StorageToProduction, ObjectType.StockRotationTypes.Relocation), oldLocation, Nothing)
                    LogManager.logInfo(flatPlate.translatedDocumentName & " wurde nach " & SelectedStockLocation.name & " verschoben.", True, True)
                Else
                    Throw New Exception("Speichern von Platte " & flatPlate.translatedDocumentName & " fehlgeschlagen!")
                End If
            Next
            Return True

        Catch ex As Exception
            LogManager.logInfoMessageBox("Verschieben nicht möglich: " & ex.Message, "Info", True, True)
        Finally
            ' This runs after success and after failure, so no plate is left in edit mode while
            ' the window stays open for another try.
            cancelEditPlates()
        End Try
        Return False
    End Function

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        If moveAndSavePlates() Then
            _result = MessageBoxResult.OK
            closeWindow()
        End If
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        _result = MessageBoxResult.Cancel
        closeWindow()
    End Sub

    ''' <summary>
    ''' Closing after Cancel or through the title bar discards any edit that is still open.
    ''' </summary>
    Private Sub window_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        cancelEditPlates()
    End Sub

    Private Sub cancelEditPlates()
        If Not IsNothing(_plateList) Then
            For Each tmp As Plate In _plateList
                If tmp.editMode Then tmp.CancelEdit(tmp)
            Next
        End If
    End Sub

    Private Sub closeWindow()
        Me.Close()
    End Sub

End Class
