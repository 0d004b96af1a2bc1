''' <summary>
''' What a tab header asks the window holding it to do with its tab page.
''' </summary>
Public Enum TabControlRequest
    CloseOtherTabs
    MoveTab
    DetachTab
    UnDetachTab
End Enum
