''' <summary>
''' Abstract base whose subclasses return a value for a given identifier.
''' </summary>
Public MustInherit Class BaseExpressionElement
    Public MustOverride Function GetValue(anIdentifier As Object) As Object
End Class
