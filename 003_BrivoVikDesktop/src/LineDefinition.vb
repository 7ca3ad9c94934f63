''' <summary>
''' Holds the two end points of a single line segment as floating-point coordinates.
''' </summary>
Public Class LineDefinition
    Public Property Pt1 As PointF
    Public Property Pt2 As PointF
End Class
