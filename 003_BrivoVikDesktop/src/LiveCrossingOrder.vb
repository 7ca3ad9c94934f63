''' <summary>
''' Declares an empty class that has no members or behavior.
''' </summary>
Public Class LiveCrossingOrder

End Class
