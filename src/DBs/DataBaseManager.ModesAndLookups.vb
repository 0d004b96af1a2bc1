' The DataBaseManager partial discovers DB classes by reflection and stores one instance of each
' in a shared dictionary keyed by root namespace. It tracks which connection strings are online or
' offline through two shared event handlers, two timers and the _isAllOnline flag, and refreshes
' datasets on per-namespace timers. Its lookup properties fill the dictionary lazily when it is
' Nothing, resolve a table through its query struct and load rows or schema through GetDataByID,
' GetDataByRowFilter or DBtoDataSet. When no namespace is given, the lookups try the configured
' default namespace first and, in some cases, the other registered namespaces after it.
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Data.OleDb
Imports System.ComponentModel
Imports System.Threading
Imports System.Data.SqlClient
Imports GalveTo.Configs
Imports ScottPlot

Namespace DBs
Partial Public Class DataBaseManager

#Region "VariableDefinitions"

#End Region
    ''' <summary>
    ''' Empty instance constructor; all state in this partial is Shared, so instances carry nothing
    ''' of their own.
    ''' </summary>
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Shared constructor runs once, before the class is first used, so the online and offline
    ''' lists are wired up before any connection can report its state.
    ''' </summary>
    Shared Sub New()
        AddHandler connectionStringOffline, AddressOf SetOfflineMode
        AddHandler connectionStringOnline, AddressOf SetOnlineMode
    End Sub
#Region "SetDBFramework"

#End Region

