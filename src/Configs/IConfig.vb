Namespace Configs
    ''' <summary>
    ''' The values every config class (e.g. GalveToConfig) exposes to code that only knows its root
    ''' namespace. ConfigManager.getConfig returns the config of a namespace through this interface.
    ''' </summary>
    Public Interface IConfig
        ReadOnly Property IRootNameSpace As String
        ReadOnly Property ITableName As String
        ReadOnly Property IisDefaultConfig As Boolean
        ReadOnly Property IConnectionString As String
        ReadOnly Property IWiWaConnectionString As String
        ReadOnly Property ILogDebug As Boolean
        ReadOnly Property ILogACLDebug As Boolean
    End Interface
End Namespace
