''' <summary>
''' Pairs a name with an untyped value, both set once by the constructor.
''' </summary>
Public Class GenericParameter
    Public Property Name As String
    Public Property Value As Object

    Public Sub New(ByVal aName As String, ByVal aValue As Object)
        Name = aName
        Value = aValue
    End Sub

End Class
