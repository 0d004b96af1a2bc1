' Checks whether databases are reachable and moves DataSets between memory and local XML files so
' a root namespace can keep working offline. IsDataBaseOnline probes one connection string and
' raises connectionStringOnline or connectionStringOffline, and two timer handlers rerun it over
' the online and offline connection-string lists. Offline data is stored as XML in two formats:
' one writer and reader pair keeps schema and data in separate files, the other keeps the schema
' inline, so each file must be read back by its matching reader. ReadOfflineDataSet loads the five
' pending-query sets of a namespace, then CheckForOfflineDataChanges sets that namespace's
' pending-changes flag from them.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Threading
Imports System.Timers

Namespace DBs
Partial Public Class DataBaseManager

#Region "Timer"

#Region "BOOL OFFLINEDataChangesAvailable"
#End Region
#End Region


#Region "BOOL logDebug"
#End Region

#Region "Performance"
#End Region


#Region "bool isDatabaseOnline(String ConnectionString)"

    ''' <summary>
    ''' Prüft, ob ein Datenbankverbindung online (CS beginnend mit SQL) ist oder nicht (beginnend mit Provider)
    ''' </summary>
    ''' <param name="ConnectionString"></param>
    ''' <returns></returns>
    Public Shared Function IsDataBaseOnline(ByVal ConnectionString As String) As Boolean
        Try

            ' Connection strings beginning with "Provider" are probed through OleDb against the
            ' MSysObjects system table; any other string is probed through SqlClient.
            If ConnectionString.StartsWith("Provider") Then
                ' Eine OleDB-Verbindung wird nur auf Existenz geprüft.
                Using conMachine As New OleDbConnection
                    Dim cmdMachine As New OleDbCommand

                    If conMachine.State <> ConnectionState.Open Then
                        conMachine.ConnectionString = ConnectionString
                        cmdMachine.Connection = conMachine
                        ' The query returns the current date from one system-table row, and a
                        ' non-null value counts as online.
                        cmdMachine.CommandText = "SELECT TOP 1 Date() FROM MSysObjects"
                        conMachine.Open()
                    Else
                        RaiseEvent connectionStringOnline(ConnectionString)
                        Return True
                    End If

                    Dim reMachine As OleDbDataReader = cmdMachine.ExecuteReader
                    ' The result of Read is not checked; if no row comes back, GetValue throws,
                    ' and the catch below reports the string as offline.
                    reMachine.Read()

                    If Not IsDBNull(reMachine.GetValue(0)) Then
                        conMachine.Close()
                        RaiseEvent connectionStringOnline(ConnectionString)
                        Return True
                    Else
                        conMachine.Close()
                        RaiseEvent connectionStringOffline(ConnectionString)
                        Return False
                    End If
                End Using

            Else
                ' Eine SQLO-Verbindung wird auf grundlegende Funktional geprüft.
                Dim conMachine As New SqlConnection
                If conMachine.State <> ConnectionState.Open Then
                    Dim cmdMachine As New SqlCommand

                    conMachine.ConnectionString = ConnectionString

                    ' Appends a 5-second connect timeout unless the string already ends with
                    ' exactly that text, so an unreachable server fails after about 5 seconds
                    ' instead of the default wait.
                    If Not conMachine.ConnectionString.EndsWith(";Connection Timeout=5") Then conMachine.ConnectionString += ";Connection Timeout=5"

                    cmdMachine.Connection = conMachine
                    ' The local clock is sent as a literal and the server subtracts it from its
                    ' own GETDATE(), giving server minus local in seconds: local 12:00:00.000
                    ' against server 12:04:00 gives 240.
                    cmdMachine.CommandText = "SELECT  DATEDIFF(SECOND, '" & Now.ToString("yyyy-MM-ddTHH:mm:ss.fff") & "',GETDATE())"
                    conMachine.Open()

                    Dim reMachine As SqlDataReader = cmdMachine.ExecuteReader()
                    reMachine.Read()
                    If Not IsDBNull(reMachine.GetValue(0)) Then

                        ' Only a drift above 180 seconds in either direction is logged, so 240 or
                        ' -240 is logged and 120 is not; the connection still counts as online
                        ' either way.
                        If Math.Abs(reMachine.GetValue(0)) > 180 Then
                            LogManager.logError(Nothing,
                                                "Lokale Systemzeit und Serverzeit weichen über 60 Sekunden voneinander ab (" & reMachine.GetValue(0) & " Sekunden), dies kann Speicher- und Aktualisierungsprobleme verursachen.",
                                                True, True)
                        End If

                        conMachine.Close()
                        RaiseEvent connectionStringOnline(ConnectionString)
                        Return True
                    Else
                        conMachine.Close()
                        RaiseEvent connectionStringOffline(ConnectionString)
                        Return False
                    End If
                Else
                    RaiseEvent connectionStringOnline(ConnectionString)
                    Return True
                End If

            End If

        Catch ex As Exception
            ' The specific German error text for missing read permission on MSysObjects gets a
            ' targeted hint; every exception ends with the offline event and False.
            If ex.Message.Contains("Keine Leseberechtigung auf 'MSysObjects'.") Then
                LogManager.logError(ex,
                                    "Bitte ändern Sie die MDB Datei, um Lesezugriff auf MsysObjects zu ermöglichen!",
                                    True, True)
            Else
                LogManager.logError(ex,
                                    "Exception in checking isDatabaseOnline.",
                                    True, True)
            End If
            RaiseEvent connectionStringOffline(ConnectionString)
            Return False
        End Try

    End Function

#End Region

#Region "TmeTestIfStillOnline_Tick und TmeRetry_Tick"


    Private Shared Sub TmeTestIfStillOnline_Tick() Handles tmeTestIfStillOnline.Elapsed
        ' Stopping first matters because System.Timers raises Elapsed on pool threads, and a pass
        ' longer than the interval (each SQL probe may wait up to 5 seconds) would otherwise
        ' overlap the next tick.
        tmeTestIfStillOnline.Stop()
        Try
            ' The list is enumerated while IsDataBaseOnline raises its events; if the list changes
            ' meanwhile, the enumerator throws InvalidOperationException and the whole pass
            ' restarts from the first entry through recursion, whose own Stop and Start run before
            ' the final Start here.
            For Each sOnlineCsis As String In onlineConnectionStrings
                IsDataBaseOnline(sOnlineCsis)
            Next
        Catch ex As InvalidOperationException
            ' Gelistete Elemente entfernt, da iteriert wurde. Capture ist egal, da i.d.R
            ' andere Aktion zum entfernen geführt hat.
            TmeTestIfStillOnline_Tick()
        End Try
        tmeTestIfStillOnline.Start()
    End Sub

    Private Shared Sub TmeRetry_Tick() Handles tmeRetry.Elapsed
        tmeRetry.Stop()
        Try
            ' Same pattern as the online check: stop, probe every offline string, restart the pass
            ' recursively if the list changes during enumeration, then start again.
            For Each sOfflineCsis As String In offlineConnectionStrings
                IsDataBaseOnline(sOfflineCsis)
            Next
        Catch ex As InvalidOperationException
            ' Gelistete Elemente entfernt, da iteriert wurde. Capture ist egal, da i.d.R
            ' andere Aktion zum entfernen geführt hat.
            TmeRetry_Tick()
        End Try
        tmeRetry.Start()
    End Sub

#End Region

#Region "void SetTimer(String RootNameSpace)"
    Private Shared Sub SetTimer(ByVal RootNameSpace As String)
        ' Each call adds another Elapsed handler, so calling it twice for one namespace runs
        ' RefreshTimer_Elapsed twice per tick; a missing timer is reported only when debug logging
        ' is on.
        If Not IsNothing(refreshTimers) AndAlso refreshTimers.ContainsKey(RootNameSpace) Then
            AddHandler refreshTimers(RootNameSpace).Elapsed, AddressOf RefreshTimer_Elapsed
            With refreshTimers(RootNameSpace)
                .AutoReset = True
                .Start()
            End With
        Else
            If _logDebug Then
                LogManager.logDebug("Could not start refresh-timer of namespace: " & RootNameSpace &
                                    ". Timer was not found", True, Nothing)
            End If
        End If
    End Sub

#End Region

#Region "Offline to XML and XML to Offline and XMLtoDataSet"

#Region "PrÜfungen ob es offline Daten gibt"

    Public Shared Function offlineDataAvailable(ByVal RootNameSpace As String) As Boolean
        ' Only the existence of the data file is checked, so an empty or unreadable file still
        ' yields True.
        If System.IO.File.Exists(GetDBFilePath(RootNameSpace)) Then
            Return True
        End If
        Return False
    End Function

#End Region

    ''' <summary>
    ''' Schreibt in TargetDataSet die Datenbank aus dataBasePath
    ''' </summary>
    ''' <param name="dataBasePath"></param>
    Private Shared Sub XMLtoDataSet(ByVal RootNameSpace As String, ByRef targetDataSet As DataSet, ByVal dataBasePath As String)

        Try
            ' ReadSchema expects the schema inline, as DataSetToXML with an explicit path writes
            ' it; a missing file leaves targetDataSet unchanged, and read errors are logged rather
            ' than thrown.
            If IO.File.Exists(dataBasePath) Then
                targetDataSet.ReadXml(dataBasePath, XmlReadMode.ReadSchema)
            Else
                ' Keine Daten zum laden vorhanden. Datenelemente fehlen beim Programmstart möglicherweise.
            End If
        Catch ex As Exception
            LogManager.logFatalError(ex, "Konnte offlineDatenbank für auszuführende Aktionen nicht laden. ", True)
        End Try

    End Sub

    Private Shared Function XMLtoDataSet(ByVal srcTable As String, ByVal RootNameSpace As String, Optional targetDataSet As DataSet = Nothing) As Boolean
        Try
            ' In forced online mode nothing is read and False is returned.
            If forceOnlineMode Then Return False
            Dim dataBasePath As String = GetDBFilePath(RootNameSpace)
            ' When the file's last-write time equals the cached timestamp for the namespace, the
            ' read is skipped and the function returns False.
            If System.IO.File.Exists(dataBasePath) Then
                ' XML in DataSet lesen und erwartete Items updaten.
                If offlineDatasetTimestamps.ContainsKey(RootNameSpace) AndAlso offlineDatasetTimestamps(RootNameSpace) = System.IO.File.GetLastWriteTime(dataBasePath) Then
                    ' Abbruch, da Dateistand sich nicht geändert hat.
                Else
                    ' Holding OfflineDataReadLock keeps threads that use the same lock from
                    ' reading the offline files at the same time.
                    SyncLock OfflineDataReadLock
                        Dim fullofflinedataset As New DataSet

                        LogManager.logDebug("Reading table(s) " & srcTable & " from XML to dataset: " & dataBasePath & " for RNS: " & RootNameSpace & " File Timestamp: " & System.IO.File.GetLastWriteTime(dataBasePath), True, Nothing)

                        ' The schema is read from its separate file before the data, matching
                        ' DataSetToXML(dataSet, RootNameSpace); without it ReadXml would infer the
                        ' column types.
                        fullofflinedataset.ReadXmlSchema(GetSchemaFilePath(RootNameSpace))
                        fullofflinedataset.ReadXml(dataBasePath)

                        If Not IsNothing(fullofflinedataset) AndAlso
                        Not String.IsNullOrEmpty(srcTable) AndAlso
                        fullofflinedataset.Tables.Contains(srcTable) Then

                            ' Offlinedaten aktualisieren. Bei letzter Synchro wurden Daten von Online nach Offline geladen.
                            If IsNothing(targetDataSet) Then targetDataSet = DataBaseManager.DBDictionary(RootNameSpace).dsData
                            ' The old table is removed first because a DataSet rejects a second
                            ' table with the same name.
                            If Not IsNothing(targetDataSet) AndAlso
                                targetDataSet.Tables.Contains(srcTable) Then
                                targetDataSet.Tables.Remove(srcTable)
                            End If

                            ' Copy is needed because a DataTable can belong to only one DataSet;
                            ' if neither a target nor dsData is set, targetDataSet is Nothing
                            ' here, Add throws, and the catch logs it and returns False.
                            targetDataSet.Tables.Add(fullofflinedataset.Tables(srcTable).Copy)
                        End If

                    End SyncLock
                    ' True means the file was read, even when srcTable was absent and nothing was
                    ' copied.
                    Return True
                End If
            Else

                ' Keine Offline-Daten vorhanden. Sollte nur nach dem Löschen der Caches der Fall sein.

            End If
        Catch ex As Exception
            LogManager.logFatalError(ex, "Konnte lokale Datenbank nicht laden. ", True)
        End Try

        Return False
    End Function

    Private Shared Function DataSetToXML(ByVal dataSet As DataSet, ByVal RootNameSpace As String, ByVal dataBasePath As String) As Boolean
        ' A null set or empty path returns False without touching the disk; the schema is written
        ' inline with the data.
        If IsNothing(dataSet) OrElse String.IsNullOrEmpty(dataBasePath) Then Return False
        Try
            If Not IO.Directory.Exists(IO.Path.GetDirectoryName(dataBasePath)) Then
                IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(dataBasePath))
            End If
            ' Read back by XMLtoDataSet(RootNameSpace, targetDataSet, dataBasePath) with ReadSchema.
            dataSet.WriteXml(dataBasePath, XmlWriteMode.WriteSchema)
            Return True
        Catch ex As Exception
            LogManager.logFatalError(ex, "Konnte Offline-Abfragen für RNS '" & RootNameSpace & "' nicht speichern: " & dataBasePath, True)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Schreibt den Parameter dataSet in den Pfad der Klasse.
    ''' </summary>
    ''' <param name="dataSet">den Datensatz der geschrieben werden soll.</param>
    ''' <param name="RootNameSpace">RootNameSpace der applikation</param>
    Private Shared Sub DataSetToXML(ByVal dataSet As DataSet, ByVal RootNameSpace As String)
        Dim dataBasePath As String = GetDBFilePath(RootNameSpace)
        If Not String.IsNullOrEmpty(dataBasePath) Then
            Try
                If Not IO.Directory.Exists(IO.Path.GetDirectoryName(dataBasePath)) Then
                    IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(dataBasePath))
                End If

                ' Schema and data go to two files, schema first, and are read back by the function
                ' XMLtoDataSet; only ConstraintException is caught, so IO errors reach the caller.
                dataSet.WriteXmlSchema(GetSchemaFilePath(RootNameSpace))
                dataSet.WriteXml(dataBasePath)
            Catch ex As ConstraintException
                LogManager.logFatalError(Nothing, "Konnte nicht speichern, da das Datenformat nicht valide ist: ", True)
            End Try
        Else
            LogManager.logFatalError(Nothing, "Konnte nicht speichern, da der Pfad zur XML-Datei nicht gesetzt ist.", True)
        End If
    End Sub


    ''' <summary>
    ''' Liest die OfflineDatensätze für die übergebene RNS ein
    ''' </summary>
    ''' <param name="RootNameSpace">Namespace, dessen Offline-Datensätze geladen werden sollen</param>
    Friend Shared Sub ReadOfflineDataSet(ByVal RootNameSpace As String)
        ' Read offline Data
        If DBDictionary.ContainsKey(RootNameSpace) Then

            ' Each of the five pending-query sets is replaced by a fresh DataSet before loading,
            ' so earlier in-memory contents are dropped; a missing file leaves the set with no
            ' tables, which CheckForOfflineDataChanges counts as nothing pending.
            DBDictionary(RootNameSpace).writeOfflineData = New DataSet
            XMLtoDataSet(RootNameSpace, DBDictionary(RootNameSpace).writeOfflineData, GetOfflineQueryDBPath(RootNameSpace, QueryType.write))

            DBDictionary(RootNameSpace).updateOfflineData = New DataSet
            XMLtoDataSet(RootNameSpace, DBDictionary(RootNameSpace).updateOfflineData, GetOfflineQueryDBPath(RootNameSpace, QueryType.update))

            DBDictionary(RootNameSpace).deleteOfflineData = New DataSet
            XMLtoDataSet(RootNameSpace, DBDictionary(RootNameSpace).deleteOfflineData, GetOfflineQueryDBPath(RootNameSpace, QueryType.delete))

            DBDictionary(RootNameSpace).extraFieldOfflineQueries = New DataSet
            XMLtoDataSet(RootNameSpace, DBDictionary(RootNameSpace).extraFieldOfflineQueries, GetOfflineQueryDBPath(RootNameSpace, QueryType.extra))

            DBDictionary(RootNameSpace).dictionaryOfflineQueries = New DataSet
            XMLtoDataSet(RootNameSpace, DBDictionary(RootNameSpace).dictionaryOfflineQueries, GetOfflineQueryDBPath(RootNameSpace, QueryType.dictionary))

            ' Runs only after all five sets are assigned, because the check reads every one of
            ' them.
            CheckForOfflineDataChanges(RootNameSpace)
        End If
    End Sub

    ''' <summary>
    ''' If there're changes to be made in the database once it comes ONLINE, then 'OfflineDataChangesAvailable' will be flagged 'TRUE'
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub CheckForOfflineDataChanges(ByVal RootNameSpace As String)
        ' A set counts as pending as soon as it holds any table, even one with no rows. Or
        ' evaluates all five sets, so each must already be assigned. Each namespace keeps its own
        ' flag.
        If DBDictionary(RootNameSpace).writeOfflineData.Tables.Count > 0 Or
            DBDictionary(RootNameSpace).updateOfflineData.Tables.Count > 0 Or
            DBDictionary(RootNameSpace).deleteOfflineData.Tables.Count > 0 Or
            DBDictionary(RootNameSpace).extraFieldOfflineQueries.Tables.Count > 0 Or
            DBDictionary(RootNameSpace).dictionaryOfflineQueries.Tables.Count > 0 Then
            offlineDataChangesAvailable(RootNameSpace) = True
        Else
            offlineDataChangesAvailable(RootNameSpace) = False
        End If

    End Sub

#End Region

End Class
End Namespace
