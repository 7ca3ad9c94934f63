''' <summary>
''' A display whose chart can go into a report as JSON chart items.
''' </summary>
Public Interface IReportJsonChartProvider
    Function GetJSONChartItem() As JSONBaseD3Item()
End Interface
