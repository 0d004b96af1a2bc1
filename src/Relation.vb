''' <summary>
''' Base of records that only link other records. BeginEdit does not ask for the edit permission on
''' such a record's table; the linked records carry it.
''' </summary>
<Serializable()>
Public MustInherit Class Relation
    Inherits BaseClassData

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(row As DataRow)
        MyBase.New(row)
    End Sub
End Class
