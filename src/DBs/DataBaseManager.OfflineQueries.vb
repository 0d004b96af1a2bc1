' Queues SQL statements that could not run while the live database was unreachable, and replays a
' DataSet of that shape later. SaveExtraFieldQueryTable builds the fixed-name tables
' "extraFieldQueries" and "offlineDictionaryQueryTable" through the two Create helpers. It then
' adds or merges them into the per-namespace DataSets held in DBDictionary and writes those sets
' out through DataSetToXML. ExecuteOfflineQueries runs the dictionary statements linked by
' ReferencedID before each extra-field statement and copies each new identity key into the
' in-memory Dictionary table. DeleteOfflineDataSet removes a stored file.
Option Explicit On

Namespace DBs
Partial Public Class DataBaseManager

    ''' <summary>
    ''' Führt alle im DataSet (von Tabelle 'offlineDictionaryQueryTable' und 'extraFieldQueries')
    ''' enthaltenen offlineQueries nacheinander aus, um Uploads die offline abgegeben
    ''' wurden ausführen zu können, sobald Verbindung mit LiveDB hergestellt ist.
    ''' </summary>
    ''' <returns></returns>
    Private Shared Function ExecuteOfflineQueries(dataSetToExecute As DataSet, RootNameSpace As String) As Boolean

        ' Any exception, including a failed Open or a bad statement, is logged and turns into
        ' False. Statements that ran before the failure stay executed, because no transaction is
        ' used.
        Try
            ' One command object is reused for every statement by swapping its CommandText, and
            ' both objects are disposed at End Using.
            Using sqlConnection As New SqlClient.SqlConnection, sqlCommandOffline As New SqlClient.SqlCommand
                Dim sqlAdapter As New SqlClient.SqlDataAdapter
                sqlConnection.ConnectionString = DBDictionary(RootNameSpace).config.ConnectionString

                sqlCommandOffline.Connection = sqlConnection

                If sqlCommandOffline.Connection.State <> ConnectionState.Open Then
                    ' Open throws when the server cannot be reached, which ends in the catch with
                    ' False before any queued statement runs.
                    sqlConnection.Open()
                End If

                ' With an extra-field table, dictionary rows run only as part of their extra-field
                ' row. Without one, the Else branch runs every dictionary row without fetching
                ' keys.
                If dataSetToExecute.Tables.Contains("extraFieldQueries") Then
                    For Each queries As DataRow In dataSetToExecute.Tables("extraFieldQueries").Rows
                        'Dictionary-Queries ausführen
                        If dataSetToExecute.Tables.Contains("offlineDictionaryQueryTable") Then
                            'Selektiert alle zugehörigen Einträge im In-Memory Dictionary
                            Dim dictionaryRows As DataRow() = dataSetToExecute.Tables("offlineDictionaryQueryTable").Select("ReferencedID = " & CStr(queries("ReferencedID")))
                            ' The filter is plain text: ReferencedID 5 gives "ReferencedID = 5",
                            ' so only dictionary rows queued with this extra-field row's
                            ' ReferencedID run here.
                            For Each dictionaryRow As DataRow In dictionaryRows
                                sqlCommandOffline.CommandText = CStr(dictionaryRow("Query"))

                                ' A dictionary statement is skipped silently when the connection
                                ' is not open.
                                If sqlCommandOffline.Connection.State = ConnectionState.Open Then
                                    ' Only a statement that affected at least one row fetches a
                                    ' key. A zero count leaves DictionaryID and the extra-field
                                    ' row untouched.
                                    If sqlCommandOffline.ExecuteNonQuery > 0 Then
                                        'Primärschlüssel des Eintrags abfragen
                                        sqlCommandOffline.CommandText = "SELECT @@IDENTITY"
                                        ' @@IDENTITY is SQL Server's last identity value generated
                                        ' on this connection. If none exists it is DBNull, CStr
                                        ' throws, and the method returns False.
                                        Dim offlinePrimaryKeyID As String = CStr(sqlCommandOffline.ExecuteScalar)
                                        'Primärschlüssel dem dictionaryItem zuweisen, damit dieser zugeordnet werden kann
                                        queries(dictionaryRow("DictionaryName")) = offlinePrimaryKeyID

                                        ' Dictionary in RAM
                                        dataSetToExecute.Tables("offlineDictionaryQueryTable").BeginLoadData()
                                        ' ReadOnly is lifted on every successful insert so the key
                                        ' can be written even if the column was loaded as
                                        ' read-only.
                                        dataSetToExecute.Tables("offlineDictionaryQueryTable").Columns("DictionaryID").ReadOnly = False
                                        dictionaryRow("DictionaryID") = offlinePrimaryKeyID
                                        ' ImportRow copies the row, now carrying the new key, into
                                        ' the Dictionary table of dsData, so the in-memory
                                        ' dictionary follows the live database without a reload.
                                        DBDictionary(RootNameSpace).dsData.Tables("Dictionary").ImportRow(dictionaryRow)

                                    End If
                                End If
                            Next
                            ' EndLoadData runs once per extra-field row, even when no insert
                            ' succeeded and BeginLoadData was never called.
                            dataSetToExecute.Tables("offlineDictionaryQueryTable").EndLoadData()
                            ' AcceptChanges marks the written DictionaryID values as unchanged in
                            ' the offline table.
                            dataSetToExecute.Tables("offlineDictionaryQueryTable").AcceptChanges()

                        End If

                        ' ExtraField Query ausführen
                        If sqlCommandOffline.Connection.State <> ConnectionState.Open Then
                            ' If the connection dropped during the dictionary statements, it is
                            ' reopened only after IsDataBaseOnline confirms the database is
                            ' reachable. Otherwise the extra-field statement is skipped.
                            sqlCommandOffline.Connection.ConnectionString = DBDictionary(RootNameSpace).config.ConnectionString
                            If IsDataBaseOnline(DBDictionary(RootNameSpace).config.ConnectionString) Then
                                sqlCommandOffline.Connection.Open() ' offlineDatenbank öffnen
                            End If
                        End If

                        If sqlCommandOffline.Connection.State = ConnectionState.Open Then
                            sqlCommandOffline.CommandText = CStr(queries("Query"))
                            ' The row count is ignored here, so failures surface only as
                            ' exceptions.
                            sqlCommandOffline.ExecuteNonQuery()
                        End If

                    Next
                Else
                    If dataSetToExecute.Tables.Contains("offlineDictionaryQueryTable") Then
                        For Each dictionaryRow As DataRow In dataSetToExecute.Tables("offlineDictionaryQueryTable").Rows

                            ' In this branch dictionary statements run in table order, with no key
                            ' lookup and no update of the in-memory Dictionary table.
                            If sqlCommandOffline.Connection.State = ConnectionState.Open Then 'Nicht disconnected...
                                sqlCommandOffline.CommandText = CStr(dictionaryRow("Query"))
                                sqlCommandOffline.ExecuteNonQuery()

                            End If
                        Next
                    End If
                End If
            End Using
            ' True means no exception occurred, not that every statement ran. Statements skipped
            ' on a closed connection still give True.
            Return True
        Catch ex As Exception
            LogManager.logError(ex, "Failed in ExecuteOfflineQueries", True, True)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Löscht eine offline gespeicherte Datenbankdatei.
    ''' </summary>
    ''' <param name="dataBasePath">Pfad der zu löschenden Datei</param>
    Private Shared Sub DeleteOfflineDataSet(dataBasePath As String)
        ' A failed delete is logged as fatal with the path but not rethrown, so the caller
        ' continues either way.
        Try
            ' A missing file is not an error, and the call then does nothing.
            If IO.File.Exists(dataBasePath) Then
                IO.File.Delete(dataBasePath)
            End If

        Catch ex As Exception
            LogManager.logFatalError(ex, "Konnte offlineDatenbank '" & dataBasePath & "' nicht löschen. ", True)
        End Try
    End Sub

    ''' <summary>
    ''' Speichert die ExtraFieldFieldQuery und alle dazugehörigen Queries für offline Dictionaries in die OfflineQueryDB.
    ''' </summary>
    ''' <param name="offlineDictionaryQueries">offlineDictionaryQueries müssen als Nothing übergeben werden, wenn keine solche enthalten sind!! </param>
    ''' <param name="extraFieldCommandText">Muss in Anfürungszeichen ("") übergeben werden, wenn kein extraField Query enthalten ist</param>
    ''' <returns></returns>
    Private Shared Function SaveExtraFieldQueryTable(ReferencedID As Integer, RootNameSpace As String, Optional ByVal offlineDictionaryQueries As ArrayList = Nothing, Optional ByVal extraFieldCommandText As String = "") As Boolean
        ' saved stays False when both arguments keep their defaults, since none of the three
        ' mutually exclusive branches below then matches.
        Dim saved As Boolean = False
        ' With both arguments given, the statement and its dictionary statements go into the same
        ' set, so ExecuteOfflineQueries can pair them by ReferencedID. An empty but non-Nothing
        ' list still adds an empty dictionary table.
        If extraFieldCommandText <> "" And Not IsNothing(offlineDictionaryQueries) Then

            Dim extraFieldQueries As DataTable = CreateExtraFieldQueryTable(extraFieldCommandText, ReferencedID, RootNameSpace)
            Dim dictionaryQueries As DataTable = CreateDictionaryQueryTable(ReferencedID, offlineDictionaryQueries, RootNameSpace)
            Try
                ' The first save for a namespace creates the set. Later saves merge instead,
                ' because Tables.Add rejects a second table with the same name.
                If IsNothing(DBDictionary(RootNameSpace).extraFieldOfflineQueries) Then
                    DBDictionary(RootNameSpace).extraFieldOfflineQueries = New DataSet
                    DBDictionary(RootNameSpace).extraFieldOfflineQueries.Tables.Add(extraFieldQueries)
                    DBDictionary(RootNameSpace).extraFieldOfflineQueries.Tables.Add(dictionaryQueries)
                    saved = DataSetToXML(DBDictionary(RootNameSpace).extraFieldOfflineQueries, RootNameSpace, GetOfflineQueryDBPath(RootNameSpace, QueryType.extra))
                Else
                    ' The tables keep fixed names. Rows for a table whose name is already in the
                    ' DataSet are merged into that table.
                    DBDictionary(RootNameSpace).extraFieldOfflineQueries.Merge(extraFieldQueries)
                    ' Merge also adds a table the set lacks, e.g. after earlier saves stored only
                    ' extra-field statements. These tables have no primary key, so incoming rows
                    ' are appended rather than matched.
                    DBDictionary(RootNameSpace).extraFieldOfflineQueries.Merge(dictionaryQueries)
                    saved = DataSetToXML(DBDictionary(RootNameSpace).extraFieldOfflineQueries, RootNameSpace, GetOfflineQueryDBPath(RootNameSpace, QueryType.extra))
                End If
            Catch ex As Exception
                ' Errors here return False without logging, and the in-memory set may already hold
                ' the new rows.
                Return False
            End Try

        End If
        ' Dictionary-only statements go to a separate set under the dictionary path. That set has
        ' no extra-field table, so ExecuteOfflineQueries would take its Else branch for it.
        If extraFieldCommandText = "" And Not IsNothing(offlineDictionaryQueries) Then
            Dim dictionaryQueries As DataTable = CreateDictionaryQueryTable(ReferencedID, offlineDictionaryQueries, RootNameSpace)
            Try
                If IsNothing(DBDictionary(RootNameSpace).dictionaryOfflineQueries) Then
                    DBDictionary(RootNameSpace).dictionaryOfflineQueries = New DataSet
                    DBDictionary(RootNameSpace).dictionaryOfflineQueries.Tables.Add(dictionaryQueries)
                    saved = DataSetToXML(DBDictionary(RootNameSpace).dictionaryOfflineQueries, RootNameSpace, GetOfflineQueryDBPath(RootNameSpace, QueryType.dictionary))
                Else
                    ' The same merge rule applies to "offlineDictionaryQueryTable".
                    DBDictionary(RootNameSpace).dictionaryOfflineQueries.Merge(dictionaryQueries)
                    saved = DataSetToXML(DBDictionary(RootNameSpace).dictionaryOfflineQueries, RootNameSpace, GetOfflineQueryDBPath(RootNameSpace, QueryType.dictionary))
                End If
            Catch ex As Exception
                Return False
            End Try

        End If
        ' A set built only from this branch has no dictionary table, so ExecuteOfflineQueries
        ' would run its statements alone.
        If extraFieldCommandText <> "" And IsNothing(offlineDictionaryQueries) Then
            Dim extraFieldQueries As DataTable = CreateExtraFieldQueryTable(extraFieldCommandText, ReferencedID, RootNameSpace)
            Try
                If IsNothing(DBDictionary(RootNameSpace).extraFieldOfflineQueries) Then
                    DBDictionary(RootNameSpace).extraFieldOfflineQueries = New DataSet
                    DBDictionary(RootNameSpace).extraFieldOfflineQueries.Tables.Add(extraFieldQueries)
                    saved = DataSetToXML(DBDictionary(RootNameSpace).extraFieldOfflineQueries, RootNameSpace, GetOfflineQueryDBPath(RootNameSpace, QueryType.extra))
                Else
                    DBDictionary(RootNameSpace).extraFieldOfflineQueries.Merge(extraFieldQueries)
                    saved = DataSetToXML(DBDictionary(RootNameSpace).extraFieldOfflineQueries, RootNameSpace, GetOfflineQueryDBPath(RootNameSpace, QueryType.extra))
                End If
            Catch ex As Exception
                Return False
            End Try
        End If

        ' saved holds whatever DataSetToXML returned for the branch that ran.
        Return saved

    End Function
    ''' <summary>
    ''' Builds a one-row table holding the statement, its ReferencedID and its namespace. The fixed
    ''' table name is what lets Merge and ExecuteOfflineQueries find it.
    ''' </summary>
    Private Shared Function CreateExtraFieldQueryTable(extraFieldCommandText As String, ReferencedID As Integer, RootNameSpace As String) As DataTable
        Dim dtResult As New DataTable With {
            .TableName = "extraFieldQueries"
            }
        dtResult.Columns.Add("ReferencedID", GetType(Integer))
        dtResult.Columns.Add("Query", GetType(String))
        dtResult.Columns.Add("RootNameSpace", GetType(String))
        Dim dr As DataRow = dtResult.NewRow
        dr("ReferencedID") = ReferencedID
        dr("Query") = extraFieldCommandText
        dr("RootNameSpace") = RootNameSpace

        dr.AcceptChanges()
        dtResult.Rows.Add(dr)
        Return dtResult
    End Function

    ''' <summary>
    ''' Builds one row per list element, in list order, all sharing one ReferencedID. For example,
    ''' three statements for ID 7 give three rows that the filter in ExecuteOfflineQueries selects
    ''' together. An empty list gives an empty table.
    ''' </summary>
    Private Shared Function CreateDictionaryQueryTable(ReferencedID As Integer, offlineDictionaryQueries As ArrayList, RootNameSpace As String) As DataTable
        Dim dtResult As New DataTable
        dtResult.TableName = "offlineDictionaryQueryTable"
        dtResult.Columns.Add("ReferencedID", GetType(Integer))
        dtResult.Columns.Add("Query", GetType(String))
        dtResult.Columns.Add("RootNameSpace", GetType(String))

        For Each query As Object In offlineDictionaryQueries
            Dim dr As DataRow = dtResult.NewRow
            dr("ReferencedID") = ReferencedID
            dr("Query") = query
            dr("RootNameSpace") = RootNameSpace
            dr.AcceptChanges()
            dtResult.Rows.Add(dr)
        Next
        Return dtResult
    End Function

End Class
End Namespace
