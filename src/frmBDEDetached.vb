''' <summary>
''' Window of a detached tab page. It hands every request on to the main window; closing it puts
''' its pages back into the main window.
''' </summary>
Public Class frmBDEDetached
    Inherits Window
    Implements IfrmMain

    ''' <summary>
    ''' Every IfrmMain call on this window is forwarded to this main window, and closing this window
    ''' docks its pages back into it.
    ''' </summary>
    Private mainWindow As frmBDEMain
    ''' <summary>
    ''' Friend because frmBDEMain adds pages here when it detaches one and reads the pages when it
    ''' lists all open pages.
    ''' </summary>
    Friend tabCtrlDetached As New TabControl

    Public Sub New(mainWindow As frmBDEMain)
        Me.mainWindow = mainWindow
        Me.Width = 1000
        Me.Height = 700
        Me.Content = tabCtrlDetached
    End Sub

    Private Sub frmBDEDetached_Closing(sender As Object, e As ComponentModel.CancelEventArgs) Handles Me.Closing
        ' The pages are copied and then cleared so that each page has no parent when dockTabItem
        ' moves it. A TabItem can sit in only one TabControl, and a page without a parent keeps
        ' moveTabItem from closing this window again while it is already closing.
        Dim pages As List(Of TabItem) = tabCtrlDetached.Items.OfType(Of TabItem)().ToList()
        tabCtrlDetached.Items.Clear()
        For Each tabPage As TabItem In pages
            mainWindow.dockTabItem(tabPage)
        Next
    End Sub

    Public Function OpenTabPage(objectToOpen As BaseClassData, tag As String) As Boolean Implements IfrmMain.OpenTabPage
        Return mainWindow.OpenTabPage(objectToOpen, tag)
    End Function

    Public Function CreateTabContent(tag As String, Optional objectToSet As BaseClassData = Nothing) As Boolean Implements IfrmMain.CreateTabContent
        Return mainWindow.CreateTabContent(tag, objectToSet)
    End Function

    Public Sub CloseMyTab(tabContent As FrameworkElement) Implements IfrmMain.CloseMyTab
        mainWindow.CloseMyTab(tabContent)
    End Sub

    Public Function GetMyRibbonTabs(tag As String) As List(Of RibbonTabDranoLor) Implements IfrmMain.GetMyRibbonTabs
        ' The main window would only look at its own tab controls, so a missing tag is taken from
        ' the page selected here.
        If String.IsNullOrEmpty(tag) AndAlso Not IsNothing(tabCtrlDetached.SelectedItem) Then tag = CStr(CType(tabCtrlDetached.SelectedItem, TabItem).Tag)
        Return mainWindow.GetMyRibbonTabs(tag)
    End Function

    Public Sub OpenRelatedTabPage(sender As Object, e As RoutedEventArgs) Implements IfrmMain.OpenRelatedTabPage
        mainWindow.OpenRelatedTabPage(sender, e)
    End Sub

End Class
