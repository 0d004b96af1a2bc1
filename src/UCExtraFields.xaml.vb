''' <summary>
''' Shows the extra fields (the row of table "&lt;tableName&gt;_Extra") of the record in the
''' DataContext: one line per column, editable while the overview is in edit mode.
''' </summary>
Public Class UCExtraFields

    ''' <summary>
    ''' Columns kept by the database itself.
    ''' </summary>
    Private Shared ReadOnly hiddenColumns As New List(Of String) From {"CreateTime", "ModifyTime", "CreatedBy", "ModifiedBy"}

    ''' <summary>
    ''' The record whose resetExtraFieldsEvent is subscribed; it is kept so the handler can be
    ''' removed again when the DataContext changes.
    ''' </summary>
    Private _record As BaseClassData
    ''' <summary>
    ''' Remembered so that editors rebuilt later by buildFields get the current edit mode and not
    ''' the default False.
    ''' </summary>
    Private _editMode As Boolean = False

    Public Sub onOverViewEditModeChanged(editMode As Boolean)
        ' The edit mode may be switched from another thread. The call is marshalled to the UI
        ' thread with a synchronous Invoke, and Exit Sub stops the body from running a second
        ' time.
        If Not Dispatcher.CheckAccess Then
            Dispatcher.Invoke(Sub() onOverViewEditModeChanged(editMode))
            Exit Sub
        End If
        _editMode = editMode
        GeneralModifiers.recursiveChangeEditMode(gridExtraFields, editMode)
    End Sub

    Private Sub UCExtraFields_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        ' The old record is unsubscribed first. Otherwise a record no longer shown would still
        ' rebuild this grid when its extra fields are reset.
        If Not IsNothing(_record) Then RemoveHandler _record.resetExtraFieldsEvent, AddressOf onResetExtraFields
        _record = TryCast(DataContext, BaseClassData)
        If Not IsNothing(_record) Then AddHandler _record.resetExtraFieldsEvent, AddressOf onResetExtraFields
        buildFields()
    End Sub

    Private Sub onResetExtraFields(record As BaseClassData)
        If Not Dispatcher.CheckAccess Then
            Dispatcher.Invoke(Sub() onResetExtraFields(record))
            Exit Sub
        End If
        buildFields()
    End Sub

    Private Sub buildFields()
        ' Both the children and the row definitions are cleared, so that rows do not pile up over
        ' repeated rebuilds.
        gridExtraFields.Children.Clear()
        gridExtraFields.RowDefinitions.Clear()
        Dim row As DataRowView = Nothing
        Try
            ' A failure while reading the extra row is only logged. The row stays Nothing and the
            ' grid stays empty.
            If Not IsNothing(_record) AndAlso _record.extraFieldTableAvailable Then row = _record.extraFieldRow
        Catch ex As Exception
            LogManager.logDebug("Extra fields could not be read: " & ex.Message, True, Nothing)
        End Try
        ' The hint is shown only when there is a record without an extra row. With no record at
        ' all, both the hint and the grid stay empty.
        lblNoExtraFields.Visibility = If(IsNothing(row) AndAlso Not IsNothing(_record), Visibility.Visible, Visibility.Collapsed)
        If IsNothing(row) Then Exit Sub

        For Each col As DataColumn In row.Row.Table.Columns
            ' Skips the key column (name ending in "_ExtraID") and the columns the database
            ' maintains itself.
            If col.ColumnName.EndsWith("_ExtraID") OrElse hiddenColumns.Contains(col.ColumnName) Then Continue For
            gridExtraFields.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
            ' Each shown column takes the next grid row. For example, the third column kept goes
            ' to row 2. The caption stays in the default column 0, and the editor goes in column
            ' 1.
            Dim rowIndex As Integer = gridExtraFields.RowDefinitions.Count - 1

            Dim caption As New Label With {.Content = GermanDictionary.translate(col.ColumnName) & ":"}
            Grid.SetRow(caption, rowIndex)
            gridExtraFields.Children.Add(caption)

            ' The indexer path "[Name]" binds to that column of the DataRowView. TwoWay binding
            ' with a PropertyChanged trigger writes each change straight into the row.
            Dim valueBinding As New Binding("[" & col.ColumnName & "]") With {.Source = row, .Mode = BindingMode.TwoWay, .UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged}
            Dim editor As FrameworkElement
            If col.DataType Is GetType(Boolean) Then
                editor = New CheckBox With {.VerticalAlignment = VerticalAlignment.Center}
                editor.SetBinding(CheckBox.IsCheckedProperty, valueBinding)
            ElseIf col.DataType Is GetType(Date) Then
                editor = New DatePicker
                editor.SetBinding(DatePicker.SelectedDateProperty, valueBinding)
            Else
                ' DataColumn.MaxLength is -1 when the column has no limit. That value is mapped to
                ' 0, which a TextBox treats as unlimited.
                editor = New TextBox With {.MaxLength = If(col.MaxLength > 0, col.MaxLength, 0)}
                editor.SetBinding(TextBox.TextProperty, valueBinding)
            End If
            editor.Margin = New Thickness(0, 2, 0, 2)
            Grid.SetRow(editor, rowIndex)
            Grid.SetColumn(editor, 1)
            gridExtraFields.Children.Add(editor)
        Next
        ' The editors were just created, so they take the stored mode instead of waiting for the
        ' next onOverViewEditModeChanged call.
        GeneralModifiers.recursiveChangeEditMode(gridExtraFields, _editMode)
    End Sub

End Class
