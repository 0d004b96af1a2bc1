Imports GalveTo.Administration
Imports System.Data.SqlClient
Imports System.Threading
Imports System.Data.OleDb


Namespace DBs
Partial Public Class DataBaseManager

#Region "Variables"

#End Region

#Region "Functions and Subs"

    ''' <summary>
    ''' Tries to get Data from a database
    ''' </summary>
    ''' <param name="RootNameSpace">Path of root Namespace</param>
    ''' <param name="tableList">List of tables to be fetched</param>
    ''' <returns>New DataSet with the fetched tables</returns>
    ''' <remarks></remarks>
    Friend Overloads Shared Function GetRefreshedData(ByVal RootNameSpace As String, ByVal tableList As List(Of String))
        'New Dataset to get the last data
        Dim NewDataSet As New DataSet
        Try
            If Not IsNothing(tableList) Then
                Dim queries As New List(Of queryStruct)
                Dim specialQueries As New List(Of queryStruct)
                'Check if tables are Several Tables or relations exist in Tables 
                For Each table In tableList
                    If table <> "" Then
                        Dim tableInStruct As queryStruct = FindInQueryStructs(RootNameSpace, table)
                        'Does the input Table for this RootNameSpace Exist
                        If Not (String.IsNullOrEmpty(tableInStruct.tableName) And String.IsNullOrEmpty(tableInStruct.dataSetTableName)) Then
                            If String.IsNullOrEmpty(tableInStruct.query) Then
                                'For regular DB Query
                                'Name the Table Right
                                If String.IsNullOrEmpty(tableInStruct.dataSetTableName) Then
                                    'dataSetTableName is Empty so Return What Name has been set
                                    tableInStruct.dataSetTableName = tableInStruct.tableName
                                ElseIf String.IsNullOrEmpty(tableInStruct.tableName) Then
                                    'DataSet table Name is filled so tableName must be the same
                                    tableInStruct.tableName = tableInStruct.dataSetTableName
                                End If

                                ' Any exception before the DoTableList call lands in the outer
                                ' Catch. In that case the DataSet comes back empty, not partly
                                ' filled.
                                Dim dsTable As DataTable = CType(DBDictionary(RootNameSpace), Object).getTable(tableInStruct.dataSetTableName)
                                'Does this Dataset Table have child tables ?
                                If dsTable.ChildRelations.Count > 0 Then
                                    'Yes this named Table has child Tables
                                    For Each relation As DataRelation In dsTable.ChildRelations
                                        Dim relationDataTable As DataTable = relation.ChildTable
                                        'Search for Tables in the DataBase 
                                        Dim QueryStruct As queryStruct = FindInQueryStructs(RootNameSpace, relationDataTable.TableName)
                                        If Not (String.IsNullOrEmpty(QueryStruct.tableName) And String.IsNullOrEmpty(QueryStruct.dataSetTableName)) Then
                                            'Add to correct List
                                            If String.IsNullOrEmpty(QueryStruct.query) Then
                                                'This table is from the DataBase
                                                If Not queries.Contains(QueryStruct) Then queries.Add(QueryStruct)
                                            Else
                                                'This is a special Query
                                                If Not specialQueries.Contains(QueryStruct) Then specialQueries.Add(QueryStruct)
                                            End If
                                        End If
                                    Next
                                End If
                                'Add the Begin Table to the Dynamic Query List
                                If Not queries.Contains(tableInStruct) Then queries.Add(tableInStruct)
                            Else
                                'For special Query
                                'Name the Table Right
                                If String.IsNullOrEmpty(tableInStruct.dataSetTableName) Then
                                    'dataSetTableName is Empty so Return What Name has been set
                                    tableInStruct.dataSetTableName = tableInStruct.tableName
                                ElseIf String.IsNullOrEmpty(tableInStruct.tableName) Then
                                    'DataSet table Name is filled so tableName must be the same
                                    tableInStruct.tableName = tableInStruct.dataSetTableName
                                End If

                                Dim dsTable As DataTable = CType(DBDictionary(RootNameSpace), Object).getTable(tableInStruct.dataSetTableName)
                                'Does this Dataset Table have child tables ?
                                If dsTable.ChildRelations.Count > 0 Then
                                    'Yes this named Table has child Tables
                                    For Each relation As DataRelation In dsTable.ChildRelations
                                        Dim relationDataTable As DataTable = relation.ChildTable
                                        'Search for Tables in the DataBase 
                                        Dim QueryStruct As queryStruct = FindInQueryStructs(RootNameSpace, relationDataTable.TableName)
                                        If Not (String.IsNullOrEmpty(QueryStruct.tableName) And String.IsNullOrEmpty(QueryStruct.dataSetTableName)) Then
                                            'Add to correct List
                                            If String.IsNullOrEmpty(QueryStruct.query) Then
                                                'This table is from the DataBase
                                                If Not queries.Contains(QueryStruct) Then queries.Add(QueryStruct)
                                            Else
                                                'This is a special Query
                                                If Not specialQueries.Contains(QueryStruct) Then specialQueries.Add(QueryStruct)
                                            End If
                                        End If
                                    Next
                                End If
                                'Add the Begin Table to the Special Query List
                                If Not specialQueries.Contains(tableInStruct) Then specialQueries.Add(tableInStruct)
                            End If
                        End If
                    End If
                Next
                ' Plain tables are filled before special queries, both into NewDataSet rather than
                ' the shared dsData.
                DoTableList(RootNameSpace, queries, False, NewDataSet, True, True)
                DoSpecialQueries(RootNameSpace, specialQueries, False, NewDataSet, True, True)
            End If
            'Return the new DataSet
            Return NewDataSet
        Catch ex As Exception
            ' Errors are logged, and the DataSet is returned as far as it got, never Nothing.
            LogManager.logError(ex, "Could not retrieve fresh Data from tableList: ", True, True)
            'Log failure and return the DataSet if something goes wrong
            Return NewDataSet
        End Try

    End Function

    'Searches for the specified table in sqlDict and returns queryStruct with instructions to query
    ''' <summary>
    ''' Searches for a query or procedure in the queryList. It can be usable 
    ''' to request data from the same connection or database for use in another table. DataSetTableName to store in or tableName to retrieve from
    ''' One of the two has to be filled out in order to have an Entry in the list. 
    ''' A single property not being filled results in the other being set to the same name.
    ''' </summary>
    ''' <param name="RootNameSpace">RootNameSpace of the project</param>
    ''' <param name="tableName">Table to be found in the list. tableName(DataBase) or DataSetTable(DataSet Table to save it as)</param>
    ''' <returns>Returns an Empty queryStruct, if none was found or the information in the queryList</returns>
    ''' <remarks></remarks>
    Friend Shared Function FindInQueryStructs(ByVal RootNameSpace As String, ByVal tableName As String) As queryStruct
        ' Returns an empty queryStruct for an empty name, for a RootNameSpace not yet in
        ' DBDictionary, or after a logged exception. Callers tell "not found" apart by both names
        ' being empty.
        Try
            If String.IsNullOrEmpty(tableName) Then
                Return (New queryStruct)
            Else
                'is it filled?
                If Not DBDictionary.ContainsKey(RootNameSpace) Then
                    LogManager.logDebug("DBDictionary for RNS " & RootNameSpace & " not filled yet.", True, Nothing)
                    Return (New queryStruct)
                End If
                'Look if the table is in SpecialQueries
                Dim SQLlist As List(Of queryStruct) = CType(DBDictionary(RootNameSpace), Object).specialQueries
                ' specialQueries is searched before tableList, so a name present in both resolves
                ' to the special query.
                For Each entry In CType(DBDictionary(RootNameSpace), Object).specialQueries
                    Dim QS As queryStruct = entry
                    'First look in dataSetTableName because that's what we actually use in the program
                    If Not IsNothing(QS.dataSetTableName) Then
                        ' Matching ignores case. For example, "orders" finds an entry named
                        ' "Orders".
                        If QS.dataSetTableName.ToUpper.Equals(tableName.ToUpper) Then
                            If _logDebug Then LogManager.logDebug("Table " & tableName & " found in dataSetTableNames of specialQueries", True, Nothing)
                            Return QS
                        End If
                    Else
                        If Not IsNothing(QS.tableName) Then
                            'Look if table matched name
                            If QS.tableName.ToUpper.Equals(tableName.ToUpper) Then
                                If _logDebug Then LogManager.logDebug("Table " & tableName & " found in tableNames of specialQueries", True, Nothing)
                                Return QS
                            End If 'Look if table matched name
                        End If 'tableName is not null
                    End If 'dataSetTableName is not null
                Next
                For Each entry In CType(DBDictionary(RootNameSpace), Object).tableList
                    Dim QS As queryStruct = entry
                    'First look in dataSetTableName because that's what we actually use in the program then look in tableName
                    If Not IsNothing(QS.dataSetTableName) Then
                        If QS.dataSetTableName.ToUpper.Equals(tableName.ToUpper) Then
                            If _logDebug Then LogManager.logDebug("Table " & tableName & " found in dataSetTableNames of tableList", True, Nothing)
                            Return QS
                        End If
                    Else
                        If Not IsNothing(QS.tableName) Then
                            'Look if table matched name
                            If QS.tableName.ToUpper.Equals(tableName.ToUpper) Then
                                If _logDebug Then LogManager.logDebug("Table " & tableName & " found in tableNames of tableList.", True, Nothing)
                                Return QS
                            End If 'Look if table matched name
                        End If 'tableName is not null
                    End If 'dataSetTableName is not null
                Next
            End If
        Catch skippable As Exception
            LogManager.logError(skippable, "Error searching for querystruct " & tableName & ". ", True, True)
        End Try
        'Nothing found, return empty queryStruct
        Return New queryStruct
    End Function

    Public Shared Sub DBtoDataSet(ByVal SQLCommand As String, ByVal srcTable As String, ByVal RootNameSpace As String, ByVal ConnectionString As String, Optional ByRef targetDataSet As DataSet = Nothing, Optional ByVal addKeyToSchema As Boolean = True, Optional ByVal isolLevel As IsolationLevel = IsolationLevel.ReadCommitted)

        'If database is online
        If Not String.IsNullOrEmpty(ConnectionString) Then
            If IsDataBaseOnline(ConnectionString) Then
                Dim sqlCon As New SqlConnection
                Dim sqlCmd As New SqlCommand
                Dim sqlAdapter As New SqlDataAdapter

                Try
                    ' All calls serialize on ConnectionLock because the OLE DB connection, command
                    ' and adapter are shared fields. ConnectionLock must be assigned before the
                    ' first call, because SyncLock on Nothing throws.
                    SyncLock ConnectionLock

                        ' Connection strings starting with "Provider" (case-sensitive) go to OLE
                        ' DB for Access. All others are treated as SQL Server. getColumnsOfTable
                        ' and the list functions use the same test.
                        If ConnectionString.StartsWith("Provider") Then
                            'Connection for oledb
                            If IsNothing(oleConnection) Then oleConnection = New System.Data.OleDb.OleDbConnection() : oleCmd = New System.Data.OleDb.OleDbCommand() : oleAdapter = New System.Data.OleDb.OleDbDataAdapter
                            If oleConnection.State <> ConnectionState.Open Then
                                oleConnection.ConnectionString = ConnectionString
                                oleCmd.Connection = oleConnection
                                oleCmd.CommandText = SQLCommand
                                oleConnection.Open()
                            End If

                            oleAdapter.SelectCommand = oleCmd
                            ' AddWithKey also imports the primary key, so a repeated fill into an
                            ' existing table merges rows by key instead of appending duplicates.
                            ' Add creates only the missing columns.
                            oleAdapter.MissingSchemaAction = If(addKeyToSchema, MissingSchemaAction.AddWithKey, MissingSchemaAction.Add)
                            ' Without a target DataSet, rows land in the shared dsData registered
                            ' for RootNameSpace. That entry must exist in DBDictionary.
                            If IsNothing(targetDataSet) Then
                                oleAdapter.Fill(DBDictionary(RootNameSpace).dsData, srcTable)
                            Else
                                oleAdapter.Fill(targetDataSet, srcTable)
                            End If
                        Else
                            'Sql Server Connection


                            'If connection is not open
                            If sqlCon.State <> ConnectionState.Open Then
                                'Set new connectionString
                                sqlCon.ConnectionString = ConnectionString

                                'bool fürs ErzeugenTransaction
                                Dim createdTransaction As Boolean = False
                                ' The shared transaction's connection is reused only when its
                                ' connection string equals this one exactly. Otherwise the command
                                ' runs on the local sqlCon, and createdTransaction marks that it
                                ' needs its own transaction.
                                If Not IsNothing(trans) AndAlso Not IsNothing(trans.Connection) AndAlso trans.Connection.ConnectionString = ConnectionString Then
                                    sqlCmd.Connection = trans.Connection
                                Else
                                    'wenn parallelTransaction tritt hier auf
                                    sqlCmd.Connection = sqlCon
                                    createdTransaction = True
                                End If

                                ' When no shared transaction exists yet, the transaction begun
                                ' here is stored in the shared trans, and the command joins it.
                                ' Later calls with the same connection string pick it up at the
                                ' check above.
                                sqlCon.Open()
                                'Maximize speed with a Transaction
                                If IsNothing(trans) Then
                                    'generate here
                                    trans = sqlCon.BeginTransaction(isolLevel)
                                    createdTransaction = False
                                End If

                                ' A SqlConnection allows only one open transaction. A second local
                                ' transaction is begun only when the shared one belongs to a
                                ' different connection. Otherwise the command joins the shared
                                ' one.
                                If createdTransaction Then
                                    sqlCmd.Transaction = sqlCon.BeginTransaction(isolLevel)
                                Else
                                    'take transaction from other function creation
                                    sqlCmd.Transaction = trans
                                End If

                            End If

                            'Fill DataSet from command
                            sqlCmd.CommandText = SQLCommand
                            sqlAdapter.SelectCommand = sqlCmd
                            sqlAdapter.MissingSchemaAction = If(addKeyToSchema, MissingSchemaAction.AddWithKey, MissingSchemaAction.Add)
                            If IsNothing(targetDataSet) Then
                                sqlAdapter.Fill(DBDictionary(RootNameSpace).dsData, srcTable)
                            Else
                                sqlAdapter.Fill(targetDataSet, srcTable)
                                Dim cnt = targetDataSet.Tables(srcTable).Rows.Count
                            End If
                        End If

                    End SyncLock
                Catch abortEx As System.Threading.ThreadAbortException
                    ' The runtime raises a ThreadAbortException again at the end of this block, so
                    ' logging here does not stop the abort.
                    LogManager.logFatalError(abortEx, "Es ist ein Threading-Fehler mit der Datenbank in der Tabelle '" & srcTable & "' aufgetreten. " &
                                        "SQL-Query: " & SQLCommand & Environment.NewLine &
                                        abortEx.Message, True)
                Catch sqlEx As SqlClient.SqlException
                    ' This match depends on the German text of the SQL Server message for an
                    ' invalid object name. On a server with another language, the same error falls
                    ' through to the logging branch instead.
                    If sqlEx.Message.StartsWith("Ungültiger Objektname") Then
                        ' Only a missing table is rethrown to the caller. Every other failure is
                        ' logged and swallowed, so the target DataSet simply lacks srcTable.
                        ' Callers must check Tables.Contains rather than rely on an exception.
                        Throw New Exception("Table not available in " & RootNameSpace & " database (" & sqlEx.Message & ")")
                    Else
                        LogManager.logFatalError(sqlEx, "Fehler beim Verbinden mit der Datenbank bei Tabelle '" & srcTable & "'. " &
                                           "SQL-Query: " & SQLCommand & Environment.NewLine &
                                           sqlEx.Message, True)
                    End If
                Catch ex As Exception
                    LogManager.logFatalError(ex, "Fehler beim Verbinden mit der Datenbank bei Tabelle '" & srcTable & "' aufgetreten. " &
                                       "SQL-Query: " & SQLCommand & Environment.NewLine, True)
                Finally
                    'Close all connections
                    If Not IsNothing(oleConnection) Then oleConnection.Close()
                    ' Both connections are closed after every call, whichever kind was used. No
                    ' connection stays open between calls.
                    sqlCon.Close()
                End Try
            Else
                'Database is not online
                If _forceOnlineMode Then
                    'Throw Error
                    LogManager.logError(Nothing, "OnlineMode is forced but DataBase is offline. No connection possible.", True, True)
                Else
                    ' The offline fallback loads srcTable of RootNameSpace's snapshot into
                    ' targetDataSet, or into dsData when there is none.
                    If offlineDataAvailable(RootNameSpace) Then
                        XMLtoDataSet(srcTable, RootNameSpace, targetDataSet)
                    End If
                End If
            End If
        End If

    End Sub

    'Returns a list of columns of the specified table from the specified database
    Public Overloads Shared Function getColumnsOfTable(ByVal RootNameSpace As String, ByVal dataBaseType As DataBaseType, ByVal tableName As String, Optional ByVal ConnString As String = "") As DataTable
        Dim ConnectionString As String = ""
        Dim dtColumns As New DataTable
        Dim sqlCon As New SqlConnection
        Dim sqlCmd As New SqlCommand
        Dim sqlAdapter As New SqlDataAdapter

        'Set Connection String Dependent on parameters
        If String.IsNullOrEmpty(ConnString) Then
            If Not IsNothing(dataBaseType) Then
                ' Any other DataBaseType leaves the connection string empty, so the function
                ' returns Nothing.
                Select Case dataBaseType
                    Case DataBaseType.Standard
                        ConnectionString = DBDictionary(RootNameSpace).Config.ConnectionString
                    Case DataBaseType.WiWa
                        ConnectionString = DBDictionary(RootNameSpace).Config.WiWaConnectionString

                End Select
            End If
        Else
            ConnectionString = ConnString
        End If

        ' Nothing means no connection string resolved or the database is offline. An exception
        ' during the schema read instead returns an empty DataTable.
        If String.IsNullOrEmpty(ConnectionString) Then
            Return Nothing
        Else
            If IsDataBaseOnline(ConnectionString) Then
                Try

                    SyncLock ConnectionLock
                        ' Both providers' "Columns" schema takes catalog, schema, table and column
                        ' restrictions in that order. Only the table name is restricted here, so
                        ' same-named tables in several schemas all appear.
                        Dim restrict() As String = {Nothing, Nothing, tableName, Nothing}
                        If ConnectionString.StartsWith("Provider") Then
                            'Connection for oledb
                            If IsNothing(oleConnection) Then oleConnection = New System.Data.OleDb.OleDbConnection() : oleCmd = New System.Data.OleDb.OleDbCommand() : oleAdapter = New System.Data.OleDb.OleDbDataAdapter
                            If oleConnection.State <> ConnectionState.Open Then
                                oleConnection.ConnectionString = ConnectionString
                                oleCmd.Connection = oleConnection
                                oleConnection.Open()
                            End If

                            dtColumns = oleConnection.GetSchema("Columns", restrict)
                        Else
                            'Sql Server connection
                            If sqlCon.State <> ConnectionState.Open Then
                                sqlCon.ConnectionString = ConnectionString
                                sqlCmd.Connection = sqlCon
                                sqlCon.Open()
                            End If

                            dtColumns = sqlCon.GetSchema("Columns", restrict)
                        End If

                    End SyncLock


                Catch ex As Exception
                    LogManager.logFatalError(ex, "Could not retrieve Column Names of specified DataBase '" & tableName & "'." & Environment.NewLine, True)
                Finally
                    sqlCon.Close()
                    If Not IsNothing(oleConnection) Then oleConnection.Close()
                End Try

            Else
                Return Nothing
            End If
        End If

        Return dtColumns
    End Function

    Public Shared Function getTableList(ByVal ConnectionString As String) As DataTable
        Dim DTTableList As New DataSet
        If ConnectionString <> "" Then
            If ConnectionString.StartsWith("Provider") Then
                ' RootNameSpace is Nothing here, so the result goes only into the local DataSet
                ' passed as target.
                DBtoDataSet("SELECT Name as TABLE_NAME, TYPE as TABLE_TYPE FROM MSysObjects WHERE Type = 1 OR Type = 6",
                                "TableList", Nothing, ConnectionString, DTTableList, True)
            Else
                DBtoDataSet("SELECT TABLE_NAME, TABLE_TYPE, TABLE_SCHEMA FROM [INFORMATION_SCHEMA].[TABLES]",
                                "TableList", Nothing, ConnectionString, DTTableList, True)
            End If
        End If

        ' A missing table means the fill failed or the database was offline. Either way the caller
        ' gets Nothing.
        If DTTableList.Tables.Contains("TableList") Then
            Return DTTableList.Tables("TableList")
        Else
            Return Nothing
        End If
    End Function

    Public Shared Function getProcedureList(ByVal ConnectionString As String) As DataTable
        Dim DTTableList As New DataSet
        If ConnectionString <> "" Then
            If ConnectionString.StartsWith("Provider") Then
                ' The Access branches of the list functions throw rather than return Nothing.
                ' getConstraints throws a plain Exception instead of NotImplementedException, so
                ' callers must catch both.
                Throw New NotImplementedException("Access does not have procedures")
            Else
                DBtoDataSet("SELECT ROUTINE_NAME, ROUTINE_TYPE, ROUTINE_SCHEMA FROM [INFORMATION_SCHEMA].ROUTINES",
                                "ProcedureList", Nothing, ConnectionString, DTTableList, True)
            End If
        End If

        If DTTableList.Tables.Contains("ProcedureList") Then
            Return DTTableList.Tables("ProcedureList")
        Else
            Return Nothing
        End If
    End Function

    Public Shared Function getParameterList(ByVal ConnectionString As String) As DataTable
        Dim DTTableList As New DataSet

        If ConnectionString <> "" Then
            If ConnectionString.StartsWith("Provider") Then
                Throw New NotImplementedException("Access does not have parametered procedures")
            Else
                ' The inner join on SPECIFIC_NAME drops routines without parameters.
                ' getProcedureList lists those.
                DBtoDataSet("SELECT ROUTINE_NAME, ROUTINE_TYPE, ROUTINE_SCHEMA, PARAMETER_NAME, PARAMETERS.DATA_TYPE, PARAMETERS.CHARACTER_MAXIMUM_LENGTH, PARAMETERS.NUMERIC_PRECISION, PARAMETERS.NUMERIC_PRECISION_RADIX, PARAMETERS.NUMERIC_SCALE  " & vbCrLf &
                                "                                 FROM [INFORMATION_SCHEMA].PARAMETERS " & vbCrLf &
                                "                                 INNER JOIN [INFORMATION_SCHEMA].ROUTINES ON PARAMETERS.SPECIFIC_NAME = ROUTINES.SPECIFIC_NAME",
                                "ParameterList", Nothing, ConnectionString, DTTableList, True)
            End If
        End If

        If DTTableList.Tables.Contains("ParameterList") Then
            Return DTTableList.Tables("ParameterList")
        Else
            Return Nothing
        End If
    End Function

    Public Shared Function getConstraints(ByVal ConnectionString As String) As DataTable
        Dim DTTableList As New DataSet

        If ConnectionString <> "" Then
            If ConnectionString.StartsWith("Provider") Then
                Throw New Exception("Not implemented for Access Database")
            Else
                ' ORDINAL_POSITION pairs each foreign key column with the matching key column,
                ' giving one row per column pair. For example, a two-column foreign key yields two
                ' rows with the same FK_CONSTRAINT_NAME.
                DBtoDataSet("SELECT KCU1.CONSTRAINT_NAME AS 'FK_CONSTRAINT_NAME', KCU1.TABLE_NAME AS 'FK_TABLE_NAME', " &
                            "KCU1.COLUMN_NAME AS 'FK_COLUMN_NAME', " &
                            "KCU2.TABLE_NAME AS 'PK_TABLE_NAME', KCU2.COLUMN_NAME AS 'PK_COLUMN_NAME', " &
                            "RC.CONSTRAINT_NAME AS 'FK_NAME', RC.UNIQUE_CONSTRAINT_NAME AS 'REFERENCE' " &
                            "FROM INFORMATION_SCHEMA.REFERENTIAL_CONSTRAINTS RC " &
                            "JOIN INFORMATION_SCHEMA.KEY_COLUMN_USAGE KCU1 " &
                            "ON KCU1.CONSTRAINT_CATALOG = " &
                            "RC.CONSTRAINT_CATALOG  " &
                            "AND KCU1.CONSTRAINT_SCHEMA = " &
                            "RC.CONSTRAINT_SCHEMA " &
                            "AND KCU1.CONSTRAINT_NAME = " &
                            "RC.CONSTRAINT_NAME " &
                            "JOIN INFORMATION_SCHEMA.KEY_COLUMN_USAGE KCU2 " &
                            "ON KCU2.CONSTRAINT_CATALOG =  " &
                            "RC.UNIQUE_CONSTRAINT_CATALOG  " &
                            "AND KCU2.CONSTRAINT_SCHEMA =  " &
                            "RC.UNIQUE_CONSTRAINT_SCHEMA " &
                            "AND KCU2.CONSTRAINT_NAME =  " &
                            "RC.UNIQUE_CONSTRAINT_NAME " &
                            "AND KCU2.ORDINAL_POSITION = " &
                            "KCU1.ORDINAL_POSITION",
                                "ConstraintList", Nothing, ConnectionString, DTTableList, True)
            End If

        End If

        If DTTableList.Tables.Contains("ConstraintList") Then
            Return DTTableList.Tables("ConstraintList")
        Else
            Return Nothing
        End If
    End Function

#End Region

End Class
End Namespace
