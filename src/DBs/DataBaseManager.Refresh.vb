Imports System.Data.SqlClient
Imports GalveTo.DBs.DataBaseManager

Namespace DBs
Partial Public Class DataBaseManager
    'Dieses Dictionary enthaelt alle DataBaseManager die dynamisch erzeugt wurden. 
#Region "ContraintList"
    Friend Shared Function GetReferenceRows(tabname As String, originatingRow As DataRow, RootNameSpace As String) As DataSet
        Dim cloneTable As New DataTable
        cloneTable = DBDictionary(RootNameSpace).getTable("ConstraintList").Clone
        Dim newData As New DataSet
        For Each row As DataRow In DBDictionary(RootNameSpace).dsData.Tables("ConstraintList").Rows

            Dim cloneTable2 As New DataTable
            ' This clone is made for every constraint row, before the PK_TABLE_NAME check, so each
            ' FK_TABLE_NAME must name a table in dsData.
            cloneTable2 = DBDictionary(RootNameSpace).dsData.Tables(row("FK_TABLE_NAME")).Clone
            If row("PK_TABLE_NAME") = tabname Then
                cloneTable.ImportRow(row)
                ' Only the first primary key column of originatingRow is used, and its value goes
                ' into the filter text as it is. For example, FK_COLUMN_NAME "OrderId" and key 42
                ' give the filter "OrderId = 42".
                Dim asdfsdf As DataRow() = DBDictionary(RootNameSpace).dsData.Tables(row("FK_TABLE_NAME")).Select(row("FK_COLUMN_NAME") & " = " & originatingRow(originatingRow.Table.PrimaryKey(0).ToString))
                For Each asdf In asdfsdf
                    cloneTable2.ImportRow(asdf)
                Next

                ' Only constraints that have at least one referencing row add a table, so the
                ' result is empty when nothing references the record.
                If cloneTable2.Rows.Count > 0 Then
                    If newData.Tables.Contains(cloneTable2.TableName) Then
                        newData.Tables(cloneTable2.TableName).Merge(cloneTable2)
                    Else
                        newData.Tables.Add(cloneTable2)
                    End If
                End If
            End If
        Next
        If cloneTable.Rows.Count > 0 Then newData.Tables.Add(cloneTable)
        Return newData
    End Function
