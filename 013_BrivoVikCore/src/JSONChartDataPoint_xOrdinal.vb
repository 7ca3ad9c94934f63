''' <summary>
''' Chart point with a string category on x and a numeric y; only a NaN y flags it empty, and the
''' parameterless constructor builds a point that is already flagged empty.
''' </summary>
Public Class JSONChartDataPoint_xOrdinal
    Inherits AbstractJSONChartDataPoint

    Private myX As String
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

    Public Sub New(anX As String, aY As Double)
        myX = anX
        myY = aY
        If Double.IsNaN(myY) Then isEmpty = -1
    End Sub

    Public Sub New()
        myX = ""
        myY = 0
        isEmpty = -1
    End Sub
End Class
