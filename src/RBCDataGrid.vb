''' <summary>
''' The DataGrid used by the tab pages. The name ZALVOLORDataGrid refers to this same class
''' (project import alias in GalveTo.vbproj).
''' </summary>
Public Class RBCDataGrid
    Inherits DataGrid

End Class
