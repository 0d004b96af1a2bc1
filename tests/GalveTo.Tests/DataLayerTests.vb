Imports System.Data.SqlClient
Imports GalveTo
Imports GalveTo.DBs

''' <summary>
''' The data layer without a server: records built from the offline snapshot that DataBaseManager
''' reads when the database is unreachable, and the SQL the object writer would send.
''' </summary>
Public Class DataLayerTests

    <Fact>
    Public Sub RecordsComeFromTheOfflineSnapshot()
        TestData.Prepare()
        ' Other tests add sites with IDs from 801 to the shared cached table, so only IDs below
        ' 100 are counted here; sorting the names keeps the joined text independent of the
        ' snapshot's row order.
        Dim sites = ObjectCreationManager.getObjectList(GetType(Site), "GalveTo", False, False, False).Cast(Of Site).Where(Function(s) s.siteID < 100).ToList
        Assert.Equal("Bronnen,Eching", String.Join(",", sites.Select(Function(s) s.name).OrderBy(Function(n) n)))
        Assert.Equal("Eching", CType(ObjectCreationManager.getObjectByID(2, GetType(Site), "GalveTo"), Site).name)
        ' One overload takes a whole filter expression, the other a value and the column to match
        ' it in; here each must find exactly one site.
        Assert.Single(ObjectCreationManager.getListByFilter("Name = 'Bronnen'", GetType(Site), "GalveTo"))
        Assert.Single(ObjectCreationManager.getListByFilter("Eching", "Name", GetType(Site), "GalveTo", False))
        Assert.Equal("Blech", CType(ObjectCreationManager.getObjectByID(7, GetType(Article), "GalveTo"), Article).description)
        Dim t As Transport = CType(ObjectCreationManager.getObjectByID(3, GetType(Transport), "GalveTo"), Transport)
        ' The site keys of a transport are nullable, so their values are read through Value.
        Assert.Equal(1, t.originSiteID.Value)
        Assert.Equal(2, t.targetSiteID.Value)
    End Sub

    ''' <summary>
    ''' A minimal Site schema for the writer to take its columns from: the key SiteID, Name and the
    ''' four audit columns. Each call builds a new table, so no command shares a layout.
    ''' </summary>
    Private Shared Function siteLayout() As DataTable
        Dim layout As New DataTable("Site")
        layout.Columns.Add("SiteID", GetType(Integer))
        layout.Columns.Add("Name", GetType(String))
        For Each c In {"CreateTime", "ModifyTime"}
            layout.Columns.Add(c, GetType(Date))
        Next
        For Each c In {"CreatedBy", "ModifiedBy"}
            layout.Columns.Add(c, GetType(String))
        Next
        Return layout
    End Function

    ''' <summary>
    ''' Keys are the parameter names with their "@" prefix; ToDictionary throws on a repeated name,
    ''' so this also checks that no parameter occurs twice.
    ''' </summary>
    Private Shared Function parameters(cmd As SqlCommand) As Dictionary(Of String, Object)
        Return cmd.Parameters.Cast(Of SqlParameter).ToDictionary(Function(p) p.ParameterName, Function(p) p.Value)
    End Function

    <Fact>
    Public Sub WriterBuildsParameterisedInsertUpdateAndDelete()
        TestEntryPoint.Prepare()
        ' A fixed stamp lets the audit parameters be compared exactly.
        Dim stamp As New Date(2026, 1, 2, 3, 4, 5)
        Dim s As New Site With {.name = "Straubing"}

        ' The key SiteID is left out of the INSERT and read back through SCOPE_IDENTITY. Both time
        ' columns take the stamp, and both user columns take "tester".
        Dim insert As SqlCommand = BaseDB.BuildInsertCommand(s, siteLayout(), "[dbo]", "tester", stamp)
        Assert.Equal("INSERT INTO [dbo].Site (Name, CreateTime, ModifyTime, CreatedBy, ModifiedBy) VALUES (@Name, @CreateTime, @ModifyTime, @CreatedBy, @ModifiedBy); SELECT SCOPE_IDENTITY();", insert.CommandText)
        Dim p = parameters(insert)
        Assert.Equal("Straubing", p("@Name"))
        Assert.Equal(stamp, p("@CreateTime"))
        Assert.Equal("tester", p("@ModifiedBy"))

        s.siteID = 3
        ' The UPDATE writes Name, ModifyTime and ModifiedBy only, so the create columns keep their
        ' first values; the WHERE uses the SiteID set just above.
        Dim update As SqlCommand = BaseDB.BuildUpdateCommand(s, siteLayout(), "[dbo]", "tester", stamp)
        Assert.Equal("UPDATE [dbo].Site SET Name = @Name, ModifyTime = @ModifyTime, ModifiedBy = @ModifiedBy WHERE SiteID = @SiteID", update.CommandText)
        Assert.Equal(3, parameters(update)("@SiteID"))

        ' Only the record is passed here, and the text still carries the [dbo] schema.
        Dim delete As SqlCommand = BaseDB.BuildDeleteCommand(s)
        Assert.Equal("DELETE FROM [dbo].Site WHERE SiteID = @SiteID", delete.CommandText)
        Assert.Equal(3, parameters(delete)("@SiteID"))

        ' An extra field table's key is not written by its UPDATE, also where it is the last column.
        Dim extra As New DataTable("Order_Extra")
        extra.Columns.Add("A", GetType(String))
        extra.Columns.Add("ExtraKey", GetType(Integer))
        extra.PrimaryKey = {extra.Columns("ExtraKey")}
        ' The result is a table of commands with CommandType and CommandText columns. The texts
        ' hold numbered placeholders rather than SQL parameters: the written columns first, then
        ' the key ({1} here).
        Dim commands As DataTable = DataBaseManager.GetExtraFieldCommands(extra, "Order_Extra", "GalveTo")
        Assert.Equal("UPDATE Order_Extra SET A = {0} WHERE ExtraKey = {1}", CStr(commands.Select("CommandType = 'Update'")(0)("CommandText")))
    End Sub

    <Fact>
    Public Sub ASecondDatabaseTableIsReadThroughTheMainConnectionWhileItsOwnIsEmpty()
        TestData.Prepare()
        Dim db As BaseDB = CType(DataBaseManager.DataBase("GalveTo"), BaseDB)
        ' The WiWa connection string is saved so the Finally can restore it for the other tests.
        Dim wiwa As String = Configs.GalveToConfig.WiWaConnectionString
        ' A TableList_WiWa table in dsData marks InventoryValuation as a table of the second
        ' database.
        Dim wiwaList As New DataTable("TableList_WiWa")
        wiwaList.Columns.Add("TABLE_NAME", GetType(String))
        wiwaList.Rows.Add("InventoryValuation")
        db.dsData.Tables.Add(wiwaList)
        Configs.GalveToConfig.WiWaConnectionString = ""
        Try
            ' With the second connection string empty, the table still arrives, read through the
            ' main connection.
            Dim t As DataTable = CType(DataBaseManager.DataBase("GalveTo").getTable("InventoryValuation"), DataTable)
            Assert.True(t.Columns.Contains("InventoryValuationID"))
        Finally
            Configs.GalveToConfig.WiWaConnectionString = wiwa
            ' dsData is shared by all tests, so the list and the table loaded through it are both
            ' removed again.
            db.dsData.Tables.Remove(wiwaList)
            If db.dsData.Tables.Contains("InventoryValuation") Then db.dsData.Tables.Remove("InventoryValuation")
        End Try
    End Sub

    <Fact>
    Public Sub ARefreshThatFailsLetsTheNextRefreshRun()
        TestData.Prepare()
        Dim refreshed As New List(Of String)
        Dim handler As New DataBaseManager.refreshCompleteEventHandler(Sub(ns, table) refreshed.Add(table))
        AddHandler DataBaseManager.refreshComplete, handler
        Try
            ' The merge of a whole refresh needs the program's dispatcher, which the tests have not: it fails.
            DataBaseManager.RefreshData("GalveTo", New List(Of String) From {"Site"})
            DataBaseManager.RefreshData("GalveTo", "Site", 1)
            ' Exactly one entry: the failed call raised no completion event, and the single-table
            ' refresh raised one for "Site".
            Assert.Equal({"Site"}, refreshed)
        Finally
            RemoveHandler DataBaseManager.refreshComplete, handler
        End Try
    End Sub

    <Fact>
    Public Sub OfflineSnapshotFillsTheCallersDataSetAndLeavesTheCache()
        TestData.Prepare()
        Dim cached As DataTable = TestData.Table("Site")
        ' Row 801 goes into the cache before the call, to show that the cache is neither replaced
        ' nor emptied by it.
        Dim row As DataRow = TestData.AddRow("Site", "SiteID", 801, "Name", "Straubing")
        Try
            ' The dashboard and the refresh pass their own DataSet; offline it gets the snapshot's rows.
            Dim target As New DataSet
            DataBaseManager.DBtoDataSet("SELECT * FROM [dbo].Site", "Site", "GalveTo", TestData.ConnectionString, target)
            Assert.Equal("Bronnen,Eching", String.Join(",", target.Tables("Site").Rows.Cast(Of DataRow).Where(Function(r) CInt(r("SiteID")) < 100).Select(Function(r) CStr(r("Name")))))
            ' The snapshot's column types reach the caller's DataSet; SiteID stays Integer.
            Assert.Equal(GetType(Integer), target.Tables("Site").Columns("SiteID").DataType)
            ' The cached table stays as it is, with the rows added since.
            Assert.Same(cached, TestData.Table("Site"))
            Assert.NotNull(TestData.Table("Site").Rows.Find(801))
        Finally
            TestData.Table("Site").Rows.Remove(row)
        End Try
    End Sub

    <Fact>
    Public Sub RelationsFollowTheConstraintListAndSkipMissingColumns()
        TestData.Prepare()
        Dim db As BaseDB = CType(DataBaseManager.DataBase("GalveTo"), BaseDB)
        ' A tracking number for article 7 from the snapshot, so the relation has a child row to
        ' find.
        Dim tracking As DataRow = TestData.AddRow("ArticleTrackingNumber", "ArticleTrackingNumberID", 801, "ArticleID", 7, "TrackingNumber", "T-801", "Cancellated", False)
        Dim tracked As New List(Of DataBaseManager.queryStruct) From {New DataBaseManager.queryStruct With {.tableName = "ArticleTrackingNumber"}}
        ' Offline no constraint list comes from the server: nothing is added to dsData.
        Dim tableCount As Integer = db.dsData.Tables.Count
        ' With no ConstraintList table in dsData, the call adds no table.
        DataBaseManager.DoSpecialQueries("GalveTo", tracked)
        Assert.Equal(tableCount, db.dsData.Tables.Count)
        ' As getConstraints reads it from the server (INFORMATION_SCHEMA) when the database is online.
        Dim constraints As New DataTable("ConstraintList")
        For Each c In {"FK_CONSTRAINT_NAME", "FK_TABLE_NAME", "FK_COLUMN_NAME", "PK_TABLE_NAME", "PK_COLUMN_NAME"}
            constraints.Columns.Add(c, GetType(String))
        Next
        constraints.Rows.Add("FK_Tracking801_Article", "ArticleTrackingNumber", "ArticleID", "Article", "ArticleID")
        ' This constraint names a column the table lacks: the call must skip it and still create
        ' the first relation.
        constraints.Rows.Add("FK_Tracking801_Missing", "ArticleTrackingNumber", "NoSuchColumn", "Article", "ArticleID")
        db.dsData.Tables.Add(constraints)
        Try
            DataBaseManager.DoSpecialQueries("GalveTo", tracked)
            Assert.True(db.dsData.Relations.Contains("FK_Tracking801_Article"))
            Assert.False(db.dsData.Relations.Contains("FK_Tracking801_Missing"))
            Dim article As DataRow = TestData.Table("Article").Rows.Find(7)
            Assert.Equal("T-801", article.GetChildRows("FK_Tracking801_Article").Single()("TrackingNumber"))
        Finally
            ' The relation is removed before its foreign-key constraint, because ADO.NET refuses
            ' to remove a constraint that still belongs to a relation.
            If db.dsData.Relations.Contains("FK_Tracking801_Article") Then db.dsData.Relations.Remove("FK_Tracking801_Article")
            Dim fk As DataTable = TestData.Table("ArticleTrackingNumber")
            If fk.Constraints.Contains("FK_Tracking801_Article") Then fk.Constraints.Remove("FK_Tracking801_Article")
            db.dsData.Tables.Remove(constraints)
            fk.Rows.Remove(tracking)
        End Try
    End Sub

    <Fact>
    Public Sub RecordsAreKeptPerIDUntilTheListIsReloaded()
        TestData.Prepare()
        Dim row As DataRow = TestData.AddRow("Site", "SiteID", 802, "Name", "Alt")
        Try
            Dim first As Site = CType(ObjectCreationManager.getObjectByID(802, GetType(Site), "GalveTo"), Site)
            row("Name") = "Neu"
            ' The second lookup returns the same object, and its name keeps the value read first,
            ' although the row has changed.
            Assert.Same(first, ObjectCreationManager.getObjectByID(802, GetType(Site), "GalveTo"))
            Assert.Equal("Alt", first.name)
            ' Passing True reloads the list from the table; the new record then replaces the kept
            ' one for that ID.
            Dim reloaded As Site = ObjectCreationManager.getObjectList(GetType(Site), "GalveTo", True).Cast(Of Site).Single(Function(s) s.siteID = 802)
            Assert.Equal("Neu", reloaded.name)
            Assert.Same(reloaded, ObjectCreationManager.getObjectByID(802, GetType(Site), "GalveTo"))
            ' A table the data layer keeps no records of (StockRotation) gives a new record each time.
            TestData.AddRow("StockRotation", "StockRotationID", 802, "PlateID", Nothing)
            ' A StockRotation record is built anew on each lookup, so the two objects differ.
            Assert.NotSame(ObjectCreationManager.getObjectByID(802, GetType(StockRotation), "GalveTo"), ObjectCreationManager.getObjectByID(802, GetType(StockRotation), "GalveTo"))
        Finally
            TestData.Table("Site").Rows.Remove(row)
        End Try
    End Sub

    <Fact>
    Public Sub AWriteThatFailsReturnsNothingAndLeavesTheCache()
        TestData.Prepare()
        Dim db As BaseDB = CType(DataBaseManager.DataBase("GalveTo"), BaseDB)
        Dim count As Integer = TestData.Table("Site").Rows.Count
        Dim s As New Site With {.name = "Offline 803"}
        ' No server: the INSERT is built from the cached table and cannot be sent.
        Assert.StartsWith("INSERT INTO [dbo].Site (", db.getWriteCommand(s).CommandText)
        ' The send fails, and writeThatObject returns Nothing instead of an ID. No ID is set on
        ' the record, and no row is added to the cache.
        Assert.Null(db.writeThatObject(s))
        Assert.False(s.siteID.HasValue)
        Assert.Equal(count, TestData.Table("Site").Rows.Count)
    End Sub

    <Fact>
    Public Sub SystemOptionsComeFromSysOptOrKeepTheirDefault()
        TestData.Prepare()
        ' With no SysOpt row the option keeps its default, on.
        Assert.True(SystemOptionsManager.isACLEnabled)
        Dim row As DataRow = TestData.AddRow("SysOpt", "SysOptID", 804, "Name", "isACLEnabled", "Value", "0")
        Try
            ' With the row present, "0" and "False" read as off, and "True" and "ja" read as on.
            Assert.False(SystemOptionsManager.isACLEnabled)
            row("Value") = "True"
            Assert.True(SystemOptionsManager.isACLEnabled)
            row("Value") = "ja"
            Assert.True(SystemOptionsManager.isACLEnabled)
            row("Value") = "False"
            Assert.False(SystemOptionsManager.isACLEnabled)
        Finally
            ' Removing the row brings the default back for the other tests.
            TestData.Table("SysOpt").Rows.Remove(row)
        End Try
    End Sub

End Class
