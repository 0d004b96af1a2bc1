' Holds the application's settings as shared properties with defaults, loaded once by the shared
' constructor through ConfigManager under the "GalveTo" namespace and the "GalveToSettings" table.
' IConfig consumers read them through instance properties that forward the shared values. The site
' comes either from SiteID or from the host's IPv4 address prefix. Grid dimensions and last tabs
' are kept as delimited strings, and their save methods rewrite the string before passing this
' class's type to ConfigManager.saveConfig.
Imports System.Net


Namespace Configs
Public Class GalveToConfig
    Implements IConfig

    Public Shared Property SiteID As Integer = 0

    ''' <summary>SiteID was 0 and StartSequence.setSite took it from the network: saveConfig keeps 0 (a field, no setting).</summary>
    Public Shared siteFromNetwork As Boolean = False

    Public Shared Property ShowDashboard As Boolean = False

    ''' <summary>
    ''' Any SiteID other than the three constants, including the default 0, yields NOT_DEFINED.
    ''' </summary>
    Public Shared ReadOnly Property SiteName As SiteName
        Get
            Select Case SiteID
                Case Configs.SiteID.BRONNEN
                    Return Configs.SiteName.Bronnen

                Case Configs.SiteID.ECHING
                    Return Configs.SiteName.Eching

                Case Configs.SiteID.STRAUBING
                    Return Configs.SiteName.Straubing

                Case Else
                    Return Configs.SiteName.NOT_DEFINED
            End Select
        End Get
    End Property

    Public Shared Function getSiteFromIPAddress() As SiteName

        Try
            Dim ipEntry As IPHostEntry = Dns.GetHostByName(Dns.GetHostName)
            Dim addr As IPAddress() = ipEntry.AddressList
            For Each item In addr
                If item.ToString.StartsWith("192.168.60.") Then
                    Return Configs.SiteName.Bronnen
                ElseIf item.ToString.StartsWith("192.168.61.") Then
                    Return Configs.SiteName.Eching
                ElseIf item.ToString.StartsWith("192.168.62.") Then
                    Return Configs.SiteName.Straubing
                End If
            Next
        Catch ex As Exception
        End Try

        Return Configs.SiteName.NOT_DEFINED
    End Function

    Public Shared Property DatabaseCheckInterval As Integer = 300

    Public Shared Property ConnectionString As String = ""

    Public Shared Property WiWaConnectionString As String = ""

    Public Shared Property logDebug As Boolean = True

    Public Shared Property LogACLDebug As Boolean = False

    Public Shared Property LastTabs As String = ""

    Public Shared Property ShowLastTabs As Boolean = True

    Public Shared Property ShowLastTabFilters As Boolean = True

    ''' <summary>
    ''' The shared constructor loads stored settings only while this is True.
    ''' </summary>
    Public Shared Property isDefaultConfig As Boolean = True

    Public Shared Property LicenseDecryptionKey As String = ""

    Public Shared Property DataGridDimensions As String = ""

    Public Const defaultSearchtext As String = "Suchbegriff eingeben"
    Public Shared Property ReturnKeyToStartSearch As Boolean = True


    ''' <summary>
    ''' Property initializers run before this body, so the defaults are set before the stored
    ''' settings are requested under the "GalveTo" namespace.
    ''' </summary>
    Shared Sub New()
        ' A shared constructor runs once, before the first use of any shared member, so every read
        ' of a setting already sees the loaded values.
        If isDefaultConfig Then
            ConfigManager.getConfig(RootNameSpace)
        End If
    End Sub

    ''' <summary>
    ''' These instance members only forward shared values, so every instance reports the same
    ''' configuration.
    ''' </summary>
    Public ReadOnly Property IRootNameSpace As String Implements IConfig.IRootNameSpace
        Get
            Return RootNameSpace
        End Get
    End Property
    Public ReadOnly Property ITableName As String Implements IConfig.ITableName
        Get
            Return TableName
        End Get
    End Property

    Public ReadOnly Property IisDefaultConfig As Boolean Implements IConfig.IisDefaultConfig
        Get
            Return isDefaultConfig
        End Get
    End Property
    Public ReadOnly Property IConnectionString As String Implements IConfig.IConnectionString
        Get
            Return ConnectionString
        End Get
    End Property

    Public ReadOnly Property IWiWaConnectionString As String Implements IConfig.IWiWaConnectionString
        Get
            Return WiWaConnectionString
        End Get
    End Property

    Public ReadOnly Property ILogDebug As Boolean Implements IConfig.ILogDebug
        Get
            Return logDebug
        End Get
    End Property

    Public ReadOnly Property ILogACLDebug As Boolean Implements IConfig.ILogACLDebug
        Get
            Return LogACLDebug
        End Get
    End Property

    ''' <summary>
    ''' Queries the database on every read using the current ConnectionString. Nothing is cached.
    ''' </summary>
    Public Shared ReadOnly Property UsedLicenseCount As Integer
        Get
            Return DBs.DataBaseManager.GetActiveLicenseCount(ConnectionString)
        End Get
    End Property

    Public Shared ReadOnly Property TableName As String
        Get
            Return "GalveToSettings"
        End Get
    End Property
    Public Shared ReadOnly Property RootNameSpace As String
        Get
            Return "GalveTo"
        End Get
    End Property

    ''' <summary>
    ''' Entries are separated by ";" and each one starts with a tab prefix and a dot. For example,
    ''' "Orders.a;Orders.b;Stock.a" with tabPrefix "Orders" returns the first two. An empty string
    ''' or one without any dot gives an empty list, and the caller never receives Nothing.
    ''' </summary>
    Public Shared Function getDataGridDimensions(ByVal tabPrefix As String) As List(Of String)
        Try
            Dim dimensions As String = DataGridDimensions
            If Not String.IsNullOrEmpty(dimensions) AndAlso dimensions.Contains(".") Then
                Dim dimensionsList As String() = dimensions.Split(";")
                If Not IsNothing(dimensionsList) Then
                    Return dimensionsList.ToList().FindAll(Function(x) x.StartsWith(tabPrefix & "."))
                End If
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Failed to read DataGrid dimensions", True, True)
        End Try
        Return New List(Of String)
    End Function

    ''' <summary>
    ''' Replaces only this tab's entries and keeps the others. For example, existing "A.x;B.y" saved
    ''' for "A" with ["A.z"] becomes "B.y;A.z". The result is True once saveConfig returns. If it
    ''' throws, the error is logged and the result is False, but DataGridDimensions has already
    ''' changed in memory.
    ''' </summary>
    Public Shared Function saveDataGridDimensions(ByVal tabPrefix As String, ByVal dimensions As List(Of String)) As Boolean
        Try
            Dim existingDims As String = DataGridDimensions
            Dim dimensionsList As List(Of String)
            If String.IsNullOrEmpty(existingDims) Then
                dimensionsList = New List(Of String)
            Else
                dimensionsList = existingDims.Split(";").ToList
            End If

            Dim newDims As List(Of String)
            If Not IsNothing(dimensionsList) Then
                newDims = dimensionsList.ToList().FindAll(Function(x) Not x.StartsWith(tabPrefix & "."))
                ' The added entries are appended as given, without checking that they carry
                ' tabPrefix.
                newDims.AddRange(dimensions)
            Else
                newDims = dimensions
            End If

            DataGridDimensions = String.Join(";", newDims)
            ConfigManager.saveConfig(GetType(GalveToConfig))
            Return True
        Catch ex As Exception
            LogManager.logError(ex, "Failed to save DataGridDimensions", True, True)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Because the string is passed ByRef, the caller's variable receives the shortened value too.
    ''' </summary>
    Public Shared Sub saveLastTabs(ByRef newLastTabs As String)

        Try
            If newLastTabs.Contains(ACLs.ACLResource.TagResource.AutoUpdater.ToString()) Then
                ' Remove from the first occurrence cuts the tag and everything after it. For
                ' example, "Main;AutoUpdater;Stock" becomes "Main;".
                newLastTabs = newLastTabs.Remove(newLastTabs.IndexOf(ACLs.ACLResource.TagResource.AutoUpdater.ToString()))
            End If
            ' This runs on the already shortened string, so whichever updater tag appears first
            ' ends the string.
            If newLastTabs.Contains(ACLs.ACLResource.TagResource.ManualUpdater.ToString()) Then
                newLastTabs = newLastTabs.Remove(newLastTabs.IndexOf(ACLs.ACLResource.TagResource.ManualUpdater.ToString()))
            End If

            ' Saving happens only when the value changed, so an unchanged tab list causes no
            ' write.
            If LastTabs <> newLastTabs Then
                LastTabs = newLastTabs
                ConfigManager.saveConfig(GetType(GalveToConfig))
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Failed to save last tabs.", True, True)
        End Try

    End Sub

End Class
End Namespace
