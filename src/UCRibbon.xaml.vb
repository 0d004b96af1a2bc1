' Runtime ribbon control that hides its application menu, recolors itself from a design choice and
' indexes its tabs by their comma-separated Tag strings. RibbonTabs builds that index from Items
' on the first read where it is still empty, and then keeps returning the same dictionary;
' GetRibbonTabsByTag and hideRibbonTabs both go through it. Clicks on tagged buttons are passed on
' to subscribers, and context-menu handlers find the tag of the element the menu opened on. A
' toggle button writes the dashboard setting to configuration and saves it.
Imports System.Windows
Imports System.Windows.Controls.Ribbon
Imports System.Windows.Media

Public Class UCRibbon
    REM https://www.codeproject.com/articles/384813/structure-of-wpf-ribbon-part-ribbon-items

    Public Delegate Sub RibbonButtonClickRequestedEventHandler(ByVal sender As Object, ByVal e As RoutedEventArgs)
    Public Event RibbonButtonClickRequested As RibbonButtonClickRequestedEventHandler

    Public Enum RibbonColoring
        Gray
        Green
        Orange
    End Enum

    Private _ribbonDesign As RibbonColoring = RibbonColoring.Gray
    ''' <summary>
    ''' Setting the property always stores the value, but only Green replaces the brushes; Gray and
    ''' Orange keep whatever Background and BorderBrush already hold.
    ''' </summary>
    Public Property RibbonDesign() As RibbonColoring
        Get
            Return _ribbonDesign
        End Get
        Set(value As RibbonColoring)
            _ribbonDesign = value
            Dim bc As New BrushConverter
            Select Case value
                Case RibbonColoring.Green
                    ' BrushConverter reads these as ARGB hex, so the leading FF means fully
                    ' opaque.
                    Background = bc.ConvertFrom("#FF9DEB7C")
                    BorderBrush = bc.ConvertFrom("#FFA5E194")
            End Select
        End Set
    End Property

    Public Delegate Sub QuickAccessMenuClickRequestedEventHandler(ByVal tag As String)
    Public Event QuickAccessMenuClickRequested As QuickAccessMenuClickRequestedEventHandler

    ''' <summary>
    ''' Each key is one tag segment, so a tab tagged "A,B" sits in both the "A" list and the "B"
    ''' list.
    ''' </summary>
    Private ribbonTabDictionary As New Dictionary(Of String, List(Of RibbonTabDranoLor))
    Private CTIWindow As New Window

    Public Sub New()

        Try
            ' Inside the designer the component is not initialized, so none of this runs there;
            ' any failure is logged instead of thrown.
            If Not ComponentModel.DesignerProperties.GetIsInDesignMode(Me) Then
                Me.InitializeComponent()

                RibbonAppMenu.Visibility = Visibility.Collapsed
                RibbonAppMenu.IsEnabled = False

            End If
        Catch ex As Exception
            LogManager.logError(ex, "Error initialising ribbon.", True, True)
        End Try

    End Sub

    Private Sub initELOButtons(Optional ByRef firstrun As Boolean = False)

    End Sub

#Region "Ribbontabs"

    Public ReadOnly Property DefaultRibbonTab As RibbonTabDranoLor
        Get
            Return RibbonTabLastResort
        End Get
    End Property
    Public Function GetRibbonTabsByTag(Tag As String) As List(Of RibbonTabDranoLor)
        Try
            ' The match ignores case through ToUpper, and the first matching key in sorted order
            ' wins. When no key matches, FirstOrDefault returns Nothing, not an empty list. The
            ' empty list comes only from the Catch path, for example when Tag is Nothing and at
            ' least one key exists.
            Return RibbonTabs.OrderBy(Function(kvp) kvp.Key).Where(Function(kvp) kvp.Key.ToUpper() = Tag.ToUpper()).Select(Function(kvp) kvp.Value).FirstOrDefault()
        Catch ex As Exception
            LogManager.logError(ex, "Error happened", True, True)
        End Try
        Return New List(Of RibbonTabDranoLor)
    End Function
    Public ReadOnly Property RibbonTabs() As Dictionary(Of String, List(Of RibbonTabDranoLor))
        Get

            ' The index is built only while it is empty. Tabs added afterwards are never indexed,
            ' and if no tab has a tag the scan repeats on every read.
            If ribbonTabDictionary.Count = 0 Then
                For Each item In Me.Items
                    Dim tab = TryCast(item, RibbonTabDranoLor)

                    If Not IsNothing(tab) AndAlso Not String.IsNullOrEmpty(tab.Tag) Then
                        Dim tagString As String = DirectCast(tab.Tag, String)

                        ' For example, "Start,Admin" adds the tab under "Start" and under "Admin".
                        ' Split does not trim, so "Start, Admin" gives the key " Admin". Continue
                        ' For stops the whole string from also becoming a key.
                        If tagString.Contains(",") Then
                            Dim tagList = tagString.Split(","c).ToList
                            For Each subtag In tagList
                                If ribbonTabDictionary.ContainsKey(subtag) Then
                                    ribbonTabDictionary(subtag).Add(tab)
                                Else
                                    ribbonTabDictionary.Add(subtag, New List(Of RibbonTabDranoLor) From {tab})
                                End If
                            Next
                            Continue For
                        End If


                        If ribbonTabDictionary.ContainsKey(tagString) Then
                            ribbonTabDictionary(tagString).Add(tab)
                        Else
                            ribbonTabDictionary.Add(tagString, New List(Of RibbonTabDranoLor) From {tab})
                        End If
                    End If
                Next
            End If
            Return ribbonTabDictionary
        End Get
    End Property

    Public Sub hideRibbonTabs()
        ' Tabs without a tag are not in the index, so they stay visible.
        For Each tabList In RibbonTabs.Values
            For Each ribtab In tabList
                ribtab.Visibility = Visibility.Collapsed
            Next
        Next
    End Sub

