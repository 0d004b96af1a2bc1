Imports GalveTo.Configs

''' <summary>
''' Settings go through GalveToConfig into the settings file and come back from it.
''' </summary>
Public Class SettingsTests

    <Fact>
    Public Sub ShippedSettingsPointAtTheLocalDatabase()
        Assert.Contains("Initial Catalog=GalveToDB", GalveToConfig.ConnectionString)
        Assert.False(GalveToConfig.isDefaultConfig)
        Assert.False(ConfigManager.getConfig(GalveToConfig.RootNameSpace).IisDefaultConfig)
        Assert.Null(ConfigManager.getConfig("NoSuchNamespace"))
    End Sub

    <Fact>
    Public Sub DataGridDimensionsAreSavedAndReadBack()
        Dim before As String = GalveToConfig.DataGridDimensions
        Try
            Assert.True(GalveToConfig.saveDataGridDimensions("TestTab", New List(Of String) From {"TestTab.Overview.Name.Width=120", "TestTab.Overview.Name.Index=1"}))
            Assert.True(GalveToConfig.saveDataGridDimensions("TestTab1", New List(Of String) From {"TestTab1.Overview.Name.Width=80"}))
            GalveToConfig.DataGridDimensions = ""

            Assert.True(ConfigManager.loadConfig(GalveToConfig.RootNameSpace, True))
            Assert.Equal(New List(Of String) From {"TestTab.Overview.Name.Width=120", "TestTab.Overview.Name.Index=1"}, GalveToConfig.getDataGridDimensions("TestTab"))
            Assert.Equal(New List(Of String) From {"TestTab1.Overview.Name.Width=80"}, GalveToConfig.getDataGridDimensions("TestTab1"))
        Finally
            GalveToConfig.DataGridDimensions = before
            ConfigManager.saveConfig(GetType(GalveToConfig))
        End Try
    End Sub

End Class
