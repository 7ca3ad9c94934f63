''' <summary>
''' Represents the geometry of a circular track.
''' </summary>
Public Class CircleGeometry
    Public ReadOnly Property CenterX As Double
    Public ReadOnly Property CenterY As Double
    Public ReadOnly Property Radius As Double
    Public ReadOnly Property Diameter As Double
    Public ReadOnly Property TopLeftX As Double
    Public ReadOnly Property TopLeftY As Double

    ''' <summary>
    ''' Radius and the bounding square's top-left corner are derived from the diameter. For example,
    ''' a center of (200,150) and a diameter of 100 give a radius of 50 and a top-left corner of
    ''' (150,100).
    ''' </summary>
    Public Sub New(centerX As Double, centerY As Double, diameter As Double)
        Me.CenterX = centerX
        Me.CenterY = centerY
        Me.Diameter = diameter
        Me.Radius = diameter / 2
        Me.TopLeftX = centerX - Me.Radius
        Me.TopLeftY = centerY - Me.Radius
    End Sub

    ''' <summary>
    ''' The offset is added to the track radius, so the point lies that far outside the circle.
    ''' Angle 0 points straight up, and the result is narrowed to Single for PointF.
    ''' </summary>
    Public Function CalculatePointOnCircle(angle As Double, radiusOffset As Double) As PointF
        Dim adjustedRadius = Me.Radius + radiusOffset
        Dim x = Me.CenterX + adjustedRadius * Math.Sin(angle)
        Dim y = Me.CenterY - adjustedRadius * Math.Cos(angle)
        Return New PointF(CSng(x), CSng(y))
    End Function


End Class
