Imports System.Windows
Imports GalveTo.Configs

Partial Public Class windowStockUpdate

    Private _initialIsChecked As Boolean = False
    Private _initialSelected As String = ""
    Private _selectedPlate As Plate
    ''' <summary>
    ''' Number of plates to save; readFields sets it and the loop in createNewPlate uses it as its
    ''' upper bound, so the default 1 saves only the plate itself.
    ''' </summary>
    Private _amount As Integer = 1
    ''' <summary>
    ''' tmpUpdate becomes the plate that readFields fills, createNewPlate saves and loadData uses to
    ''' preselect the article.
    ''' </summary>
    Public Sub New(ByVal store As Boolean, ByVal tmpUpdate As Plate)
        MyBase.New()
        InitializeComponent()
        _selectedPlate = tmpUpdate
    End Sub

    Private Function createNewPlate() As Boolean
        Try
            ' The edit is opened before any field is read, so when readFields throws, the Catch
            ' finds editMode set and cancels it.
            _selectedPlate.BeginNestedEdit(_selectedPlate, False, True, False)
            readFields()
            ' "Menge": the further plates are new copies of the entered one. They are saved together,
            ' all or none; otherwise nothing is logged and the lists are not reloaded.
            Dim plates As New List(Of BaseClassData) From {_selectedPlate}
            ' Example: _amount = 3 gives the entered plate plus two clones; with _amount = 1 the
            ' loop body never runs.
            For i As Integer = 2 To _amount
                plates.Add(_selectedPlate.CloneForNewGUI())
            Next
            If BaseClassData.SaveObjects(plates) Then
                LogManager.logInfo(_selectedPlate.translatedDocumentName & " wurde gespeichert.", True, True)
                ' Reloads both combo box lists after the save.
                loadData()
                Return True
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Platte konnte nicht erstellt werden.", True, False)
            If _selectedPlate.editMode Then _selectedPlate.CancelEdit(_selectedPlate)
        End Try
        ' Reached when SaveObjects returns False or an exception was caught; btnOK_Click then
        ' keeps the window open.
        Return False
    End Function

    ''' <summary>
    ''' Writes the dialog fields into the plate; the first invalid field throws.
    ''' </summary>
    Private Sub readFields()
        ' Fields are checked in order and each is written to the plate before the next is checked,
        ' so a later failure leaves earlier values set; the message reaches the user through the
        ' log call in createNewPlate.
        If IsNothing(cboxStockArticle.SelectedValue) Then Throw New Exception("Es wurde kein Artikel ausgewählt.")
        _selectedPlate.articleID = cboxStockArticle.SelectedValue
        If IsNothing(cboxLocations.SelectedValue) Then Throw New Exception("Es wurde kein Lagerort ausgewählt.")
        _selectedPlate.stockLocationID = cboxLocations.SelectedValue
        ' The cast holds because loadData fills cboxLocations with StockLocation objects.
        _selectedPlate.siteID = CType(cboxLocations.SelectedItem, StockLocation).siteID

        Dim tmpInt As Integer = 0
        ' Accepts whole numbers 1 to 40000: "0", "40001" and "1500.5" all throw.
        If Not Integer.TryParse(txtStockLength.Text, tmpInt) OrElse tmpInt <= 0 OrElse tmpInt > 40000 Then
            Throw New Exception("Kein gültiger Wert für die Länge: " & txtStockLength.Text)
        End If
        _selectedPlate.sizeX = tmpInt

        Dim tmpDec As Decimal = 0
        ' GetValueOrDefault treats an unset IsChecked as not checked, so the width is then
        ' required.
        If rdiobtnStockRonde.IsChecked.GetValueOrDefault Then
            ' A round plate (Ronde) has no width.
            _selectedPlate.sizeY = 0
        ElseIf Decimal.TryParse(txtStockWidth.Text, tmpDec) AndAlso tmpDec > 0 AndAlso tmpDec <= 2500 Then
            _selectedPlate.sizeY = tmpDec
        Else
            Throw New Exception("Kein gültiger Wert für die Breite: " & txtStockWidth.Text)
        End If

        ' Height and weight are optional: blank clears them to Nothing. Height must be above zero,
        ' while weight may be exactly 0.
        If String.IsNullOrWhiteSpace(txtStockHeight.Text) Then
            _selectedPlate.measuredZ = Nothing
        ElseIf Decimal.TryParse(txtStockHeight.Text, tmpDec) AndAlso tmpDec > 0 Then
            _selectedPlate.measuredZ = tmpDec
        Else
            Throw New Exception("Kein gültiger Wert für die Höhe: " & txtStockHeight.Text)
        End If

        If String.IsNullOrWhiteSpace(txtStockWeight.Text) Then
            _selectedPlate.weight = Nothing
        ElseIf Decimal.TryParse(txtStockWeight.Text, tmpDec) AndAlso tmpDec >= 0 Then
            _selectedPlate.weight = tmpDec
        Else
            Throw New Exception("Kein gültiger Wert für das Gewicht: " & txtStockWeight.Text)
        End If

        ' A blank amount means one plate; "0" or a negative number throws.
        If String.IsNullOrWhiteSpace(txtAmount.Text) Then
            _amount = 1
        ElseIf Integer.TryParse(txtAmount.Text, tmpInt) AndAlso tmpInt > 0 Then
            _amount = tmpInt
        Else
            Throw New Exception("Kein gültiger Wert für die Menge: " & txtAmount.Text)
        End If

        ' These text fields are copied as entered, without checks.
        _selectedPlate.apzNo = txtStockAPZ.Text
        _selectedPlate.comment = txtStockComment.Text
        _selectedPlate.reservedComment = txtReservedComment.Text
    End Sub

    ''' <summary>
    ''' Runs after the constructor has set _selectedPlate, so loadData can preselect its article.
    ''' </summary>
    Private Sub UCTabStock_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        loadData()
    End Sub

#Region "Properties"

    Private _result As MessageBoxResult
    ''' <summary>
    ''' Stays MessageBoxResult.None unless OK or Cancel set it, for example when the window is
    ''' closed from its title bar.
    ''' </summary>
    Public ReadOnly Property result() As MessageBoxResult
        Get
            Return _result
        End Get
    End Property

#End Region

#Region "Buttons Dialog"

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        ' Input and save errors are logged inside createNewPlate; the window stays open until the
        ' plate is saved.
        If Not createNewPlate() Then Exit Sub
        _result = MessageBoxResult.OK
        ' Only reached after a successful save, so OK always means the plates were stored.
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

    ''' <summary>
    ''' Called on Loaded and again after each successful save.
    ''' </summary>
    Private Sub loadData()
        Try
            ' Only locations whose ProductionLocation is false are offered. Both lists share one
            ' Try, so a failure here also leaves the article list unset.
            Dim locations As List(Of StockLocation) = ObjectCreationManager.getListByFilter("ProductionLocation = 'false'", GetType(StockLocation), GalveToConfig.RootNameSpace).Cast(Of StockLocation).ToList()
            cboxLocations.ItemsSource = locations

            Dim articleList As List(Of Article) = ObjectCreationManager.getObjectList(GetType(Article), GalveToConfig.RootNameSpace, False, False, False).Cast(Of Article).ToList
            cboxStockArticle.ItemsSource = articleList
            ' Preselects the article already on the plate, so the user does not have to choose it
            ' again.
            If Not IsNothing(_selectedPlate) Then cboxStockArticle.SelectedValue = _selectedPlate.articleID

        Catch ex As Exception
            LogManager.logError(ex, "Daten laden im Tab Lager fehlgeschlagen.", True, False)
        End Try
    End Sub

End Class
