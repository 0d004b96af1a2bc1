'''<summary>
'''UCTabTransport
'''</summary>
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class UCTabTransport
    Inherits GalveTo.BaseTabGalveTo
    Implements System.Windows.Markup.IComponentConnector

    Friend WithEvents cboxFilterArticle As System.Windows.Controls.ComboBox

    Friend WithEvents cboxFilterOriginSite As System.Windows.Controls.ComboBox

    Friend WithEvents cboxFilterTargetSite As System.Windows.Controls.ComboBox

    Friend WithEvents chkCompleteTransport As System.Windows.Controls.CheckBox

    Friend WithEvents btnFilter As System.Windows.Controls.Button

    Friend WithEvents btnClearFilter As System.Windows.Controls.Button

    Friend WithEvents dgTransport As System.Windows.Controls.DataGrid

    Private _contentLoaded As Boolean

    '''<summary>
    '''InitializeComponent
    '''</summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Public Sub InitializeComponent() Implements System.Windows.Markup.IComponentConnector.InitializeComponent
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = True
        Dim resourceLocater As System.Uri = New System.Uri("/GalveTo;component/uctabpages/uctabtransport.xaml", System.UriKind.Relative)

        System.Windows.Application.LoadComponent(Me, resourceLocater)
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Friend Function _CreateDelegate(ByVal delegateType As System.Type, ByVal handler As String) As System.[Delegate]
        Return System.[Delegate].CreateDelegate(delegateType, Me, handler)
    End Function

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"),  _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>  _
    Public Sub Connect(ByVal connectionId As Integer, ByVal target As Object) Implements System.Windows.Markup.IComponentConnector.Connect
        If (connectionId = 1) Then
            Me.cboxFilterArticle = CType(target, System.Windows.Controls.ComboBox)
            Return
        End If
        If (connectionId = 2) Then
            Me.cboxFilterOriginSite = CType(target, System.Windows.Controls.ComboBox)
            Return
        End If
        If (connectionId = 3) Then
            Me.cboxFilterTargetSite = CType(target, System.Windows.Controls.ComboBox)
            Return
        End If
        If (connectionId = 4) Then
            Me.chkCompleteTransport = CType(target, System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 5) Then
            Me.btnFilter = CType(target, System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 6) Then
            Me.btnClearFilter = CType(target, System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 7) Then
            Me.dgTransport = CType(target, System.Windows.Controls.DataGrid)
            Return
        End If
        Me._contentLoaded = True
    End Sub
End Class
