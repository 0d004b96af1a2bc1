Imports System.Data.SqlClient
Imports System.Runtime.Serialization
Imports GalveTo.Configs
Imports GalveTo.DBs

''' <summary>
''' Builds the records (BaseClassData) from the rows DataBaseManager holds in dsData, by their
''' New(DataRow) constructors, and keeps them per RootNameSpace, type and ID.
''' </summary>
Public Module ObjectCreationManager

    ''' <summary>
    ''' getObjectByID is the only method here that reads this value; anything other than
    ''' SQLDataBaseOnly takes the All path.
    ''' </summary>
    Public Enum LoadSource
        ''' <summary>Object list first, then dsData, then the database.</summary>
        All
        ''' <summary>Straight from the database; the object is not kept.</summary>
        SQLDataBaseOnly
    End Enum

    ''' <summary>Named queries of the dashboard; each returns a list of IDs (or one number).</summary>
    Public Enum QueryEnum
        StocklocationAtCapacityLimit
        PlatesInTransport
        CurrentSiteNewPlates
        CurrentSiteNewPlatesTemp
        CurrentSiteAllPlatesTemp
        CurrentProductionPlates
        ''' <summary>
        ''' Returns a count, not IDs. Through ExecuteCommandAndReturnIDsByQueryName it arrives as a
        ''' list with one element, the count.
        ''' </summary>
        CurrentSiteTotalPlatesCount
        CurrentSiteTotalArchivedRecently
        CurrentSiteTotalDeletedRecently
        StockMovementMonth
        StockRebookingMonth
        StockTransferMonth
        PlatesArchivedMonth
        PlatesDeletedMonth
        PlatesForeignMaterial
        ArticleBelowMinimumAmount
        ''' <summary>
        ''' Returns one summed value. With no valuation rows the sum is NULL, readIDs skips it, and
        ''' the list comes back empty.
        ''' </summary>
        StockValuation
    End Enum

    Public Event ObjectAddedOrChanged(addedOrChangedObject As BaseClassData)
    ''' <summary>
    ''' RefreshObjectList raises this event from a Task.Run worker thread, so handlers that touch
    ''' WPF elements must dispatch to the UI thread.
    ''' </summary>
    Public Event ObjectListAddedOrChanged(addedObjectList As List(Of BaseClassData))

    ''' <summary>Rows fetched per "load more" step of getObjectList.</summary>
    Private Const fetchNextItems As Integer = 500

    ''' <summary>
    ''' Maps RootNameSpace to record type to ID to the kept instance: at most one instance per ID
    ''' and type, and a newly built one replaces the older. Read and write only under listLock.
    ''' </summary>
    Private objectLists As New Dictionary(Of String, Dictionary(Of Type, Dictionary(Of Integer, BaseClassData)))
    ''' <summary>
    ''' Filled once, on the first lookup, from the loadable types; table names compare without
    ''' regard to case.
    ''' </summary>
    Private tableTypes As Dictionary(Of String, Type)
    ''' <summary>
    ''' Guards both objectLists and the one-time filling of tableTypes.
    ''' </summary>
    Private ReadOnly listLock As New Object

    Public ReadOnly Property defaultRootNameSpace As String
        Get
            Return GalveToConfig.RootNameSpace
        End Get
    End Property

#Region "Types and tables"

    ''' <summary>Table name of a record type (read from an instance made without its constructor).</summary>
    Public Function getTableName(objectType As Type) As String
        ' No constructor or field initializer runs, so only a tableName that returns a constant,
        ' as MaterialType's does, gives a usable name here.
        Dim obj As BaseClassData = CType(FormatterServices.GetUninitializedObject(objectType), BaseClassData)
        Return obj.tableName
    End Function

    Public Function getTypeByTableName(tableName As String) As Type
        If String.IsNullOrEmpty(tableName) Then Return Nothing
        SyncLock listLock
            If IsNothing(tableTypes) Then
                tableTypes = New Dictionary(Of String, Type)(StringComparer.OrdinalIgnoreCase)
                ' Only concrete subclasses of BaseClassData are considered, since only they can be
                ' instantiated as records.
                For Each t As Type In DataBaseManager.getLoadableTypes.Where(Function(x) x.IsClass AndAlso Not x.IsAbstract AndAlso x.IsSubclassOf(GetType(BaseClassData)))
                    Try
                        Dim tn As String = getTableName(t)
                        ' When two types give the same table name, the first one found keeps it.
                        If Not String.IsNullOrEmpty(tn) AndAlso Not tableTypes.ContainsKey(tn) Then tableTypes.Add(tn, t)
                    Catch ex As Exception
                        ' A type whose tableName throws on an uninitialized instance is left out
                        ' of the map; the failure goes only to the debug log.
                        LogManager.logDebug("Tabellenname von " & t.Name & " nicht lesbar: " & ex.Message, True, Nothing)
                    End Try
                Next
            End If
        End SyncLock
        ' The lookup ignores case, so "materialtype" finds the type for MaterialType.
        If tableTypes.ContainsKey(tableName) Then Return tableTypes(tableName)
        Return Nothing
    End Function

    ''' <summary>
    ''' Missing levels are created on demand, so callers never get Nothing. The live inner
    ''' dictionary is returned, which is why callers read and write it under listLock.
    ''' </summary>
    Private Function objectList(RootNameSpace As String, objectType As Type) As Dictionary(Of Integer, BaseClassData)
        SyncLock listLock
            If Not objectLists.ContainsKey(RootNameSpace) Then objectLists.Add(RootNameSpace, New Dictionary(Of Type, Dictionary(Of Integer, BaseClassData)))
            If Not objectLists(RootNameSpace).ContainsKey(objectType) Then objectLists(RootNameSpace).Add(objectType, New Dictionary(Of Integer, BaseClassData))
            Return objectLists(RootNameSpace)(objectType)
        End SyncLock
    End Function

    ''' <summary>
    ''' Nothing or "" means the configured default namespace.
    ''' </summary>
    Private Function checkRNS(RootNameSpace As String) As String
        Return If(String.IsNullOrEmpty(RootNameSpace), defaultRootNameSpace, RootNameSpace)
    End Function

#End Region

#Region "Create objects"

    Private Function buildObject(row As DataRow, objectType As Type, RootNameSpace As String) As BaseClassData
        ' Needs a public constructor taking a DataRow, as MaterialType has; its absence throws
        ' here and surfaces in the callers' Catch blocks.
        Dim obj As BaseClassData = CType(Activator.CreateInstance(objectType, row), BaseClassData)
        ' A namespace the constructor set is kept; only an empty one is filled in.
        If String.IsNullOrEmpty(obj.RootNameSpace) Then obj.RootNameSpace = RootNameSpace
        Return obj
    End Function

    ''' <summary>
    ''' Builds the record of the row (type found by the row's table name) and keeps it in the object
    ''' list of its type, replacing an older instance; with invokeEvent ObjectAddedOrChanged is raised.
    ''' </summary>
    Public Function CreateObjectByDataRow(row As DataRow, RootNameSpace As String, Optional invokeEvent As Boolean = False) As BaseClassData
        If IsNothing(row) OrElse IsNothing(row.Table) Then Return Nothing
        RootNameSpace = checkRNS(RootNameSpace)
        Dim objectType As Type = getTypeByTableName(row.Table.TableName)
        ' A table without a mapped record type gives Nothing rather than an exception.
        If IsNothing(objectType) Then Return Nothing
        Return createAndKeep(row, objectType, RootNameSpace, invokeEvent)
    End Function

    Private Function createAndKeep(row As DataRow, objectType As Type, RootNameSpace As String, invokeEvent As Boolean) As BaseClassData
        Try
            Dim obj As BaseClassData = buildObject(row, objectType, RootNameSpace)
            ' A record without ID, or of a table that doNotSaveInRNSObjectList excludes, is still
            ' returned but not kept.
            If obj.ID.HasValue AndAlso Not DataBaseManager.doNotSaveInRNSObjectList(obj.tableName, RootNameSpace) Then
                SyncLock listLock
                    ' The indexer replaces any older instance of the same ID; references held
                    ' elsewhere still point at that older object.
                    objectList(RootNameSpace, objectType)(obj.ID.Value) = obj
                End SyncLock
            End If
            ' The event is raised outside the lock, so handlers may call back into this module.
            If invokeEvent Then RaiseEvent ObjectAddedOrChanged(obj)
            Return obj
        Catch ex As Exception
            ' The failure is shown in a message box but not written to the log file.
            LogManager.logError(ex, "Objekt vom Typ " & objectType.Name & " konnte nicht erstellt werden.", True, False)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Publishes an instance that already exists, such as a record whose accepted changes must
    ''' reach open lists. The given object takes the place of any kept one with its ID.
    ''' </summary>
    Public Sub invokeObjectAddedOrChanged(obj As BaseClassData, RootNameSpace As String)
        If IsNothing(obj) Then Return
        RootNameSpace = checkRNS(RootNameSpace)
        If obj.ID.HasValue AndAlso Not DataBaseManager.doNotSaveInRNSObjectList(obj.tableName, RootNameSpace) Then
            SyncLock listLock
                objectList(RootNameSpace, obj.GetType)(obj.ID.Value) = obj
            End SyncLock
        End If
        ' The event is raised even when the record is not kept, e.g. because it has no ID yet.
        RaiseEvent ObjectAddedOrChanged(obj)
    End Sub

#End Region

#Region "Get objects"

    Public Function getObjectByID(ID As Integer?, objectType As Type, RootNameSpace As String, Optional source As LoadSource = LoadSource.All, Optional isoLevel As IsolationLevel = IsolationLevel.ReadCommitted) As BaseClassData
        If Not ID.HasValue OrElse IsNothing(objectType) Then Return Nothing
        RootNameSpace = checkRNS(RootNameSpace)
        Try
            Dim tableName As String = getTableName(objectType)
            ' This path neither looks into the kept objects or dsData nor keeps what it builds, so
            ' every call gives a fresh instance.
            If source = LoadSource.SQLDataBaseOnly Then
                Dim dbRow As DataRow = DataBaseManager.getRowByID(tableName, ID.Value, isoLevel, RootNameSpace)
                Return If(IsNothing(dbRow), Nothing, buildObject(dbRow, objectType, RootNameSpace))
            End If
            SyncLock listLock
                ' A kept instance wins even when the row in dsData was changed since it was built.
                If objectList(RootNameSpace, objectType).ContainsKey(ID.Value) Then Return objectList(RootNameSpace, objectType)(ID.Value)
            End SyncLock
            Dim row As DataRow = findLocalRow(tableName, ID.Value, RootNameSpace)
            If IsNothing(row) Then row = DataBaseManager.getRowByID(tableName, ID.Value, isoLevel, RootNameSpace)
            ' Offline the rows come from the snapshot, which is read table by table into dsData.
            If IsNothing(row) AndAlso Not DataBaseManager.isDBOnline(CStr(DataBaseManager.DataBase(RootNameSpace).Config.ConnectionString)) Then
                DataBaseManager.DataBase(RootNameSpace).getTable(tableName)
                row = findLocalRow(tableName, ID.Value, RootNameSpace)
            End If
            If IsNothing(row) Then Return Nothing
            Return createAndKeep(row, objectType, RootNameSpace, False)
        Catch ex As Exception
            LogManager.logError(ex, "Objekt " & objectType.Name & " " & ID & " konnte nicht geladen werden.", True, False)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads only what dsData already holds; it never loads a table.
    ''' </summary>
    Private Function localTable(tableName As String, RootNameSpace As String) As DataTable
        Dim db As Object = DataBaseManager.DataBase(RootNameSpace)
        If IsNothing(db) Then Return Nothing
        Dim ds As DataSet = db.dsData
        If ds.Tables.Contains(tableName) Then Return ds.Tables(tableName)
        Return Nothing
    End Function

    Private Function findLocalRow(tableName As String, ID As Integer, RootNameSpace As String) As DataRow
        Dim tab As DataTable = localTable(tableName, RootNameSpace)
        If IsNothing(tab) OrElse Not tab.Columns.Contains(tableName & "ID") Then Return Nothing
        ' The key column is the table name plus "ID", e.g. MaterialType with ID 5 gives the filter
        ' "MaterialTypeID = 5"; a table without such a column yields Nothing.
        Return tab.Select(tableName & "ID = " & ID).FirstOrDefault
    End Function

    ''' <summary>
    ''' All records of a type from its table in dsData (loaded on first use).
    ''' reload: build the objects anew from the rows; loadNextItems: fetch the next rows of the table
    ''' from the database; reloadFromDataBase: read the whole table again first.
    ''' </summary>
    Public Function getObjectList(objectType As Type, RootNameSpace As String, Optional reload As Boolean = False, Optional loadNextItems As Boolean = False, Optional reloadFromDataBase As Boolean = False) As List(Of BaseClassData)
        Dim result As New List(Of BaseClassData)
        If IsNothing(objectType) Then Return result
        RootNameSpace = checkRNS(RootNameSpace)
        Try
            Dim tableName As String = getTableName(objectType)
            ' The table comes from getTable of the namespace's database, which may load it first;
            ' Nothing gives an empty list.
            Dim tab As DataTable = CType(DataBaseManager.DataBase(RootNameSpace).getTable(tableName), DataTable)
            If IsNothing(tab) Then Return result
            If reloadFromDataBase Then
                ' "1 = 1" matches every row. After the merge the objects must be rebuilt,
                ' otherwise the kept instances would hide the new values.
                mergeRows(tab, DataBaseManager.getRowsByFilter(tableName, "1 = 1", RootNameSpace))
                reload = True
            End If
            If loadNextItems Then
                ' Passes the number of rows already held and fetchNextItems, so with 1000 rows in
                ' dsData the next step asks for 500 more after those.
                mergeRows(tab, CType(DataBaseManager.DataBase(RootNameSpace).getTable(tableName, "", tab.Rows.Count, fetchNextItems), DataTable))
            End If
            result = rowsToObjects(tab.Rows.Cast(Of DataRow), objectType, RootNameSpace, reload)
        Catch ex As Exception
            LogManager.logError(ex, "Liste " & objectType.Name & " konnte nicht geladen werden.", True, False)
        End Try
        Return result
    End Function

    Private Sub mergeRows(target As DataTable, newRows As DataTable)
        ' Nothing, an empty result, or the very table it would merge into is skipped.
        If IsNothing(newRows) OrElse newRows Is target OrElse newRows.Rows.Count = 0 Then Return
        ' With preserveChanges False incoming values overwrite rows that share a primary key;
        ' columns unknown to the target are dropped.
        target.Merge(newRows, False, MissingSchemaAction.Ignore)
        ' AcceptChanges marks every row of the table Unchanged, including edits made locally
        ' before the merge.
        target.AcceptChanges()
    End Sub

    Private Function rowsToObjects(rows As IEnumerable(Of DataRow), objectType As Type, RootNameSpace As String, rebuild As Boolean) As List(Of BaseClassData)
        Dim result As New List(Of BaseClassData)
        Dim keyColumn As String = getTableName(objectType) & "ID"
        For Each row As DataRow In rows
            ' Reading values of a deleted or detached row throws, so such rows are skipped.
            If row.RowState = DataRowState.Deleted OrElse row.RowState = DataRowState.Detached Then Continue For
            Dim obj As BaseClassData = Nothing
            ' Without rebuild a kept instance is reused; rebuild always builds anew and replaces
            ' the kept one.
            If Not rebuild AndAlso row.Table.Columns.Contains(keyColumn) AndAlso Not IsDBNull(row(keyColumn)) Then
                SyncLock listLock
                    objectList(RootNameSpace, objectType).TryGetValue(CInt(row(keyColumn)), obj)
                End SyncLock
            End If
            If IsNothing(obj) Then obj = createAndKeep(row, objectType, RootNameSpace, False)
            ' Rows whose object could not be built give Nothing from createAndKeep and are left
            ' out.
            If Not IsNothing(obj) Then result.Add(obj)
        Next
        Return result
    End Function

    ''' <summary>Records whose rows in dsData match the filter (DataTable.Select syntax, e.g. "Archived = 'false'").</summary>
    Public Function getListByFilter(filter As String, objectType As Type, RootNameSpace As String) As List(Of BaseClassData)
        If IsNothing(objectType) Then Return New List(Of BaseClassData)
        RootNameSpace = checkRNS(RootNameSpace)
        Dim tableName As String = getTableName(objectType)
        Try
            Dim tab As DataTable = CType(DataBaseManager.DataBase(RootNameSpace).getTable(tableName), DataTable)
            ' The filter runs against dsData first and reuses kept instances.
            If Not IsNothing(tab) Then Return rowsToObjects(tab.Select(filter), objectType, RootNameSpace, False)
        Catch ex As Exception
            ' Not a filter DataTable.Select understands: ask the database.
            LogManager.logDebug("Filter '" & filter & "' auf " & tableName & " wird in der Datenbank ausgeführt: " & ex.Message, True, Nothing)
            ' A filter that DataTable.Select cannot parse throws and is sent to the database
            ' instead; those rows are always built anew.
            Dim dbRows As DataTable = DataBaseManager.getRowsByFilter(tableName, filter, RootNameSpace)
            If Not IsNothing(dbRows) Then Return rowsToObjects(dbRows.Rows.Cast(Of DataRow), objectType, RootNameSpace, True)
        End Try
        Return New List(Of BaseClassData)
    End Function

    ''' <summary>Records whose column equals value; reloadFromDataBase reads the matching rows from the database.</summary>
    Public Function getListByFilter(value As Object, columnName As String, objectType As Type, RootNameSpace As String, Optional reloadFromDataBase As Boolean = False) As List(Of BaseClassData)
        RootNameSpace = checkRNS(RootNameSpace)
        Dim filter As String
        If IsNothing(value) OrElse IsDBNull(value) Then
            ' Nothing and DBNull both become IS NULL, since "= NULL" would match no row.
            filter = columnName & " IS NULL"
        ElseIf TypeOf value Is String Then
            ' Quotes in strings are doubled, e.g. O'Brien on column Name gives Name = 'O''Brien'.
            filter = columnName & " = '" & CStr(value).Replace("'", "''") & "'"
        Else
            ' The invariant culture keeps a decimal point, e.g. 1.5D becomes "1.5" rather than the
            ' "1,5" a German culture would give.
            filter = columnName & " = " & Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
        End If
        If reloadFromDataBase Then
            Dim dbRows As DataTable = DataBaseManager.getRowsByFilter(getTableName(objectType), filter, RootNameSpace)
            If IsNothing(dbRows) Then Return New List(Of BaseClassData)
            ' Rows read this way are always rebuilt, so kept instances take their database values.
            Return rowsToObjects(dbRows.Rows.Cast(Of DataRow), objectType, RootNameSpace, True)
        End If
        Return getListByFilter(filter, objectType, RootNameSpace)
    End Function

    ''' <summary>Records that point at (ReferencedID, ReferencedTable) = (referencedID, referencedTable).</summary>
    Public Function getReferencedList(referencedID As Integer, referencedTable As String, objectType As Type, RootNameSpace As String) As List(Of BaseClassData)
        ' Example: 12 and "Plate" give "ReferencedID = 12 AND ReferencedTable = 'Plate'".
        Return getListByFilter("ReferencedID = " & referencedID & " AND ReferencedTable = '" & referencedTable.Replace("'", "''") & "'", objectType, RootNameSpace)
    End Function

    ''' <summary>
    ''' Records for the IDs the query returns in its first column (e.g. "SELECT PlateID FROM Plate WHERE ..."),
    ''' in the query's order. tableName names the table when it differs from the type's own.
    ''' </summary>
    Public Function GetObjectsByQuery(objectType As Type, query As String, RootNameSpace As String, Optional tableName As String = "", Optional isoLevel As IsolationLevel = IsolationLevel.ReadCommitted) As List(Of BaseClassData)
        Dim result As New List(Of BaseClassData)
        RootNameSpace = checkRNS(RootNameSpace)
        If String.IsNullOrEmpty(tableName) Then tableName = getTableName(objectType)
        ' The IDs keep the query's order and may repeat.
        Dim IDs As List(Of Integer) = ExecuteCommandAndReturnIDs(query, RootNameSpace, isoLevel)
        ' Rows not held yet are read in one go per 1000 IDs.
        Dim missing As List(Of Integer) = IDs.Distinct.Where(Function(i) Not objectList(RootNameSpace, objectType).ContainsKey(i) AndAlso IsNothing(findLocalRow(tableName, i, RootNameSpace))).ToList
        ' For example, 2500 missing IDs give three queries of 1000, 1000 and 500 IDs, which keeps
        ' each IN list bounded.
        For i As Integer = 0 To missing.Count - 1 Step 1000
            Dim dbRows As DataTable = DataBaseManager.getRowsByFilter(tableName, tableName & "ID IN (" & String.Join(",", missing.Skip(i).Take(1000)) & ")", RootNameSpace, 0, 0, isoLevel)
            ' The returned list is discarded: rowsToObjects keeps the built objects, and the loop
            ' below finds them through getObjectByID.
            If Not IsNothing(dbRows) Then rowsToObjects(dbRows.Rows.Cast(Of DataRow), objectType, RootNameSpace, True)
        Next
        For Each ID As Integer In IDs
            ' A repeated ID gives the same instance twice; IDs found nowhere are skipped.
            Dim obj As BaseClassData = getObjectByID(ID, objectType, RootNameSpace, LoadSource.All, isoLevel)
            If Not IsNothing(obj) Then result.Add(obj)
        Next
        Return result
    End Function

    ''' <summary>Reloads the records of a type in the background and raises ObjectListAddedOrChanged.</summary>
    Public Sub RefreshObjectList(objectType As Type, RootNameSpace As String)
        RootNameSpace = checkRNS(RootNameSpace)
        ' Returns at once; the work and the event happen on a thread pool thread.
        Task.Run(Sub()
                  ' reload and reloadFromDataBase are both set, so the table is read again and
                  ' every object rebuilt.
                  Dim list As List(Of BaseClassData) = getObjectList(objectType, RootNameSpace, True, False, True)
                  RaiseEvent ObjectListAddedOrChanged(list)
               End Sub)
    End Sub

    ''' <summary>True when every field the filter names is a column of the type's table.</summary>
    Public Function checkForValidSearchFields(objectType As Type, tokens As IEnumerable(Of Token), RootNameSpace As String) As Boolean
        If IsNothing(objectType) OrElse IsNothing(tokens) Then Return False
        RootNameSpace = checkRNS(RootNameSpace)
        Dim tableName As String = getTableName(objectType)
        ' The table in dsData is used when present, otherwise the table definition from the
        ' database; without either the fields count as invalid.
        Dim tab As DataTable = localTable(tableName, RootNameSpace)
        If IsNothing(tab) Then tab = DataBaseManager.getTableDef(tableName, RootNameSpace)
        If IsNothing(tab) Then Return False
        For Each tkn As Token In tokens
            If TypeOf tkn Is FieldToken Then
                ' Example: "[Plate].[Name]" trims to "Plate].[Name", the part after the last dot
                ' is "[Name", and trimming again gives "Name".
                Dim field As String = tkn.ToString.Trim.Trim("["c, "]"c)
                If field.Contains(".") Then field = field.Substring(field.LastIndexOf(".") + 1).Trim("["c, "]"c)
                ' Only field tokens are checked, so a token list without fields gives True.
                If Not tab.Columns.Contains(field) Then Return False
            End If
        Next
        Return True
    End Function

