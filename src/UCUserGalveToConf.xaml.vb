' Configuration page for GalveToConfig's two connection strings. Loaded fills the two connection
' dialogs from the config, and saveConfig copies their values back and saves the config type
' through ConfigManager.
Imports System.Windows.Controls
Imports System.Windows
Imports GalveTo.Configs


Public Class UCUserGalveToConf
    Inherits BaseConfigUserControl
    
    ''' <summary>
    ''' Read from GalveToConfig when the control is constructed.
    ''' </summary>
    Public Overrides ReadOnly Property rootNameSpace As String = GalveToConfig.RootNameSpace
    
    Public Sub New()
        Me.InitializeComponent()
    End Sub

    ''' <summary>
    ''' Loaded can fire each time the control re-enters the visual tree, and each time it resets
    ''' both dialogs to the stored values.
    ''' </summary>
    Private Sub Me_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        BDEConnectionDialog.caption = "Verbindung zur GalveTo-Datenbank"
        BDEConnectionDialog.connectionString = GalveToConfig.ConnectionString
        DranoLorConnectionDialog.caption = "Verbindung zur WiWa-Datenbank"
        DranoLorConnectionDialog.connectionString = GalveToConfig.WiWaConnectionString
    End Sub

    Public Overrides Function saveConfig() As Boolean
        ' Any save marks the config as no longer the default one.
        If GalveToConfig.isDefaultConfig Then
            GalveToConfig.isDefaultConfig = False
        End If
        GalveToConfig.ConnectionString = BDEConnectionDialog.connectionString
        GalveToConfig.WiWaConnectionString = DranoLorConnectionDialog.connectionString
        Return ConfigManager.saveConfig(GetType(GalveToConfig))
    End Function

    Public Overrides Function reloadConfig() As Boolean
        Return ConfigManager.loadConfig(Me.rootNameSpace, True)
    End Function

    Public Overrides Function beginEditConfig() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Child controls inherit IsEnabled from GridEditMode, so this one switch locks or unlocks the
    ''' whole editing area.
    ''' </summary>
    Public Overrides Sub toggleEditMode(enabled As Boolean)
        Me.GridEditMode.IsEnabled = enabled
    End Sub

End Class
