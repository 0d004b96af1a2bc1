Namespace Configs
    ''' <summary>
    ''' The sites by name; GalveToConfig.SiteName derives it from SiteID.
    ''' </summary>
    Public Enum SiteName
        NOT_DEFINED = 0
        Bronnen = 1
        Eching = 2
        Straubing = 3
    End Enum

    ''' <summary>
    ''' The site ids as stored in the database (Site.SiteID) and in GalveToConfig.SiteID.
    ''' </summary>
    Public Enum SiteID
        BRONNEN = 1
        ECHING = 2
        STRAUBING = 3
    End Enum
End Namespace
