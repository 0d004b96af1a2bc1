Imports System.Windows.Markup

''' <summary>
''' Searches the WPF element tree: parents by type (also by an interface the parent implements),
''' children by type, name or tag, and clones an element through XAML.
''' </summary>
Public Class VisualTreeHelpers

    ''' <summary>
    ''' The nearest parent that is a T (visual parent, else logical parent); Nothing if none.
    ''' </summary>
    Public Shared Function FindParent(Of T)(ByVal child As DependencyObject) As T
        Dim parent As DependencyObject = getParent(child)
        While Not IsNothing(parent)
            If TypeOf parent Is T Then Return CType(CObj(parent), T)
            parent = getParent(parent)
        End While
        Return Nothing
    End Function

    ''' <summary>
    ''' The nearest parent of type T, starting with the parent of child.
    ''' </summary>
    Public Shared Function FindFirstParent(Of T As DependencyObject)(ByVal child As DependencyObject) As T
        Return FindParent(Of T)(child)
    End Function

    ''' <summary>
    ''' The first descendant that is a T (depth first), and has the given Name when one is given.
    ''' </summary>
    Public Shared Function FindChild(Of T As DependencyObject)(ByVal parent As DependencyObject, Optional ByVal childName As String = Nothing) As T
        For Each child As DependencyObject In getChildren(parent)
            If TypeOf child Is T AndAlso (String.IsNullOrEmpty(childName) OrElse (TypeOf child Is FrameworkElement AndAlso CType(child, FrameworkElement).Name = childName)) Then
                Return CType(child, T)
            End If
            Dim found As T = FindChild(Of T)(child, childName)
            If Not IsNothing(found) Then Return found
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The first descendant that is a T whose Tag (as text) equals tag.
    ''' </summary>
    Public Shared Function FindChildByTag(Of T As FrameworkElement)(ByVal parent As DependencyObject, ByVal tag As String) As T
        For Each child As DependencyObject In getChildren(parent)
            If TypeOf child Is T AndAlso Not IsNothing(CType(child, T).Tag) AndAlso CType(child, T).Tag.ToString = tag Then
                Return CType(child, T)
            End If
            Dim found As T = FindChildByTag(Of T)(child, tag)
            If Not IsNothing(found) Then Return found
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' All descendants that are of the given type or derive from it.
    ''' </summary>
    Public Shared Function FindChildren(ByVal parent As DependencyObject, ByVal childType As Type) As List(Of Object)
        Dim result As New List(Of Object)
        For Each child As DependencyObject In getChildren(parent)
            If childType.IsAssignableFrom(child.GetType) Then result.Add(child)
            result.AddRange(FindChildren(child, childType))
        Next
        Return result
    End Function

    ''' <summary>
    ''' A copy of the element made by writing it to XAML and reading it back (bindings and event
    ''' handlers are not copied).
    ''' </summary>
    Public Shared Function XamlClone(Of T)(ByVal source As T) As T
        Return CType(XamlReader.Parse(XamlWriter.Save(source)), T)
    End Function

    Private Shared Function getParent(ByVal child As DependencyObject) As DependencyObject
        If IsNothing(child) Then Return Nothing
        Dim parent As DependencyObject = Nothing
        If TypeOf child Is Visual OrElse TypeOf child Is Media3D.Visual3D Then parent = VisualTreeHelper.GetParent(child)
        If IsNothing(parent) Then parent = LogicalTreeHelper.GetParent(child)
        Return parent
    End Function

    ''' <summary>
    ''' Visual children; for an element not yet rendered (no visual children) its logical children.
    ''' </summary>
    Private Shared Function getChildren(ByVal parent As DependencyObject) As List(Of DependencyObject)
        Dim children As New List(Of DependencyObject)
        If IsNothing(parent) Then Return children
        If TypeOf parent Is Visual OrElse TypeOf parent Is Media3D.Visual3D Then
            For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(parent) - 1
                children.Add(VisualTreeHelper.GetChild(parent, i))
            Next
        End If
        If children.Count = 0 Then children.AddRange(LogicalTreeHelper.GetChildren(parent).OfType(Of DependencyObject))
        Return children
    End Function

End Class
