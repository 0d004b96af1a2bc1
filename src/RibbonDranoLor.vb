Imports System.Windows.Controls.Ribbon

''' <summary>
''' Ribbon tab of UCRibbon. Its Tag names the tab pages it belongs to (a comma list for several).
''' </summary>
Public Class RibbonTabDranoLor
    Inherits RibbonTab

    Public Enum TabGroups
        None
        Main
        Edit
        View
        Print
    End Enum

    Public Property TabGroup As TabGroups = TabGroups.None

End Class

''' <summary>
''' Group of a RibbonTabDranoLor; DetailEditMode groups are enabled only while a detail is edited.
''' </summary>
Public Class RibbonGroupDranoLor
    Inherits RibbonGroup

    Public Enum RibbonGroupTypes
        None
        DetailEditMode
    End Enum

    Public Property RibbonGroupType As RibbonGroupTypes = RibbonGroupTypes.None

End Class

''' <summary>
''' Ribbon button; pages handle it by its RibbonButtonType, else by its name.
''' </summary>
Public Class RibbonButtonDranoLor
    Inherits RibbonButton

    Public Property RibbonButtonType As ButtonTypeDranolor = ButtonTypeDranolor.None

End Class
