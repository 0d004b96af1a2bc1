Imports System.Xml.Linq
Imports GalveTo
Imports GalveTo.ACLs
Imports GalveTo.DBs

''' <summary>
''' What the main window does without a window: page tags read into the page and its filters
''' (BDETabManager.parseTag), the tags of the ribbon tabs against the tags of the pages, and the
''' start steps of Application_Startup (StartSequence) in their order.
''' </summary>
Public Class MainWindowTests

    Private Shared Function filtersOf(tag As String, ByRef pageTag As String) As String()
        Dim filters As List(Of FilterManager.Filter) = Nothing
        pageTag = BDETabManager.parseTag(tag, filters)
        Return filters.Select(Function(f) f.Tag & "=" & f.Value).ToArray
    End Function

    <Fact>
    Public Sub TagsNameThePageAndItsFilters()
        Dim page As String = Nothing
        Assert.Empty(filtersOf("Production", page))
        Assert.Equal("Production", page)
        Assert.Equal({"StockLocationID=5"}, filtersOf("tabpage=Stock; StockLocationID = 5", page))
        Assert.Equal("Stock", page)
        ' A link to a plate without article, and a tag that ends in its separator, bring no filter.
        Assert.Empty(filtersOf("TabPage=Article;ArticleID=", page))
        Assert.Equal("Article", page)
        Assert.Empty(filtersOf("TabPage=PhoneCall;", page))
        Assert.Equal("PhoneCall", page)
        ' Filters without a page open nothing; no tag gives no page and an empty list.
        Assert.Equal({"ArticleID=3"}, filtersOf("ArticleID=3", page))
        Assert.Equal("", page)
        Assert.Empty(filtersOf(Nothing, page))
        Assert.Equal("", page)
    End Sub

    <Fact>
    Public Sub RibbonTabsCarryThePageTags()
        Dim pageTags As String() = {"Dashboard", "Stock", "PlateList", "Production", "StockLocation", "MaterialType", "Article",
                                    "Transport", "Statistics", "Users", "UserGroup", "StockTaking", "Default"}
        Dim xaml As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "..", "src", "UCRibbon.xaml")
        ' UCRibbon.RibbonTabs lists a tab under each part of a comma list.
        Dim ribbonTags As List(Of String) = XDocument.Load(xaml).Root.Elements.Where(Function(el) el.Name.LocalName = "RibbonTabDranoLor").
                                                            SelectMany(Function(el) CStr(el.Attribute("Tag")).Split(","c)).ToList
        Assert.Empty(ribbonTags.Except(pageTags))
        ' The user pages ask for their ribbon tabs by the name of their record type.
        Assert.Contains(GetType(Users).Name, ribbonTags)
        Assert.Contains(GetType(UserGroup).Name, ribbonTags)
    End Sub

    <Fact>
    Public Sub StartStepsLoadSettingsThenDatabaseThenPermissions()
        TestData.Prepare()
        Dim mandators As List(Of Configs.ConfigManager.MandatorConfig) = StartSequence.loadSettings()
        ' One mandator: the start asks for none.
        Assert.Equal({"GalveTo"}, mandators.Select(Function(m) m.Name).ToArray)
        StartSequence.initialiseDataBase()
        Assert.True(DataBaseManager.isDBInitialised("GalveTo"))
        TestData.AddRow("Users", "UsersID", 400, "WindowsUserName", Environment.UserName, "SurName", "Start", "IsInactive", False)
        StartSequence.initialiseACL()
        Assert.True(ACLManager.isACLInitialized("GalveTo"))
        Assert.Equal(Environment.UserName, ACLManager.getCurrentUser("GalveTo").windowsUserName)
    End Sub

End Class