#End Region

    Friend Shared Sub RefreshDataSet(ByVal RootNameSpace As String, ByVal newData As DataSet)
        ' Off the UI thread, the call re-posts itself to the dispatcher and returns without
        ' waiting. The cached tables feed the controls, so the merge only ever runs on the UI
        ' thread.
        If Not Application.Current.Dispatcher.CheckAccess Then
            Try
                Application.Current.Dispatcher.BeginInvoke(New RefreshDataSetDelegate(AddressOf RefreshDataSet), RootNameSpace, newData)
            Catch ex As System.Threading.ThreadInterruptedException
                'The dispatcher is shut down. We just discard the refresh.
            End Try
        Else
            Try
                'if this is at startup, the dbdictionary isn't initialised yet
                If IsNothing(newData) OrElse newData.Tables.Count <= 0 OrElse Not isDBInitialised(RootNameSpace) Then Exit Sub
                For Each neTab As DataTable In newData.Tables
                    If DBDictionary(RootNameSpace).dsData.Tables.Contains(neTab.TableName) Then
                        'Get the current table from the original data, which is used to build the controls
                        Dim currentTable As DataTable = CType(DBDictionary(RootNameSpace).dsData.Tables(neTab.TableName), DataTable)

                        'First we check if the deletion of an entry happend
                        If currentTable.Rows.Count > 0 Then
                            ' AcceptChanges removes deleted rows for good, so the join and Find
                            ' below never read a deleted row. It also commits every other pending
                            ' change in this table.
                            If (From row As DataRow In currentTable Where row.RowState = DataRowState.Deleted).Any Then
                                currentTable.AcceptChanges()
                            End If
                        End If
                        'now lets check if any entry changed
                        Dim changedRows As System.Collections.Generic.IEnumerable(Of DataRow)
                        If neTab.Columns.Contains("ModifyTime") Then
                            ' A row counts as changed only if its ModifyTime is newer than the
                            ' cached one, or the cached one has none. Rows are matched on the first primary key column
                            ' converted with CInt, so that key must fit an Integer.
                            changedRows = From newTab In neTab
                                          Join currentTab In currentTable On CInt(newTab(neTab.PrimaryKey(0).ToString)) Equals CInt(currentTab(neTab.PrimaryKey(0).ToString))
                                          Where Not newTab.IsNull("ModifyTime") AndAlso (currentTab.IsNull("ModifyTime") OrElse newTab.Field(Of DateTime)("ModifyTime") > currentTab.Field(Of DateTime)("ModifyTime"))
                                          Select newTab
                        Else
                            ' Without ModifyTime, rows that equal a cached row in every column are
                            ' handled as changed.
                            changedRows = neTab.AsEnumerable.Intersect(currentTable.AsEnumerable, DataRowComparer.Default)
                        End If
                        Dim somethingchanged = False
                        For Each changedRow As DataRow In changedRows
                            somethingchanged = True
                            ObjectCreationManager.CreateObjectByDataRow(changedRow, RootNameSpace, False)
                            'We need to remove the old changed rows, as there will otherwise be a doubling of rows
                            'Find out what the primary key is
                            Dim primaryKey As New List(Of Object)
                            For Each prim As DataColumn In currentTable.PrimaryKey
                                primaryKey.Add(changedRow(prim.ColumnName))
                            Next
                            'Using the primary key, we find the row with the changed element..
                            Dim oldRow As DataRow = currentTable.Rows.Find(primaryKey.ToArray)
                            'and then delete it.
                            If Not IsNothing(oldRow) AndAlso oldRow.Table.Equals(currentTable) Then currentTable.Rows.Remove(oldRow)
                        Next
                        'If something was changed, we now need to update the data. Changed data should have been changed in the old dataTables too
                        If somethingchanged Then
                            ' The whole newData is merged, not only neTab, and one refreshComplete
                            ' is raised for each table that had changes.
                            DBDictionary(RootNameSpace).dsData.Merge(newData)
                            'Now we can safely raise the refreshEvent, as the data was updated.
                            RaiseEvent refreshComplete(RootNameSpace, currentTable.TableName)
                        End If
                        ' Any incoming row that differs in some column from every cached row
                        ' counts as new. So a row with an edited value but no newer ModifyTime is
                        ' still replaced here.
                        Dim newrows = neTab.AsEnumerable.Except(currentTable.AsEnumerable, DataRowComparer.Default)
                        If newrows.Any Then
                            ' Cloning currentTable keeps its schema and primary key, which Merge
                            ' and Find rely on.
                            Dim newT As DataTable = currentTable.Clone()
                            ' OverwriteChanges loads the copied rows as Unchanged.
                            newrows.CopyToDataTable(newT, LoadOption.OverwriteChanges)

                            For Each newRow As DataRow In newT.Rows
                                ObjectCreationManager.CreateObjectByDataRow(newRow, RootNameSpace, False)
                                'we remove the old data row, as the primary is doublicated by the new
                                Dim primaryKey As New List(Of Object)
                                For Each prim As DataColumn In currentTable.PrimaryKey
                                    primaryKey.Add(newRow(prim.ColumnName))
                                Next
                                Dim oldRow As DataRow = currentTable.Rows.Find(primaryKey.ToArray)
                                If Not IsNothing(oldRow) AndAlso oldRow.Table.Equals(currentTable) Then currentTable.Rows.Remove(oldRow)
                            Next
                            DBDictionary(RootNameSpace).dsData.Merge(newT)
                            RaiseEvent refreshComplete(RootNameSpace, currentTable.TableName)
                        End If
                    End If
                Next
            Catch ex As Exception
                ' Only the message is logged. Tables handled before the failure stay merged.
                LogManager.logDebug("Refresh of data failed: " & ex.Message, True, Nothing)
            End Try
        End If


    End Sub

    ''' <summary>
    ''' Diese Funktion soll von aussen verwendet werden um aktualisierte und neue Daten mit denen im TableManager zu vergleichen.
    ''' Das Data Set leer zurueck gegeben wenn es keine neuen Daten gibt. Ansonsten ist es mit Daten gefuellt.
    ''' </summary>
    ''' <param name="GetLoadDuringStartups">Legt fest ob man grundsaetzlich alle Initial Tabellen holt oder nur die welche mit "load during startup" versehen sind.</param>
    Friend Overloads Shared Function GetRefreshedData(RootNameSpace As String, GetLoadDuringStartups As Boolean) As DataSet
        Dim dataToRet As New DataSet
        ' Refresh queries are serialised here. RefreshLock must be set before the first call,
        ' because SyncLock on Nothing throws.
        SyncLock RefreshLock
            Try

                'Suche zuerst mal alle tabellen welche aktualisiert werden muessen
                Dim sqlQueryList As New List(Of queryStruct)
                Dim specialQueriesList As New List(Of queryStruct)

                ' The Dictionary indexer throws for an unknown RootNameSpace. IsNothing only
                ' catches an entry stored as Nothing.
                If Not IsNothing(DBDictionary(RootNameSpace)) Then
                    If Not IsNothing(DBDictionary(RootNameSpace).tableList) Then
                        For Each table As Object In DBDictionary(RootNameSpace).TableList

                            Dim qStruct As queryStruct = CType(table, queryStruct)
                            ' A blank dataSetTableName falls back to tableName, the name used to
                            ' look up the cached table.
                            If String.IsNullOrEmpty(qStruct.dataSetTableName) Then qStruct.dataSetTableName = qStruct.tableName
                            Dim refreshTable As Boolean
                            If Not IsNothing(qStruct.RefreshTable) Then
                                refreshTable = qStruct.RefreshTable
                            Else
                                refreshTable = False
                            End If
                            Dim loadDuringStartup As Boolean
                            If Not IsNothing(qStruct.loadDuringStartup) Then
                                loadDuringStartup = qStruct.loadDuringStartup
                            Else
                                loadDuringStartup = False
                            End If

                            ' A table is refreshed if RefreshTable is set, or if loadDuringStartup
                            ' is set and the caller asked for startup tables. A missing flag
                            ' counts as False.
                            If refreshTable Or (loadDuringStartup And GetLoadDuringStartups) Then
                                Dim table1 As DataTable = DBDictionary(RootNameSpace).getTable(qStruct.dataSetTableName)
                                ' Child tables of a selected table are queued before the parent. A
                                ' child with its own query goes to the special queries list.
                                If table1.ChildRelations.Count > 0 Then
                                    For Each dr As DataRelation In table1.ChildRelations
                                        Dim childTable As DataTable = dr.ChildTable
                                        Dim relationQueryStruct As queryStruct = FindInQueryStructs(RootNameSpace, childTable.TableName)
                                        ' A child without a matching queryStruct, where both names
                                        ' are empty, is skipped.
                                        If Not (String.IsNullOrEmpty(relationQueryStruct.tableName) And String.IsNullOrEmpty(relationQueryStruct.dataSetTableName)) Then
                                            If String.IsNullOrEmpty(relationQueryStruct.query) Then
                                                sqlQueryList.Add(relationQueryStruct)
                                            Else
                                                specialQueriesList.Add(relationQueryStruct)
                                            End If
                                        End If
                                    Next
                                End If
                                sqlQueryList.Add(qStruct)
                            End If
                        Next
                    End If
                End If
                If Not IsNothing(DBDictionary(RootNameSpace)) Then
                    If Not IsNothing(DBDictionary(RootNameSpace).specialQueries) Then
                        For Each query As Object In DBDictionary(RootNameSpace).specialQueries

                            Dim qStruct As queryStruct = CType(query, queryStruct)
                            If String.IsNullOrEmpty(qStruct.dataSetTableName) Then qStruct.dataSetTableName = qStruct.tableName
                            Dim refreshTable As Boolean
                            If Not IsNothing(qStruct.RefreshTable) Then
                                refreshTable = qStruct.RefreshTable
                            Else
                                refreshTable = False
                            End If
                            Dim loadDuringStartup As Boolean
                            If Not IsNothing(qStruct.loadDuringStartup) Then
                                loadDuringStartup = qStruct.loadDuringStartup
                            Else
                                loadDuringStartup = False
                            End If

                            If refreshTable Or (loadDuringStartup And GetLoadDuringStartups) Then
                                Dim table1 As DataTable = DBDictionary(RootNameSpace).getTable(qStruct.dataSetTableName)
                                If table1.ChildRelations.Count > 0 Then
                                    For Each dr As DataRelation In table1.ChildRelations
                                        Dim table As DataTable = dr.ChildTable
                                        Dim relationQueryStruct As queryStruct = FindInQueryStructs(RootNameSpace, table.TableName)
                                        If Not (String.IsNullOrEmpty(relationQueryStruct.tableName) And String.IsNullOrEmpty(relationQueryStruct.dataSetTableName)) Then
                                            If String.IsNullOrEmpty(relationQueryStruct.query) Then
                                                sqlQueryList.Add(relationQueryStruct)
                                            Else
                                                specialQueriesList.Add(relationQueryStruct)
                                            End If
                                        End If
                                    Next
                                End If
                                specialQueriesList.Add(qStruct)
                            End If
                        Next
                    End If
                End If
                ' Plain table queries run first and special queries after, both filling dataToRet.
                DoTableList(RootNameSpace, sqlQueryList, False, dataToRet, True, True)
                DoSpecialQueries(RootNameSpace, specialQueriesList, False, dataToRet, True, True)


                Return dataToRet

            Catch ex As Exception
                ' On failure the partly filled DataSet is still returned, so the caller may
                ' receive only some of the tables.
                LogManager.logError(ex, "Could not retrieve fresh Data: ", True, True)
                Return dataToRet
            End Try

        End SyncLock
    End Function

End Class
End Namespace
