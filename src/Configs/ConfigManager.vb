Imports System.Globalization
Imports System.IO
Imports System.Reflection

Namespace Configs
    ''' <summary>
    ''' Keeps the settings of each config class (a class implementing IConfig whose Shared property
    ''' RootNameSpace names its namespace, e.g. GalveToConfig for "GalveTo"). A config is stored as a
    ''' plain XML file named after the class's TableName ("GalveToSettings.xml"); every writable
    ''' Shared property is one element holding its value. The file shipped with the program lies next
    ''' to GalveTo.exe; saving writes the user's copy in %APPDATA%\GalveTo, which is read instead of
    ''' the shipped file from then on.
    ''' </summary>
    Public Class ConfigManager

        Private Shared ReadOnly configs As New Dictionary(Of String, IConfig)(StringComparer.OrdinalIgnoreCase)
        Private Shared ReadOnly configLock As New Object
        Private Shared ReadOnly userConfigFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "GalveTo")
        Private Const autoSelectedMandatorFile As String = "AutoSelectedMandator.txt"

        ''' <summary>
        ''' A mandator is one root namespace with its own config; IsSelected marks the one chosen to
        ''' be selected automatically (windowMandatorSelection).
        ''' </summary>
        Public Class MandatorConfig
            Public Property Name As String
            Public Property IsSelected As Boolean
        End Class

        ''' <summary>
        ''' One entry per config class, the stored automatic choice marked as selected.
        ''' </summary>
        Public Shared Function getMandatorList() As List(Of MandatorConfig)
            Dim autoSelected As String = ""
            Dim autoFile As String = Path.Combine(userConfigFolder, autoSelectedMandatorFile)
            If File.Exists(autoFile) Then autoSelected = File.ReadAllText(autoFile).Trim
            Dim list As New List(Of MandatorConfig)
            For Each configType As Type In configTypes()
                Dim name As String = CStr(getSharedValue(configType, "RootNameSpace"))
                list.Add(New MandatorConfig With {.Name = name, .IsSelected = String.Equals(name, autoSelected, StringComparison.OrdinalIgnoreCase)})
            Next
            Return list
        End Function

        ''' <summary>
        ''' Loads the settings of the chosen mandator (its root namespace's config).
        ''' </summary>
        Public Shared Sub setMandator(ByVal name As String)
            getConfig(name)
        End Sub

        ''' <summary>
        ''' Remembers the mandator to select automatically next time; "" forgets the choice.
        ''' </summary>
        Public Shared Sub setAutoSelectedMandator(ByVal name As String)
            Try
                Directory.CreateDirectory(userConfigFolder)
                File.WriteAllText(Path.Combine(userConfigFolder, autoSelectedMandatorFile), If(name, ""))
            Catch ex As Exception
                LogManager.logError(ex, "Der automatisch gewählte Mandant konnte nicht gespeichert werden.", True, True)
            End Try
        End Sub

        ''' <summary>
        ''' Returns the config of the namespace, loading its stored values into the config class's
        ''' Shared properties on first use. An empty namespace means GalveTo; an unknown one gives
        ''' Nothing.
        ''' </summary>
        Public Shared Function getConfig(ByVal rootNameSpace As String) As IConfig
            If String.IsNullOrEmpty(rootNameSpace) Then rootNameSpace = GalveToConfig.RootNameSpace
            SyncLock configLock
                If Not configs.ContainsKey(rootNameSpace) Then loadConfig(rootNameSpace, False)
                If configs.ContainsKey(rootNameSpace) Then Return configs(rootNameSpace)
            End SyncLock
            Return Nothing
        End Function

        ''' <summary>
        ''' Reads the stored values of the namespace's config; with force also when already loaded.
        ''' False when there is no config class or no settings file (the defaults stay then).
        ''' </summary>
        Public Shared Function loadConfig(ByVal rootNameSpace As String, ByVal force As Boolean) As Boolean
            Try
                SyncLock configLock
                    Dim configType As Type = configTypes().Find(Function(t) String.Equals(CStr(getSharedValue(t, "RootNameSpace")), rootNameSpace, StringComparison.OrdinalIgnoreCase))
                    If IsNothing(configType) Then
                        LogManager.logError(Nothing, "Es gibt keine Konfiguration für den Namespace '" & rootNameSpace & "'.", False, True)
                        Return False
                    End If
                    ' Reading RootNameSpace above may already have run the class's Shared Sub New,
                    ' which loads the config itself.
                    If configs.ContainsKey(rootNameSpace) AndAlso Not force Then Return True

                    Dim loaded As Boolean = False
                    Dim fileName As String = settingsFilePath(configType)
                    If Not File.Exists(fileName) Then fileName = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Path.GetFileName(fileName))
                    If File.Exists(fileName) Then
                        For Each element As XElement In XDocument.Load(fileName).Root.Elements
                            Dim prop As PropertyInfo = configType.GetProperty(element.Name.LocalName, BindingFlags.Public Or BindingFlags.Static)
                            If Not IsNothing(prop) AndAlso prop.CanWrite Then
                                ' An unreadable value (e.g. edited by hand) keeps its default; the other values still load.
                                Try
                                    If prop.PropertyType.IsEnum Then
                                        prop.SetValue(Nothing, [Enum].Parse(prop.PropertyType, element.Value))
                                    Else
                                        prop.SetValue(Nothing, Convert.ChangeType(element.Value, prop.PropertyType, CultureInfo.InvariantCulture))
                                    End If
                                Catch ex As Exception
                                    LogManager.logError(ex, "Ungültiger Wert '" & element.Value & "' für " & element.Name.LocalName & " in " & fileName & ".", True, True)
                                End Try
                            End If
                        Next
                        loaded = True
                        LogManager.logDebug("Konfiguration '" & rootNameSpace & "' geladen aus " & fileName, True, Nothing)
                    Else
                        LogManager.logError(Nothing, "Keine Konfigurationsdatei für '" & rootNameSpace & "' gefunden, die Standardwerte werden verwendet.", False, True)
                    End If
                    configs(rootNameSpace) = CType(Activator.CreateInstance(configType), IConfig)
                    Return loaded
                End SyncLock
            Catch ex As Exception
                LogManager.logError(ex, "Die Konfiguration '" & rootNameSpace & "' konnte nicht geladen werden.", True, True)
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Writes the writable Shared properties of the config class into the user's settings file.
        ''' </summary>
        Public Shared Function saveConfig(ByVal configType As Type) As Boolean
            Try
                Dim fileName As String = settingsFilePath(configType)
                Dim root As New XElement(Path.GetFileNameWithoutExtension(fileName))
                For Each prop As PropertyInfo In configType.GetProperties(BindingFlags.Public Or BindingFlags.Static)
                    If prop.CanRead AndAlso prop.CanWrite AndAlso prop.GetIndexParameters.Length = 0 Then
                        ' A site taken from the network at start is not written back: "0 = from the network" stays.
                        Dim value As Object = If(configType Is GetType(GalveToConfig) AndAlso prop.Name = "SiteID" AndAlso GalveToConfig.siteFromNetwork, 0, prop.GetValue(Nothing))
                        root.Add(New XElement(prop.Name, Convert.ToString(value, CultureInfo.InvariantCulture)))
                    End If
                Next
                SyncLock configLock
                    Directory.CreateDirectory(userConfigFolder)
                    Call New XDocument(root).Save(fileName)
                End SyncLock
                Return True
            Catch ex As Exception
                LogManager.logError(ex, "Die Konfiguration konnte nicht gespeichert werden.", True, True)
            End Try
            Return False
        End Function

        Private Shared Function configTypes() As List(Of Type)
            Dim types As IEnumerable(Of Type)
            Try
                types = GetType(ConfigManager).Assembly.GetTypes
            Catch ex As ReflectionTypeLoadException
                ' Where some types cannot be loaded (e.g. without WPF) the loadable ones still count.
                types = ex.Types.Where(Function(t) Not IsNothing(t))
            End Try
            Return types.Where(Function(t) isConfigType(t)).ToList
        End Function

        Private Shared Function isConfigType(ByVal t As Type) As Boolean
            Try
                Return t.IsClass AndAlso Not t.IsAbstract AndAlso GetType(IConfig).IsAssignableFrom(t)
            Catch
                Return False
            End Try
        End Function

        Private Shared Function getSharedValue(ByVal configType As Type, ByVal propertyName As String) As Object
            Dim prop As PropertyInfo = configType.GetProperty(propertyName, BindingFlags.Public Or BindingFlags.Static)
            Return If(IsNothing(prop), Nothing, prop.GetValue(Nothing))
        End Function

        ''' <summary>
        ''' The user's settings file: %APPDATA%\GalveTo\[TableName].xml.
        ''' </summary>
        Private Shared Function settingsFilePath(ByVal configType As Type) As String
            Dim tableName As String = CStr(getSharedValue(configType, "TableName"))
            If String.IsNullOrEmpty(tableName) Then tableName = configType.Name
            Return Path.Combine(userConfigFolder, tableName & ".xml")
        End Function

    End Class
End Namespace
