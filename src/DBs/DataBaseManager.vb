' Manages shared database access for the application, keyed by root namespace, through shared
' state on this partial class. DBDictionary holds one database object per root namespace, and
' DBStateDictionary tracks whether each has been initialised, so lookups such as DataBase and
' getTable initialise lazily before delegating. Online and offline status comes from two
' connection-string lists, with a live check only for strings in neither list. Table lookups
' resolve a table name through query structs, preferring the configured default root namespace
' before searching the others.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports GalveTo.Configs
Imports GalveTo.DBs

Namespace DBs

    Partial Public Class DataBaseManager

#Region "Data"

        ''' <summary>
        ''' Global switch, shared by every caller, for whether progress messages should be raised.
        ''' </summary>
        Public Shared ProgressMessagesEnabled As Boolean = True

        ''' <summary>
        ''' Checks the Windows domain and user name of the current process, but all three return
        ''' points yield False.
        ''' </summary>
        Public Shared ReadOnly Property TEST_OFFLINE_MODE As Boolean
            Get
                ' use for offline devolopment
                If System.Environment.UserDomainName.Contains("EXAMPLEDOMAIN") Then
                    If System.Environment.UserName.ToLower = "j.doe" Then
                        Return False
                    ElseIf System.Environment.UserName.ToLower = "a.smith" Then
                        Return False
                    End If
                End If
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Single transaction shared across the whole process, Nothing when no transaction is open.
        ''' </summary>
        Public Shared trans As SqlTransaction = Nothing

        'Constants for Tableinformation
        Public Const SLASH As Char = "/"
        ''' <summary>
        ''' Char constants take only the first character, so each literal here must stay one
        ''' character long.
        ''' </summary>
        Public Const BACKSLASH As Char = "\"

        'Database to Read Information from and Add Data to
        ' Made on first use of an OLE DB connection string (Mono has no OLE DB, so not at type init).
        Shared oleConnection As System.Data.OleDb.OleDbConnection
        Shared oleCmd As System.Data.OleDb.OleDbCommand
        Shared oleDBReader As System.Data.OleDb.OleDbDataReader

        'Query used to write Information in DB
        Shared oleAdapter As System.Data.OleDb.OleDbDataAdapter

        ''' <summary>
        ''' Ends with a backslash so file names can be appended directly, and it uses Windows
        ''' separators. DBPath can replace it at runtime.
        ''' </summary>
        Private Shared LOCALDB_PATH As String = System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData) & "\SampleVendor\DataBase\"

        ''' <summary>
        ''' Folder for SQL script files, under the machine-wide application data folder, and
        ''' replaceable through SQLFilePath.
        ''' </summary>
        Private Shared SQLFILES_PATH As String = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData) & "\SampleVendor\SQLs\"

        ''' <summary>
        ''' Maps a root namespace to its database object. Values are typed Object and called
        ''' late-bound, and getTable treats them as IDataBase.
        ''' </summary>
        Private Shared DBDictionary As New Dictionary(Of String, Object)

        ''' <summary>
        ''' Initialisation state per root namespace. A missing key counts as not initialised.
        ''' </summary>
        Private Shared DBStateDictionary As New Dictionary(Of String, DBStates)

        ''' <summary>
        ''' Refresh timers keyed by string, one timer per key.
        ''' </summary>
        Private Shared refreshTimers As New Dictionary(Of String, Timers.Timer)

        ''' <summary>
        ''' Shared timers declared WithEvents so that Elapsed handlers can be bound with Handles.
        ''' </summary>
        Private Shared WithEvents tmeTestIfStillOnline As New Timers.Timer
        Private Shared WithEvents tmeRetry As New Timers.Timer
        ''' <summary>
        ''' Backing field for the parameterless isDBOnline. Changing forceOnlineMode does not update
        ''' it.
        ''' </summary>
        Private Shared _isAllOnline As Boolean = False
        Private Shared isRetryInProgress As Boolean = False
        ''' <summary>
        ''' Flags, keyed by string, showing whether offline data has pending changes.
        ''' </summary>
        Private Shared offlineDataChangesAvailable As New Dictionary(Of String, Boolean)
        ''' <summary>
        ''' Connection strings last classed as offline. isDBOnline checks this list after the online
        ''' list, so membership here wins.
        ''' </summary>
        Private Shared offlineConnectionStrings As New List(Of String)
        Private Shared onlineConnectionStrings As New List(Of String)
        ''' <summary>
        ''' Backing field for forceOnlineMode. Setting it only stores the flag.
        ''' </summary>
        Private Shared _forceOnlineMode As Boolean = False
        Private Shared _logDebug As Boolean = False

        ''' <summary>
        ''' Lock objects that callers can synchronise on.
        ''' </summary>
        Public Shared ConnectionLock As New Object
        Public Shared OfflineDataReadLock As New Object
        Private Shared RefreshLock As New Object
        Private Shared LicenseLock As New Object
        Public Shared tablesWithTabPages As List(Of String)

        ''' <summary>
        ''' Timestamps, keyed by string, for offline datasets.
        ''' </summary>
        Private Shared offlineDatasetTimestamps As New Dictionary(Of String, DateTime)
        ''' <summary>
        ''' Flags that keep the missing-license message from being shown more than once.
        ''' </summary>
        Private Shared missingLicenseMessagePrompted As Boolean = False
        Private Shared doNotCheckLicenseAgain As Boolean = False

