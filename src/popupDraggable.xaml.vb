' A Popup that the user can drag with the mouse. When it opens, it wraps its content in a
' StackPanel whose first element is a zero-size Thumb. MouseDown on the popup is forwarded to the
' thumb, and each DragDelta shifts the popup's offsets.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives

Partial Public Class popupDraggable
    Inherits Popup
    Public Property TrueChild As UIElement
    Public Property thumb As New Thumb With {.Width = 0, .Height = 0}
    Public Sub New()
        InitializeComponent()

        AddHandler Me.MouseDown, Sub(sender, e) thumb.RaiseEvent(e)
        AddHandler thumb.DragDelta, Sub(sender, e)
                                        Me.HorizontalOffset += e.HorizontalChange
                                        Me.VerticalOffset += e.VerticalChange
                                    End Sub
    End Sub
    Protected Overrides Sub OnOpened(ByVal e As System.EventArgs)
        MyBase.OnOpened(e)

        ' When the popup reopens and is already wrapped, it is not wrapped again.
        If Child IsNot Nothing AndAlso Child Is thumb.Parent Then Exit Sub
        Dim oldPanel = TryCast(thumb.Parent, Panel)
        ' Detaches the thumb from a previous panel, because an element can have only one parent.
        If oldPanel IsNot Nothing Then oldPanel.Children.Remove(thumb)
        Me.TrueChild = Me.Child
        Child = Nothing
        Dim myStackPanel As New StackPanel
        RemoveLogicalChild(TrueChild)
        myStackPanel.Children.Add(thumb)
        myStackPanel.Children.Add(TrueChild)
        AddLogicalChild(myStackPanel)
        Child = myStackPanel
    End Sub

End Class
