''' <summary>
''' A display whose table can go into a report as JSON table items.
''' </summary>
Public Interface IReportJsonTableProvider
    Function GetJSONTableItem() As JSONTableItem()
End Interface
