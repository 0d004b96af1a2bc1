Imports System.Reflection

Namespace HelperClasses
    ''' <summary>
    ''' A window that hosts a search or import control and tells its opener, when it closes, whether
    ''' to take the result (useResult) or to open the popup again (reloadWindow).
    ''' </summary>
    Public Class PopupWindow
        Inherits Window

        Public Property useResult As Boolean = False
        Public Property reloadWindow As Boolean = False

        ''' <summary>
        ''' True while the window is shown with ShowDialog (only then may DialogResult be set).
        ''' </summary>
        Public Shared Function IsModal(ByVal window As Window) As Boolean
            If IsNothing(window) Then Return False
            Dim field As FieldInfo = GetType(Window).GetField("_showingAsDialog", BindingFlags.Instance Or BindingFlags.NonPublic)
            Return Not IsNothing(field) AndAlso CBool(field.GetValue(window))
        End Function

    End Class
End Namespace
