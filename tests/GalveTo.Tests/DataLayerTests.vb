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
      Dim sites = ObjectCreationManager.getObjectList(GetType(Site), "GalveTo", False, False, False).Cast(Of Site).Where(Function(s) s.siteID < 100).ToList
      Assert.Equal("Bronnen,Eching", String.Join(",", sites.Select(Function(s) s.name).OrderBy(Function(n) n)))
      Assert.Equal("Eching", CType(ObjectCreationManager.getObjectByID(2, GetType(Site), "GalveTo"), Site).name)
      Assert.Single(ObjectCreationManager.getListByFilter("Name = 'Bronnen'", GetType(Site), "GalveTo"))
      Assert.Single(ObjectCreationManager.getListByFilter("Eching", "Name", GetType(Site), "GalveTo", False))
      Assert.Equal("Blech", CType(ObjectCreationManager.getObjectByID(7, GetType(Article), "GalveTo"), Article).description)
      Dim t As Transport = CType(ObjectCreationManager.getObjectByID(3, GetType(Transport), "GalveTo"), Transport)
      Assert.Equal(1, t.originSiteID.Value)
      Assert.Equal(2, t.targetSiteID.Value)
   End Sub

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

   Private Shared Function parameters(cmd As SqlCommand) As Dictionary(Of String, Object)
      Return cmd.Parameters.Cast(Of SqlParameter).ToDictionary(Function(p) p.ParameterName, Function(p) p.Value)
   End Function

   <Fact>
   Public Sub WriterBuildsParameterisedInsertUpdateAndDelete()
      TestEntryPoint.Prepare()
      Dim stamp As New Date(2026, 1, 2, 3, 4, 5)
      Dim s As New Site With {.name = "Straubing"}

      Dim insert As SqlCommand = BaseDB.BuildInsertCommand(s, siteLayout(), "[dbo]", "tester", stamp)
      Assert.Equal("INSERT INTO [dbo].Site (Name, CreateTime, ModifyTime, CreatedBy, ModifiedBy) VALUES (@Name, @CreateTime, @ModifyTime, @CreatedBy, @ModifiedBy); SELECT SCOPE_IDENTITY();", insert.CommandText)
      Dim p = parameters(insert)
      Assert.Equal("Straubing", p("@Name"))
      Assert.Equal(stamp, p("@CreateTime"))
      Assert.Equal("tester", p("@ModifiedBy"))

      s.siteID = 3
      Dim update As SqlCommand = BaseDB.BuildUpdateCommand(s, siteLayout(), "[dbo]", "tester", stamp)
      Assert.Equal("UPDATE [dbo].Site SET Name = @Name, ModifyTime = @ModifyTime, ModifiedBy = @ModifiedBy WHERE SiteID = @SiteID", update.CommandText)
      Assert.Equal(3, parameters(update)("@SiteID"))

      Dim delete As SqlCommand = BaseDB.BuildDeleteCommand(s)
      Assert.Equal("DELETE FROM [dbo].Site WHERE SiteID = @SiteID", delete.CommandText)
      Assert.Equal(3, parameters(delete)("@SiteID"))
   End Sub

End Class
