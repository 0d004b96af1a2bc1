''' <summary>
''' Two records are equal when they are the same object, or when both are BaseClassData of the same
''' type with the same ID. Records without an ID (not yet saved) equal only themselves.
''' </summary>
Public Class GenericCompareBaseClassData(Of T)
    Implements IEqualityComparer(Of T)

    Public Overloads Function Equals(ByVal x As T, ByVal y As T) As Boolean Implements IEqualityComparer(Of T).Equals
        If ReferenceEquals(x, y) Then Return True
        If IsNothing(x) OrElse IsNothing(y) Then Return False
        Dim a As BaseClassData = TryCast(x, BaseClassData)
        Dim b As BaseClassData = TryCast(y, BaseClassData)
        If IsNothing(a) OrElse IsNothing(b) Then Return False
        Return a.GetType Is b.GetType AndAlso a.ID.HasValue AndAlso b.ID.HasValue AndAlso a.ID.Value = b.ID.Value
    End Function

    Public Overloads Function GetHashCode(ByVal obj As T) As Integer Implements IEqualityComparer(Of T).GetHashCode
        Dim record As BaseClassData = TryCast(obj, BaseClassData)
        If IsNothing(record) OrElse Not record.ID.HasValue Then Return If(IsNothing(obj), 0, Runtime.CompilerServices.RuntimeHelpers.GetHashCode(obj))
        Return record.GetType.GetHashCode Xor record.ID.Value
    End Function

End Class
