''' <summary>
''' A validation rule of one property (BaseClassData.validationRuleset): while Enabled,
''' ObjectValidation gives the rule's error text ("" when the value is valid).
''' </summary>
<Serializable()>
Public Class ItemValidation
    <NonSerialized>
    Private _validation As Func(Of String)

    Public Property Enabled As Boolean = True

    Public Sub New(validation As Func(Of String))
        _validation = validation
    End Sub

    Public ReadOnly Property ObjectValidation As String
        Get
            If Not Enabled OrElse IsNothing(_validation) Then Return String.Empty
            Return _validation()
        End Get
    End Property
End Class
