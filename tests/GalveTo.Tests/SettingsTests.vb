Imports GalveTo.ACLs
Imports GalveTo.Configs

''' <summary>
''' Settings go through GalveToConfig into the settings file and come back from it.
''' </summary>
Public Class SettingsTests

    ''' <summary>The user's copy that saveConfig writes (and reads before the shipped file).</summary>
    Private Shared ReadOnly userSettingsFile As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "GalveTo", "GalveToSettings.xml")

    ''' <summary>Runs a test that replaces the user's settings file and puts the file and the loaded values back afterwards.</summary>
    Private Shared Sub withUserSettings(test As Action)
        Dim connectionBefore As String = GalveToConfig.ConnectionString
        Dim before As String = If(File.Exists(userSettingsFile), File.ReadAllText(userSettingsFile), Nothing)
        Try
            test()
        Finally
            If IsNothing(before) Then File.Delete(userSettingsFile) Else File.WriteAllText(userSettingsFile, before)
            GalveToConfig.siteFromNetwork = False
            ConfigManager.loadConfig(GalveToConfig.RootNameSpace, True)
            GalveToConfig.ConnectionString = connectionBefore
        End Try
    End Sub

    <Fact>
    Public Sub SettingsLoadedOnStartReachTheirReaders()
        ' Touching GalveToConfig loads the settings (its Shared Sub New asks ConfigManager.getConfig).
        Assert.Contains("Initial Catalog=GalveToDB", GalveToConfig.ConnectionString)
        ' The data layer and the permission check read them through the IConfig of the namespace.
        Assert.Equal(GalveToConfig.ConnectionString, ConfigManager.getConfig(GalveToConfig.RootNameSpace).IConnectionString)
        Assert.False(ConfigManager.getConfig(GalveToConfig.RootNameSpace).IisDefaultConfig)
        Assert.Null(ConfigManager.getConfig("NoSuchNamespace"))
    End Sub

    <Fact>
    Public Sub UsersCopyWinsOverTheShippedFileAndABadValueSpoilsOnlyItself()
        Assert.NotNull(GalveToConfig.RootNameSpace)
        withUserSettings(
            Sub()
                ' Without a user's copy the file shipped beside the program is read.
                If File.Exists(userSettingsFile) Then File.Delete(userSettingsFile)
                GalveToConfig.ConnectionString = ""
                Assert.True(ConfigManager.loadConfig(GalveToConfig.RootNameSpace, True))
                Assert.Contains("Initial Catalog=GalveToDB", GalveToConfig.ConnectionString)
                Assert.Equal(1, GalveToConfig.SiteID)

                ' A hand-edited copy with one unreadable value: that value keeps what it had, the rest is read.
                Directory.CreateDirectory(Path.GetDirectoryName(userSettingsFile))
                File.WriteAllText(userSettingsFile, "<GalveToSettings><SiteID>Bronnen</SiteID><ConnectionString>Data Source=server2;Initial Catalog=GalveToDB</ConnectionString><ShowDashboard>True</ShowDashboard></GalveToSettings>")
                ConfigManager.loadConfig(GalveToConfig.RootNameSpace, True)
                Assert.Equal("Data Source=server2;Initial Catalog=GalveToDB", ConfigManager.getConfig(GalveToConfig.RootNameSpace).IConnectionString)
                Assert.True(GalveToConfig.ShowDashboard)
                Assert.Equal(1, GalveToConfig.SiteID)
            End Sub)
    End Sub

    <Fact>
    Public Sub DataGridDimensionsAreSavedReadBackAndReset()
        withUserSettings(
            Sub()
                ' As BaseTabGalveTo stores a grid ("<tab type>.Overview") and reads it when the page opens.
                Assert.True(GalveToConfig.saveDataGridDimensions("TestTab.Overview", New List(Of String) From {"TestTab.Overview.Name.Width=120", "TestTab.Overview.Name.Index=1"}))
                Assert.True(GalveToConfig.saveDataGridDimensions("TestTab1.Overview", New List(Of String) From {"TestTab1.Overview.Name.Width=80"}))
                GalveToConfig.DataGridDimensions = ""

                Assert.True(ConfigManager.loadConfig(GalveToConfig.RootNameSpace, True))
                Assert.Equal(New List(Of String) From {"TestTab.Overview.Name.Width=120", "TestTab.Overview.Name.Index=1"}, GalveToConfig.getDataGridDimensions("TestTab.Overview"))
                Assert.Equal(New List(Of String) From {"TestTab1.Overview.Name.Width=80"}, GalveToConfig.getDataGridDimensions("TestTab1.Overview"))

                ' Reset (ribbon ResetPresets) clears the tab by its type name and keeps the other tab.
                Assert.True(GalveToConfig.saveDataGridDimensions("TestTab", New List(Of String)))
                Assert.True(ConfigManager.loadConfig(GalveToConfig.RootNameSpace, True))
                Assert.Empty(GalveToConfig.getDataGridDimensions("TestTab.Overview"))
                Assert.Equal(New List(Of String) From {"TestTab1.Overview.Name.Width=80"}, GalveToConfig.getDataGridDimensions("TestTab1.Overview"))
            End Sub)
    End Sub

    <Fact>
    Public Sub UpdaterPagesAreNotKeptAmongThePagesOpenAtClose()
        withUserSettings(
            Sub()
                ' frmBDEMain saves the open pages on closing; an updater page and all after it are cut off.
                Dim lastTabs As String = "Stock|TabPage=PlateList;ArticleID=7|" & ACLResource.TagResource.ManualUpdater.ToString & "|Transport"
                GalveToConfig.saveLastTabs(lastTabs)
                Assert.Equal("Stock|TabPage=PlateList;ArticleID=7|", lastTabs)
                Assert.Equal("Stock|TabPage=PlateList;ArticleID=7|", GalveToConfig.LastTabs)
            End Sub)
    End Sub

    <Fact>
    Public Sub SiteFromTheNetworkIsUsedButNotSaved()
        withUserSettings(
            Sub()
                Directory.CreateDirectory(Path.GetDirectoryName(userSettingsFile))
                File.WriteAllText(userSettingsFile, "<GalveToSettings><SiteID>0</SiteID></GalveToSettings>")
                ConfigManager.loadConfig(GalveToConfig.RootNameSpace, True)
                ' What StartSequence.setSite does with a site found from the network (none here).
                GalveToConfig.SiteID = 2 : GalveToConfig.siteFromNetwork = True
                Assert.True(ConfigManager.saveConfig(GetType(GalveToConfig)))
                Assert.Equal(2, GalveToConfig.SiteID)
                ConfigManager.loadConfig(GalveToConfig.RootNameSpace, True)
                Assert.Equal(0, GalveToConfig.SiteID)
            End Sub)
    End Sub

    <Fact>
    Public Sub UserListIsSortedBySurnameWhichPicksTheAccountOfAWindowsName()
        TestData.Prepare()
        TestData.AddRow("Users", "UsersID", 101, "WindowsUserName", "svc.tester", "Name", "Zoe", "SurName", "zahn", "IsInactive", False)
        TestData.AddRow("Users", "UsersID", 102, "WindowsUserName", "svc.other", "Name", "Max", "SurName", "Meier", "IsInactive", False)
        TestData.AddRow("Users", "UsersID", 103, "WindowsUserName", "svc.tester", "Name", "Anna", "SurName", "abel", "IsInactive", False)

        Dim ids = ACLManager.userList(GalveToConfig.RootNameSpace).Where(Function(u) u.usersID >= 100 AndAlso u.usersID < 200).Select(Function(u) u.usersID.Value).ToList
        Assert.Equal(New List(Of Integer) From {103, 102, 101}, ids)
        ' Two active accounts share one Windows name: the first by surname wins.
        Assert.Equal(103, ACLManager.getUserObjectByWindowsUsername(GalveToConfig.RootNameSpace, "svc.tester", True).usersID.Value)
    End Sub

End Class
