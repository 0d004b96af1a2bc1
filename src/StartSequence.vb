Imports GalveTo.Configs

''' <summary>
''' The start steps that need no window, in the order Application_Startup runs them: settings,
''' (mandator chosen by the caller), site, database, permissions.
''' </summary>
Public Module StartSequence

    ''' <summary>
    ''' Loads the settings of GalveTo and returns the mandators they offer.
    ''' </summary>
    Public Function loadSettings() As List(Of ConfigManager.MandatorConfig)
        ConfigManager.getConfig(GalveToConfig.RootNameSpace)
        Return ConfigManager.getMandatorList()
    End Function

    ''' <summary>
    ''' Loads the settings of the chosen mandator.
    ''' </summary>
    Public Sub selectMandator(mandator As ConfigManager.MandatorConfig)
        If Not IsNothing(mandator) Then ConfigManager.setMandator(mandator.Name)
    End Sub

    ''' <summary>
    ''' The site from the settings; without one, the site of this computer's network.
    ''' </summary>
    Public Sub setSite()
        If GalveToConfig.SiteID = 0 Then
            Dim site As SiteID
            If [Enum].TryParse(GalveToConfig.getSiteFromIPAddress().ToString(), True, site) Then GalveToConfig.SiteID = site : GalveToConfig.siteFromNetwork = True
        End If
    End Sub

    Public Sub initialiseDataBase()
        DBs.DataBaseManager.InitialiseDataBase(GalveToConfig.RootNameSpace)
    End Sub

    Public Sub initialiseACL()
        ACLs.ACLManager.InitializeACL(GalveToConfig.RootNameSpace)
    End Sub

End Module
