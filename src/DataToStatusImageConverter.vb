Imports System.Globalization

''' <summary>
''' Turns a record (or a Boolean) into a small status mark for an Image: red for deleted, orange
''' for changed or in edit, blue for new (not saved yet), green for saved; a Boolean gives green
''' for True and red for False.
''' </summary>
Public Class DataToStatusImageConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim statusBrush As Brush = Nothing
        If TypeOf value Is BaseClassData Then
            Dim data As BaseClassData = CType(value, BaseClassData)
            If data.isDeleted Then
                statusBrush = Brushes.Red
            ElseIf data.isModified OrElse data.editMode Then
                statusBrush = Brushes.Orange
            ElseIf Not data.ID.HasValue Then
                statusBrush = Brushes.RoyalBlue
            Else
                statusBrush = Brushes.Green
            End If
        ElseIf TypeOf value Is Boolean Then
            statusBrush = If(CBool(value), Brushes.Green, Brushes.Red)
        End If
        If IsNothing(statusBrush) Then Return Nothing

        Dim image As New DrawingImage(New GeometryDrawing(statusBrush, New Pen(Brushes.Gray, 1), New EllipseGeometry(New Point(8, 8), 7, 7)))
        image.Freeze()
        Return image
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class