#End Region

#Region "Commands"

    Private Function connectionString(RootNameSpace As String) As String
        ' Each namespace reads through the connection string of its own configuration.
        Return ConfigManager.getConfig(checkRNS(RootNameSpace)).IConnectionString
    End Function

    ''' <summary>First column of every row the command returns, as Integer (empty list on error).</summary>
    Private Function readIDs(cmd As SqlCommand, RootNameSpace As String, isoLevel As IsolationLevel) As List(Of Integer)
        Dim result As New List(Of Integer)
        Try
            Using conn As New SqlConnection(connectionString(RootNameSpace))
                conn.Open()
                ' The transaction only sets the isolation level of the read; it is committed after
                ' all rows are read.
                Using trans As SqlTransaction = conn.BeginTransaction(isoLevel)
                    cmd.Connection = conn
                    cmd.Transaction = trans
                    Using reader As SqlDataReader = cmd.ExecuteReader
                        While reader.Read
                            ' NULL values in the first column are skipped; others are converted to
                            ' Int32, so a count or an integer sum also arrives as a one-element
                            ' list.
                            If Not reader.IsDBNull(0) Then result.Add(Convert.ToInt32(reader.GetValue(0)))
                        End While
                    End Using
                    trans.Commit()
                End Using
            End Using
        Catch ex As Exception
            ' The failing SQL text is shown in a message box but not written to the log file.
            LogManager.logError(ex, "Abfrage fehlgeschlagen: " & cmd.CommandText, True, False)
        End Try
        Return result
    End Function

    Public Function ExecuteCommandAndReturnIDs(sqlCommand As String, RootNameSpace As String, Optional isoLevel As IsolationLevel = IsolationLevel.ReadCommitted) As List(Of Integer)
        ' The text is run as given, without parameters.
        Return readIDs(New SqlCommand(sqlCommand), RootNameSpace, isoLevel)
    End Function

    Public Function ExecuteCommandAndReturnIDsByQueryName(queryName As QueryEnum, RootNameSpace As String) As List(Of Integer)
        Return readIDs(getQueryCommand(queryName), RootNameSpace, IsolationLevel.ReadCommitted)
    End Function

    ''' <summary>The SQL behind a named query, with @SiteID = GalveToConfig.SiteID.</summary>
    Public Function getQueryCommand(queryName As QueryEnum) As SqlCommand
        ' A value without a case keeps sql empty.
        Dim sql As String = ""
        Select Case queryName
            ' With the LEFT JOIN a location without plates sums to NULL, the HAVING test fails,
            ' and it is not listed.
            Case QueryEnum.StocklocationAtCapacityLimit
                sql = "SELECT sl.StockLocationID
	FROM StockLocation as sl
	LEFT OUTER JOIN Plate as p on sl.StockLocationID = p.StockLocationID AND p.Archived = 0
	WHERE sl.Archived = 0 AND sl.ProductionLocation = 'false'
	GROUP BY sl.StockLocationID, sl.Capacity
	HAVING SUM(p.Weight) >= sl.Capacity"
            Case QueryEnum.PlatesInTransport
                sql = "SELECT p.PlateID FROM Plate as p WHERE p.Archived = 0 AND p.Transport = 1"
            Case QueryEnum.CurrentSiteNewPlates
                sql = "SELECT p.PlateID FROM Plate as p
	WHERE p.Archived = 0 AND p.SiteID = @SiteID AND cast(p.CreateTime as date) = cast(GETDATE() as date)"
            Case QueryEnum.CurrentSiteNewPlatesTemp
                sql = "SELECT p.PlateID FROM Plate as p
	LEFT JOIN StockLocation as sl on p.StockLocationID = sl.StockLocationID
	WHERE p.Archived = 0 AND p.SiteID = @SiteID AND sl.Name LIKE 'Temp%' AND cast(p.CreateTime as date) = cast(GETDATE() as date)"
            Case QueryEnum.CurrentSiteAllPlatesTemp
                sql = "SELECT p.PlateID FROM Plate as p
	LEFT JOIN StockLocation as sl on p.StockLocationID = sl.StockLocationID
	WHERE p.Archived = 0 AND p.SiteID = @SiteID AND sl.Name LIKE 'Temp%'"
            Case QueryEnum.CurrentProductionPlates
                sql = "SELECT p.PlateID FROM Plate as p
	LEFT JOIN StockLocation as sl on p.StockLocationID = sl.StockLocationID
	WHERE p.Archived = 0 AND sl.ProductionLocation = 'true' AND sl.SiteID = @SiteID"
            Case QueryEnum.CurrentSiteTotalPlatesCount
                sql = "SELECT count(*) as Amount FROM Plate as p WHERE p.Archived = 0 AND p.Transport = 0 AND p.SiteID = @SiteID"
            Case QueryEnum.CurrentSiteTotalArchivedRecently
                ' Archived plates with an empty or missing DeletedComment count as archived; the
                ' next query counts those with a comment as deleted, both over the last seven
                ' days.
                sql = "SELECT p.PlateID FROM Plate as p
	WHERE p.Archived = 1 AND ISNULL(p.DeletedComment, '') = '' AND p.SiteID = @SiteID AND p.ModifyTime >= DATEADD(DAY, -7, GETDATE())"
            Case QueryEnum.CurrentSiteTotalDeletedRecently
                sql = "SELECT p.PlateID FROM Plate as p
	WHERE p.Archived = 1 AND p.DeletedComment <> '' AND p.SiteID = @SiteID AND p.ModifyTime >= DATEADD(DAY, -7, GETDATE())"
            Case QueryEnum.StockMovementMonth
                ' A plate appears once per movement, so the list may repeat a plate ID.
                sql = "SELECT sr.PlateID FROM StockRotation as sr WHERE sr.CreateTime >= DATEADD(MONTH, -1, GETDATE())"
            Case QueryEnum.StockRebookingMonth
                sql = "SELECT sr.PlateID FROM StockRotation as sr
	LEFT JOIN ObjectType on RotationTypeID = ObjectTypeID
	WHERE TypeToken = 'U' AND sr.CreateTime >= DATEADD(MONTH, -1, GETDATE())"
            Case QueryEnum.StockTransferMonth
                sql = "SELECT PlateID FROM Transport WHERE CreateTime >= DATEADD(MONTH, -1, GETDATE())"
            Case QueryEnum.PlatesArchivedMonth
                sql = "SELECT p.PlateID FROM Plate as p WHERE p.Archived = 1 AND ISNULL(p.DeletedComment, '') = '' AND p.ModifyTime >= DATEADD(MONTH, -1, GETDATE())"
            Case QueryEnum.PlatesDeletedMonth
                sql = "SELECT p.PlateID FROM Plate as p WHERE p.Archived = 1 AND p.DeletedComment <> '' AND p.ModifyTime >= DATEADD(MONTH, -1, GETDATE())"
            Case QueryEnum.PlatesForeignMaterial
                sql = "SELECT p.PlateID FROM Plate as p WHERE p.Archived = 0 AND p.ForeignMaterial = 1"
            Case QueryEnum.ArticleBelowMinimumAmount
                ' Example: an article with MinimumAmount 5 and 3 plates in stock is listed; one
                ' without plates has a count of 0 and is listed as well.
                sql = "SELECT a.ArticleID FROM Article as a
	LEFT OUTER JOIN Plate as p on a.ArticleID = p.ArticleID AND p.Archived = 0 AND p.Transport = 0
	WHERE a.Archived = 0 AND a.MinimumAmount > 0
	GROUP BY a.ArticleID, a.MinimumAmount
	HAVING COUNT(p.PlateID) < a.MinimumAmount"
            Case QueryEnum.StockValuation
                sql = "SELECT cast(SUM(iv.TotalValue) as int) as TotalValue FROM InventoryValuation as iv
	WHERE iv.ValuationDate = (SELECT MAX(ValuationDate) FROM InventoryValuation)"
        End Select
        Dim cmd As New SqlCommand(sql)
        ' The parameter is added only when the SQL uses it.
        If sql.Contains("@SiteID") Then cmd.Parameters.AddWithValue("@SiteID", GalveToConfig.SiteID)
        Return cmd
    End Function

#End Region

#Region "StockRotation"

    ''' <summary>
    ''' Records a stock movement of the plate (type, stock location it came from) and saves it; the
    ''' plate's own record holds the location it moved to.
    ''' </summary>
    Public Function createAndSaveStockRotation(plate As Plate, rotationType As ObjectType.StockRotationTypes, fromLocation As StockLocation, Optional toLocation As StockLocation = Nothing) As StockRotation
        Try
            ' New(True) prepares the rotation as a new, unsaved record.
            Dim rotation As New StockRotation(True)
            ' A Nothing plate throws here; the Catch block handles that and gives Nothing.
            rotation.RootNameSpace = plate.RootNameSpace
            rotation.plate = plate
            rotation.rotationType = ObjectType.getStockRotationType(rotationType)
            rotation.fromStockLocation = fromLocation
            ' The rotation is returned only when Save gives a positive ID; a Nothing or
            ' non-positive result gives Nothing.
            If rotation.Save() > 0 Then Return rotation
        Catch ex As Exception
            LogManager.logError(ex, "Lagerbewegung für " & If(IsNothing(plate), "", plate.translatedDocumentName) & " konnte nicht gespeichert werden.", True, True)
        End Try
        Return Nothing
    End Function

#End Region

End Module
