''' <summary>
''' An item that a report page lays out and writes into the report's HTML: its size, its page
''' breaks and orientation, and its titles.
''' </summary>
Public Interface IReportContent
    ReadOnly Property id As String
    Property ElementTitle As String
    Property TableTitle As String
    Property TOCEntry As JSONReportTableOfContentsItem
    Property Height_Actual As Double
    Property Width_MM As Double
    ReadOnly Property DimModeHeight As ReportingConstants.ReportElementDimensionMode
    ReadOnly Property DimModeWidth As ReportingConstants.ReportElementDimensionMode
    Property PageBreakBefore As Boolean
    Property PageBreakAfter As Boolean
    Property PageOrientation As ReportingGlobals.PageOrientation
    Sub PreLayout()
    Sub AppendHtml(aParentNode As HtmlAgilityPack.HtmlNode)
End Interface
