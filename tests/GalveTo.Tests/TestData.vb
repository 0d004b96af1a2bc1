Imports System.Text.RegularExpressions
Imports GalveTo.DBs

''' <summary>
''' Test data for every area: the offline snapshot that DataBaseManager reads when the server is unreachable,
''' with one empty table per CREATE TABLE of the shipped schema (src/Database/GalveToDB.sql). Tests put their
''' own rows in through AddRow, with IDs of their own, so that test classes don't meet.
''' </summary>
Public Module TestData
    Private ReadOnly prepareLock As New Object
    Private prepared As Boolean = False

    Public ReadOnly Property SnapshotFolder As String = Path.Combine(Path.GetTempPath, "GalveToTests-" & Process.GetCurrentProcess.Id) & Path.DirectorySeparatorChar

    ''' <summary>The tables of the schema script, typed as the server would type them.</summary>
    Public Function SchemaDataSet() As DataSet
        Dim ds As New DataSet("GalveTo")
        Dim script As String = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "GalveToDB.sql"))
        For Each m As Match In Regex.Matches(script, "CREATE TABLE dbo\.(\w+) \((.*?)\n\);", RegexOptions.Singleline)
            Dim table As DataTable = ds.Tables.Add(m.Groups(1).Value)
            For Each line As String In m.Groups(2).Value.Split(ControlChars.Lf)
                Dim col As Match = Regex.Match(line.Trim, "^(\w+) (\w+)")
                If Not col.Success OrElse col.Groups(1).Value.ToUpper = "CONSTRAINT" Then Continue For
                Dim sqlType As String = col.Groups(2).Value.ToLower
                Dim t As Type = If(sqlType = "int", GetType(Integer), If(sqlType = "bit", GetType(Boolean),
                                If(sqlType = "decimal" OrElse sqlType = "money", GetType(Decimal), If(sqlType = "float", GetType(Double),
                                If(sqlType.StartsWith("date"), GetType(Date), GetType(String))))))
                table.Columns.Add(col.Groups(1).Value, t)
            Next
            table.PrimaryKey = {table.Columns(table.TableName & "ID")}
        Next
        Return ds
    End Function

    ''' <summary>
    ''' The local server's own pipe: the test machine runs no server, and the provider refuses the pipe at once,
    ''' so the data layer's probe finds the database offline without waiting 5 s for a TCP connection.
    ''' </summary>
    Public Const ConnectionString As String = "Data Source=np:\\.\pipe\sql\query;Initial Catalog=GalveToDB;Integrated Security=True"

    ''' <summary>
    ''' Writes the empty snapshot once and points the data layer at it, offline. The connection string and the
    ''' snapshot folder are set on every call: a settings reload in another test (ConfigManager.loadConfig) puts
    ''' back the stored connection string, which may be empty, and with no connection string the data layer
    ''' gives empty tables.
    ''' </summary>
    Public Sub Prepare()
        SyncLock prepareLock
            TestEntryPoint.Prepare()
            Configs.GalveToConfig.ConnectionString = ConnectionString
            DataBaseManager.DBPath = SnapshotFolder
            If prepared Then Return
            Directory.CreateDirectory(SnapshotFolder)
            Dim ds As DataSet = SchemaDataSet()
            ' The rows the snapshot brings with it; tests add their own (IDs from 100 on) through AddRow.
            For Each site In {New Object() {1, "Bronnen"}, New Object() {2, "Eching"}}
                Dim r As DataRow = ds.Tables("Site").NewRow : r("SiteID") = site(0) : r("Name") = site(1) : ds.Tables("Site").Rows.Add(r)
            Next
            Dim a As DataRow = ds.Tables("Article").NewRow
            a("ArticleID") = 7 : a("ArticleNo") = "A-7" : a("Description") = "Blech" : a("Archived") = False
            ds.Tables("Article").Rows.Add(a)
            Dim t As DataRow = ds.Tables("Transport").NewRow
            t("TransportID") = 3 : t("OriginSiteID") = 1 : t("TargetSiteID") = 2 : t("Complete") = False
            ds.Tables("Transport").Rows.Add(t)
            ' The types and permission rows the schema script seeds (all but the user, whose name the server gives), with
            ' the IDs the server gives them in that order.
            Dim script As String = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "GalveToDB.sql"))
            For Each seed As Match In Regex.Matches(script, "INSERT INTO dbo\.(ObjectType|AssignmentType|ACLOperation|UserGroup|ACLResource|ACL|Assignment) \(([\w, ]+)\) VALUES(.*?);", RegexOptions.Singleline)
                Dim tab As DataTable = ds.Tables(seed.Groups(1).Value)
                Dim columns As String() = seed.Groups(2).Value.Split(","c)
                For Each m As Match In Regex.Matches(seed.Groups(3).Value, "\(([^()]*)\)")
                    Dim values As MatchCollection = Regex.Matches(m.Groups(1).Value, "N?'([^']*)'|(\d+)")
                    Dim r As DataRow = tab.NewRow : r(0) = tab.Rows.Count + 1
                    For i As Integer = 0 To columns.Length - 1
                        r(columns(i).Trim) = values(i).Groups(1).Value & values(i).Groups(2).Value
                    Next
                    tab.Rows.Add(r)
                Next
            Next
            ' Written as the program writes it after loading from the server (DataSetToXML: GalveTo_Schema.xml, GalveTo.xml).
            GetType(DataBaseManager).GetMethod("DataSetToXML", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static, Nothing,
                                               {GetType(DataSet), GetType(String)}, Nothing).Invoke(Nothing, {ds, "GalveTo"})
            prepared = True
        End SyncLock
    End Sub

    ''' <summary>The data layer's own table (dsData), loaded from the snapshot.</summary>
    Public Function Table(tableName As String) As DataTable
        Prepare()
        Return CType(DataBaseManager.DataBase("GalveTo").getTable(tableName), DataTable)
    End Function

    ''' <summary>Adds a row given as column/value pairs: AddRow("Site", "SiteID", 11, "Name", "X").</summary>
    Public Function AddRow(tableName As String, ParamArray columnsAndValues() As Object) As DataRow
        Dim tab As DataTable = Table(tableName)
        SyncLock tab
            Dim row As DataRow = tab.NewRow
            For i As Integer = 0 To columnsAndValues.Length - 2 Step 2
                row(CStr(columnsAndValues(i))) = If(columnsAndValues(i + 1), DBNull.Value)
            Next
            tab.Rows.Add(row)
            row.AcceptChanges()
            Return row
        End SyncLock
    End Function
End Module