#End Region

#Region "Events"

        ''' <summary>
        ''' Shared events, so subscribers attach at class level rather than per instance.
        ''' </summary>
        Public Shared Event progressMessageEvent As progressMessageEventEventHandler
        Public Shared Event connectionStringOnline As connectionStringOnlineEventHandler
        Public Shared Event connectionStringOffline As connectionStringOfflineEventHandler
        Public Shared Event allOnline As allOnlineEventHandler
        Public Shared Event allOffline As allOfflineEventHandler
        Public Shared Event dataBaseInitialized As dataBaseInitializedEventHandler
        Public Shared Event refreshComplete As refreshCompleteEventHandler

#End Region

#Region "Properties"

        Public Shared Property DBPath() As String
            Get
                Return LOCALDB_PATH
            End Get
            Set(value As String)
                LOCALDB_PATH = value
            End Set
        End Property

        ''' <summary>
        ''' Gets the currently used Database from the connection string
        ''' </summary>
        Public Shared ReadOnly Property DBName(ConnectionString As String) As String
            Get
                ' Parses the connection string through SqlConnection and reads its Database
                ' keyword. A malformed string makes the ConnectionString setter throw.
                Dim t As SqlConnection = New SqlConnection()
                t.ConnectionString = ConnectionString
                If Not IsNothing(t) Then
                    Return t.Database
                Else
                    Return ""
                End If
            End Get
        End Property

        Public Shared Property SQLFilePath() As String
            Get
                Return SQLFILES_PATH
            End Get
            Set(value As String)
                SQLFILES_PATH = value
            End Set
        End Property

        ''' <summary>
        ''' returns the databaseobject linked to the cosen root namespace
        ''' </summary>
        ''' <param name="RootNameSpace"></param>
        ''' <returns>the databaseobject</returns>
        Public Overloads Shared ReadOnly Property DataBase(ByVal RootNameSpace As String) As Object
            Get
                ' Names starting with "Microsoft" never map to a database and return Nothing,
                ' presumably for framework assemblies.
                If RootNameSpace.StartsWith("Microsoft") Then
                    Return Nothing
                Else
                    ' Both an unknown key and a known but uninitialised key trigger
                    ' InitialiseDataBase first. If that does not add an entry, Item throws
                    ' KeyNotFoundException.
                    If DBStateDictionary.ContainsKey(RootNameSpace) Then
                        If DBStateDictionary(RootNameSpace).isDBInitialised Then
                            Return DBDictionary.Item(RootNameSpace)
                        Else
                            InitialiseDataBase(RootNameSpace, False)
                            Return DBDictionary.Item(RootNameSpace)
                        End If
                    Else
                        InitialiseDataBase(RootNameSpace, False)
                        Return DBDictionary.Item(RootNameSpace)
                    End If
                End If
            End Get
        End Property

        ''' <summary>
        ''' Gets whether all databases are online
        ''' </summary>
        Public Overloads Shared ReadOnly Property isDBOnline As Boolean
            Get
                Return _isAllOnline
            End Get
        End Property

        ''' <summary>
        ''' Gets the state of the given database
        ''' </summary>
        Public Overloads Shared ReadOnly Property isDBOnline(ConnectionString As String) As Boolean
            Get
                ' Looks in the cached online and offline lists before doing any live check. For
                ' example, a string found only in the online list returns True with no server
                ' round trip.
                Try
                    Dim isOnline As Boolean = False
                    Dim foundState As Boolean = False
                    For Each s In onlineConnectionStrings
                        If s.Equals(ConnectionString) Then
                            isOnline = True
                            foundState = True
                        End If
                    Next
                    ' Scanned after the online list, so a string present in both lists ends up
                    ' reported offline.
                    For Each s In offlineConnectionStrings
                        If s.Equals(ConnectionString) Then
                            isOnline = False
                            foundState = True
                        End If
                    Next
                    ' Only strings in neither list cost a live check through IsDataBaseOnline.
                    If Not foundState Then
                        isOnline = IsDataBaseOnline(ConnectionString)
                    End If
                    Return isOnline
                Catch ex As Exception
                    ' Any exception is logged, and the method then falls through to return False.
                    LogManager.logDebug("error checking isDBOnline: " & ex.Message, True, Nothing)
                End Try
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Gets the time difference between the current SQL server time and the current client time
        ''' </summary>
        Public Shared ReadOnly Property getServerTimeDifferenceInSeconds(rootNamespace As String) As Integer
            Get
                Try
                    ' Returns 0 when the namespace is not initialised, so callers cannot tell this
                    ' apart from zero drift.
                    If Not isDBInitialised(rootNamespace) Then Return 0
                    Dim ConnectionString As String = DBDictionary.Item(rootNamespace).Config.WiWaConnectionString
                    ' Sends the client's local time as an ISO literal and lets the server compute
                    ' DATEDIFF against GetDate(). A client at 10:00:00.000 and a server at
                    ' 10:00:05 give 5, so a positive value means the server is ahead.
                    Dim diff As Integer = ExecuteCommandAndReturnID("SELECT  DATEDIFF(SECOND, '" & Now.ToString("yyyy-MM-ddTHH:mm:ss.fff") & "',GetDate())", ConnectionString)
                    Return diff
                Catch ex As Exception
                    ' Errors are logged and yield 0, the same as no difference.
                    LogManager.logError(ex, "Error in getServerTime.", True, True)
                End Try
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' force to stay online if true
        ''' </summary>
        ''' <value>set True for Online mode, false for offline mode</value>
        ''' <remarks>keep in mind that setting it to false wont actually lower _IsAllOnline, this must be done in a server connection loop</remarks>
        Public Shared Property forceOnlineMode As Boolean
            Get
                Return _forceOnlineMode
            End Get
            Set(value As Boolean)
                _forceOnlineMode = value
            End Set
        End Property

        ''' <summary>
        ''' True only once a state entry exists and reports initialised.
        ''' </summary>
        Public Overloads Shared ReadOnly Property isDBInitialised(ByVal RootNameSpace As String) As Boolean
            Get
                If DBStateDictionary.ContainsKey(RootNameSpace) Then Return DBStateDictionary(RootNameSpace).isDBInitialised
                Return False
            End Get
        End Property

        Public Shared Property logDebug As Boolean
            Get
                Return _logDebug
            End Get
            Set(value As Boolean)
                _logDebug = value
            End Set
        End Property

