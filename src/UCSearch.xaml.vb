Imports System.Reflection

''' <summary>
''' Search dialog content: lists the records of a table, narrowed by the search text, and hands the
''' chosen record's ID (or the value of returnColumn) back through returnTextBox; the parent
''' window's DialogResult tells whether a record was chosen.
''' </summary>
Public Class UCSearch

    ''' <summary>
    ''' A fixed condition on the listed records: the property column must equal value.
    ''' </summary>
    Public Class FilterOption
        Public Property column As String
        Public Property value As Object
    End Class

    Private _returnTextBox As TextBox
    Private _parentWindow As Window
    Private _returnColumn As String
    Private _allRecords As New List(Of BaseClassData)
    Private _searchColumns As New List(Of String)

    ''' <param name="tableName">Table whose records are listed.</param>
    ''' <param name="returnTextBox">Receives the value of the chosen record.</param>
    ''' <param name="parentWindow">Window showing this control; DialogResult True on a choice.</param>
    ''' <param name="returnColumn">Property handed back; empty for ID.</param>
    ''' <param name="filterColumn">Optional property that must equal filterValue.</param>
    ''' <param name="filterValue">Value for filterColumn.</param>
    ''' <param name="rootNameSpace">Root namespace of the table; empty for the program's own.</param>
    ''' <param name="filterOptions">Further fixed conditions.</param>
    Public Sub New(tableName As String, returnTextBox As TextBox, parentWindow As Window, returnColumn As String,
                   filterColumn As String, filterValue As Object, rootNameSpace As String, filterOptions As FilterOption())
        InitializeComponent()
        _returnTextBox = returnTextBox
        _parentWindow = parentWindow
        _returnColumn = If(String.IsNullOrEmpty(returnColumn), "ID", returnColumn)

        Try
            Dim recordType As Type = ObjectCreationManager.getTypeByTableName(tableName)
            If IsNothing(recordType) Then
                LogManager.logError(Nothing, "Suche: Tabelle " & tableName & " ist unbekannt.", True, True)
                Exit Sub
            End If
            Dim rns As String = If(String.IsNullOrEmpty(rootNameSpace), Configs.GalveToConfig.RootNameSpace, rootNameSpace)
            Dim records As List(Of BaseClassData) = ObjectCreationManager.getObjectList(recordType, rns, False, False, False)
            If Not IsNothing(records) Then _allRecords = records.FindAll(Function(x) Not x.isDeleted)

            Dim conditions As New List(Of FilterOption)
            If Not String.IsNullOrEmpty(filterColumn) Then conditions.Add(New FilterOption With {.column = filterColumn, .value = filterValue})
            If Not IsNothing(filterOptions) Then conditions.AddRange(filterOptions.Where(Function(x) Not IsNothing(x)))
            For Each condition In conditions
                Dim fOption As FilterOption = condition
                _allRecords = _allRecords.FindAll(Function(x) Object.Equals(If(getPropertyValue(x, fOption.column), "").ToString, If(fOption.value, "").ToString))
            Next

            ' Columns: the ID, the returned property and the filter columns the record type names.
            Dim template As BaseClassData = CType(Activator.CreateInstance(recordType), BaseClassData)
            addColumn("ID", "ID")
            If _returnColumn <> "ID" Then addColumn(_returnColumn, _returnColumn)
            For Each kvp In template.filterColumns
                If Not _searchColumns.Contains(kvp.Key) Then addColumn(kvp.Key, kvp.Value)
            Next
            If template.filterColumns.Count = 0 Then addColumn("translatedDocumentName", template.translatedTableName)
        Catch ex As Exception
            LogManager.logError(ex, "Suche in " & tableName & " konnte nicht geöffnet werden.", True, True)
        End Try

        showRecords()
    End Sub

    Private Sub addColumn(propertyName As String, header As String)
        _searchColumns.Add(propertyName)
        dgSearchResult.Columns.Add(New DataGridTextColumn With {.Header = header, .Binding = New Binding(propertyName)})
    End Sub

    Private Shared Function getPropertyValue(record As BaseClassData, propertyName As String) As Object
        Dim pi As PropertyInfo = record.GetType.GetProperties(BindingFlags.Public Or BindingFlags.Instance).FirstOrDefault(Function(p) p.GetIndexParameters.Length = 0 AndAlso p.Name.Equals(propertyName, StringComparison.OrdinalIgnoreCase))
        If IsNothing(pi) Then Return Nothing
        Return pi.GetValue(record, Nothing)
    End Function

    ''' <summary>
    ''' Shows the records in which every word of the search text is found in one of the columns.
    ''' </summary>
    Private Sub showRecords()
        Dim words() As String = txtSearch.Text.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        Dim found As List(Of BaseClassData) = _allRecords.FindAll(
            Function(record) words.All(Function(word) _searchColumns.Any(Function(col)
                                                                            Dim v As Object = getPropertyValue(record, col)
                                                                            Return Not IsNothing(v) AndAlso v.ToString.IndexOf(word, StringComparison.CurrentCultureIgnoreCase) >= 0
                                                                         End Function)))
        dgSearchResult.ItemsSource = found
        lblCount.Content = found.Count & If(found.Count = 1, " Eintrag", " Einträge")
    End Sub

    Private Sub txtSearch_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtSearch.TextChanged
        If IsInitialized Then showRecords()
    End Sub

    Private Sub UCSearch_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        txtSearch.Focus()
    End Sub

    Private Sub applySelection()
        Dim record As BaseClassData = TryCast(dgSearchResult.SelectedItem, BaseClassData)
        If IsNothing(record) Then
            LogManager.logInfo("Es ist kein Eintrag ausgewählt.", True, True)
            Exit Sub
        End If
        Dim value As Object = getPropertyValue(record, _returnColumn)
        If Not IsNothing(_returnTextBox) Then _returnTextBox.Text = If(IsNothing(value), "", value.ToString)
        If Not IsNothing(_parentWindow) Then _parentWindow.DialogResult = True
    End Sub

    Private Sub btnApply_Click(sender As Object, e As RoutedEventArgs) Handles btnApply.Click
        applySelection()
    End Sub

    Private Sub dgSearchResult_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles dgSearchResult.MouseDoubleClick
        If Not IsNothing(dgSearchResult.SelectedItem) Then applySelection()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        If Not IsNothing(_parentWindow) Then _parentWindow.DialogResult = False
    End Sub

End Class
