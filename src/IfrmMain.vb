''' <summary>
''' A window that holds tab pages: the main window and the windows of detached tab pages.
''' </summary>
Public Interface IfrmMain

    Function OpenTabPage(objectToOpen As BaseClassData, tag As String) As Boolean
    Function CreateTabContent(tag As String, Optional objectToSet As BaseClassData = Nothing) As Boolean
    Sub CloseMyTab(tabContent As FrameworkElement)
    Function GetMyRibbonTabs(tag As String) As List(Of RibbonTabDranoLor)
    Sub OpenRelatedTabPage(sender As Object, e As RoutedEventArgs)

End Interface
