Imports System.IO
Imports System.Text
Imports Microsoft.Win32

Namespace HelperClasses
    ''' <summary>
    ''' Exports the rows of a DataGrid as a CSV file (";" separated, UTF-8, header line from the
    ''' column headers) after asking the user where to save it.
    ''' </summary>
    Public Class CSVHelper

        ''' <summary>
        ''' Returns False when the user cancels the dialog or anything fails, and True only after
        ''' the file is written. The grid is read as it stands when called, so sorting and filtering
        ''' done in the grid carry into the file.
        ''' </summary>
        Public Shared Function exportDataToCSV(ByVal grid As DataGrid, ByVal fileName As String) As Boolean
            Try
                Dim dialog As New SaveFileDialog With {.FileName = fileName, .DefaultExt = ".csv", .Filter = "CSV-Datei (*.csv)|*.csv"}
                ' ShowDialog returns a nullable Boolean, so a Nothing result counts as cancelled,
                ' the same as False.
                If Not dialog.ShowDialog().GetValueOrDefault Then Return False

                ' Only visible columns are exported, in their on-screen order, so header and cells
                ' line up with what the user sees even after columns were hidden or reordered.
                Dim columns As List(Of DataGridColumn) = grid.Columns.Where(Function(c) c.Visibility = Visibility.Visible).OrderBy(Function(c) c.DisplayIndex).ToList
                Dim csv As New StringBuilder
                ' A column without a header gives an empty header cell, so the number of fields
                ' per line stays equal.
                csv.AppendLine(String.Join(";", columns.Select(Function(c) quote(If(c.Header, "").ToString))))
                For Each item As Object In grid.Items
                    ' An editable grid shows an empty new-row placeholder at its end; it is not a
                    ' record and would otherwise add a blank line.
                    If item Is CollectionView.NewItemPlaceholder Then Continue For
                    csv.AppendLine(String.Join(";", columns.Select(Function(c) quote(cellText(item, c)))))
                Next
                ' The UTF8Encoding(True) instance writes a byte order mark, so programs opening
                ' the file recognize it as UTF-8 and umlauts survive.
                File.WriteAllText(dialog.FileName, csv.ToString, New UTF8Encoding(True))
                LogManager.logInfo("Die Daten wurden nach " & dialog.FileName & " exportiert.", False, True)
                Return True
            Catch ex As Exception
                ' Unlike the success notice, a failure is shown to the user in a message box and
                ' also logged.
                LogManager.logError(ex, "CSV-Export fehlgeschlagen.", True, True)
            End Try
            Return False
        End Function

        ''' <summary>
        ''' The value behind a bound column: a DataRowView column, else the item's property.
        ''' </summary>
        Private Shared Function cellText(ByVal item As Object, ByVal column As DataGridColumn) As String
            ' SortMemberPath is the fallback for columns without a simple Binding, such as
            ' template columns; an empty path yields an empty cell.
            Dim path As String = column.SortMemberPath
            If TypeOf column Is DataGridBoundColumn AndAlso TypeOf CType(column, DataGridBoundColumn).Binding Is Binding Then
                path = CType(CType(column, DataGridBoundColumn).Binding, Binding).Path.Path
            End If
            If String.IsNullOrEmpty(path) Then Return ""
            Dim value As Object = Nothing
            If TypeOf item Is DataRowView Then
                Dim row As DataRowView = CType(item, DataRowView)
                ' A path that is not a column of the row's table gives "" instead of an exception.
                If row.Row.Table.Columns.Contains(path) Then value = row(path)
            Else
                ' A dotted path is followed one property at a time, e.g. "article.name" reads
                ' item.article, then its name; an unknown property or a Nothing on the way ends
                ' the walk with Nothing.
                For Each part As String In path.Split("."c)
                    If IsNothing(item) Then Exit For
                    Dim prop As Reflection.PropertyInfo = item.GetType.GetProperty(part)
                    item = If(IsNothing(prop), Nothing, prop.GetValue(item))
                Next
                value = item
            End If
            Return If(IsNothing(value) OrElse IsDBNull(value), "", value.ToString)
        End Function

        Private Shared Function quote(ByVal text As String) As String
            ' Only fields containing the separator, a quote or a line break are quoted. Example:
            ' a"b;c contains ";", its quote is doubled to a""b;c, and the result is "a""b;c".
            If text.Contains(";") OrElse text.Contains("""") OrElse text.Contains(vbLf) OrElse text.Contains(vbCr) Then
                Return """" & text.Replace("""", """""") & """"
            End If
            Return text
        End Function

    End Class
End Namespace
