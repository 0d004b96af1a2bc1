' Dialog window that creates or edits a stock location, or a production location when the
' constructor flag is set. OpenCreate or OpenEdit fills the fields and shows the window modally.
' The OK handler runs the duplicate-name query first and only then validates the input, writes it
' to the object and saves it. Edits are opened with BeginNestedEdit, and both the save routine's
' Finally block and the Closed handler cancel any edit still open on the object held in the
' stockLocation property. Callers read result after the modal call returns.
Imports System.Windows
Imports System.Windows.Media

Public Class windowEditStockLocation

    Private _initialIsChecked As Boolean = False
    Private _initialSelected As String = ""
    ''' <summary>
    ''' Decides the window title and label text, and is written into productionLocation on every
    ''' save.
    ''' </summary>
    Private _isProduction As Boolean = False

    ''' <summary>
    ''' Becomes OK only after a successful save and Cancel only through the cancel button; any other
    ''' way of closing leaves its default value.
    ''' </summary>
    Private _result As MessageBoxResult

    ''' <summary>
    ''' Stays Nothing in create mode and is set by OpenEdit; the duplicate check and the cleanup
    ''' code use it to tell edit from create.
    ''' </summary>
    Property stockLocation As StockLocation

    Public Sub New(IsProduction As Boolean)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        Me._isProduction = IsProduction
        If Not IsProduction Then
            Me.Title = "Stellplatz anlegen"
        Else
            Me.Title = "Produktionsort anlegen"
            lblLocation.Content = "Produktionsort Name"
        End If
    End Sub

    ''' <summary>
    ''' ShowDialog blocks until the window closes, so the caller can read result as soon as this
    ''' returns; capacity starts at 3500.
    ''' </summary>
    Public Sub OpenCreate()
        ' Initialiseriert das Fenster mit der Kapazität, für jede Platte
        Me.txtCapacity.Text = 3500

        'Button auf True, damit der Dialog Modal wird
        Me.ShowDialog()
    End Sub

    ''' <summary>
    ''' The edit is begun before the fields are filled, so CancelEdit can later roll back any
    ''' changes.
    ''' </summary>
    Public Sub OpenEdit(stockLocation As StockLocation)
        Me.stockLocation = stockLocation
        Me.stockLocation.BeginNestedEdit(Me.stockLocation, False, True, False)
        Me.txtNewStockLocation.Text = Me.stockLocation.name
        Me.txtCapacity.Text = Me.stockLocation.capacity

        'Button auf True, damit der Dialog Modal wird
        Me.ShowDialog()
    End Sub

    ''' <summary>
    ''' Lets the OK handler tell a real duplicate from a failed query, because stockLocationExists
    ''' returns True in both cases.
    ''' </summary>
    Private _existsCheckFailed As Boolean

    ' Durchsucht die Tabelle des Lagerorts nach dem Namen, wenn da Lagerort existiert, ist die Rückgabe TRUE, sonst false
    ' Wird benötigt, um einen Lagerort nicht zweimal hinzuzufügen
    Public Function stockLocationExists() As Boolean
        _existsCheckFailed = False
        Try
            ' The name is upper-cased, trimmed of spaces and has single quotes doubled, e.g. " x'y
            ' " becomes "X''Y"; the comparison uses this text while the save writes the raw text.
            Dim query As String = "SELECT StockLocationID FROM StockLocation
                    WHERE Name = '" & Me.txtNewStockLocation.Text.ToUpper.Trim(" ").Replace("'", "''") & "'"

            Dim stockLocations As List(Of StockLocation) = ObjectCreationManager.GetObjectsByQuery(GetType(StockLocation), query, Configs.GalveToConfig.RootNameSpace, "", IsolationLevel.ReadCommitted).Cast(Of StockLocation).ToList
            ' In edit mode the edited location itself does not count as a duplicate.
            Return stockLocations.Where(Function(x) IsNothing(Me.stockLocation) OrElse x.ID <> Me.stockLocation.ID).Count > 0
        Catch ex As Exception
            _existsCheckFailed = True
            LogManager.logError(ex, "Prüfung auf vorhandenen Stellplatz fehlgeschlagen.", True, True)

        End Try
        ' Reached only after an exception; returning True blocks the save just as a duplicate
        ' would.
        Return True
    End Function

    ' Editiert den ausgewählten Stellplatz
    Private Function editStockLocation() As Boolean
        Try
            Dim stockLocation As StockLocation
            ' In create mode the new object lives only in this local variable, so neither the
            ' Finally block nor the Closed handler touches it.
            If Me.stockLocation Is Nothing Then
                stockLocation = New StockLocation
            Else
                stockLocation = Me.stockLocation
            End If

            If Not stockLocation.editMode Then
                stockLocation.BeginNestedEdit(stockLocation, False, True, False)
            End If

            'prüfe die Eingabe und setze sie
            If Me.txtNewStockLocation.Text.Length > 0 Then
                stockLocation.name = txtNewStockLocation.Text
                txtNewStockLocation.Background = Brushes.LightGreen
            Else
                ' The red background marks the field, and the thrown exception lands in the Catch,
                ' which logs it and makes the method return False.
                txtNewStockLocation.Background = Brushes.LightCoral
                Throw New Exception("Keine Bezeichnung für Lagerort vorhanden.")
            End If

            If Me.txtCapacity.Text.Length > 0 Then
                ' Accepted values lie strictly between 0 and 100000: "3500" passes, while "0" and
                ' "100000" are rejected.
                If Decimal.TryParse(Me.txtCapacity.Text, stockLocation.capacity) AndAlso stockLocation.capacity > 0 AndAlso stockLocation.capacity < 100000 Then
                    stockLocation.capacity = CDec(txtCapacity.Text)
                    txtCapacity.Background = Brushes.LightGreen
                Else
                    txtCapacity.Background = Brushes.LightCoral
                    txtCapacity.Focus()
                    Throw New Exception("Kein gültiger Wert für die Kapazität: " & txtCapacity.Text)
                End If
            Else
                'KEINE KAPAZIÄTSPRÜFUNG - IST OKAY

            End If

            stockLocation.productionLocation = Me._isProduction
            ' The site is assigned only while stockLocationID is Nothing, so an existing location
            ' keeps its site.
            If stockLocation.stockLocationID Is Nothing Then
                stockLocation.siteID = Configs.GalveToConfig.SiteID
            End If

            ' True is returned only when Save reports a value above zero; otherwise execution
            ' falls through to Return False.
            If stockLocation.Save > 0 Then
                LogManager.logInfo(stockLocation.translatedDocumentName & " wurde aktualisiert.", True, True)
                Return True
            End If

        Catch ex As Exception
            LogManager.logError(ex, "Lagerort konnte nicht aktualisiert werden.", True, True)
        Finally
            ' This also runs after a successful save, discarding any edit state still open on the
            ' edited object.
            If Not IsNothing(Me.stockLocation) Then
                If Me.stockLocation.editMode Then
                    Me.stockLocation.CancelEdit(Me.stockLocation)
                End If
            End If
        End Try
        Return False
    End Function

    Private Sub UCTabStock_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Me.txtNewStockLocation.Focus()
    End Sub

    Public ReadOnly Property result As MessageBoxResult
        Get
            Return Me._result
        End Get
    End Property

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click

        'Prüfen, dass Stellplatz nicht schon existiert
        If stockLocationExists() Then
            ' The error has already been logged, and the window stays open so the user can try
            ' again.
            If _existsCheckFailed Then Return
            LogManager.logInfo("Stellplatzname bereits vergeben.", True, True)
            ' On a duplicate the window closes without setting result, and the message box appears
            ' only after closing.
            Me.closeWindow()
            MessageBox.Show("Stellplatz exsitiert bereits")
            Return
        End If

        ' STELLPLATZ ERSTELLEN / EDITIEREN
        If Me.editStockLocation() Then
            Me._result = MessageBoxResult.OK
            Me.closeWindow()
            LogManager.logInfo("Stellplatz wurde erstellt.", True, True)
        Else
            ' keine Vorgänge einleiten, meldungen wurden schon im Vorlauf ausgegeben
        End If

    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        'SCHLIESSEN
        Me._result = MessageBoxResult.Cancel
        Me.closeWindow()
    End Sub

    ''' <summary>
    ''' This covers closing through the title bar as well as through the buttons, so an edit begun
    ''' in OpenEdit is not left open once the window is gone.
    ''' </summary>
    Private Sub window_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        If Not IsNothing(Me.stockLocation) Then
            If Me.stockLocation.editMode Then
                Me.stockLocation.CancelEdit(Me.stockLocation)
            End If
        End If

    End Sub

    Private Sub closeWindow()
        Me.Close()
    End Sub

End Class
