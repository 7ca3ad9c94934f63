''' <summary>
''' Chart point with numeric x and y that is flagged empty (isEmpty = -1) when either coordinate is
''' NaN; the parameterless constructor builds a point at the origin that is already flagged empty.
''' </summary>
Public Class JSONChartDataPoint_Numeric
    Inherits AbstractJSONChartDataPoint

    Private myX As Double
    Private myY As Double

    Public Overrides ReadOnly Property x As Object
        Get
            Return myX
        End Get
    End Property
    Public Overrides ReadOnly Property y As Object
        Get
            Return myY
        End Get
    End Property

    Public Sub New(anX As Double, aY As Double)
        myX = anX
        myY = aY
        If Double.IsNaN(myY) OrElse Double.IsNaN(myX) Then isEmpty = -1
    End Sub

    Public Sub New()
        myX = 0
        myY = 0
        isEmpty = -1
    End Sub
End Class
