' Dialog for creating a material type or, via OpenEdit, editing an existing one, with name, price
' and density entered in text boxes. Pressing OK first runs a name-uniqueness query, then
' validates each field, writes it into the object and saves. Only a successful save sets result to
' OK and closes the window. Edit mode begun on a passed object is cancelled after every save
' attempt and again when the window closes. result reports OK or Cancel, and keeps its default
' value if the window is closed any other way.
Imports System.Windows
Imports System.Windows.Media
Imports GalveTo.Configs

' Beim Erstellen von Materialtypen
Partial Public Class windowEditMaterialType
    Inherits System.Windows.Window

    Private _result As MessageBoxResult
    Private _existsCheckFailed As Boolean
    Private _materialType As MaterialType

    Public Sub New()
        InitializeComponent()
    End Sub
    Private Sub UCTabMaterialType(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        txtMaterialTypeDescription.Focus()
    End Sub

    ''' <summary>
    ''' Puts the passed object into edit mode before filling the fields, then blocks in ShowDialog
    ''' until the window closes. Without this call _materialType stays Nothing and OK creates a new
    ''' material type.
    ''' </summary>
    Sub OpenEdit(ByVal paramMaterialType As MaterialType)
        _materialType = paramMaterialType
        _materialType.BeginNestedEdit(_materialType, False, True, False) 'initialize editing
        Me.Title = "Materialart bearbeiten"
        txtMaterialTypeDescription.Text = _materialType.name

        txtPrice.Text = _materialType.price
        txtDensity.Text = _materialType.density
        Me.ShowDialog()

    End Sub

    ''' <summary>
    ''' Returns True both when the name is taken and when the query fails. _existsCheckFailed tells
    ''' the two apart, so btnOK_Click skips the duplicate message after the error has already been
    ''' logged.
    ''' </summary>
    Function materialTypeExists() As Boolean
        Dim sql As String
        _existsCheckFailed = False
        Try
            ' if window is opened in edit mode no validation is needed because the name of the edited entity is allowed to be the same as the as now
            If Not IsNothing(_materialType) Then
                ' An edited object that already has a database ID skips the query entirely,
                ' whatever name is now entered.
                If _materialType.materialTypeID.HasValue Then
                    LogManager.logDebug("materialTypeExists-check: false because editing an existing materialtype", True, Nothing)
                    Return False
                End If
            End If

            ' The name is trimmed of spaces and single quotes are doubled before it is placed in
            ' the SQL string literal, so a'b becomes a''b.
            sql = "SELECT MaterialTypeID FROM MaterialType
                        WHERE Name ='" & txtMaterialTypeDescription.Text.Trim(" "c).Replace("'", "''") & "'"

            If ObjectCreationManager.GetObjectsByQuery(GetType(MaterialType), sql, GalveToConfig.RootNameSpace, "", IsolationLevel.ReadCommitted).Cast(Of MaterialType).ToList.Count > 0 Then
                Return True
            End If
        Catch ex As Exception
            _existsCheckFailed = True
            LogManager.logError(Nothing, "Prüfung auf vorhandene Materialart fehlgeschlagen: " & ex.Message, True, True)
            Return True
        End Try
        Return False
    End Function

    Private Function editAndSaveMaterialType() As Boolean
        Try
            Dim editMaterialType As New MaterialType
            ' A new MaterialType is used when the dialog was not opened through OpenEdit;
            ' otherwise the edited object itself receives the values.
            If _materialType Is Nothing Then
                editMaterialType = New MaterialType
            Else
                editMaterialType = _materialType
            End If
            If Not editMaterialType.editMode Then editMaterialType.BeginNestedEdit(editMaterialType, False, True, False)

            ' Fields are checked in the order name, price, density. The first failure colours its
            ' box light coral, focuses it and throws, so the catch shows one message and later
            ' fields are not checked.
            If String.IsNullOrWhiteSpace(txtMaterialTypeDescription.Text) Then
                txtMaterialTypeDescription.Background = Brushes.LightCoral
                txtMaterialTypeDescription.Focus()
                Throw New Exception("Keine Materialbezeichnung eingetragen.")
            Else
                txtMaterialTypeDescription.Background = Brushes.LightGreen
                editMaterialType.name = txtMaterialTypeDescription.Text
            End If

            Dim price As Decimal = 0
            If String.IsNullOrWhiteSpace(txtPrice.Text) Then
                txtPrice.Background = Brushes.LightCoral
                txtPrice.Focus()
                Throw New Exception("Keinen Preis eingetragen.")
            ElseIf Not Decimal.TryParse(txtPrice.Text, price) Then
                txtPrice.Background = Brushes.LightCoral
                txtPrice.Focus()
                Throw New Exception("Keinen gültigen Preis eingetragen: " & txtPrice.Text)
            ElseIf price < 0 OrElse price > 25000 Then
                txtPrice.Background = Brushes.LightCoral
                txtPrice.Focus()
                Throw New Exception("Preis liegt nicht im vordefinierten Bereich: " & txtPrice.Text)
            Else
                txtPrice.Background = Brushes.LightGreen
                editMaterialType.price = price
            End If

            Dim density As Decimal = 0
            If String.IsNullOrWhiteSpace(txtDensity.Text) Then
                txtDensity.Background = Brushes.LightCoral
                txtDensity.Focus()
                Throw New Exception("Keine Materialdichte eingetragen.")
            ElseIf Not Decimal.TryParse(txtDensity.Text, density) Then
                txtDensity.Background = Brushes.LightCoral
                txtDensity.Focus()
                Throw New Exception("Keine gültige Materialdichte eingetragen.")
            ElseIf density < 0 OrElse density > 100 Then
                txtDensity.Background = Brushes.LightCoral
                txtDensity.Focus()
                Throw New Exception("Dichte liegt nicht im vordefinierten Bereich: " & txtDensity.Text)
            Else
                txtDensity.Background = Brushes.LightGreen
                editMaterialType.density = density
            End If

            ' Save must report a positive result; zero is turned into an exception so it reaches
            ' the same message box as the validation errors.
            If editMaterialType.Save > 0 Then
                LogManager.logInfo(editMaterialType.translatedDocumentName & " wurde gespeichert.", True, True)
                Return True
            Else
                Throw New Exception("Fehler beim Speichern von Materialart.")
            End If
        Catch ex As Exception
            LogManager.logInfoMessageBox("Materialart konnte nicht bearbeitet werden: " & ex.Message, "Info", True, True)
        Finally
            'remove edit mode from the object
            If Not IsNothing(_materialType) AndAlso _materialType.editMode Then
                _materialType.CancelEdit(_materialType)
            End If
        End Try
        Return False
    End Function

    Public ReadOnly Property result As MessageBoxResult
        Get
            Return _result
        End Get
    End Property

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click

        If materialTypeExists() Then
            If Not _existsCheckFailed Then LogManager.logInfoMessageBox("Materialart existiert bereits!", "Info", True, True)
            Exit Sub
        End If

        ' The window closes only after a successful save, so on a validation error it stays open
        ' with the offending field highlighted.
        If editAndSaveMaterialType() Then
            _result = MessageBoxResult.OK
            closeWindow()
            LogManager.logInfo("Materialart erstellt.", True, True)
        End If
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        _result = MessageBoxResult.Cancel
        closeWindow()
    End Sub

    Private Sub window_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        ' Covers every way of closing, including the title bar, so a passed object does not stay
        ' in edit mode.
        If Not IsNothing(_materialType) AndAlso _materialType.editMode Then
            _materialType.CancelEdit(_materialType)
        End If
    End Sub

    Private Sub closeWindow()
        Me.Close()
    End Sub

End Class
