''' <summary>
''' Parallel-coordinates series that holds one value per coordinate and a legend that is always
''' drawn solid in the given colour.
''' </summary>
Public Class JSONParallelCoordinatesSeries
    Implements IJSONChartSeries(Of Double)

    Public Property legend As JSONChartLegendEntry Implements IJSONChartSeries(Of Double).legend

    Public Property points As List(Of Double) Implements IJSONChartSeries(Of Double).points

    Public Sub New(aSeriesName As String, aSeriesColour As Drawing.Color, data As List(Of Double))
        points = data
        legend = New JSONChartLegendEntry(aSeriesName, aSeriesColour, BeldeVel.Core.NETStandard.Enums.eDashStyle.Solid)
    End Sub

End Class
