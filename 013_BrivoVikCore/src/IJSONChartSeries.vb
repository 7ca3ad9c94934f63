''' <summary>
''' One series of a JSON chart: its points and its legend entry.
''' </summary>
Public Interface IJSONChartSeries(Of T)
    Property points As List(Of T)
    Property legend As JSONChartLegendEntry
End Interface
