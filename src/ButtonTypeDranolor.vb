''' <summary>
''' Kind of action a ribbon button, a footer button or a shortcut stands for. None must stay 0:
''' lookups that find nothing return 0. Where entries share a key combination the lower value
''' wins, so the overview entries come before the detail and edit mode ones.
''' </summary>
Public Enum ButtonTypeDranolor
    None = 0
    OverviewNew
    OverviewEdit
    OverviewCancel
    OverviewCopy
    OverviewSave
    OverviewDelete
    OverviewEditFullText
    DetailEditFullText
    Refresh
    ViewPrintTab
    PrintDeliveryNote
    Search
    ArticleInfo
    Close
    TabDetailBackward
    TabDetailForward
    TabDetailExtraField
    TabDetailBackwardEditMode
    TabDetailForwardEditMode
    TabDetailExtraFieldEditMode
    DetailNew
    DetailNewWithSave
    DetailEdit
    DetailSave
    DetailCancel
    DetailCopy
    DetailDelete
    DetailArticleNew
    Filter
    StorePresets
    ResetPresets
    ColorSchemeInfo
    CSVExport
    CreateMail
    Print
    Preview
    NewDocument
    NewAppointment
    NewTicket
    NewTicketPosition
    CallCustomer
    CallVendor
    OpenArticle
    OpenCustomer
    OpenCustomerDashboard
    OpenPhoneCall
    OpenPlate
    OpenStockLocation
    OpenWebsite
    ViewELO
End Enum
