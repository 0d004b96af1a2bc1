''' <summary>
''' Hit tests on the element tree.
''' </summary>
Public Class UIHelpers

    ''' <summary>
    ''' The element of type T under the point (relative to reference), or the nearest such parent
    ''' of the element hit; Nothing if there is none.
    ''' </summary>
    Public Shared Function TryFindFromPoint(Of T As DependencyObject)(ByVal reference As UIElement, ByVal point As Point) As T
        Dim element As DependencyObject = TryCast(reference.InputHitTest(point), DependencyObject)
        While Not IsNothing(element)
            If TypeOf element Is T Then Return CType(element, T)
            element = If(TypeOf element Is Visual OrElse TypeOf element Is Media3D.Visual3D, VisualTreeHelper.GetParent(element), LogicalTreeHelper.GetParent(element))
        End While
        Return Nothing
    End Function

End Class
