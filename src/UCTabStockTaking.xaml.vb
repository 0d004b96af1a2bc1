' Stock-taking tab control that only initializes its XAML-defined content.
Imports System.Windows
Imports System.Windows.Controls
Imports GalveTo.Configs

Public Class UCTabStockTaking
    Inherits UserControl

    Public Sub New()
        InitializeComponent()
    End Sub

End Class
