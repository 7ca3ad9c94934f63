''' <summary>
''' X axis whose domain is replaced by the coordinate names, which gives it categorical positions.
''' </summary>
Public Class JSONParallelCoordinatesXAxis
    Inherits JSONChartAxis

    Public Sub New(aYAxisNames As String())
        MyBase.New(New JSONChartAxisLabel("", 0, 0, "-0.4em", ""), "x axis", 0, 1)

        domain = aYAxisNames
    End Sub

End Class
