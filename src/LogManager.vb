Imports System.IO

''' <summary>
''' Writes the program's log: one file per day, %LOCALAPPDATA%\GalveTo\Log\GalveTo_yyyy-MM-dd.log.
''' Every method is reachable unqualified. showMessageBox decides whether the user also sees the
''' message (in a message box; for logInfo in a short notice); writeToLogFile whether the line goes
''' into the log file. Debug lines
''' are written only while debug logging is on (GalveToConfig.logDebug or DataBaseManager.logDebug),
''' access debug lines only while GalveToConfig.LogACLDebug is on.
''' </summary>
Public Module LogManager

    Private ReadOnly logLock As New Object
    Private ReadOnly logFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "GalveTo", "Log")

    Public Sub logError(ByVal ex As Exception, ByVal message As String, Optional ByVal showMessageBox As Boolean = False, Optional ByVal writeToLogFile As Boolean = True)
        If writeToLogFile Then writeLine("ERROR", message & If(IsNothing(ex), "", Environment.NewLine & ex.ToString))
        If showMessageBox Then showBox(message & If(IsNothing(ex), "", Environment.NewLine & ex.Message), "Fehler", 2)
    End Sub

    Public Sub logFatalError(ByVal ex As Exception, ByVal message As String, Optional ByVal showMessageBox As Boolean = True)
        writeLine("FATAL", message & If(IsNothing(ex), "", Environment.NewLine & ex.ToString))
        If showMessageBox Then showBox(message & If(IsNothing(ex), "", Environment.NewLine & ex.Message), "Schwerer Fehler", 2)
    End Sub

    ''' <summary>
    ''' Infos come after every load and action, even from SelectionChanged of the plate grids ("n Platten
    ''' ausgewählt."), so the user sees them in a small notice in the corner of the screen that takes no
    ''' focus and goes away by itself, not in a message box to be confirmed.
    ''' </summary>
    Public Sub logInfo(ByVal message As String, Optional ByVal showMessageBox As Boolean = False, Optional ByVal writeToLogFile As Boolean = True)
        If writeToLogFile Then writeLine("INFO", message)
        If showMessageBox Then showInfo(message)
    End Sub

    Public Sub logInfoMessageBox(ByVal message As String, Optional ByVal caption As String = "Info", Optional ByVal showMessageBox As Boolean = True, Optional ByVal writeToLogFile As Boolean = True)
        If writeToLogFile Then writeLine("INFO", caption & ": " & message)
        If showMessageBox Then showBox(message, caption, 0)
    End Sub

    Public Sub logDebug(ByVal message As String, Optional ByVal writeToLogFile As Boolean = True, Optional ByVal sender As Object = Nothing)
        If writeToLogFile AndAlso (Configs.GalveToConfig.logDebug OrElse DBs.DataBaseManager.logDebug) Then
            writeLine("DEBUG", If(IsNothing(sender), "", sender.GetType.Name & ": ") & message)
        End If
    End Sub

    Public Sub logAccessDebug(ByVal message As String, Optional ByVal writeToLogFile As Boolean = True, Optional ByVal sender As Object = Nothing)
        If writeToLogFile AndAlso Configs.GalveToConfig.LogACLDebug Then
            writeLine("ACCESS", If(IsNothing(sender), "", sender.GetType.Name & ": ") & message)
        End If
    End Sub

    Public Sub logAccessDenied(ByVal ex As UnauthorizedAccessException, ByVal message As String, Optional ByVal showMessageBox As Boolean = True)
        writeLine("DENIED", Environment.UserName & ": " & message & If(IsNothing(ex), "", Environment.NewLine & ex.ToString))
        If showMessageBox Then showBox(message, "Zugriff verweigert", 1)
    End Sub

    Private Sub writeLine(ByVal level As String, ByVal message As String)
        Try
            SyncLock logLock
                Directory.CreateDirectory(logFolder)
                File.AppendAllText(Path.Combine(logFolder, "GalveTo_" & DateTime.Now.ToString("yyyy-MM-dd") & ".log"),
                                   DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & " [" & level & "] " & message & Environment.NewLine)
            End SyncLock
            Debug.WriteLine(level & ": " & message)
        Catch
            ' A log that cannot be written must not stop the program.
        End Try
    End Sub

    ''' <summary>
    ''' kind: 0 information, 1 warning, 2 error. The WPF part is a method of its own, so that logging
    ''' also works where WPF cannot be loaded (the message box is then left out).
    ''' </summary>
    Private Sub showBox(ByVal message As String, ByVal caption As String, ByVal kind As Integer)
        Try
            showWpfMessageBox(message, caption, kind)
        Catch
        End Try
    End Sub

    Private Sub showInfo(ByVal message As String)
        Try
            showWpfInfo(message)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' The notice window (Object, so that the module needs no WPF); closed after 4 seconds.
    ''' </summary>
    Private infoNotice As Object

    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)>
    Private Sub showWpfInfo(ByVal message As String)
        If IsNothing(Application.Current) Then Return
        If Not Application.Current.Dispatcher.CheckAccess Then
            Application.Current.Dispatcher.BeginInvoke(Sub() showInfo(message))
            Return
        End If
        Dim notice As Window = TryCast(infoNotice, Window)
        If IsNothing(notice) Then
            notice = New Window With {.WindowStyle = WindowStyle.None, .ResizeMode = ResizeMode.NoResize, .ShowActivated = False, .Topmost = True,
                                      .ShowInTaskbar = False, .SizeToContent = SizeToContent.WidthAndHeight,
                                      .Content = New TextBlock With {.Margin = New Thickness(12), .MaxWidth = 400, .TextWrapping = TextWrapping.Wrap}}
            If Not IsNothing(Application.Current.MainWindow) AndAlso Application.Current.MainWindow.IsVisible Then notice.Owner = Application.Current.MainWindow
            Dim timer As New Threading.DispatcherTimer With {.Interval = TimeSpan.FromSeconds(4), .Tag = notice}
            AddHandler timer.Tick, Sub(sender As Object, e As EventArgs)
                                       CType(sender, Threading.DispatcherTimer).Stop()
                                       infoNotice = Nothing
                                       notice.Close()
                                   End Sub
            notice.Tag = timer
            infoNotice = notice
        End If
        CType(notice.Content, TextBlock).Text = message
        notice.Show()
        notice.Left = SystemParameters.WorkArea.Right - notice.ActualWidth - 10
        notice.Top = SystemParameters.WorkArea.Bottom - notice.ActualHeight - 10
        CType(notice.Tag, Threading.DispatcherTimer).Stop()
        CType(notice.Tag, Threading.DispatcherTimer).Start()
    End Sub

    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)>
    Private Sub showWpfMessageBox(ByVal message As String, ByVal caption As String, ByVal kind As Integer)
        Dim image As MessageBoxImage = If(kind = 2, MessageBoxImage.Error, If(kind = 1, MessageBoxImage.Warning, MessageBoxImage.Information))
        If Not IsNothing(Application.Current) AndAlso Not Application.Current.Dispatcher.CheckAccess Then
            Application.Current.Dispatcher.Invoke(Sub() MessageBox.Show(message, caption, MessageBoxButton.OK, image))
        Else
            MessageBox.Show(message, caption, MessageBoxButton.OK, image)
        End If
    End Sub

End Module
