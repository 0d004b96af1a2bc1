Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Data.OleDb
Imports System.Reflection.Assembly
Imports System.Text.Encoding
Imports GalveTo.Configs
Namespace DBs
    Partial Public Class DataBaseManager
        ''' <summary>
        ''' Loads each listed table into the namespace's dataset or into targetDataset, then sets
        ''' its relations. Entries with scheme med are skipped without relations. Tables already
        ''' present are skipped unless onlyOnline is True. A table is fetched only when it loads at
        ''' startup, createLocal is set or a target dataset was passed; otherwise only SetDBRelation
        ''' runs for it.
        ''' </summary>
        Private Shared Sub DoTableList(ByVal RootNameSpace As String, ByVal tableList As List(Of queryStruct), Optional ByVal createLocal As Boolean = False, Optional ByRef targetDataset As DataSet = Nothing, Optional ByVal onlyOnline As Boolean = False, Optional ByVal useModifyTimeInsteadOfID As Boolean = False)
            ' DBDictionary.Item throws KeyNotFoundException for an unknown namespace, and with no
            ' Try here the exception reaches the caller.
            Dim connStringAcc As String = DBDictionary.Item(RootNameSpace).Config.ConnectionString
            Dim connStringCloud As String = DBDictionary.Item(RootNameSpace).Config.WiWaConnectionString
            ' With no standard connection string, Standard tables are read through the WiWa
            ' connection string.
            If String.IsNullOrEmpty(connStringAcc) Then connStringAcc = connStringCloud
            Dim counter As Integer = 0
            For Each listItem In tableList
                ' Counted before any skip, so progress gives the position in the whole list: the
                ' third of five entries reports 3 of 5 even when the first two were skipped.
                counter += 1
                If listItem.databaseScheme = DBScheme.med Then
                    Continue For
                End If
                Dim tableName As String = listItem.tableName
                ' The dataset name wins when set; otherwise the database table name is copied into
                ' dataSetTableName so the existence check below has a name.
                If String.IsNullOrEmpty(listItem.dataSetTableName) = False Then
                    tableName = listItem.dataSetTableName
                Else
                    listItem.dataSetTableName = listItem.tableName
                    If _logDebug Then LogManager.logDebug("New table name set: " & tableName, True, Nothing)
                End If
                ' With onlyOnline True this check is bypassed and the table is loaded again.
                If DBDictionary.Item(RootNameSpace).dsData.Tables.Contains(listItem.dataSetTableName) And onlyOnline = False Then 'to prevent overwriting local changes from online
                    If _logDebug Then LogManager.logDebug("Table already loaded, aborting: " & tableName, True, Nothing)
                    Continue For
                End If
                Dim loadAtStartUp As Boolean
                ' A missing loadDuringStartup counts as False.
                If Not IsNothing(listItem.loadDuringStartup) Then
                    loadAtStartUp = listItem.loadDuringStartup
                Else
                    loadAtStartUp = False
                End If
                ' A passed targetDataset forces loading even when the table is not marked for
                ' startup.
                If loadAtStartUp = True Or createLocal = True Or Not IsNothing(targetDataset) Then
                    If ProgressMessagesEnabled = True Then
                        RaiseEvent progressMessageEvent(New ProgressMessage With {.message = "Lade Tabelle " & translateTableName(tableName, "") & " ..", .current = counter, .total = tableList.Count})
                        If _logDebug Then LogManager.logDebug("Lade Tabelle " & translateTableName(tableName, "") & " ..", True, Nothing)
                    End If
                    ' FindInTableList returns only Standard or WiWa, so the Case Else below is
                    ' reached only when a type was already set to some other value.
                    If IsNothing(listItem.dataBaseType) Then
                        If _logDebug Then LogManager.logDebug("No specific database set, trying to find it in either database: " & tableName, True, Nothing)
                        listItem.dataBaseType = FindInTableList(RootNameSpace, listItem)
                    End If
                    Select Case listItem.dataBaseType
                        Case DataBaseType.Standard
                            ' A connection string starting with "Provider" is an OLE DB string, so
                            ' Access syntax is built. Otherwise SQL Server syntax is built with no
                            ' offset or fetch limit, and useModifyTimeInsteadOfID is passed on.
                            If connStringAcc.StartsWith("Provider") Then
                                DBtoDataSet(BuildAccessQuery(RootNameSpace, listItem, False, ""), tableName, RootNameSpace, connStringAcc, targetDataset, True, IsolationLevel.ReadCommitted)
                            Else
                                DBtoDataSet(BuildSQLServerQuery(RootNameSpace, listItem, False, "", 0, 0, useModifyTimeInsteadOfID), tableName, RootNameSpace, connStringAcc, targetDataset, True, IsolationLevel.ReadCommitted)
                            End If

                        ' Unlike GetDataByID, no fallback to the standard connection string is
                        ' applied here.
                        Case DataBaseType.WiWa
                            If connStringCloud.StartsWith("Provider") Then
                                DBtoDataSet(BuildAccessQuery(RootNameSpace, listItem, False, ""), tableName, RootNameSpace, connStringCloud, targetDataset, True, IsolationLevel.ReadCommitted)
                            Else
                                DBtoDataSet(BuildSQLServerQuery(RootNameSpace, listItem, False, "", 0, 0, useModifyTimeInsteadOfID), tableName, RootNameSpace, connStringCloud, targetDataset, True, IsolationLevel.ReadCommitted)
                            End If
                        ' Nothing is loaded for this entry.
                        Case Else
                            LogManager.logError(Nothing, "Table " & listItem.tableName & " was not found in any DataBase", True, True)
                    End Select
                End If
                ' Runs for every entry that reached this point, loaded or not, so relations are
                ' set even for tables left for later.
                SetDBRelation(RootNameSpace, listItem)
            Next
        End Sub
        ''' <summary>
        ''' Fetches the rows whose &lt;table&gt;ID column equals ID into a new DataSet, never into
        ''' dsData. The result table is named after dataSetTableName. An unknown database type or a
        ''' missing name gives an empty DataSet.
        ''' </summary>
        Private Shared Function GetDataByID(ByVal RootNameSpace As String, ByVal tableInfo As queryStruct, ByVal ID As Integer, ByVal isoLevel As IsolationLevel) As DataSet
            Dim connStringAcc As String = DBDictionary.Item(RootNameSpace).Config.ConnectionString
            Dim connStringCloud As String = DBDictionary.Item(RootNameSpace).Config.WiWaConnectionString
            If String.IsNullOrEmpty(connStringAcc) Then connStringAcc = connStringCloud
            Dim tableName As String = tableInfo.tableName
            ' Unlike the other loaders, the database table name wins here. The dataset name is
            ' used only when tableName is empty, and it is filled from tableName when only
            ' tableName is set.
            If String.IsNullOrEmpty(tableInfo.dataSetTableName) = False And String.IsNullOrEmpty(tableName) = True Then
                tableName = tableInfo.dataSetTableName
            ElseIf String.IsNullOrEmpty(tableInfo.dataSetTableName) = True And String.IsNullOrEmpty(tableName) = False Then
                tableInfo.dataSetTableName = tableInfo.tableName
                If _logDebug Then LogManager.logDebug("New table name set: " & tableName, True, Nothing)
            End If
            ' IsNothing is False for empty strings, so only two Nothing names reach this early
            ' return.
            If IsNothing(tableInfo.dataSetTableName) And IsNothing(tableInfo.tableName) Then
                LogManager.logDebug("There was no tablename given, cannot get ID " & ID & " based on no tablename at all. Probably no tableInfo defined.", True, Nothing)
                Return New DataSet
            End If
            If ProgressMessagesEnabled = True Then
                Dim message As String = "Aktualisiere Tabelle " & translateTableName(tableName, "") & " mit ID " & ID & " .."
                RaiseEvent progressMessageEvent(New ProgressMessage With {.message = message, .current = 1, .total = 1})
                If _logDebug Then LogManager.logDebug(message, True, Nothing)
            End If
            If IsNothing(tableInfo.dataBaseType) Then
                If _logDebug Then LogManager.logDebug("No specific database set, trying to find it in either database: " & tableName, True, Nothing)
                tableInfo.dataBaseType = FindInTableList(RootNameSpace, tableInfo)
            End If
            Dim tempDataSet As New DataSet()
            ' The key column is the table name plus "ID": table Kunde with ID 42 gives " WHERE
            ' KundeID = 42".
            Dim whereString As String = " WHERE " & tableName & "ID = " & ID
            ' For the default namespace only, a WiWa table falls back to the standard connection
            ' string when no cloud string is configured.
            If String.IsNullOrEmpty(connStringCloud) = True AndAlso RootNameSpace = GalveToConfig.RootNameSpace Then
                If tableInfo.dataBaseType = DataBaseType.WiWa Then
                    connStringCloud = connStringAcc
                End If
            End If
            Select Case tableInfo.dataBaseType
                Case DataBaseType.Standard
                    If connStringAcc.StartsWith("Provider") Then
                        ' The Access path always reads with ReadCommitted. The caller's isoLevel
                        ' only sets the boolean argument, which is True unless isoLevel is zero.
                        DBtoDataSet(BuildAccessQuery(RootNameSpace, tableInfo, False, whereString), tableInfo.dataSetTableName, RootNameSpace, connStringAcc, tempDataSet, isoLevel <> 0, IsolationLevel.ReadCommitted)
                    Else
                        ' SQL Server results come back as a standalone table, which is renamed so
                        ' callers find it under the dataset name. Standard tables are queried by
                        ' namespace.
                        Dim tempTable As DataTable = ExecuteCommandAndReturnSingleTable(BuildSQLServerQuery(RootNameSpace, tableInfo, False, whereString, 0, 0, False), RootNameSpace, isoLevel)
                        tempTable.TableName = tableInfo.dataSetTableName
                        tempDataSet.Tables.Add(tempTable)
                    End If
                Case DataBaseType.WiWa
                    If connStringCloud.StartsWith("Provider") Then
                        DBtoDataSet(BuildAccessQuery(RootNameSpace, tableInfo, False, whereString), tableInfo.dataSetTableName, RootNameSpace, connStringCloud, tempDataSet, isoLevel <> 0, IsolationLevel.ReadCommitted)
                    Else
                        ' WiWa tables are queried through the cloud connection string, which may
                        ' be the standard one after the fallback above.
                        Dim tempTable As DataTable = ExecuteCommandAndReturnSingleTable(BuildSQLServerQuery(RootNameSpace, tableInfo, False, whereString, 0, 0, False), connStringCloud, True, isoLevel)
                        tempTable.TableName = tableInfo.dataSetTableName
                        tempDataSet.Tables.Add(tempTable)
                    End If
                Case Else
                    LogManager.logError(Nothing, "Table " & tableInfo.tableName & " was not found in any DataBase", True, True)
            End Select
            Return tempDataSet
        End Function
        ''' <summary>
        ''' Same flow as GetDataByID, but the caller's rowFilter becomes the WHERE clause, so it
        ''' must be valid SQL for the target database. offset and fetchNext reach only the SQL
        ''' Server query; the Access path ignores them and always uses ReadCommitted.
        ''' </summary>
        Private Shared Function GetDataByRowFilter(ByVal RootNameSpace As String, ByVal tableInfo As queryStruct, ByVal rowFilter As String, Optional ByVal offset As Integer = 0, Optional ByVal fetchNext As Integer = 0, Optional ByVal isoLevel As Data.IsolationLevel = Data.IsolationLevel.ReadCommitted) As DataSet
            Dim connStringAcc As String = DBDictionary.Item(RootNameSpace).Config.ConnectionString
            Dim connStringCloud As String = DBDictionary.Item(RootNameSpace).Config.WiWaConnectionString
            If String.IsNullOrEmpty(connStringAcc) Then connStringAcc = connStringCloud
            Dim tableName As String = tableInfo.tableName
            ' Here the dataset name wins over the database table name, and the result table
            ' carries that name.
            If String.IsNullOrEmpty(tableInfo.dataSetTableName) = False Then
                tableName = tableInfo.dataSetTableName
            Else
                tableInfo.dataSetTableName = tableInfo.tableName
                If _logDebug Then LogManager.logDebug("New table name set: " & tableName, True, Nothing)
            End If
            If ProgressMessagesEnabled = True Then
                Dim message As String = "Durchsuche Tabelle " & translateTableName(tableName, "") & " (Filter: " & rowFilter & ") .."
                RaiseEvent progressMessageEvent(New ProgressMessage With {.message = message, .current = 1, .total = 1})
                If _logDebug Then LogManager.logDebug(message & " ..", True, Nothing)
            End If
            If IsNothing(tableInfo.dataBaseType) Then
                If _logDebug Then LogManager.logDebug("No specific database set, trying to find it in either database: " & tableName, True, Nothing)
                tableInfo.dataBaseType = FindInTableList(RootNameSpace, tableInfo)
            End If
            Dim tempDataSet As New DataSet()
            ' The filter is inserted verbatim: "Aktiv = 1" gives " WHERE Aktiv = 1".
            Dim whereString As String = " WHERE " & rowFilter
            If String.IsNullOrEmpty(connStringCloud) = True AndAlso RootNameSpace = GalveToConfig.RootNameSpace Then
                If tableInfo.dataBaseType = DataBaseType.WiWa Then
                    connStringCloud = connStringAcc
                End If
            End If
            Select Case tableInfo.dataBaseType
                Case DataBaseType.Standard
                    If connStringAcc.StartsWith("Provider") Then
                        DBtoDataSet(BuildAccessQuery(RootNameSpace, tableInfo, False, whereString), tableName, RootNameSpace, connStringAcc, tempDataSet, True, IsolationLevel.ReadCommitted)
                    Else
                        Dim tempTable As DataTable = ExecuteCommandAndReturnSingleTable(BuildSQLServerQuery(RootNameSpace, tableInfo, False, whereString, offset, fetchNext, False), RootNameSpace, isoLevel)
                        tempTable.TableName = tableName
                        tempDataSet.Tables.Add(tempTable)
                    End If
                Case DataBaseType.WiWa
                    If connStringCloud.StartsWith("Provider") Then
                        DBtoDataSet(BuildAccessQuery(RootNameSpace, tableInfo, False, whereString), tableName, RootNameSpace, connStringCloud, tempDataSet, True, IsolationLevel.ReadCommitted)
                    Else
                        Dim tempTable As DataTable = ExecuteCommandAndReturnSingleTable(BuildSQLServerQuery(RootNameSpace, tableInfo, False, whereString, offset, fetchNext, False), connStringCloud, True, isoLevel)
                        tempTable.TableName = tableName
                        tempDataSet.Tables.Add(tempTable)
                    End If
                Case Else
                    LogManager.logError(Nothing, "Table " & tableInfo.tableName & " was not found in any DataBase", True, True)
            End Select
            Return tempDataSet
        End Function
        ''' <summary>
        ''' Decides which database holds a table by looking its name up in the table lists cached in
        ''' dsData. The standard list, named TableList_ plus the instance's TableName, is checked
        ''' first, so a table in both lists resolves to Standard.
        ''' </summary>
        Private Shared Function FindInTableList(ByVal RootNameSpace As String, ByVal listItem As queryStruct) As DataBaseType
            Dim tableFound As Boolean = False
            Try
                If DBDictionary.Item(RootNameSpace).dsData.Tables.Contains("TableList_" & DBDictionary.Item(RootNameSpace).TableName) Then
                    For Each row As DataRow In DBDictionary.Item(RootNameSpace).dsData.Tables("TableList_" & DBDictionary.Item(RootNameSpace).TableName).Rows
                        ' Compares with the database table name, not the dataset name.
                        If row("TABLE_NAME") = listItem.tableName Then
                            tableFound = True
                            Exit For
                        End If
                    Next
                End If
                If tableFound = True Then
                    If _logDebug Then LogManager.logDebug("Found in default table list: " & listItem.tableName, True, Nothing)
                    Return DataBaseType.Standard
                Else
                    tableFound = False
                End If
                ' The WiWa list is checked only when the standard list gave no match.
                If DBDictionary.Item(RootNameSpace).dsData.Tables.Contains("TableList_WiWa") Then
                    For Each row As DataRow In DBDictionary.Item(RootNameSpace).dsData.Tables("TableList_WiWa").Rows
                        If row("TABLE_NAME") = listItem.tableName Then
                            tableFound = True
                            Exit For
                        End If
                    Next
                End If
                If tableFound = True Then
                    If _logDebug Then LogManager.logDebug("Found in WiWa table list: " & listItem.tableName, True, Nothing)
                    Return DataBaseType.WiWa
                End If
            Catch ex As Exception
                LogManager.logError(ex, "Error searching for table " & listItem.tableName & ". ", True, True)
            End Try
            ' No match in either list, a missing list or a logged exception all give Standard, so
            ' callers never get an unresolved type from here.
            Return DataBaseType.Standard
        End Function
        ''' <summary>
        ''' Builds an Access SELECT. A predefined query is used only when doPredefinedQuery is True
        ''' and listItem.query is set. With an extra WHERE, that query is wrapped as a subquery so
        ''' the clause applies to its result.
        ''' </summary>
        Private Shared Function BuildAccessQuery(ByVal RootNameSpace As String, ByVal listItem As queryStruct, ByVal doPredefinedQuery As Boolean, Optional ByVal additionalWhere As String = "") As String
            Dim query As String = "SELECT * FROM "
            If doPredefinedQuery = True AndAlso String.IsNullOrEmpty(listItem.query) = False Then
                If String.IsNullOrEmpty(additionalWhere) = False Then
                    query = "SELECT * FROM (" & listItem.query & ") " & additionalWhere
                Else
                    query = listItem.query
                End If
            Else
                ' The WHERE strings built in this file start with a space: Kunde with " WHERE
                ' KundeID = 42" gives "SELECT * FROM Kunde  WHERE KundeID = 42". An empty clause
                ' leaves a trailing space.
                query &= listItem.tableName & " " & additionalWhere
            End If
            Return query
        End Function
    End Class
End Namespace
