Imports BeldeVel.ReportGeneration.Globals

''' <summary>
''' One line series, holding its chart type, its list of points and a legend entry, exposed through
''' IJSONChartSeries so that a chart item can hold it alongside other series.
''' </summary>
Public Class JSONLineChartSeries
    Implements IJSONChartSeries(Of AbstractJSONChartDataPoint)

    Public Property seriesType As eChartType

    Public Property points As List(Of AbstractJSONChartDataPoint) Implements IJSONChartSeries(Of AbstractJSONChartDataPoint).points

    Public Property legend As JSONChartLegendEntry Implements IJSONChartSeries(Of AbstractJSONChartDataPoint).legend

    ''' <summary>
    ''' Builds a default legend entry from the name, colour and dash style.
    ''' </summary>
    Public Sub New(aSeriesName As String, aSeriesColour As Drawing.Color, aLineStyle As BeldeVel.Core.NETStandard.Enums.eDashStyle, data As List(Of AbstractJSONChartDataPoint), aSeriesType As eChartType)
        seriesType = aSeriesType
        points = data
        legend = New JSONChartLegendEntry(aSeriesName, aSeriesColour, aLineStyle)
    End Sub

    ''' <summary>
    ''' Uses the given legend as it is; aSeriesName is not stored.
    ''' </summary>
    Public Sub New(aSeriesName As String, data As List(Of AbstractJSONChartDataPoint), aSeriesType As eChartType, aLegend As JSONChartLegendEntry)
        seriesType = aSeriesType
        points = data
        legend = aLegend
    End Sub

End Class
