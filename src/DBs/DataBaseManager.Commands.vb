Imports System.Data.Common
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports System.Diagnostics.CodeAnalysis
Imports GalveTo.Configs
Imports GalveTo.DBs.DataBaseManager.DataBaseHelpers
Imports GalveTo.HelperClasses

Namespace DBs
    Partial Public Class DataBaseManager

        ''' <summary>
        ''' Write specific data to a given DBMS-Provider via OleDB or SQL Native Client
        ''' </summary>
        ''' <param name="sqlCommand">The SQL Command to execute (requires ConnectionString)</param>
        ''' <returns>True if no error has occured</returns>
        Friend Shared Function ExecuteSQLCommand(ByVal sqlCommand As String, RNS As String, Optional ByVal logSQLQueries As Boolean = False, Optional ByVal isoLevel As System.Data.IsolationLevel = Data.IsolationLevel.ReadCommitted) As Boolean

            ' An empty or missing RNS returns False at once, before any configuration is read or
            ' the shared lock is taken.
            If String.IsNullOrEmpty(RNS) Then ' No rns --> return false
                Return False
            End If

            ' The connection string comes from the configuration for RNS. IConnectionString is
            ' preferred, and IWiWaConnectionString is used only when the first is null or empty.
            Dim ConnectionString = GalveTo.Configs.ConfigManager.getConfig(RNS).IConnectionString

            If String.IsNullOrEmpty(ConnectionString) Then
                ConnectionString = GalveTo.Configs.ConfigManager.getConfig(RNS).IWiWaConnectionString
            End If

            ' ConnectionLock is held for the whole open, execute and close cycle. Every method
            ' here that touches the database takes it, so only one thread at a time runs any of
            ' these database calls.
            SyncLock ConnectionLock

                ' The provider is chosen from the connection string text. A string starting with
                ' "Provider" goes through OLE DB, and anything else through SqlClient. The check
                ' is case-sensitive, so "provider=..." would take the SqlClient branch.
                If ConnectionString.StartsWith("Provider") Then
                    'Use OLE-DB
                    Using SQLConnectionObject As New OleDb.OleDbConnection,
                        SQLCommandObject As New OleDb.OleDbCommand,
                        SqlDataSet As New OleDb.OleDbDataAdapter

                        ' The transaction is declared outside the Try so the Catch can tell
                        ' whether one was begun. It stays Nothing when Open or BeginTransaction
                        ' throws, and then no rollback is attempted.
                        Dim trans As OleDb.OleDbTransaction = Nothing

                        Try
                            SQLConnectionObject.ConnectionString = ConnectionString
                            SQLCommandObject.Connection = SQLConnectionObject

                            SQLConnectionObject.Open()
                            ' The caller's isolation level applies only to this single statement's
                            ' transaction. It defaults to ReadCommitted.
                            trans = SQLConnectionObject.BeginTransaction(isoLevel)
                            SQLCommandObject.Transaction = trans

                            If logSQLQueries Then
                                LogManager.logDebug("Executing SQLQuery: " & sqlCommand, True, Nothing)
                            End If
                            SQLCommandObject.CommandText = sqlCommand
                            ' The affected-row count is discarded. Callers only learn whether the
                            ' statement and the commit succeeded.
                            SQLCommandObject.ExecuteNonQuery()
                            trans.Commit()

                            ' Returning from inside the Try still runs the Finally, so the
                            ' connection is closed on success as well as on failure.
                            Return True

                        Catch ex As Exception
                            ' Errors are logged and not rethrown, so the caller sees only a False
                            ' result. Any uncommitted work is rolled back first.
                            If Not IsNothing(trans) Then trans.Rollback()
                            LogManager.logError(ex, "Fehler beim Schreiben in die Datenbank. ", True, True)
                        Finally
                            SQLConnectionObject.Close()
                        End Try
                    End Using
                Else
                    'Use SQL Native Client (default)
                    Using SQLConnectionObject As New SqlClient.SqlConnection,
                        SQLCommandObject As New SqlClient.SqlCommand,
                        SqlDataSet As New SqlClient.SqlDataAdapter

                        Dim trans As SqlClient.SqlTransaction = Nothing

                        Try
                            SQLConnectionObject.ConnectionString = ConnectionString
                            SQLCommandObject.Connection = SQLConnectionObject

                            SQLConnectionObject.Open()
                            trans = SQLConnectionObject.BeginTransaction(isoLevel)
                            SQLCommandObject.Transaction = trans

                            If logSQLQueries Then
                                LogManager.logDebug("Executing SQLQuery: " & sqlCommand, True, Nothing)
                            End If
                            SQLCommandObject.CommandText = sqlCommand
                            SQLCommandObject.ExecuteNonQuery()
                            trans.Commit()

                            Return True

                        Catch ex As Exception
                            ' SqlTransaction.Connection becomes Nothing once the transaction has
                            ' completed or its connection is broken. The extra check skips a
                            ' rollback that could only throw again inside the Catch.
                            If Not IsNothing(trans) AndAlso Not IsNothing(trans.Connection) Then trans.Rollback()
                            LogManager.logError(ex, "Fehler beim Schreiben in die Datenbank. ", True, True)
                        Finally
                            SQLConnectionObject.Close()
                        End Try
                    End Using
                End If

                ' Reached only after an exception was caught and logged in either branch. Both
                ' success paths return True from inside their Try.
                Return False
            End SyncLock
        End Function

        ''' <summary>
        ''' Runs a list of statements in chunks of bulkSize. Each chunk is joined with ";" into one
        ''' batch and committed in its own transaction. For example, 7000 commands with bulkSize
        ''' 3000 give three transactions: 0–2999, 3000–5999 and 6000–6999. If the third fails, the
        ''' first two stay committed.
        ''' </summary>
        Public Shared Function ExecuteSQLCommands(ByVal sqlCommands As List(Of String), RNS As String, Optional ByVal bulkSize As Int32 = 3000, Optional ByVal logSQLQueries As Boolean = False, Optional ByVal waitScreenProgress As windowWaitScreen = Nothing) As Boolean

            If String.IsNullOrEmpty(RNS) Then ' No rns --> return false
                Return False
            End If
            ' Captured before the lock is taken, so the logged duration includes any time spent
            ' waiting for ConnectionLock.
            Dim startTime = DateTime.Now

            ' Position of the first command of the next chunk. It lives outside the Try so the
            ' Catch can report which command the failing batch starts at.
            Dim index As Integer = 0
            Dim ConnectionString = GalveTo.Configs.ConfigManager.getConfig(RNS).IConnectionString

            If String.IsNullOrEmpty(ConnectionString) Then
                ConnectionString = GalveTo.Configs.ConfigManager.getConfig(RNS).IWiWaConnectionString
            End If

            SyncLock ConnectionLock

                Dim totalChanges As Integer = 0
                Dim bulkNumber As Integer = 0
                ' The OLE DB branch throws outside the Try. The exception reaches the caller
                ' instead of being logged and turned into False.
                If ConnectionString.StartsWith("Provider") Then
                    'Use OLE-DB
                    Throw New Exception("Bulk ExecuteSQLCommands Not implemented For OLE-DB Provider")
                Else
                    'Use SQL Native Client (default)
                    Using SQLConnectionObject As New SqlClient.SqlConnection,
                        SqlDataSet As New SqlClient.SqlDataAdapter

                        Dim trans As SqlClient.SqlTransaction = Nothing

                        Try
                            SQLConnectionObject.ConnectionString = ConnectionString
                            SQLConnectionObject.Open()

                            ' Clamps the chunk size to the list length. With 100 commands and the
                            ' default 3000, a single chunk of 100 is run. An empty list makes
                            ' bulkSize 0, the loop never starts, and the method returns True
                            ' without executing anything.
                            If bulkSize > sqlCommands.Count Then bulkSize = sqlCommands.Count

                            While index < sqlCommands.Count
                                ' Each chunk gets a fresh transaction at the provider's default
                                ' isolation level. This method has no isolation-level parameter.
                                trans = SQLConnectionObject.BeginTransaction()

                                Dim num As Integer = bulkSize
                                ' Shortens the last chunk. With index 6000, bulkSize 3000 and 7000
                                ' commands, num becomes 7000 − 6000 = 1000.
                                If (index + bulkSize) > sqlCommands.Count Then num = (sqlCommands.Count - index)
                                ' A zero or negative num, for example from a bulkSize of zero or
                                ' less, ends the loop.
                                If num <= 0 Then Exit While

                                Dim sqlCommandChunk = sqlCommands.GetRange(index, num)
                                Dim bulkNum = index

                                ' Progress is reported with the index of the chunk about to run,
                                ' so the bar shows completed commands, not including the current
                                ' chunk.
                                If Not IsNothing(waitScreenProgress) Then waitScreenProgress.updateProgressMinor("Führe Datenbankbefehle aus (jeweils " & bulkSize & " je Transaktion) ..", index, sqlCommands.Count)

                                ' Numbers are zero-padded to the digit count of the total. With
                                ' 7000 commands the format is "D4", so the first chunk logs "0000
                                ' - 3000 of 7000".
                                LogManager.logDebug($"SQL Bulk-Update: Starting bulk {index.ToString("D" & sqlCommands.Count.ToString.Length)} - {(index + num).ToString("D" & sqlCommands.Count.ToString.Length)} of {sqlCommands.Count.ToString("D" & sqlCommands.Count.ToString.Length)}", True, Nothing)
                                If logSQLQueries Then
                                    LogManager.logDebug(String.Join(";", sqlCommandChunk), True, Nothing)
                                End If

                                Dim sqlcmd As New SqlClient.SqlCommand

                                sqlcmd.Connection = SQLConnectionObject
                                sqlcmd.Transaction = trans
                                ' Raises the timeout to 300 seconds per batch, since one batch can
                                ' hold thousands of statements. SqlCommand's default is 30
                                ' seconds.
                                sqlcmd.CommandTimeout = 300
                                sqlcmd.CommandText = String.Join(";", sqlCommandChunk)

                                ' For a multi-statement batch, ExecuteNonQuery returns the
                                ' combined rows affected by its statements. The running total is
                                ' kept in totalChanges.
                                Dim mayBeChanges As Integer = sqlcmd.ExecuteNonQuery()
                                totalChanges += mayBeChanges
                                bulkNumber += 1
                                ' The index advances before Commit. If Commit itself fails, the
                                ' Catch reports the first command of the following chunk rather
                                ' than the one being committed.
                                index += num
                                trans.Commit()
                            End While

                            Dim endTime As Date = DateTime.Now

                            Dim duration = endTime.Subtract(startTime)

                            ' Minutes and Seconds are components of the TimeSpan, not totals. A
                            ' run of 1 h 2 min 5 s logs "2 Min., 5 Sec.".
                            LogManager.logDebug("Bulk SQL ran from " & startTime.ToString & " to " & DateTime.Now.ToString & " (" & duration.Minutes & " Min., " & duration.Seconds & " Sec.)", True, Nothing)
                            Return True

                        Catch ex As Exception
                            ' After the last chunk the index equals Count, so the If falls back to
                            ' Last to avoid an out-of-range lookup when the failure happened at
                            ' the end.
                            LogManager.logError(ex, "Fehler beim Schreiben in die Datenbank. " & "Bulk-SQL-Query: " & If(index >= sqlCommands.Count, sqlCommands.Last, sqlCommands(index)), True, True)
                            ' Only the current chunk's transaction is rolled back. When trans
                            ' still refers to an already committed chunk, its Connection is
                            ' Nothing and the "connection lost" message is logged instead.
                            If Not IsNothing(trans) AndAlso Not IsNothing(trans.Connection) Then
                                trans.Rollback()
                            Else
                                LogManager.logError(Nothing, "Database connection lost, cannot rollback.", True, True)
                            End If

                            Dim endTime As Date = DateTime.Now

                            Dim duration = endTime.Subtract(startTime)

                            LogManager.logDebug("Bulk SQL ran from " & startTime.ToString & " to " & DateTime.Now.ToString & " (" & duration.Minutes & " Min., " & duration.Seconds & " Sec.)", True, Nothing)
                        Finally
                            SQLConnectionObject.Close()
                        End Try
                    End Using
                End If

                ' Reached only after an exception inside the SqlClient Try was caught and logged.
                Return False
            End SyncLock
        End Function

        ''' <summary>
        ''' Write specific data to a given DBMS-Provider via OleDB or SQL Native Client
        ''' </summary>
        ''' <param name="sqlCommand">The SQL Command to execute (requires ConnectionString)</param>
        ''' <returns>The created ID or -1 if no id was created</returns>
        Friend Shared Function ExecuteCommandAndReturnID(ByVal sqlCommand As String, ByVal ConnectionString As String) As Integer

            ' -1 is returned only for an empty connection string. Database errors are logged and
            ' produce newID, which is still 0 unless an identity was parsed before the failure.
            If String.IsNullOrEmpty(ConnectionString) Then Return -1

            Dim newID As Integer = 0

            SyncLock ConnectionLock
                If ConnectionString.StartsWith("Provider") Then
                    'Use OLE-DB
                    Using SQLConnectionObject As New OleDb.OleDbConnection,
                        SQLCommandObject As New OleDb.OleDbCommand,
                        SqlDataSet As New OleDb.OleDbDataAdapter

                        Dim trans As OleDb.OleDbTransaction = Nothing

                        Try
                            SQLConnectionObject.ConnectionString = ConnectionString
                            SQLCommandObject.Connection = SQLConnectionObject

                            SQLConnectionObject.Open()
                            trans = SQLConnectionObject.BeginTransaction()
                            SQLCommandObject.Transaction = trans
                            ' A trailing semicolon is removed so the appended SELECT forms a clean
                            ' second statement. For "INSERT ...;  " the trimmed text ends with
                            ' ";", and Remove at its last index drops the semicolon together with
                            ' the trailing spaces.
                            If sqlCommand.TrimEnd.EndsWith(";") Then
                                sqlCommand = sqlCommand.Remove(sqlCommand.LastIndexOf(";"))
                            End If
                            ' ExecuteScalar reads the first column of the first row of the first
                            ' result set. After an INSERT, that result set is SCOPE_IDENTITY().
                            ' When the leading statement is itself a SELECT, its first value is
                            ' returned instead.
                            SQLCommandObject.CommandText = sqlCommand & "; SELECT SCOPE_IDENTITY();"
                            ' SCOPE_IDENTITY() yields a decimal such as 42, whose text "42" parses
                            ' cleanly. A NULL identity arrives as DBNull, whose empty text fails
                            ' TryParse and leaves newID at 0.
                            Int32.TryParse(SQLCommandObject.ExecuteScalar().ToString, newID)
                            trans.Commit()

                        Catch ex As Exception
                            If Not IsNothing(trans) Then trans.Rollback()
                            LogManager.logError(ex, "Fehler beim Schreiben in die Datenbank. ", True, True)
                        Finally
                            SQLConnectionObject.Close()
                        End Try
                    End Using
                Else
                    'Use SQL Native Client (default)
                    Using SQLConnectionObject As New SqlClient.SqlConnection,
                        SQLCommandObject As New SqlClient.SqlCommand,
                        SqlDataSet As New SqlClient.SqlDataAdapter

                        Dim trans As SqlClient.SqlTransaction = Nothing

                        Try
                            SQLConnectionObject.ConnectionString = ConnectionString
                            SQLCommandObject.Connection = SQLConnectionObject

                            SQLConnectionObject.Open()
                            trans = SQLConnectionObject.BeginTransaction()
                            SQLCommandObject.Transaction = trans

                            If sqlCommand.TrimEnd.EndsWith(";") Then
                                sqlCommand = sqlCommand.Remove(sqlCommand.LastIndexOf(";"))
                            End If
                            SQLCommandObject.CommandText = sqlCommand & "; SELECT SCOPE_IDENTITY();"
                            Int32.TryParse(SQLCommandObject.ExecuteScalar().ToString, newID)
                            trans.Commit()

                        Catch ex As Exception
                            ' Mirrors the OLE DB branch. The rollback also checks
                            ' trans.Connection, which is Nothing once the transaction has already
                            ' completed.
                            If Not IsNothing(trans) AndAlso Not IsNothing(trans.Connection) Then trans.Rollback()
                            LogManager.logError(ex, "Fehler beim Ausführen eines Befehls in die Datenbank. ", True, True)
                        Finally
                            SQLConnectionObject.Close()
                        End Try
                    End Using
                End If
            End SyncLock

            Return newID

        End Function

        ''' <summary>
        ''' Loads a Single Table from a SQL-Command. Uses most current Connectionstring.
        ''' </summary>
        Public Shared Function ExecuteCommandAndReturnSingleTable(ByVal sqlCommand As String, RNS As String, Optional ByVal isoLevel As System.Data.IsolationLevel = Data.IsolationLevel.ReadCommitted) As DataTable

            ' This throw is outside the Try, so a missing RNS reaches the caller as an exception
            ' rather than a logged Nothing.
            If String.IsNullOrEmpty(RNS) Then
                Throw New Exception("ExecuteCommandAndReturnSingleTable - parameter RNS not set, cannot continue")
                ' No rns --> throw error (avoid database lock)
            End If

            Try
                Dim ConnectionString = GalveTo.Configs.ConfigManager.getConfig(RNS).IConnectionString

                If String.IsNullOrEmpty(ConnectionString) Then
                    ConnectionString = GalveTo.Configs.ConfigManager.getConfig(RNS).IWiWaConnectionString
                End If

                ' Thrown inside the Try and caught below. A missing connection string, or a
                ' failing configuration lookup, ends as a logged Nothing.
                If String.IsNullOrEmpty(ConnectionString) Then
                    Throw New Exception("ExecuteCommandAndReturnSingleTable - ConnectionString not found, cannot continue")
                End If

                ' This path always asks for MultipleActiveResultSets. Errors inside the overload
                ' are logged there and yield an empty or partial table, so Nothing from this
                ' method means the connection string could not be resolved.
                Return ExecuteCommandAndReturnSingleTable(sqlCommand, ConnectionString, True, isoLevel)
            Catch ex As Exception
                LogManager.logError(ex, "Could not retrieve default connectionstring for " & sqlCommand, True, True)
                Return Nothing
            End Try

        End Function


        ''' <summary>
        ''' Loads a Single Table from a SQL-Command
        ''' </summary>
        Friend Shared Function ExecuteCommandAndReturnSingleTable(ByVal sqlCommand As String,
                                                                  ByVal ConnectionString As String,
                                                                  MultipleActiveResultSets As Boolean,
                                                                  Optional ByVal isoLevel As System.Data.IsolationLevel = Data.IsolationLevel.ReadCommitted
                                                                  ) As DataTable

            ' An empty connection string is the only case that returns Nothing. Every other path
            ' returns the table, empty or partly filled if loading failed.
            If String.IsNullOrEmpty(ConnectionString) Then
                Return Nothing
            End If

            Dim dTable As New DataTable

            SyncLock ConnectionLock
                If ConnectionString.StartsWith("Provider") Then
                    'Use OLE-DB
                    Using SQLConnectionObject As New OleDb.OleDbConnection,
                        SQLCommandObject As New OleDb.OleDbCommand,
                        SqlDataSet As New OleDb.OleDbDataAdapter

                        Dim trans As OleDb.OleDbTransaction = Nothing

                        Try

                            SQLConnectionObject.ConnectionString = ConnectionString

                            SQLCommandObject.Connection = SQLConnectionObject

                            SQLConnectionObject.Open()
                            trans = SQLConnectionObject.BeginTransaction()
                            SQLCommandObject.Transaction = trans
                            SQLCommandObject.CommandText = sqlCommand
                            ' DataTable.Load consumes the reader's first result set and builds the
                            ' columns from it.
                            dTable.Load(SQLCommandObject.ExecuteReader)
                            trans.Commit()

                        Catch ex As Exception
                            If Not IsNothing(trans) Then trans.Rollback()
                            LogManager.logError(ex, "An error occured while executing OleDB Command: " & Environment.NewLine & sqlCommand, True, True)
                        Finally
                            SQLConnectionObject.Close()
                        End Try
                    End Using
                Else
                    'Use SQL Native Client (default)
                    Using SQLConnectionObject As New SqlClient.SqlConnection,
                        SQLCommandObject As New SqlClient.SqlCommand,
                        SqlDataSet As New SqlClient.SqlDataAdapter

                        ' trans is a transaction private to this call. myTrans marks that this
                        ' call began it, and ownGlobal marks that this call created the shared
                        ' DataBaseManager.trans. Only what a call owns is committed or rolled back
                        ' by it.
                        Dim trans As SqlClient.SqlTransaction = Nothing
                        Dim myTrans = False
                        Dim ownGlobal = False

                        Try

                            ' The connection was just created, so its State is Closed and this
                            ' block always runs.
                            If SQLConnectionObject.State <> ConnectionState.Open Then
                                ' The MARS option is appended only to this call's own connection.
                                ' The comparison below uses the plain ConnectionString without
                                ' that suffix.
                                SQLConnectionObject.ConnectionString = ConnectionString & If(MultipleActiveResultSets, ";MultipleActiveResultSets=true", "")

                                'Add support for Background Update via Global Transaction:
                                Dim createNewTransaction = False
                                ' If a shared transaction is still live on a connection with
                                ' exactly this string, the command is attached to that connection.
                                ' Otherwise it uses the new connection and plans a local
                                ' transaction.
                                If Not IsNothing(DataBaseManager.trans) AndAlso Not IsNothing(DataBaseManager.trans.Connection) AndAlso DataBaseManager.trans.Connection.ConnectionString = ConnectionString Then
                                    SQLCommandObject.Connection = DataBaseManager.trans.Connection
                                Else
                                    SQLCommandObject.Connection = SQLConnectionObject
                                    createNewTransaction = True
                                End If

                                ' The new connection is opened even when the command was attached
                                ' to the shared transaction's connection.
                                SQLConnectionObject.Open()

                                ' With no shared transaction at all, the one begun here becomes
                                ' the shared one. This call owns it (ownGlobal), and no local
                                ' transaction is needed.
                                If IsNothing(DataBaseManager.trans) Then
                                    'No Transaction, Start new Transaction
                                    DataBaseManager.trans = SQLConnectionObject.BeginTransaction(isoLevel)
                                    ownGlobal = True
                                    createNewTransaction = False
                                End If

                                If createNewTransaction Then
                                    'Start local transaction (not globally used)
                                    trans = SQLConnectionObject.BeginTransaction(isoLevel)
                                    myTrans = True
                                    SQLCommandObject.Transaction = trans

                                    ' The local transaction replaces the shared one when the
                                    ' shared one has completed (its Connection is Nothing) or uses
                                    ' the same string. For example, after an owning call commits,
                                    ' the next call finds a stale shared transaction, begins a
                                    ' local one and installs it here.
                                    If IsNothing(DataBaseManager.trans.Connection) OrElse DataBaseManager.trans.Connection.ConnectionString = ConnectionString Then
                                        DataBaseManager.trans = trans
                                    End If

                                Else
                                    'Use global transaction (always default)
                                    SQLCommandObject.Transaction = DataBaseManager.trans
                                End If

                            End If

                            ' The command text is set outside the connection block, so it applies
                            ' whichever connection and transaction were chosen above.
                            SQLCommandObject.CommandText = sqlCommand
                            dTable.Load(SQLCommandObject.ExecuteReader)
                            ' Only transactions this call started are committed. A borrowed shared
                            ' transaction is left for its owner to finish.
                            If ownGlobal Then DataBaseManager.trans.Commit()
                            If myTrans Then trans.Commit()

                        Catch ex As Exception
                            ' Rolls back the shared transaction only when this call created it and
                            ' it is still live. A borrowed one is never rolled back here.
                            If Not IsNothing(DataBaseManager.trans) AndAlso Not IsNothing(DataBaseManager.trans.Connection) Then
                                If ownGlobal Then DataBaseManager.trans.Rollback()
                            End If
                            If Not IsNothing(trans) AndAlso Not IsNothing(trans.Connection) Then
                                If myTrans Then
                                    trans.Rollback()
                                End If
                            End If
                            LogManager.logError(ex, "An error occured while executing SQL Command: " & Environment.NewLine & sqlCommand, True, True)
                        Finally
                            ' Only this call's own connection is closed. A borrowed connection
                            ' from the shared transaction stays open.
                            SQLConnectionObject.Close()
                        End Try
                    End Using
                End If
            End SyncLock

            ' After a caught error this is an empty or partially loaded table, not Nothing.
            Return dTable

        End Function

        ''' <summary>
        ''' Log Off From Database
        ''' </summary>
        Public Shared Sub LogOffFromDB()

            Try
                Dim ConnectionString = Configs.GalveToConfig.WiWaConnectionString

                ' The Windows user name is passed through GetTextString, so embedded quotes are
                ' doubled inside the literal. The timestamp is set by the server.
                Dim sqlCommand =
                    "UPDATE [dbo].Users " &
                    "SET LogOffTime = CURRENT_TIMESTAMP " &
                    "WHERE WindowsUserName = '" & GetTextString(Environment.UserName) & "'"

                ' ExecuteSQLCommand logs its own database errors and returns False, which is
                ' ignored here. This Catch mainly sees exceptions thrown before that method's own
                ' Try, such as a failing configuration lookup.
                ExecuteSQLCommand(sqlCommand, GalveTo.Configs.GalveToConfig.RootNameSpace, False, Data.IsolationLevel.ReadCommitted)

            Catch ex As Exception
                LogManager.logError(ex, "Could not log Off from Database.", True, True)
            End Try
        End Sub

        ''' <summary>
        ''' Get number of active user licenses
        ''' </summary>
        ''' <returns>Number of licenses</returns>
        Public Shared Function GetActiveLicenseCount(connectionString As String) As Integer

            Try
                ' SqlConnectionStringBuilder rejects unknown keywords with an ArgumentException,
                ' so an OLE DB string with "Provider=" ends in the Catch and returns -1.
                If String.IsNullOrEmpty(connectionString) Then Return -1
                Dim csBuilder As New SqlConnectionStringBuilder
                csBuilder.ConnectionString = connectionString

                ' The database name from the connection string is passed as a quoted argument to
                ' UsedLicenses. Rows for the three listed account names are excluded from the
                ' count.
                Dim sqlCommand = "SELECT COUNT(*) FROM [dbo].UsedLicenses('" & GetTextString(csBuilder.InitialCatalog) & "') " &
                                 "WHERE nt_user_name NOT IN ('rbcom', 'admin', 'administrator') "

                ' ExecuteCommandAndReturnID appends "; SELECT SCOPE_IDENTITY();", but
                ' ExecuteScalar returns the first result set. That result set is this COUNT, so 5
                ' users yield 5. A database error there gives 0, not -1.
                Return ExecuteCommandAndReturnID(sqlCommand, connectionString)

            Catch ex As Exception
                LogManager.logError(ex, "Cannot determine licenseusage.", True, True)
                Return -1
            End Try
        End Function

        ''' <summary>
        ''' Gets the datatype string for boolean values
        ''' </summary>
        ''' <param name="item">Object to transform into string</param>
        ''' <returns>a string with the datatype for database-usage</returns>
        Public Shared Function GetBooleanNullString(item As Boolean?) As String

            ' A boxed empty Nullable is Nothing, so both checks catch the same case and produce an
            ' unquoted SQL NULL.
            If IsNothing(item) OrElse Not item.HasValue Then
                Return "NULL"
            End If

            ' Boolean.ToString gives "True" or "False". The value is quoted, so SQL Server
            ' converts it to a bit, for example "'True'".
            Return "'" & item.ToString & "'"

        End Function

        ''' <summary>
        ''' Gets the datatype string for text/varchar values
        ''' </summary>
        ''' <param name="item">Object to transform into string</param>
        ''' <returns>a string with the datatype for database-usage</returns>
        Public Shared Function GetTextNullString(item As Object) As String

            ' Nothing, DBNull and the empty string all become NULL, so an empty literal is never
            ' produced. Other values have their quotes doubled and each CRLF split out, so
            ' "O'Brien" becomes 'O''Brien' and "a"+CRLF+"b" becomes 'a' + CHAR(13) + CHAR(10) +
            ' 'b'. A lone LF stays literal.
            If IsNothing(item) OrElse IsDBNull(item) OrElse String.IsNullOrEmpty(item) Then
                Return "NULL"
            End If
            ' A single null character counts as no value as well.
            If TypeOf item Is Char AndAlso item = vbNullChar Then
                Return "NULL"
            End If

            ' SQL-Muster zum erkennen einer Zeilenumbruchs-Sequenz (CRLF). 
            Return "'" & item.ToString.Replace("'", "''").Replace(vbNewLine, "' + CHAR(13) + CHAR(10) + '") & "'"

        End Function

        ''' <summary>
        ''' Gets the datatype string for text/varchar values
        ''' </summary>
        ''' <param name="item">Object to transform into string</param>
        ''' <returns>a string with the datatype for database-usage</returns>
        Friend Shared Function GetTextString(item As Object) As String

            ' Nothing becomes an empty string, not NULL. The result carries no surrounding quotes,
            ' so the caller supplies them. A CRLF becomes "' + CHAR(13) + CHAR(10) + '", which
            ' only forms valid SQL inside those outer quotes, as in LogOffFromDB.
            If IsNothing(item) Then
                Return ""
            End If

            ' SQL-Muster zum erkennen einer Zeilenumbruchs-Sequenz (CRLF). 
            Return item.ToString.Replace("'", "''").Replace(vbNewLine, "' + CHAR(13) + CHAR(10) + '")

        End Function

        ''' <summary>
        ''' Gets the datatype string for text/varchar values, returns an empty string if there is no value
        ''' </summary>
        ''' <param name="item">Object to transform into string</param>
        ''' <returns>a string with the datatype for database-usage or an empty string</returns>
        Friend Shared Function GetStringNoControlCharacters(item As Object) As String

            If IsNothing(item) Then
                Return ""
            End If

            ' The value is escaped by GetTextString first and only then passed to
            ' StringHelper.pureString. The CHAR(13) + CHAR(10) fragments produced for line breaks
            ' therefore reach it as ordinary text.
            Return StringHelper.pureString(GetTextString(item), False)
        End Function

        ''' <summary>
        ''' Gets the datatype string
        ''' </summary>
        ''' <param name="item">Object to transform into string</param>
        ''' <returns>a string with the datatype for database-usage</returns>
        Friend Shared Function GetNullString(item As Object) As String

            ' Non-null values are emitted unquoted through ToString with the current culture. A
            ' Decimal 1.5 under a culture using a comma separator gives "1,5", unlike
            ' GetDecimalNullString.
            If IsNothing(item) OrElse IsDBNull(item) Then
                Return "NULL"
            End If

            Return item.ToString

        End Function


        ''' <summary>
        ''' Gets the datatype string for integer values
        ''' </summary>
        ''' <param name="item">Object to transform into string</param>
        ''' <returns>a string with the datatype for database-usage</returns>
        Public Shared Function GetIntegerNullString(item As Object) As String

            ' Nothing, DBNull, anything non-numeric and the value -1 all map to NULL, so -1 acts
            ' as a "no value" marker. Otherwise the value is emitted as its text: 0 gives "0", and
            ' the numeric string "12" gives "12".
            If IsNothing(item) OrElse IsDBNull(item) OrElse Not IsNumeric(item) OrElse (IsNumeric(item) AndAlso item = -1) Then
                Return "NULL"
            End If

            Return item.ToString

        End Function


        ''' <summary>
        ''' Gets the datatype string for integer values
        ''' </summary>
        ''' <param name="item">Object to transform into string</param>
        ''' <returns>a string with the datatype for database-usage</returns>
        Public Shared Function GetIntegerNullStringWithEquals(item As Object) As String

            ' Intended for WHERE clauses, because "= NULL" never matches in SQL. The same rules as
            ' GetIntegerNullString give " IS NULL" for -1 or missing values and " = 5" for 5.
            If IsNothing(item) OrElse IsDBNull(item) OrElse Not IsNumeric(item) OrElse (IsNumeric(item) AndAlso item = -1) Then
                Return " IS NULL"
            End If

            Return " = " & item.ToString

        End Function


        ''' <summary>
        ''' Gets the datatype string for numeric values with decimal separator
        ''' </summary>
        ''' <param name="item">Object to transform into string</param>
        ''' <returns>a string with the datatype for database-usage</returns>
        Public Shared Function GetDecimalNullString(item As Object) As String

            ' Only Nothing and DBNull become NULL. Every other value is emitted unquoted.
            If IsNothing(item) OrElse IsDBNull(item) Then
                Return "NULL"
            End If

            If item.GetType Is GetType(Decimal) Then
                Dim convValue = DirectCast(item, Decimal)
                ' A Decimal is formatted with "." as the separator and no grouping, so 1234.5
                ' becomes "1234.5" regardless of the current culture.
                Return convValue.ToString(New System.Globalization.NumberFormatInfo() With {.NumberDecimalSeparator = "."})
            End If

            ' Other types use the invariant culture, so a Double 0.25 becomes "0.25", and a string
            ' passes through unchanged.
            Return Convert.ToString(item, System.Globalization.CultureInfo.InvariantCulture)

        End Function
        ''' <summary>
        ''' Gets the datatype string for date values
        ''' </summary>
        ''' <param name="item">Object to transform into string</param>
        ''' <returns>a string with the datatype for database-usage</returns>
        Public Shared Function GetDateNullString(item As Object) As String

            ' Nothing, DBNull, the default Date and any year before 1900 all become the same fixed
            ' minimum timestamp instead of NULL. The Year access is late-bound, so the item must
            ' expose a Year member.
            If IsNothing(item) OrElse IsDBNull(item) OrElse item.Equals(New Date) OrElse item.Year < 1900 Then
                Return "1900-01-01T00:00:00.000"
            End If

            If TypeOf item Is Date Then
                ' Dates use a fixed ISO-style pattern with a literal T, a 24-hour clock and
                ' milliseconds under the invariant culture. The result is unquoted, so the caller
                ' adds the quotes.
                Return DirectCast(item, Date).ToString("yyyy-MM-dd'T'HH:mm:ss.fff", System.Globalization.CultureInfo.InvariantCulture)
            End If

            ' Values that are not Date but pass the checks above are emitted through their own
            ' ToString.
            Return item.ToString

        End Function

    End Class
End Namespace
