Imports System.ComponentModel
Imports System.Runtime.CompilerServices

''' <summary>
''' GetDescription gives the text of an enum member's Description attribute, or its name.
''' </summary>
Public Module EnumExtensions

    <Extension()>
    Public Function GetDescription(ByVal value As [Enum]) As String
        Dim field As Reflection.FieldInfo = value.GetType.GetField(value.ToString)
        If IsNothing(field) Then Return value.ToString
        Dim attribute As DescriptionAttribute = CType(System.Attribute.GetCustomAttribute(field, GetType(DescriptionAttribute)), DescriptionAttribute)
        Return If(IsNothing(attribute), value.ToString, attribute.Description)
    End Function

End Module
