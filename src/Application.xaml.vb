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

   End Sub

End Class
