Imports System.Windows.Controls.Primitives

''' <summary>
''' Switches the input controls below an element between editable and read-only (edit mode of the
''' tab pages). Text boxes and grids become read-only; combo boxes, buttons, check boxes, date
''' pickers and sliders are disabled. Lists and tab controls stay usable.
''' </summary>
Public Module GeneralModifiers

    Public Sub recursiveChangeEditMode(ByVal element As DependencyObject, ByVal editable As Boolean)
        If IsNothing(element) Then Return
        If TypeOf element Is TextBoxBase Then
            CType(element, TextBoxBase).IsReadOnly = Not editable
        ElseIf TypeOf element Is DataGrid Then
            CType(element, DataGrid).IsReadOnly = Not editable
        ElseIf TypeOf element Is ComboBox OrElse TypeOf element Is ButtonBase OrElse TypeOf element Is DatePicker OrElse TypeOf element Is Slider Then
            CType(element, UIElement).IsEnabled = editable
        End If
        If TypeOf element Is DataGrid OrElse TypeOf element Is ComboBox OrElse TypeOf element Is DatePicker Then Return
        For Each child As Object In LogicalTreeHelper.GetChildren(element)
            If TypeOf child Is DependencyObject Then recursiveChangeEditMode(CType(child, DependencyObject), editable)
        Next
    End Sub

End Module