#Region "Dictionary"

    ''' <summary>
    ''' Writes all classes whose names end with *DB from GalveTo.DBs namespace into the dictionary.
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared Sub FillDictionaries()
        ' Every failure in here is reported through logFatalError, including the case where no DB
        ' class is found at all.
        Try
            ' A DB class must be in namespace GalveTo.DBs, end with "DB", have a parameterless
            ' constructor and a RootNameSpace property; BaseClassDB is excluded.
            Dim dbNames = (From ClassTypes As Type In getLoadableTypes() Where ClassTypes.IsClass = True And ClassTypes.Namespace = "GalveTo.DBs" And ClassTypes.Name.EndsWith("DB") And ClassTypes.Name <> "BaseClassDB" Select ClassTypes)
            ' Count enumerates the LINQ query; with zero matches the throw goes straight to the
            ' fatal log below and DBDictionary stays Nothing.
            If dbNames.Count = 0 Then
                Throw New Exception("DB Classes haven't been found in Namespace GalveTo.DBs (must end with 'DB')")
            End If
            ' The dictionary is created on the first match, so it exists only if at least one
            ' class qualified.
            For Each dbName As Type In dbNames.ToList
                If IsNothing(DBDictionary) Then
                    DBDictionary = New Dictionary(Of String, Object)
                End If
                ' CreateInstance needs a public parameterless constructor; if a class lacks one,
                ' the exception leaves the loop, and the classes after it are not registered.
                Dim DBInstance = Activator.CreateInstance(dbName)
                ' GetProperty returns Nothing when there is no RootNameSpace property, so GetValue
                ' then throws and loading ends in the fatal log.
                Dim RootNameSpace As String = dbName.GetProperty("RootNameSpace").GetValue(DBInstance, Nothing)
                ' On a duplicate RootNameSpace the first class found keeps the key; later
                ' instances get no state entry and no timer.
                If Not DBDictionary.ContainsKey(RootNameSpace) Then
                    DBDictionary.Add(RootNameSpace, DBInstance)
                    ' The values are typed Object, so dsData is resolved by late binding; with
                    ' constraints off, filled rows are not checked against the dataset's keys and
                    ' relations.
                    DBDictionary(RootNameSpace).dsData.EnforceConstraints = False
                    ' New namespaces start with all three state flags False; an entry that already
                    ' exists keeps its flags.
                    If IsNothing(DBStateDictionary) Then
                        DBStateDictionary = New Dictionary(Of String, DBStates)
                        DBStateDictionary.Add(RootNameSpace, New DBStates With {.isDBInitialised = False, .isInitInProgress = False, .isLicenseFree = False})
                    ElseIf Not DBStateDictionary.ContainsKey(RootNameSpace) Then
                        DBStateDictionary.Add(RootNameSpace, New DBStates With {.isDBInitialised = False, .isInitInProgress = False, .isLicenseFree = False})
                    End If

                    Try
                        ' GetValue receives the Type rather than the instance, so this read works
                        ' for a Shared property; a missing property yields 0 and no timer.
                        Dim refreshIntervall As Double = If(Not IsNothing(dbName.GetProperty("refreshInterval")), dbName.GetProperty("refreshInterval").GetValue(dbName, Nothing), 0)
                        ' The interval is in seconds, for example 30 becomes a 30000 ms timer;
                        ' zero or negative values add no timer.
                        If Not IsNothing(refreshIntervall) AndAlso refreshIntervall > 0 Then
                            ' The timer is only created here, not started; Add throws on a
                            ' repeated key, and the catch below handles that.
                            refreshTimers.Add(RootNameSpace, New Timers.Timer(refreshIntervall * 1000))
                        End If
                    Catch ex As Exception
                        ' A failure here costs only the refresh timer; the DB itself stays
                        ' registered.
                        LogManager.logError(ex, "Failed adding refresh timer", True, True)
                    End Try
                End If
            Next
        Catch ex As Exception
            LogManager.logFatalError(ex, "Fehler beim Laden der Datenbanken. ", True)
        End Try
    End Sub
    ''' <summary>
    ''' The types of this assembly; types whose base class cannot be loaded (WPF on Mono) are left out.
    ''' </summary>
    Friend Shared Function getLoadableTypes() As Type()
        ' GetTypes throws ReflectionTypeLoadException as soon as any type in the assembly fails to
        ' load.
        Try
            Return System.Reflection.Assembly.GetExecutingAssembly.GetTypes
        Catch ex As System.Reflection.ReflectionTypeLoadException
            ' ex.Types holds Nothing in place of each type that failed, so those entries are
            ' dropped and the rest are still usable.
            Return ex.Types.Where(Function(t) Not IsNothing(t)).ToArray
        End Try
    End Function
#End Region

#Region "OnlineOfflineModeMehrererDBs"

    ''' <summary>
    ''' Handler for a connection string reported offline: it moves the string into the offline list
    ''' and schedules retries.
    ''' </summary>
    Private Shared Sub SetOfflineMode(ByVal connectionString As String)
        ' The interval is set and the timer started only when it is not already running, so
        ' repeated offline reports do not restart the five-minute countdown.
        If Not tmeRetry.Enabled Then
            tmeRetry.Interval = 300000 '5min
            tmeRetry.Start()
        End If
        If Not offlineConnectionStrings.Contains(connectionString) Then
            offlineConnectionStrings.Add(connectionString)
        End If
        If onlineConnectionStrings.Contains(connectionString) Then
            onlineConnectionStrings.Remove(connectionString)
        End If
        ' Example: with A and B online, A going offline leaves a count of 1 and only clears the
        ' flag; B going offline then stops the online check and raises allOffline.
        If onlineConnectionStrings.Count = 0 Then
            tmeTestIfStillOnline.Stop()
            ' The event is raised before _isAllOnline is updated, so handlers that read the flag
            ' still see its previous value.
            RaiseEvent allOffline()
            _isAllOnline = False
        Else
            _isAllOnline = False
        End If
    End Sub

    ''' <summary>
    ''' Handler for a connection string reported online; it mirrors SetOfflineMode, with the
    ''' one-minute check timer in place of the retry timer.
    ''' </summary>
    Private Shared Sub SetOnlineMode(ByVal ConnectionString As String)
        If Not tmeTestIfStillOnline.Enabled Then
            tmeTestIfStillOnline.Interval = 60000 '1min
            tmeTestIfStillOnline.Start()
        End If
        If Not onlineConnectionStrings.Contains(ConnectionString) Then
            onlineConnectionStrings.Add(ConnectionString)
        End If
        If offlineConnectionStrings.Contains(ConnectionString) Then
            offlineConnectionStrings.Remove(ConnectionString)
        End If
        ' allOnline is raised only once the offline list is empty; a single string still listed
        ' offline keeps _isAllOnline False.
        If offlineConnectionStrings.Count = 0 Then
            tmeRetry.Stop()
            RaiseEvent allOnline()
            _isAllOnline = True
        Else
            _isAllOnline = False
        End If
    End Sub

#End Region

#Region "RefreshingDataSets"

    ''' <summary>
    ''' Elapsed handler for the per-namespace refresh timers; it maps the timer back to its
    ''' namespace and reloads that dataset.
    ''' </summary>
    Private Shared Sub RefreshTimer_Elapsed(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Dim refreshTimer As Timers.Timer = DirectCast(sender, Timers.Timer)
            ' Stopped while refreshing so a slow refresh is not overlapped by the next Elapsed
            ' tick; if the refresh throws, the catch logs it and starts the timer again.
            refreshTimer.Stop()
            ' If the timer is not found in refreshTimers, the empty string is passed on as the
            ' namespace.
            Dim timerRootNameSpace As String = ""
            If Not IsNothing(refreshTimers) AndAlso refreshTimers.Count > 0 Then
                For i As Integer = 0 To refreshTimers.Count - 1
                    ' This relies on Keys and Values enumerating in the same order, so index i
                    ' pairs a key with its value; Timer.Equals compares references.
                    If refreshTimers.Values.ElementAtOrDefault(i).Equals(refreshTimer) Then
                        timerRootNameSpace = refreshTimers.Keys.ElementAtOrDefault(i)
                    End If
                Next
            End If
            ' The data fetched for the namespace is handed directly to RefreshDataSet.
            RefreshDataSet(timerRootNameSpace, GetRefreshedData(timerRootNameSpace, False))
            ' Restarting only after the refresh means the interval counts from the end of one
            ' refresh to the next tick.
            refreshTimer.Start()
        Catch ex As Exception
            LogManager.logError(ex, sender.ToString(), True, True)
            ' TryCast keeps the catch block from throwing again when the sender is not a timer.
            Dim stoppedTimer As Timers.Timer = TryCast(sender, Timers.Timer)
            If Not IsNothing(stoppedTimer) Then stoppedTimer.Start()
        End Try
    End Sub

#End Region


#Region "RowByFilter"

    ''' <summary>
    ''' Gibt die erste Datenzeile gefiltert nach dem igenet Filter zurück. Setzt eine NamedQuery vorraus.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property getRowByID(ByVal tableName As String, ByVal ID As Integer, ByVal isoLevel As IsolationLevel, Optional ByVal RootNameSpace As String = "") As DataRow
        Get
            ' Any lookup can be the first use of the manager, so the dictionary is filled on
            ' demand.
            If IsNothing(DBDictionary) Then
                FillDictionaries()
            End If
            If Not IsNothing(DBDictionary) Then
                Try
                    ' With no namespace given, the default namespace is searched first and then
                    ' all others; with a namespace given, only that one is queried.
                    If String.IsNullOrEmpty(RootNameSpace) Then
                        ' Only the default namespace is initialised here; the other namespaces are
                        ' queried in the loop below without this check.
                        If Not DataBaseManager.isDBInitialised(GalveToConfig.RootNameSpace) Then
                            Call DataBaseManager.InitialiseDataBase(GalveToConfig.RootNameSpace, False)
                        End If
                        Dim queryStruct As queryStruct = FindInQueryStructs(GalveToConfig.RootNameSpace, tableName)
                        Dim datensatz As DataSet
                        ' Either name being set counts as a query struct having been found for the
                        ' table.
                        If Not IsNothing(queryStruct.dataSetTableName) Or Not IsNothing(queryStruct.tableName) Then ' prüfen ob query für defaultnamespace exitert ansonsten in anderen Namespaces suchen
                            datensatz = GetDataByID(GalveToConfig.RootNameSpace, queryStruct, ID, isoLevel)
                            ' A struct that matches but returns no row does not end the search;
                            ' the loop below still tries the other namespaces.
                            If Not IsNothing(datensatz) AndAlso datensatz.Tables.Count > 0 AndAlso datensatz.Tables(0).Rows.Count > 0 Then
                                Return datensatz.Tables(0).Rows(0)
                            End If
                        End If
                        ' The For Each casts each dictionary value to IDataBase; a value that does
                        ' not implement it throws, and the error is logged and Nothing returned.
                        For Each DataBase As IDataBase In DBDictionary.Values
                            If DataBase.RootNameSpace <> GalveToConfig.RootNameSpace Then
                                queryStruct = FindInQueryStructs(DataBase.RootNameSpace, tableName)
                                If Not IsNothing(queryStruct.dataSetTableName) Or Not IsNothing(queryStruct.tableName) Then ' prüfen ob query für defaultnamespace exitert ansonsten in anderen Namespaces suchen
                                    datensatz = GetDataByID(DataBase.RootNameSpace, queryStruct, ID, isoLevel)
                                    If Not IsNothing(datensatz) AndAlso datensatz.Tables.Count > 0 AndAlso datensatz.Tables(0).Rows.Count > 0 Then
                                        Return datensatz.Tables(0).Rows(0)
                                    End If
                                End If
                            End If
                        Next
                        ' The comparison ignores case, so lookups of ColumnList in any casing that
                        ' miss everywhere are not logged.
                        If tableName.ToUpper <> "ColumnList".ToUpper Then
                            LogManager.logDebug("Table " + tableName + " Not found in any querystruct. Maybe forgot to declare it?", True, Nothing)
                        End If
                    Else
                        Dim queryStruct As queryStruct = FindInQueryStructs(RootNameSpace, tableName)
                        If Not IsNothing(queryStruct.dataSetTableName) Or Not IsNothing(queryStruct.tableName) Then
                            Dim datensatz As DataSet = GetDataByID(RootNameSpace, queryStruct, ID, isoLevel)
                            If Not IsNothing(datensatz) AndAlso datensatz.Tables.Count > 0 AndAlso datensatz.Tables(0).Rows.Count > 0 Then
                                Return datensatz.Tables(0).Rows(0)
                            End If
                        End If
                    End If
                Catch ex As Exception
                    LogManager.logError(ex, "An error occured trying to get row by ID  " & ID & " from table " & tableName, True, True)
                End Try
            End If
            ' Nothing covers three cases: no struct anywhere, no matching row, and an error.
            Return Nothing
        End Get
    End Property


    ''' <summary>
    ''' Gibt alle Datenzeilen gefiltert nach benamtem query zurück.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property getRowsByFilter(ByVal tableName As String, ByVal rowFilter As String, Optional ByVal RootNameSpace As String = "", Optional ByVal offset As Integer = 0, Optional ByVal fetchNext As Integer = 0, Optional ByVal isoLevel As IsolationLevel = IsolationLevel.ReadCommitted) As DataTable
        Get
            If IsNothing(DBDictionary) Then
                FillDictionaries()
            End If
            If Not IsNothing(DBDictionary) Then
                Try
                    ' The namespace is resolved in the same order as getRowByID, but the result
                    ' rules differ, as described below.
                    If String.IsNullOrEmpty(RootNameSpace) Then
                        If Not DataBaseManager.isDBInitialised(GalveToConfig.RootNameSpace) Then
                            Call DataBaseManager.InitialiseDataBase(GalveToConfig.RootNameSpace, False)
                        End If

                        Dim queryStruct As queryStruct = FindInQueryStructs(GalveToConfig.RootNameSpace, tableName)
                        Dim datensatz As DataSet
                        If Not IsNothing(queryStruct.dataSetTableName) Or Not IsNothing(queryStruct.tableName) Then ' prüfen ob query für defaultnamespace exitert ansonsten in anderen Namespaces suchen
                            ' offset and fetchNext are passed on here and in the loop below.
                            datensatz = GetDataByRowFilter(GalveToConfig.RootNameSpace, queryStruct, rowFilter, offset, fetchNext, isoLevel)
                            ' Unlike getRowByID, a struct in the default namespace settles the
                            ' result: an empty result returns Nothing without trying other
                            ' namespaces.
                            If Not IsNothing(datensatz) AndAlso datensatz.Tables.Count > 0 AndAlso datensatz.Tables(0).Rows.Count > 0 Then Return datensatz.Tables(0) Else Return Nothing
                        End If

                        For Each DataBase As IDataBase In DBDictionary.Values
                            If DataBase.RootNameSpace <> GalveToConfig.RootNameSpace Then
                                queryStruct = FindInQueryStructs(DataBase.RootNameSpace, tableName)
                                If Not IsNothing(queryStruct.dataSetTableName) Or Not IsNothing(queryStruct.tableName) Then ' prüfen ob query für defaultnamespace exitert ansonsten in anderen Namespaces suchen
                                    datensatz = GetDataByRowFilter(DataBase.RootNameSpace, queryStruct, rowFilter, offset, fetchNext, isoLevel)
                                    ' The first other namespace that has a struct for the table
                                    ' decides the result, even if it returns no rows.
                                    If Not IsNothing(datensatz) AndAlso datensatz.Tables.Count > 0 AndAlso datensatz.Tables(0).Rows.Count > 0 Then Return datensatz.Tables(0) Else Return Nothing
                                End If
                            End If
                        Next
                        LogManager.logDebug("Table " + tableName + " not found in any querystruct. Maybe forgot to declare it?", True, Nothing)
                    Else
                        Dim queryStruct As queryStruct = FindInQueryStructs(RootNameSpace, tableName)
                        If Not IsNothing(queryStruct.dataSetTableName) Or Not IsNothing(queryStruct.tableName) Then
                            Dim datensatz As DataSet = GetDataByRowFilter(RootNameSpace, queryStruct, rowFilter, offset, fetchNext, isoLevel)
                            ' A result table with zero rows gives Nothing, not an empty table.
                            If Not IsNothing(datensatz) AndAlso datensatz.Tables.Count > 0 AndAlso datensatz.Tables(0).Rows.Count > 0 Then Return datensatz.Tables(0)
                        End If
                    End If
                Catch ex As Exception
                    LogManager.logError(ex, "An error occured trying to get row by filter  '" & rowFilter & "' from table " & tableName, True, True)
                End Try
            End If
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Gibt die Tabellendefinition (leere Kopie der Tabelle) zurück und lädt sie bei Bedarf nach.
    ''' </summary>
    ''' <value></value>
    ''' <returns>the found table definition</returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property getTableDef(ByVal tableName As String, Optional ByVal RootNameSpace As String = "") As DataTable
        Get
            ' Unlike the other lookups, this getter has no error handling, so exceptions from the
            ' loading below reach the caller.
            If IsNothing(DBDictionary) Then
                FillDictionaries()
            End If
            If String.IsNullOrEmpty(RootNameSpace) Then
                RootNameSpace = GalveToConfig.RootNameSpace
            End If
            ' An unknown namespace or a missing dictionary gives the empty DataTable below; this getter has no Try.
            If Not IsNothing(DBDictionary) AndAlso DBDictionary.ContainsKey(RootNameSpace) AndAlso Not IsNothing(DBDictionary(RootNameSpace)) AndAlso Not IsNothing(DBDictionary(RootNameSpace).dsData) Then
                ' Clone copies the schema only, so the caller gets the columns without any rows.
                If DBDictionary(RootNameSpace).dsData.Tables.Contains(tableName) Then
                    Return DBDictionary(RootNameSpace).getTable(tableName).Clone
                Else
                    ' Each connection string falls back to the other when it is empty, so a
                    ' namespace configured with only one string still loads.
                    Dim dbConStringOnline As String = DBDictionary(RootNameSpace).Config.ConnectionString
                    Dim dbConStringOffline As String = DBDictionary(RootNameSpace).Config.WiWaConnectionString
                    If String.IsNullOrEmpty(dbConStringOnline) Then dbConStringOnline = dbConStringOffline
                    If String.IsNullOrEmpty(dbConStringOffline) Then dbConStringOffline = dbConStringOnline
                    Dim queryStruct = FindInQueryStructs(RootNameSpace, tableName)
                    Dim dbType As DataBaseType
                    ' When the struct has no database type, FindInTableList is asked with only the
                    ' table name.
                    If Not IsNothing(queryStruct) AndAlso IsNothing(queryStruct.dataBaseType) Then
                        dbType = FindInTableList(RootNameSpace, New queryStruct With {.tableName = tableName})
                    Else
                        dbType = queryStruct.dataBaseType
                    End If
                    ' With no struct found, one is built that uses tableName as both the dataset
                    ' and the source table name.
                    If String.IsNullOrEmpty(queryStruct.tableName) And String.IsNullOrEmpty(queryStruct.dataSetTableName) Then
                        queryStruct = New queryStruct With {.tableName = tableName, .dataSetTableName = tableName, .dataBaseType = dbType}
                    Else
                        queryStruct.dataBaseType = dbType
                    End If
                    ' A struct with only one of the two names gets it copied into the other.
                    If String.IsNullOrEmpty(queryStruct.dataSetTableName) Then
                        queryStruct.dataSetTableName = queryStruct.tableName
                    ElseIf String.IsNullOrEmpty(queryStruct.tableName) Then
                        queryStruct.tableName = queryStruct.dataSetTableName
                    End If
                    If ProgressMessagesEnabled Then
                        RaiseEvent progressMessageEvent(New ProgressMessage With {.message = "Lade Tabellendefinition " + translateTableName(tableName, "") + " nach...", .current = 0, .total = 0})
                    End If
                    ' Only the top 5 rows are requested, which is enough for DBtoDataSet to
                    ' produce the table schema.
                    queryStruct.loadTopItems = 5
                    ' The flag passed to the query builders is False here and True in the Else
                    ' branch, that is, True only when the struct has its own query text.
                    If String.IsNullOrEmpty(queryStruct.query) Then
                        Select Case queryStruct.dataBaseType
                            Case DataBaseType.SQLServerOnline
                                ' A connection string starting with Provider is an OLE DB string,
                                ' so Access syntax is built; any other string gets SQL Server
                                ' syntax. SQLServerOnline reads through the online string,
                                ' MySQLWiCluster through the offline string.
                                If dbConStringOnline.StartsWith("Provider") Then
                                    DBtoDataSet(BuildAccessQuery(RootNameSpace, queryStruct, False, ""), tableName, RootNameSpace, dbConStringOnline, Nothing, True, IsolationLevel.ReadCommitted)
                                Else
                                    DBtoDataSet(BuildSQLServerQuery(RootNameSpace, queryStruct, False, "", 0, 0, False), tableName, RootNameSpace, dbConStringOnline, Nothing, True, IsolationLevel.ReadCommitted)
                                End If
                            Case DataBaseType.MySQLWiCluster
                                If dbConStringOffline.StartsWith("Provider") Then
                                    DBtoDataSet(BuildAccessQuery(RootNameSpace, queryStruct, False, ""), tableName, RootNameSpace, dbConStringOffline, Nothing, True, IsolationLevel.ReadCommitted)
                                Else
                                    DBtoDataSet(BuildSQLServerQuery(RootNameSpace, queryStruct, False, "", 0, 0, False), tableName, RootNameSpace, dbConStringOffline, Nothing, True, IsolationLevel.ReadCommitted)
                                End If
                            ' With no query text and an unknown database type the getter returns
                            ' Nothing at once; the Else branch only logs and goes on to the check
                            ' below.
                            Case Else
                                LogManager.logError(Nothing, "Could not load Table " + tableName + ". It was not found in any table listing.", True, True)
                                Return Nothing
                        End Select
                    Else
                        Select Case queryStruct.dataBaseType
                            Case DataBaseType.SQLServerOnline
                                If dbConStringOnline.StartsWith("Provider") Then
                                    DBtoDataSet(BuildAccessQuery(RootNameSpace, queryStruct, True, ""), tableName, RootNameSpace, dbConStringOnline, Nothing, True, IsolationLevel.ReadCommitted)
                                Else
                                    DBtoDataSet(BuildSQLServerQuery(RootNameSpace, queryStruct, True, "", 0, 0, False), tableName, RootNameSpace, dbConStringOnline, Nothing, True, IsolationLevel.ReadCommitted)
                                End If
                            Case DataBaseType.MySQLWiCluster
                                If dbConStringOffline.StartsWith("Provider") Then
                                    DBtoDataSet(BuildAccessQuery(RootNameSpace, queryStruct, True, ""), tableName, RootNameSpace, dbConStringOffline, Nothing, True, IsolationLevel.ReadCommitted)
                                Else
                                    DBtoDataSet(BuildSQLServerQuery(RootNameSpace, queryStruct, True, "", 0, 0, False), tableName, RootNameSpace, dbConStringOffline, Nothing, True, IsolationLevel.ReadCommitted)
                                End If
                            Case Else
                                LogManager.logError(Nothing, "Table " + tableName + " was not found in any DataBase", True, True)
                        End Select
                    End If
                    ' DBtoDataSet is expected to add the table under tableName to this namespace's
                    ' dsData; if it did not, the result is Nothing.
                    If Not IsNothing(DBDictionary(RootNameSpace).dsData) AndAlso DBDictionary(RootNameSpace).dsData.Tables.Contains(tableName) Then
                        Return DBDictionary(RootNameSpace).dsData.Tables(tableName).Clone
                    Else
                        Return Nothing
                    End If
                End If
            Else
                ' An unknown namespace gives an empty DataTable rather than Nothing, so callers
                ' can get back a schema, Nothing or an empty table.
                Return New DataTable
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns the doNotSaveInLocalObjectList flag from the table's query struct, resolved in the
    ''' given namespace or the default one.
    ''' </summary>
    Public Shared ReadOnly Property doNotSaveInRNSObjectList(ByVal tableName As String, Optional ByVal RootNameSpace As String = "") As Boolean
        Get
            If IsNothing(DBDictionary) Then
                FillDictionaries()
            End If
            If String.IsNullOrEmpty(RootNameSpace) Then
                RootNameSpace = GalveToConfig.RootNameSpace
            End If
            ' An unknown namespace gives False; a namespace without a query struct
            ' for the table gives False.
            If Not IsNothing(DBDictionary) AndAlso DBDictionary.ContainsKey(RootNameSpace) AndAlso Not IsNothing(DBDictionary(RootNameSpace)) Then
                Dim queryStruct = FindInQueryStructs(RootNameSpace, tableName)
                If Not IsNothing(queryStruct) Then
                    Return queryStruct.doNotSaveInLocalObjectList
                End If
            End If
            Return False
        End Get
    End Property

#End Region

End Class
End Namespace
