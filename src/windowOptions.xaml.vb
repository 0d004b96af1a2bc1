' Hosts a settings user control, built at run time from a type derived from BaseConfigUserControl,
' inside an options window. The typed constructor creates the control, stores it in configUC and
' places it in the grid through displayConfig. OK closes only when saveConfig returns True, while
' Cancel calls reloadConfig and then always closes. The parameterless constructor leaves configUC
' Nothing, so both buttons just close the window.
Imports System.Windows
Imports GalveTo.Configs

Public Class windowOptions

#Region "Fields"

    Private _configUC As BaseConfigUserControl
    Private RootNameSpace As String = GalveToConfig.RootNameSpace

#End Region

#Region "Properties"

    Private Property configUC As BaseConfigUserControl
        Get
            Return _configUC
        End Get
        Set(ByVal value As BaseConfigUserControl)
            _configUC = value
        End Set
    End Property

#End Region

#Region "Constructors"

    Private Sub Me_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded

    End Sub

    Public Sub New(Optional ByVal showDefaultConfigMessage As Boolean = False)

        InitializeComponent()

        If Not showDefaultConfigMessage Then
            lblDefaultConfigLoaded.Visibility = Visibility.Collapsed
        End If

    End Sub

    Public Sub New(ByVal confUserControlType As Type, ByVal RootNameSpace As String, Optional ByVal showDefaultConfigMessage As Boolean = False)

        InitializeComponent()

        ' A Nothing type, or one not derived from BaseConfigUserControl, throws here before any
        ' control is created.
        If Not IsNothing(confUserControlType) AndAlso GetType(BaseConfigUserControl).IsAssignableFrom(confUserControlType) Then
            ' CreateInstance needs a public parameterless constructor on the type.
            Dim configUserControl As BaseConfigUserControl = CType(Activator.CreateInstance(confUserControlType), BaseConfigUserControl)
            Me.RootNameSpace = RootNameSpace
            configUC = configUserControl
        Else
            Throw New Exception("Unknown config UserControl Type.")
        End If

        If Not showDefaultConfigMessage Then
            lblDefaultConfigLoaded.Visibility = Visibility.Collapsed
        End If

        displayConfig()

    End Sub

#End Region

#Region "Methods"

    Private Sub displayConfig()

        Try
            ' The grid's content is replaced only when it is empty or its first child is already a
            ' config control; otherwise nothing is added.
            If gridConfigUserControl.Children.Count = 0 OrElse GetType(BaseConfigUserControl).IsAssignableFrom(gridConfigUserControl.Children(0).GetType()) Then
                gridConfigUserControl.Children.Clear()
                gridConfigUserControl.Children.Add(configUC)
            End If

        Catch ex As Exception

            ' A failure is only shown in a message box, and the window stays open without a hosted
            ' control.
            MessageBox.Show("Could not display config: Failed to load config User Control")

        End Try

    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        ' The window stays open when the config control could not save.
        If IsNothing(configUC) OrElse configUC.saveConfig() Then Me.Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        If Not IsNothing(configUC) Then configUC.reloadConfig()
        Me.Close()
    End Sub

#End Region

End Class
