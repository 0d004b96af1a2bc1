' A WPF dialog edits one or more plates that are going back to stock. It is meant to be used in a
' fixed order: the constructor fills the stock location list, then OpenEdit puts each plate into
' edit mode, copies its values into the fields and shows the window modally. OK validates the
' fields and writes them to every plate in _plateList, saves each plate, records a stock rotation
' and closes the window. Any edit still open is cancelled on the way out, and the caller reads
' result afterwards.
Imports System.Windows
Imports System.Windows.Media

Partial Public Class windowReturnPlate
    Public Sub New(productionReturn As Boolean)
        InitializeComponent()
        Call Me.loadData()
    End Sub
    
    Private _initialIsChecked As Boolean = False
    Private _initialSelected As String = ""
    ''' <summary>
    ''' Set by OpenEdit and shared by the save routine, the radio button handlers and the Closed
    ''' handler.
    ''' </summary>
    Private _plateList As List(Of Plate)

    Private Sub UCTabProduction_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        txtRemainderLength.Focus()
    End Sub

    ''' <summary>
    ''' Nothing or an empty list shows no dialog. The label is set before the equality check, so
    ''' unequal plates throw before any edit begins. Each plate overwrites the same fields, so the
    ''' fields end up holding the last plate's values.
    ''' </summary>
    Public Sub OpenEdit(paramPlateList As List(Of Plate))
        _plateList = paramPlateList
        If Not IsNothing(_plateList) Then
            If Not _plateList.Count = 0 Then
                If _plateList.Count = 1 Then
                    Me.lblPlateinfo.Content = _plateList.First.translatedFullDocumentName
                    Me.lblPlateinfo.Foreground = Brushes.Black
                Else
                    Me.lblPlateinfo.Content = _plateList.Count & " Platten ausgewählt."
                    Me.lblPlateinfo.Foreground = Brushes.Red
                End If

                If (Not Plate.arePlatesInListEqual(_plateList)) Then
                    Throw New Exception("Bearbeitung von " & _plateList.Count & " Platten nicht möglich - Platten sind nicht identisch!")
                End If

                For Each flatPlate As Plate In _plateList
                    flatPlate.BeginNestedEdit(flatPlate, False, True, False)
                    Me.txtRemainderLength.Text = flatPlate.sizeX
                    Me.txtRemainderWidth.Text = flatPlate.sizeY
                    Me.txtRemainderReservation.Text = flatPlate.reservedComment
                    Me.txtComment.Text = flatPlate.comment
                    Me.txtPalletNo.Text = flatPlate.palletNo

                    Me.txtCurrentLength.Text = flatPlate.sizeX
                    Me.txtCurrentWidth.Text = flatPlate.sizeY
                    If (Not IsNothing(flatPlate.previousStockLocation)) Then
                        Me.tbPreviousStockLocation.Text = flatPlate.previousStockLocation.name
                        Me.cboxLocations.SelectedItem = flatPlate.previousStockLocation
                    End If
                Next
                ' Blocks until the window closes, so result is final once OpenEdit returns.
                Me.ShowDialog()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Applies the same field values to every plate in turn. An exception stops the loop, but
    ''' plates saved earlier in the loop stay saved. The error is shown in a message box and the
    ''' method returns False.
    ''' </summary>
    Private Function editAndSavePlate() As Boolean
        Try
            For Each flatPlate As Plate In _plateList
                ' Re-enters edit mode if the window's earlier cleanup ended it.
                If (Not flatPlate.editMode) Then flatPlate.BeginNestedEdit(flatPlate, False, True, False)

                Dim tmpInt As Integer = 0
                ' For example, "1200" becomes sizeX 1200, while "0", an empty field or a value
                ' above 40000 is rejected.
                If ((String.IsNullOrEmpty(txtRemainderLength.Text)) OrElse (txtRemainderLength.Text = "0")) Then
                    Throw New Exception("Die Länge darf nicht leer oder 0 sein. ")
                ElseIf (Not Decimal.TryParse(Me.txtRemainderLength.Text, tmpInt)) Then
                    Throw New Exception("Kein gültiger Wert für die Länge: " & Me.txtRemainderLength.Text)
                ElseIf (tmpInt > 40000) Then
                    Throw New Exception("Der Wert für Länge: " & Me.txtRemainderLength.Text & " überschreitet den maximal möglichen Wert.")
                Else
                    flatPlate.sizeX = tmpInt
                End If

                Dim tmpDec As Decimal = 0.0
                ' For example, "600.5" becomes sizeY 600.5, while "3000" fails the 2500 limit.
                If ((String.IsNullOrEmpty(txtRemainderWidth.Text)) OrElse (Me.txtRemainderWidth.Text = "0")) Then
                    Throw New Exception("Die Breite darf nicht leer oder 0 sein. ")
                ElseIf (Not Decimal.TryParse(Me.txtRemainderWidth.Text, tmpDec)) Then
                    Throw New Exception("Kein gültiger Wert für die Breite: " & Me.txtRemainderWidth.Text)
                ElseIf (tmpDec > 2500) Then
                    Throw New Exception("Der Wert für Breite: " & Me.txtRemainderWidth.Text & " überschreitet den maximal möglichen Wert.")
                Else
                    flatPlate.sizeY = tmpDec
                End If
                ' One reservation choice is required. The text box already holds whatever that
                ' choice put there, so its content is stored as it stands.
                If ((Not Me.rdiobtnChange.IsChecked) _
                    AndAlso (Not Me.rdiobtnDelete.IsChecked) _
                    AndAlso (Not Me.rdiobtnKeep.IsChecked)) Then
                    Throw New Exception("Für Reservierung muss eine Vorgabe gemacht werden (Löschen/Behalten/Anpassen.)")
                Else
                    flatPlate.reservedComment = Me.txtRemainderReservation.Text
                End If
                flatPlate.comment = Me.txtComment.Text
                flatPlate.palletNo = Me.txtPalletNo.Text

                ' Captured before stockLocationID changes, so the stock rotation below records
                ' where the plate came from.
                Dim oldLocation As StockLocation = flatPlate.stockLocation
                ' A value of zero or less means no location was chosen.
                If (Me.cboxLocations.SelectedValue <= 0) Then
                    Throw New Exception("Es wurde kein Lagerort ausgewählt. ")
                Else
                    flatPlate.stockLocationID = Me.cboxLocations.SelectedValue
                End If

                ' A positive return from Save counts as success. Only then is the move logged as
                ' production to storage.
                If (flatPlate.Save > 0) Then
                    Call ObjectCreationManager.createAndSaveStockRotation(flatPlate, ObjectType.StockRotationTypes.ProductionToStorage, oldLocation, Nothing)
                    Call LogManager.logInfo(flatPlate.translatedDocumentName & " wurde aktualisiert.", True, True)
                Else
                    Throw New Exception("Speichern von Platte " & flatPlate.translatedDocumentName & " fehlgeschlagen!")
                End If
            Next

            Return True
        Catch ex As Exception
            Call LogManager.logInfoMessageBox("Speichern nicht möglich: " & ex.Message, "Info", True, True)
        Finally
            If (Not IsNothing(_plateList)) Then
                For Each tmp As Plate In _plateList
                    If (tmp.editMode) Then tmp.CancelEdit(tmp)
                Next
            End If
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Stays at the enum default, None, if the window closes without OK or Cancel, for example
    ''' through the title bar.
    ''' </summary>
    Private _result As MessageBoxResult
    Public ReadOnly Property result() As MessageBoxResult
        Get
            Return _result
        End Get
    End Property

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        ' The window stays open when validation or saving fails, so the user can correct the
        ' input.
        If (Me.editAndSavePlate) Then
            _result = MessageBoxResult.OK
            Call Me.closeWindow()
        End If
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        _result = MessageBoxResult.Cancel
        Call Me.closeWindow()
    End Sub

    ''' <summary>
    ''' Covers every way of closing the window, cancelling any edit that the save routine did not
    ''' end.
    ''' </summary>
    Private Sub window_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        'reset! 
        If (Not IsNothing(_plateList)) Then
            For Each tmp As Plate In _plateList
                If (tmp.editMode) Then tmp.CancelEdit(tmp)
            Next
        End If
    End Sub

    Private Sub closeWindow()
        Me.Close()
    End Sub

    Private Sub loadData()
        Try
            ' Loads only non-production, non-archived locations for the configured site. If
            ' loading fails, the error is logged and the combo box stays empty.
            Dim stockLocationList As List(Of StockLocation) = ObjectCreationManager.getListByFilter("ProductionLocation = 'false' AND Archived ='false' AND SiteID = " & Configs.GalveToConfig.SiteID, GetType(StockLocation), Configs.GalveToConfig.RootNameSpace).Cast(Of StockLocation)().Cast(Of StockLocation)().ToList

            ' Sorted by name for display.
            Dim sortedList = (From line In stockLocationList Order By line.name).ToList
            Me.cboxLocations.ItemsSource = sortedList
        Catch ex As Exception
            Call LogManager.logError(ex, "Daten laden im Fenster 'zurück ins Lager' fehlgeschlagen.", True, True)
        End Try
    End Sub

    Private Sub rdiobtnKeep_Checked(sender As Object, e As RoutedEventArgs) Handles rdiobtnKeep.Checked
        If (Me.rdiobtnKeep.IsChecked) Then
            ' Keep restores the first plate's reservation text and locks the box, so the saved
            ' text is unchanged.
            If (_plateList.Count > 0) Then Me.txtRemainderReservation.Text = _plateList.First.reservedComment
            Me.txtRemainderReservation.IsEnabled = False
        End If
    End Sub

    Private Sub rdiobtnChange_Checked(sender As Object, e As RoutedEventArgs) Handles rdiobtnChange.Checked
        If (Me.rdiobtnChange.IsChecked) Then
            ' Change restores the same text but unlocks the box for editing.
            If (_plateList.Count > 0) Then Me.txtRemainderReservation.Text = _plateList.First.reservedComment
            Me.txtRemainderReservation.IsEnabled = True
        End If
    End Sub

    Private Sub rdiobtnDelete_Checked(sender As Object, e As RoutedEventArgs) Handles rdiobtnDelete.Checked
        If (Me.rdiobtnDelete.IsChecked) Then
            ' Delete clears and locks the box, so saving writes an empty reservation to every
            ' plate.
            Me.txtRemainderReservation.Text = ""
            Me.txtRemainderReservation.IsEnabled = False
        End If
    End Sub

End Class