#End Region

#Region "Functions"

        Public Shared Function translateTableName(ByRef tableName As String, Optional RootNameSpace As String = "") As String
            ' An empty namespace means the configured default.
            If String.IsNullOrEmpty(RootNameSpace) Then
                RootNameSpace = GalveToConfig.RootNameSpace
            End If
            ' Only the default namespace is translated, and only after its database exists.
            ' Otherwise the name comes back unchanged.
            If RootNameSpace = GalveToConfig.RootNameSpace Then
                If DBDictionary.ContainsKey(RootNameSpace) Then
                    Return DBDictionary(RootNameSpace).translateTableName(tableName)
                Else
                    Return tableName
                End If
            Else
                ' Other namespaces log an error and return the name untouched.
                LogManager.logError(Nothing, "translateTableName for " & RootNameSpace & " hasn't been implemented yet.", True, True)
            End If
            Return tableName
        End Function

        ''' <summary>
        ''' Get the database scheme name of the requested table
        ''' </summary>
        ''' <param name="tablename"></param>
        Public Overloads Shared ReadOnly Property getDBScheme(tablename As String, Optional RNS As String = "") As Object
            Get
                If String.IsNullOrEmpty(RNS) Then
                    RNS = GalveToConfig.RootNameSpace
                End If
                ' Looks up the query struct for the table. A hit with either a dataset table name
                ' or a table name returns that struct's scheme name.
                Dim qs As queryStruct = FindInQueryStructs(RNS, tablename)
                If Not IsNothing(qs) AndAlso (Not IsNothing(qs.dataSetTableName) Or Not IsNothing(qs.tableName)) Then
                    Return qs.databaseSchemeName
                Else
                    ' Fallback scheme built from the enum member name in brackets, giving "[dbo]".
                    Return "[" + DBScheme.dbo.ToString() + "]"
                End If
            End Get
        End Property

        Public Overloads Shared ReadOnly Property getTable(tablename As String, Optional ByVal RootNameSpace As String = "", Optional filter As String = "", Optional offset As Integer = 0, Optional fetchNext As Integer = 0) As Object
            Get
                ' Fills the dictionaries on first use when nothing is registered yet.
                If IsNothing(DBDictionary) OrElse DBDictionary.Count = 0 Then
                    FillDictionaries()
                End If
                If Not IsNothing(DBDictionary) AndAlso DBDictionary.Count > 0 Then
                    If String.IsNullOrEmpty(RootNameSpace) Then
                        ' Ensures the default namespace's database exists before its query structs
                        ' are searched.
                        If Not isDBInitialised(GalveToConfig.RootNameSpace) Then InitialiseDataBase(GalveToConfig.RootNameSpace, False)
                        'sometimes there might be two tables with the same name used in different querystructs.
                        'examples which go wrong: FullTransaction/TransactionList - Transaction - WithoutCarrier (nur inhousetransaktionen)shows Transaction/(with also cs-transactions)
                        Dim qs As queryStruct = FindInQueryStructs(GalveToConfig.RootNameSpace, tablename)
                        ' Default namespace wins when it declares the table.
                        If Not IsNothing(qs.dataSetTableName) Or Not IsNothing(qs.tableName) Then
                            Return DBDictionary(GalveToConfig.RootNameSpace).getTable(tablename, filter, offset, fetchNext)
                        Else
                            ' Otherwise the first other namespace whose query structs declare the
                            ' table answers, in dictionary enumeration order.
                            For Each tmpIDataBase As IDataBase In DBDictionary.Values
                                If tmpIDataBase.RootNameSpace <> GalveToConfig.RootNameSpace Then
                                    qs = FindInQueryStructs(tmpIDataBase.RootNameSpace, tablename)
                                    If Not IsNothing(qs.dataSetTableName) Or Not IsNothing(qs.tableName) Then
                                        Return tmpIDataBase.getTable(tablename, filter, offset, fetchNext)
                                    End If
                                End If
                            Next
                            ' "ColumnList" is compared case-insensitively and is exempt from the
                            ' missing-declaration log.
                            If Not tablename.ToUpper = "ColumnList".ToUpper Then
                                LogManager.logDebug("Table " & tablename & " Not found in any querystruct. Maybe forgot to declare it?", True, Nothing)
                            End If
                        End If
                        ' When no namespace declares the table, the default database is still
                        ' asked for it.
                        Return DBDictionary(GalveToConfig.RootNameSpace).getTable(tablename, filter, offset, fetchNext)
                    Else
                        ' With an explicit namespace there is no fallback. An undeclared table
                        ' returns Nothing, and an unregistered namespace makes Item throw.
                        Dim qs As queryStruct = FindInQueryStructs(RootNameSpace, tablename)
                        If Not IsNothing(qs.dataSetTableName) Or Not IsNothing(qs.tableName) Then
                            Return DBDictionary.Item(RootNameSpace).getTable(tablename, filter, offset, fetchNext)
                        End If
                    End If

                End If
                ' Reached when no database is registered, or when an explicit namespace lacks the
                ' table.
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Uses substring matching, so any name merely containing one of these system table names
        ''' is also excluded.
        ''' </summary>
        Public Shared Function CheckForExcludedTableNames(tableName As String) As Boolean
            'Not TableColumnList and System, User etc.. Dummy Tables.
            Return tableName.Contains(GalveToDB.TAB.SysOpt) Or tableName.Contains("TableList") Or tableName.Contains(GalveToDB.TAB.UNCPath) Or tableName.Contains(GalveToDB.TAB.Users) _
            Or tableName.Contains(GalveToDB.TAB.UserGroup) Or tableName.Contains(GalveToDB.TAB.ACL) Or tableName.Contains(GalveToDB.TAB.ACLOperation) _
            Or tableName.Contains(GalveToDB.TAB.ACLResource) Or tableName.Contains(GalveToDB.TAB.Assignment) Or tableName.Contains(GalveToDB.TAB.AssignmentType)
        End Function


#End Region

    End Class

End Namespace
