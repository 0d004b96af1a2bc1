Imports System.Threading
Imports System.Windows

Class Application
   ''' <summary>
   ''' Kept in a field so the mutex stays referenced while the app runs.
   ''' </summary>
   Private mut As Mutex

   Private Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup

      Dim isSingle As Boolean

      mut = New Mutex(True, "GalveToMain", isSingle)
      If Not isSingle Then
         MessageBox.Show("GalveTo ist bereits gestartet.", "Programm kann nicht gestartet werden.",
                           MessageBoxButton.OK, MessageBoxImage.Exclamation)

         ' Exits before the startup window opens.
         Environment.Exit(0)

      End If

      ' Dialogs shown before the main window must not end the application when they close;
      ' frmBDEMain sets the mode back when it becomes the main window.
      Me.ShutdownMode = ShutdownMode.OnExplicitShutdown

      Dim mandators As List(Of Configs.ConfigManager.MandatorConfig) = StartSequence.loadSettings()
      If Not IsNothing(mandators) AndAlso mandators.Count > 1 Then
         Dim mandatorSelection As New windowMandatorSelection(mandators)
         mandatorSelection.ShowDialog()
         If mandatorSelection.result <> MessageBoxResult.OK Then
            ' Without this the StartupUri window still opens, and closing it saves an empty LastTabs.
            Me.StartupUri = Nothing
            Me.Shutdown()
            Return
         End If
         StartSequence.selectMandator(mandatorSelection.SelectedMandator)
      End If

      StartSequence.setSite()

      Dim waitScreen As New windowWaitScreen
      Dim showProgress As DBs.DataBaseManager.progressMessageEventEventHandler =
         Sub(ByRef msg As DBs.DataBaseManager.ProgressMessage)
            waitScreen.updateProgressMinor(msg.message, msg.current, msg.total)
            ' Lets the wait screen draw while the database loads on this thread.
            waitScreen.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Background, New Action(Sub()
                                                                                                End Sub))
         End Sub
      AddHandler DBs.DataBaseManager.progressMessageEvent, showProgress
      waitScreen.Show()
      StartSequence.initialiseDataBase()
      RemoveHandler DBs.DataBaseManager.progressMessageEvent, showProgress
      waitScreen.Close()

      StartSequence.initialiseACL()

   End Sub

End Class
