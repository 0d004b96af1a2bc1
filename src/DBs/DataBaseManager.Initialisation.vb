' Initialises, refreshes and validates the in-memory data of each database registered under a root
' namespace, and writes extra-field rows back. InitialiseDataBase is the entry point: it creates
' the per-namespace state entry, reads the table lists of both connections into dsData and runs
' the startup table and special queries. It then writes an XML snapshot and reads the offline
' dataset before it marks the namespace initialised and raises dataBaseInitialized. The
' isInitInProgress and isDBInitialised flags in DBStateDictionary are shared by initialisation and
' both RefreshData overloads, which run only after initialisation and only while no other pass
' holds the flag. Validate checks a value against the loaded column definitions, and
' SaveExtraFields fills Insert or Update text for a row's _Extra table through
' AddExtraFieldParameter.
Imports GalveTo.DBs.DataBaseManager

Imports System.Data.SqlClient
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Reflection
Imports System.Net.Sockets
Imports System.Data.SqlTypes
Imports System.Windows.Threading
Imports System.Xml.Serialization
Imports System.Linq

Namespace DBs
Partial Public Class DataBaseManager

#Region "new Generic DB Functions"

    ''' <summary>
    ''' Reads the table lists of both connections into dsData ("TableList_" &amp; TableName and
    ''' "TableList_WiWa"); FindInTableList and GetExtraFields resolve tables against them.
    ''' </summary>
    Private Shared Sub ReadTableLists(RootNameSpace As String)
        Dim DB = DBDictionary(RootNameSpace)
        ' Each list is keyed by the dsData table name it will get, and its value is the connection
        ' it is read from; the BDE and WiWa connections give two fixed entries.
        Dim lists As New Dictionary(Of String, String) From {{"TableList_" & DB.TableName, DB.Config.ConnectionString}, {"TableList_WiWa", DB.Config.WiWaConnectionString}}
        For Each l In lists
            ' An unconfigured connection is skipped, so dsData then holds only the other list.
            If String.IsNullOrEmpty(l.Value) Then Continue For
            Dim tl As DataTable = getTableList(l.Value)
            If IsNothing(tl) Then Continue For
            tl.TableName = l.Key
            ' A table list from an earlier call is dropped first, because Add would fail on a
            ' second table with the same name.
            If DB.dsData.Tables.Contains(l.Key) Then DB.dsData.Tables.Remove(l.Key)
            ' A DataTable can belong to only one DataSet, so it is detached from whatever set
            ' getTableList put it in before it is added to dsData.
            If Not IsNothing(tl.DataSet) Then tl.DataSet.Tables.Remove(tl)
            DB.dsData.Tables.Add(tl)
        Next
    End Sub

    ''' <summary>
    ''' Runs once per root namespace: later calls return early while a pass is running or after one
    ''' has finished, and the namespace is marked initialised and the event raised even when a step
    ''' inside the Try failed and was only logged.
    ''' </summary>
    Public Shared Sub InitialiseDataBase(RootNameSpace As String, Optional createLocal As Boolean = False)

        If String.IsNullOrEmpty(RootNameSpace) Then
            LogManager.logFatalError(Nothing, "Database could not be initialized, RootNameSpace is empty. ", True)
            Exit Sub
        End If
        ' The state entry exists before the guard below, so the guard and the in-progress flag
        ' always find a DBStates object for this namespace.
        If IsNothing(DBStateDictionary) Then
            DBStateDictionary = New Dictionary(Of String, DBStates)
            DBStateDictionary.Add(RootNameSpace, New DBStates With {.isDBInitialised = False, .isInitInProgress = False, .isLicenseFree = False})
        ElseIf Not DBStateDictionary.ContainsKey(RootNameSpace) Then
            If Not DBStateDictionary.ContainsKey(RootNameSpace) Then
                DBStateDictionary.Add(RootNameSpace, New DBStates With {.isDBInitialised = False, .isInitInProgress = False, .isLicenseFree = False})
            End If
        End If
        ' The database dictionaries are filled lazily on the first call with any namespace.
        If IsNothing(DBDictionary) OrElse DBDictionary.Count = 0 Then FillDictionaries()
        ' Both tests use Or, so either flag being set ends the call; repeated or concurrent calls
        ' for the same namespace do nothing.
        If (DBStateDictionary.ContainsKey(RootNameSpace) AndAlso DBStateDictionary(RootNameSpace).isInitInProgress = True) Or
            (DBStateDictionary.ContainsKey(RootNameSpace) AndAlso DBStateDictionary(RootNameSpace).isDBInitialised = True) Then
            Exit Sub
        End If 'already/still in progress
        ' Setting the flag also blocks both RefreshData overloads until the flag is cleared
        ' further down.
        If Not IsNothing(DBStateDictionary) AndAlso DBStateDictionary.ContainsKey(RootNameSpace) Then DBStateDictionary(RootNameSpace).isInitInProgress = True

        Try
            ' Table lists are read first because the startup steps below look tables up in them,
            ' for example through FindInTableList when a query has no database type.
            ReadTableLists(RootNameSpace)

            DoTableListAtStartup(RootNameSpace, createLocal)
            DoSpecialQueriesAtStartup(RootNameSpace, createLocal)

            DBDictionary(RootNameSpace).initializeMe()
        Catch ex As Exception

            ' A namespace without a registered database is logged by its name instead, except for
            ' names beginning with "Microsoft", which are passed over silently.
            If DBDictionary.ContainsKey(RootNameSpace) Then LogManager.logFatalError(ex, "Die Datenbank '" & DBDictionary(RootNameSpace).TableName & "' konnte nicht initialisiert werden. ", True)
            If DBDictionary.ContainsKey(RootNameSpace) = False Then
                If Not RootNameSpace.StartsWith("Microsoft") Then LogManager.logFatalError(ex, "Die Datenbank für RNS '" & RootNameSpace & "' konnte nicht initialisiert werden. ", True)
            End If
        End Try

        ' The XML snapshot of the loaded tables is written when online mode is not forced and the
        ' database answers.
        If Not _forceOnlineMode AndAlso IsDataBaseOnline(DBDictionary(RootNameSpace).Config.ConnectionString) Then

            DataSetToXML(DBDictionary(RootNameSpace).dsData, RootNameSpace)

        End If

        ' The offline dataset is read after the snapshot above has been written, so when the
        ' database answered, the newly written data is what gets read.
        If Not _forceOnlineMode Then ReadOfflineDataSet(RootNameSpace)

        ' The namespace is marked initialised on every path, and its state entry is recreated here
        ' if it has disappeared since the start.
        If Not IsNothing(DBStateDictionary) AndAlso DBStateDictionary.ContainsKey(RootNameSpace) Then
            DBStateDictionary(RootNameSpace).isDBInitialised = True
        ElseIf IsNothing(DBStateDictionary) Then
            DBStateDictionary = New Dictionary(Of String, DBStates)
            DBStateDictionary.Add(RootNameSpace, New DBStates With {.isDBInitialised = True, .isInitInProgress = False, .isLicenseFree = False})
        ElseIf Not DBStateDictionary.ContainsKey(RootNameSpace) Then
            DBStateDictionary.Add(RootNameSpace, New DBStates With {.isDBInitialised = True, .isInitInProgress = False, .isLicenseFree = False})
        End If

        ' The in-progress flag is cleared only after isDBInitialised is set, so a refresh can
        ' never see a namespace that is neither busy nor initialised.
        If Not IsNothing(DBStateDictionary) AndAlso DBStateDictionary.ContainsKey(RootNameSpace) Then DBStateDictionary(RootNameSpace).isInitInProgress = False

        SetTimer(RootNameSpace)

        ' Handlers run after both flags are final, so they can call RefreshData straight away.
        RaiseEvent dataBaseInitialized(RootNameSpace)

    End Sub


    ''' <summary>
    ''' Loads the complete list of the tables in the dataset specified in the config file. all data will be reloaded. 
    ''' </summary>
    ''' <remarks>here, the master-dataset will be replaced by a fresh copy reloaded from the database. 
    ''' all further fills and refills will be relative to the full data</remarks>
    Public Shared Sub RefreshData(RootNameSpace As String, Optional tableList As List(Of String) = Nothing, Optional refreshAll As Boolean = False)
        ' Tracks whether this call took the busy flag, so the catch frees only a flag it set
        ' itself.
        Dim refreshing As Boolean = False
        Try

            ' Runs only when the namespace is initialised and no other initialisation or refresh
            ' holds the flag; otherwise the call returns without doing anything.
            If (DBStateDictionary.ContainsKey(RootNameSpace) AndAlso Not DBStateDictionary(RootNameSpace).isInitInProgress = True) And ( 'not already in progress
                    (Not IsNothing(DBStateDictionary) AndAlso
                    DBStateDictionary.ContainsKey(RootNameSpace) AndAlso DBStateDictionary(RootNameSpace).isDBInitialised)) Then

                ' Taking the flag stops a second refresh or a new initialisation from running over
                ' the dataset while it is being replaced.
                DBStateDictionary(RootNameSpace).isInitInProgress = True
                refreshing = True

                ' Without a table list, refreshAll is passed to GetRefreshedData; with a list,
                ' only the named tables are reloaded. Either result is applied through
                ' RefreshDataSet.
                If IsNothing(tableList) Then
                    RefreshDataSet(RootNameSpace, GetRefreshedData(RootNameSpace, refreshAll))
                Else
                    RefreshDataSet(RootNameSpace, GetRefreshedData(RootNameSpace, tableList))
                End If

                DBStateDictionary(RootNameSpace).isInitInProgress = False
            End If
        Catch ex As Exception
            ' A failed refresh frees the busy flag it set, so later refreshes run again.
            If refreshing Then DBStateDictionary(RootNameSpace).isInitInProgress = False
            LogManager.logDebug("Could not reload Data: " & ex.Message, True, Nothing)
        End Try

    End Sub
#End Region

    ''' <summary>
    ''' Used to refresh a special row aspectatly
    ''' </summary>
    ''' <param name="tableName">name of the table to refresh</param>
    ''' <param name="ID">id of the row</param>
    ''' <remarks>Only selects one row and merges it into the loaded dataset.</remarks>
    Public Shared Sub RefreshData(RootNameSpace As String, ByVal tableName As String, ByVal ID As Integer)

        Try

            ' The same gate as the full refresh applies, but this overload does not take the busy
            ' flag, so it can run beside another single-row refresh.
            If (DBStateDictionary.ContainsKey(RootNameSpace) AndAlso
                    Not DBStateDictionary(RootNameSpace).isInitInProgress = True) And ( 'not already in progress
                    Not IsNothing(DBStateDictionary) AndAlso
                    DBStateDictionary.ContainsKey(RootNameSpace) AndAlso DBStateDictionary(RootNameSpace).isDBInitialised) Then

                Dim query As queryStruct = FindInQueryStructs(RootNameSpace, tableName)

                ' The row is read by its ID under ReadCommitted, with the query resolved from
                ' tableName by FindInQueryStructs.
                Dim dst As DataSet = GetDataByID(RootNameSpace, query, ID, IsolationLevel.ReadCommitted)

                ' The object is built from the row only when exactly one table with exactly one
                ' row came back; a missing ID still merges an empty result below.
                If dst.Tables.Count = 1 AndAlso dst.Tables(0).Rows.Count = 1 Then
                    ObjectCreationManager.CreateObjectByDataRow(dst.Tables(0).Rows(0), RootNameSpace, True)
                End If

                ' Merge updates the matching row in dsData by its key, or adds it, and leaves all
                ' other rows as they are.
                DBDictionary(RootNameSpace).dsData.Merge(dst)

                RaiseEvent refreshComplete(RootNameSpace, tableName)

            End If
        Catch ex As Exception
            ' A failure is logged at debug level only, and refreshComplete is then not raised.
            LogManager.logDebug("Could not reload Data: " & ex.Message, True, Nothing)
        End Try

    End Sub


    ''' <summary>
    ''' Loads each query into dsData, or into targetDataset when one is given, and sets up its
    ''' relations. A query is loaded only when it is flagged loadDuringStartup, when createLocal is
    ''' set or when a target dataset is passed.
    ''' </summary>
    Public Shared Sub DoSpecialQueries(RootNameSpace As String, specialQueries As List(Of queryStruct), Optional createLocal As Boolean = False, Optional ByRef targetDataset As DataSet = Nothing, Optional onlyOnline As Boolean = False, Optional useModifyTimeInsteadOfID As Boolean = False)

        Dim ConnectionString As String = DBDictionary(RootNameSpace).Config.ConnectionString
        Dim WiWaConnectionString As String = DBDictionary(RootNameSpace).Config.WiWaConnectionString
        Dim counter As Integer = 0
        ' Each connection falls back to the other, so with only one configured, both database
        ' types use it; with neither configured, both stay empty.
        If String.IsNullOrEmpty(ConnectionString) Then ConnectionString = WiWaConnectionString
        If String.IsNullOrEmpty(WiWaConnectionString) Then WiWaConnectionString = ConnectionString

        For Each query As queryStruct In specialQueries
            counter += 1
            Dim tableName As String = query.tableName
            ' dataSetTableName, when set, is the name the loaded table gets in the dataset, while
            ' tableName stays the table the query reads.
            If Not String.IsNullOrEmpty(query.dataSetTableName) Then tableName = query.dataSetTableName

            If (Not IsNothing(query.loadDuringStartup) AndAlso query.loadDuringStartup) Or createLocal Or Not IsNothing(targetDataset) Then

                If ProgressMessagesEnabled Then
                    ' counter counts every query, loaded or not, so the progress runs up to
                    ' specialQueries.Count, for example 3 of 10 at the third query.
                    RaiseEvent progressMessageEvent(New ProgressMessage With {.message = "Lade Tabelle " & translateTableName(tableName, "") & " ...", .current = counter, .total = specialQueries.Count})
                    If _logDebug Then LogManager.logDebug("Lade Tabelle " & translateTableName(tableName, "") & " ...", True, Nothing)
                End If

                If IsNothing(query.dataBaseType) Then
                    If _logDebug Then LogManager.logDebug("No specific database set, trying to find it in either database: " & tableName, True, Nothing)
                    ' A query without a database type is resolved against the table lists read by
                    ' ReadTableLists; a table found in neither list falls through to the Case Else
                    ' error below.
                    query.dataBaseType = FindInTableList(RootNameSpace, query)
                End If

                Select Case query.dataBaseType
                    Case DataBaseType.BDE
                        ' A connection string beginning with "Provider" is given the query text as
                        ' written; any other connection gets SQL built by BuildSQLServerQuery,
                        ' which can filter by modify time instead of ID.
                        If ConnectionString.StartsWith("Provider") Then
                            DBtoDataSet(query.query, tableName, RootNameSpace, ConnectionString, targetDataset, True, IsolationLevel.ReadCommitted)
                        Else
                            DBtoDataSet(BuildSQLServerQuery(RootNameSpace, query, True, "", 0, 0, useModifyTimeInsteadOfID), tableName, RootNameSpace, ConnectionString, targetDataset, True, IsolationLevel.ReadCommitted)
                        End If
                    Case DataBaseType.WiWa
                        If WiWaConnectionString.StartsWith("Provider") Then
                            DBtoDataSet(query.query, tableName, RootNameSpace, WiWaConnectionString, targetDataset, True, IsolationLevel.ReadCommitted)
                        Else
                            DBtoDataSet(BuildSQLServerQuery(RootNameSpace, query, True, "", 0, 0, useModifyTimeInsteadOfID), tableName, RootNameSpace, WiWaConnectionString, targetDataset, True, IsolationLevel.ReadCommitted)
                        End If
                    Case Else
                        LogManager.logError(Nothing, "Table " & query.tableName & " was not found in any DataBase", True, True)
                End Select
            End If

            ' Relations are set for every query, including those skipped above because none of the
            ' load conditions held.
            SetDBRelation(RootNameSpace, query)
        Next

    End Sub


    ''' <summary>
    ''' Returns an empty string when the value is acceptable or cannot be checked, and otherwise a
    ''' German and English message separated by a line break. A missing argument, an uninitialised
    ''' database or an unknown table or column all count as acceptable.
    ''' </summary>
    Public Shared Function Validate(RootNameSpace As String, ColName As String, TableName As String, value As Object) As String

        If IsNothing(TableName) Or IsNothing(ColName) Or IsNothing(RootNameSpace) Then Return ""

        If (isDBInitialised(RootNameSpace) = False) Then Return ""
        If IsNothing(getTableDef(TableName, RootNameSpace)) OrElse Not getTableDef(TableName, RootNameSpace).Columns.Contains(ColName) Then Return ""
        Dim col As DataColumn = getTableDef(TableName, RootNameSpace).Columns(ColName)
        If Not col.AllowDBNull And IsNothing(value) Then Return "NULL Wert für dieses Feld nicht erlaubt." & Environment.NewLine & "NULL not allowed"
        If IsNothing(value) Then Return ""
        ' The runtime type must be exactly the column type, so an Int64 given for an Int32 column
        ' or a Double given for a Decimal column fails here.
        If (value.GetType Is col.DataType) = False Then Return "Feld entspricht nicht dem richtigen Datentyp." & Environment.NewLine & "Datatype mismatch"


        Select Case col.DataType
            Case GetType(System.String)
                ' For non-nullable string columns the empty string counts as NULL, and the length
                ' is then checked against MaxLength.
                If Not col.AllowDBNull And String.IsNullOrEmpty(value) Then Return "NULL Wert für dieses Feld nicht erlaubt." & Environment.NewLine & "NULL not allowed"
                If value.Length <= col.MaxLength Then
                    Return ""
                Else
                    Return "Feld nicht groß genug, um alle Informationen zu speichern." & Environment.NewLine & "String value too long"
                End If
            Case GetType(System.Int32)
                ' In a non-nullable Int32 column, -1 is treated as a NULL value.
                If (Not col.AllowDBNull And (IsNothing(value) Or value = -1)) Then Return "NULL Wert für dieses Feld nicht erlaubt." & Environment.NewLine & "NULL not allowed"
                Dim result As Integer = 0
                If Integer.TryParse(value, result) Then
                    Return ""
                Else
                    Return "Dies ist keine gültige Ganzzahl." & Environment.NewLine & "Integer parsing error, not a valid integer"
                End If
            Case GetType(System.Decimal)
                If Not col.AllowDBNull And IsNothing(value) Then Return "NULL Wert für dieses Feld nicht erlaubt." & Environment.NewLine & "NULL not allowed"
                Dim result As Decimal = 0
                If Decimal.TryParse(value, result) Then


                    ' Precision and scale come from the ColumnList table; when it is absent, when
                    ' the column does not appear exactly once or when either value is DBNull, any
                    ' parsed decimal is accepted.
                    Dim tl = getTableDef("ColumnList", RootNameSpace)
                    If Not IsNothing(tl) Then
                        Dim rws() As DataRow = tl.Select("TABLE_NAME = '" & TableName & "' AND COLUMN_NAME = '" & ColName & "'")

                        If Not IsNothing(rws) AndAlso rws.Count = 1 AndAlso
                         tl.Columns.Contains("NUMERIC_SCALE") AndAlso tl.Columns.Contains("NUMERIC_PRECISION") Then

                            Dim scale As Integer? = If(IsDBNull(rws(0)("NUMERIC_SCALE")), Nothing, rws(0)("NUMERIC_SCALE"))
                            Dim prec As Integer = -1
                            If scale IsNot Nothing AndAlso
                        Integer.TryParse(If(IsDBNull(rws(0)("NUMERIC_PRECISION")), Nothing, rws(0)("NUMERIC_PRECISION")), prec) Then

                                ' With precision 5 and scale 2, intdigits is 3. For 123.45,
                                ' numdecimals is 2, numints is 3 and the five digits pass; 1234.5
                                ' gives numints 4 and fails. A minus sign is counted among
                                ' numints.
                                Dim intdigits As Integer = prec - scale
                                Dim CurrencyDecimalSeparator As String = System.Globalization.NumberFormatInfo.CurrentInfo.CurrencyDecimalSeparator
                                ' The separator is looked up in result.ToString, which uses the
                                ' current culture. With no separator, numdecimals is 0 and the
                                ' whole text counts as integer digits.
                                Dim SpIndex As Integer = result.ToString.IndexOf(CurrencyDecimalSeparator)
                                Dim numdecimals As Integer = If(SpIndex > 0, result.ToString.Substring(result.ToString.IndexOf(CurrencyDecimalSeparator) + 1).Length, 0)
                                Dim numints As Integer = If(SpIndex > 0, result.ToString.Remove(result.ToString.IndexOf(CurrencyDecimalSeparator)).Length, result.ToString.Length)

                                If (numdecimals <= scale) And (result.ToString.Replace(CurrencyDecimalSeparator, "").Length <= prec) And (numints <= intdigits) Then
                                    Return ""
                                Else
                                    Return "Der Wert, den Sie eingegeben haben, ist zu groß." & _
                                           " Max.. " & scale & " Nachkommastellen, " & _
                                          "Max " & intdigits & " Ganzzahlen, " & _
                                          "Max. " & prec & " Stellen insgesamt." & Environment.NewLine & _
                                         "Decimal overflow error. The number you entered is too large. Scale:" & _
                                         scale & ", Integer:" & intdigits & " Precision:" & prec
                                End If
                            End If
                        End If
                        Return ""
                    End If
                    Return ""
                Else
                    Return "Dies ist keine für dieses Feld zugelassene Dezimalzahl" & Environment.NewLine & "Decimal parsing error, no valid decimal format."
                End If
            Case GetType(System.DateTime)
                ' In a non-nullable DateTime column, Date.MinValue is treated as a NULL value.
                If Not col.AllowDBNull And (IsNothing(value) Or Equals(value, Date.MinValue)) Then Return "NULL Wert für dieses Feld nicht erlaubt." & Environment.NewLine & "NULL not allowed"
                Dim result As Date
                If Date.TryParse(value.ToString, result) Then
                    Return ""
                Else
                    Return "Dies ist kein gültiges Datum." & Environment.NewLine & "DateTime parsing error, no valid datetime format."
                End If
            Case Else
                Return ""
        End Select


    End Function


    ''' <summary>
    ''' Writes one row of an extra-field table, whose Insert or Update text is chosen from the row
    ''' state. Requires the row and its "&lt;TableName&gt;ID" column to be present and not DBNull;
    ''' otherwise an error is logged and nothing is written.
    ''' </summary>
    Friend Shared Sub SaveExtraFields(extraFieldRow As DataRow, tableName As String, cmd As SqlClient.SqlCommand, RootNameSpace As String)

        Try
            If (Not IsNothing(extraFieldRow) AndAlso Not IsDBNull(extraFieldRow(extraFieldRow.Table.TableName & "ID"))) _
            And (Not String.IsNullOrEmpty(tableName)) Then
                ' The target table always carries the "_Extra" suffix, and the suffix is never
                ' doubled.
                If (Not tableName.EndsWith("_Extra")) Then tableName = tableName & "_Extra"

                ' param holds one entry per column in column order, either the literal NULL or a
                ' parameter name, and the entry at index i fills placeholder {i} of the command
                ' text.
                Dim param As New List(Of Object)


                For i = 0 To extraFieldRow.ItemArray.Count - 1
                    Select Case extraFieldRow.Table.Columns(i).DataType.Name
                        Case "Int32"
                            If IsDBNull(extraFieldRow.ItemArray(i)) Then
                                param.Add("NULL")

                            Else
                                Dim result As Integer = Nothing
                                ' A value that does not parse is written as NULL instead of
                                ' failing the save.
                                If Integer.TryParse(extraFieldRow(i), result) Then
                                    param.Add(AddExtraFieldParameter(cmd, i, result))
                                Else

                                    param.Add("NULL")
                                End If
                            End If
                        Case "Decimal"
                            If IsDBNull(extraFieldRow.ItemArray(i)) Then
                                param.Add("NULL")
                            Else
                                ' Decimal columns are passed to the command as Double after
                                ' parsing.
                                Dim result As Double = Nothing

                                If Double.TryParse(extraFieldRow(i), result) Then
                                    param.Add(AddExtraFieldParameter(cmd, i, result))

                                Else
                                    param.Add("NULL")
                                End If
                            End If
                        Case "String"
                            If IsDBNull(extraFieldRow.ItemArray(i)) Then
                                param.Add("NULL")
                            Else
                                param.Add(AddExtraFieldParameter(cmd, i, extraFieldRow(i).ToString))
                            End If

                        Case "DateTime"
                            If IsDBNull(extraFieldRow.ItemArray(i)) Then
                                param.Add("NULL")
                            Else
                                Dim result As Date = Nothing

                                result = extraFieldRow.ItemArray(i)
                                param.Add(AddExtraFieldParameter(cmd, i, result))

                            End If

                        Case "Boolean"
                            If IsDBNull(extraFieldRow.ItemArray(i)) Then
                                param.Add("NULL")
                            Else
                                Dim result As Boolean = Nothing
                                If Boolean.TryParse(extraFieldRow(i), result) Then
                                    param.Add(AddExtraFieldParameter(cmd, i, result))
                                Else
                                    param.Add("NULL")

                                End If

                            End If

                        Case Else
                            param.Add(AddExtraFieldParameter(cmd, i, extraFieldRow(i)))
                    End Select
                Next

                ' The command templates are built from the row's table and the _Extra name, one
                ' row per CommandType.
                Dim CommandStringsTable As DataTable = GetExtraFieldCommands(extraFieldRow.Table, tableName, RootNameSpace)

                If Not IsNothing(CommandStringsTable) Then
                    If extraFieldRow.RowState = DataRowState.Added Then
                        ' String.Format puts the names or NULLs in place; with a String column at
                        ' index 2 holding "abc", {2} becomes @ExtraField2 and that parameter
                        ' carries "abc".
                        cmd.CommandText = String.Format(CommandStringsTable.Select("CommandType = 'Insert'")(0)("CommandText").ToString, param.ToArray)
                    Else
                        cmd.CommandText = String.Format(CommandStringsTable.Select("CommandType = 'Update'")(0)("CommandText").ToString, param.ToArray)
                    End If
                End If

                ' The text is run only on an open connection; the returned identity is only
                ' logged.
                If cmd.Connection.State = ConnectionState.Open Then
                    cmd.CommandText &= "; SELECT SCOPE_IDENTITY() AS ID"

                    LogManager.logDebug("CommandText WriteExtraFieldTable: " & extraFieldRow.Table.TableName & Environment.NewLine & cmd.CommandText, True, Nothing)
                    LogManager.logDebug("Result: " & cmd.ExecuteScalar(), True, Nothing)
                End If

                ' The row is accepted whether or not the command ran above, and a detached row is
                ' reported as not saved.
                If Not extraFieldRow.RowState = DataRowState.Detached Then
                    extraFieldRow.AcceptChanges()
                Else
                    LogManager.logError(Nothing, "Konnte Zusatztabelle nicht speichern. Bitte versuchen Sie es erneut.", True, True)
                End If
            Else
                LogManager.logError(Nothing, "Could not save ExtraField, ExtrafieldRow not available. (TableName = " & tableName & " ReferencedID = " & If(Not IsNothing(extraFieldRow), extraFieldRow(extraFieldRow.Table.TableName & "ID"), "<ExtraFieldRow missing>") & ")", True, True)
            End If

        Catch ex As Exception
            LogManager.logError(ex, "Could not save ExtraField. (TableName = " & tableName & " ReferencedID = " & If(Not IsNothing(extraFieldRow), extraFieldRow(extraFieldRow.Table.TableName & "ID"), "<ExtraFieldRow missing>") & ")", True, True)

        End Try

    End Sub

    ''' <summary>
    ''' The index in the name keeps one parameter per column. A name already on the command is
    ''' removed first, so the same command can be reused for further rows, and a Nothing value is
    ''' sent as DBNull.
    ''' </summary>
    Private Shared Function AddExtraFieldParameter(cmd As SqlClient.SqlCommand, index As Integer, value As Object) As String
        Dim name As String = "@ExtraField" & index
        If cmd.Parameters.Contains(name) Then cmd.Parameters.RemoveAt(name)
        cmd.Parameters.AddWithValue(name, If(value, DBNull.Value))
        Return name
    End Function


End Class
End Namespace