#End Region

#Region "QuickAccessToolBars"

    Public Property ShowQuickAccessToolBar As Boolean
        Get
            ' Any binding reads False, whatever value was assigned.
            Return False
        End Get
        Set(value As Boolean)
        End Set
        'muss rein, sonst wird die QAT oben links immer angezeigt..
    End Property
    Public ReadOnly Property DranolorRibbonMenu As Ribbon
        Get
            Return Me
        End Get
    End Property

#Region "Add/remove QAT"
    Private Sub ContextMenuAddQAT_Click(sender As Object, e As RoutedEventArgs)

        Dim tag As String = GetTagFromContextMenu(e)
        If String.IsNullOrEmpty(tag) Then
            Exit Sub
        End If
    End Sub

    Private Sub ContextMenuDelQAT_Click(sender As Object, e As RoutedEventArgs)

        Dim tag As String = GetTagFromContextMenu(e)
        If String.IsNullOrEmpty(tag) Then
            Exit Sub
        End If
    End Sub

    Private Sub RibbonButton_clicked(sender As Object, e As RoutedEventArgs)
        If Not IsNothing(sender) Then
            ' Untagged buttons are skipped. The sender is passed on unchanged, so subscribers read
            ' the tag from it.
            If sender.tag <> "" Then
                RaiseEvent RibbonButtonClickRequested(sender, e)
            End If
        End If

    End Sub

    Public Shared Function GetTagFromContextMenu(ByRef e As System.Windows.RoutedEventArgs) As String

        Try
            ' The checks compare exact types, so derived menu items, menus or other targets fall
            ' through and yield "". Any exception, such as a missing PlacementTarget, is logged
            ' and also yields "".
            If e.Source.[GetType]() Is GetType(System.Windows.Controls.MenuItem) Then
                Dim menIt As System.Windows.Controls.MenuItem = DirectCast(e.Source, System.Windows.Controls.MenuItem)

                If menIt.Parent.[GetType]() Is GetType(System.Windows.Controls.ContextMenu) Then
                    Dim cont As System.Windows.Controls.ContextMenu = DirectCast(menIt.Parent, System.Windows.Controls.ContextMenu)

                    Select Case cont.PlacementTarget.[GetType]()
                        Case GetType(System.Windows.Controls.Ribbon.RibbonButton)
                            Return DirectCast(cont.PlacementTarget, System.Windows.Controls.Ribbon.RibbonButton).Tag
                        Case GetType(System.Windows.Controls.TabItem)
                            Return DirectCast(cont.PlacementTarget, System.Windows.Controls.TabItem).Tag
                        Case GetType(System.Windows.Controls.Button)
                            Return DirectCast(cont.PlacementTarget, System.Windows.Controls.Button).Tag
                    End Select
                End If
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Tag for context menu could not be detected. ", True, True)
        End Try
        Return ""
    End Function

#End Region

#End Region


    Private Sub rbbtnDashboardChangeAuto_toggled() Handles rbbtnDashboardChangeAuto.Checked, rbbtnDashboardChangeAuto.Unchecked
        ' Returning early when the stored value already matches means that setting IsChecked to
        ' the saved value does not save the config again.
        If Configs.GalveToConfig.ShowDashboard = rbbtnDashboardChangeAuto.IsChecked Then
            Exit Sub
        End If

        Configs.GalveToConfig.ShowDashboard = rbbtnDashboardChangeAuto.IsChecked
        Configs.ConfigManager.saveConfig(GetType(Configs.GalveToConfig))
    End Sub

    Private Delegate Sub InWrongThreadDelegate()


End Class
