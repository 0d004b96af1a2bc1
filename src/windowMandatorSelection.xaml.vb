Imports System.ComponentModel
Imports System.Drawing
Imports System.Threading
Imports System.Timers
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Interop
Imports GalveTo.Configs

''' <summary>
''' Dialog for choosing the mandator. A remembered choice is confirmed automatically after 6
''' seconds, otherwise after 30. Callers read result and SelectedMandator once it has closed.
''' </summary>
Public Class windowMandatorSelection

#Region "Fields"

    ''' <summary>
    ''' Elapsed fires on a thread-pool thread, not the UI thread, which is why handleTimerEvent
    ''' marshals itself onto the dispatcher.
    ''' </summary>
    Private WithEvents tmeEverySecond As New System.Timers.Timer With {.Interval = 1000}
    Private tmeDisplayCountdown As TimeSpan
    Private _initialIsChecked As Boolean = False
    Private _initialSelected As String = ""
    Private _result As MessageBoxResult

#End Region

#Region "Constructor"

    Public Sub New(ByVal mandatorList As List(Of configManager.MandatorConfig), Optional ByVal enableTimer As Boolean = True)

        InitializeComponent()

        'Add available mandators as ItemsSource to this list box
        lboxMandators.ItemsSource = mandatorList

        'Set selected index to item which's autoselected equals true
        Dim autoSelected As ConfigManager.MandatorConfig = mandatorList.Find(Function(x) x.IsSelected)

        If Not IsNothing(autoSelected) Then
            ' The first tick shows 00:00:05, and the sixth tick reaches zero and commits.
            tmeDisplayCountdown = New TimeSpan(0, 0, 6)

            lboxMandators.SelectedItem = autoSelected

            'Sets the autostart Checkbox to checked if 
            chkAutoSelectMandator.IsChecked = True
            _initialSelected = autoSelected.Name

        Else
            'Wenn bisher keine ID ausgewählt ist, so wollen wir dem Benutzer genug Zeit geben, sein ID in der datenbank zu suchen.
            tmeDisplayCountdown = New TimeSpan(0, 0, 30)

            lboxMandators.SelectedIndex = 0

        End If

        'Den initialen Wert speichern, damit nur bei Änderungen (z.B. Auswahl oder Auto) in die Config geschrieben wird.
        'Wenn der Timer abgelaufen ist, den Wert der Checkbox speichern.
        _initialIsChecked = chkAutoSelectMandator.IsChecked.Value

        ' With the timer disabled, only the buttons or a double-click close the dialog.
        If enableTimer Then
            tmeEverySecond.Start()
        End If

    End Sub

    Private Sub Me_Loaded() Handles Me.Loaded

        lboxMandators.Focus()

    End Sub

#End Region

#Region "Timer"

    Private Sub tmeEverySecond_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tmeEverySecond.Elapsed

        handleTimerEvent()

    End Sub

    Private Sub LboxMandators_Click() Handles lboxMandators.SelectionChanged

        ' Assigning Nothing to a WithEvents field detaches its Elapsed handler, so changing the
        ' selection ends the automatic commit. IsVisible keeps the selection made in the
        ' constructor from doing this.
        If Me.IsVisible AndAlso Not IsNothing(tmeEverySecond) Then
            tmeEverySecond = Nothing
        End If

    End Sub

    ''' <summary>
    ''' A double-click counts as OK.
    ''' </summary>
    Private Sub LboxMandators_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles lboxMandators.MouseDoubleClick

        BtnOK_Click(sender, e)

    End Sub

    Public Delegate Sub Delegate_handleTimerEvent()

    Private Sub handleTimerEvent()

        ' tbTime and Close must run on the UI thread, so timer calls are queued to the dispatcher.
        If Not System.Windows.Application.Current.Dispatcher.CheckAccess() Then

            Try
                Call System.Windows.Application.Current.
                        Dispatcher.BeginInvoke(New Delegate_handleTimerEvent(AddressOf handleTimerEvent))
            Catch ex As System.Threading.ThreadInterruptedException

            End Try

        Else

            tmeDisplayCountdown = tmeDisplayCountdown.Subtract(New TimeSpan(0, 0, 1))
            Me.tbTime.Text = tmeDisplayCountdown.ToString
            ' For countdowns under a minute, Seconds <= 0 is the same as reaching zero, e.g. 30
            ' ticks for the 30-second case.
            If tmeDisplayCountdown.Ticks <= 0 OrElse tmeDisplayCountdown.Seconds <= 0 Then

                If Not IsNothing(tmeEverySecond) Then
                    tmeEverySecond.Stop()
                End If

                'The timer was not canceled due to a mouse click or any other key press event.
                _result = MessageBoxResult.OK
                ' Running out of time counts as OK, just like pressing the button.
                commitSelection()

            End If

        End If

    End Sub

#End Region

#Region "properties"


    Public ReadOnly Property result() As MessageBoxResult
        Get
            Return _result
        End Get
    End Property

    Public ReadOnly Property SelectedMandator() As configManager.MandatorConfig
        Get
            Return lboxMandators.SelectedItem
        End Get
    End Property

#End Region

#Region "Buttons Click"


    Private Sub BtnOK_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOK.Click

        _result = MessageBoxResult.OK
        If Not IsNothing(tmeEverySecond) Then
            tmeEverySecond.Stop()
        End If

        commitSelection()

    End Sub

    Private Sub BtnCancel_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCancel.Click

        _result = MessageBoxResult.Cancel
        If Not IsNothing(tmeEverySecond) Then
            tmeEverySecond.Stop()
        End If

        ' Cancel also goes through commitSelection, so checkbox changes are saved here as well.
        commitSelection()

    End Sub

    Private Sub commitSelection()

        If Not IsNothing(lboxMandators.SelectedItem) AndAlso TypeOf lboxMandators.SelectedItem Is configManager.MandatorConfig Then

            Dim autoSelected As configManager.MandatorConfig = CType(lboxMandators.SelectedItem, configManager.MandatorConfig)

            'All unnecessary writes to the config file can be prevented if we check for changes to the selected Item

            If _initialIsChecked <> chkAutoSelectMandator.IsChecked OrElse _initialSelected <> autoSelected.Name Then

                ' Reached only when the checkbox state or the selected name differs from the start
                ' values. This avoids a config write when nothing changed. Unchecked stores an
                ' empty name instead of the selection.
                If chkAutoSelectMandator.IsChecked Then
                    configManager.setAutoSelectedMandator(autoSelected.Name)
                Else
                    configManager.setAutoSelectedMandator("")
                End If
            End If

        End If

        ' Always closes, even when nothing is selected.
        Me.Close()

    End Sub

#End Region


End Class
