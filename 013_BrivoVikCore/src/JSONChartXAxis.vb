''' <summary>
''' Horizontal axis whose range runs from 0 to the graph width, translated down by the graph height
''' so that it sits along the bottom edge of the plot.
''' </summary>
Public Class JSONChartXAxis
    Inherits JSONChartAxis

    Public Sub New(aLabelText As String, aGraphWidth As Integer, aGraphHeight As Integer, aMinX As Double, aMaxX As Double)
        MyBase.New(New JSONChartAxisLabel(aLabelText, aGraphWidth, 0, "-0.4em", ""), "x axis", aMinX, aMaxX)

        range(0) = 0
        range(1) = aGraphWidth

        translate = "translate(0," & CStr(aGraphHeight) & ")"
        orient = "bottom"
    End Sub

End Class
