' Builds a section heading for a report. WriteToReport registers the divider with the report and
' adds a table-of-contents entry that targets its ID. AppendHtml renders it as an h1 with the
' class section_divider. ElementTitle, TableTitle and TextToShow all read the same text field. By
' default the divider asks for a page break before and after, portrait pages, and fill in both
' dimensions.
Imports BrivoVik.Core.Definitions

Public Class ReportSectionDivider
	Inherits BaseReportElement
	Implements IReportContent

	Private myTextToShow As String
	''' <summary>
	''' Stays empty when the one-argument constructor is used. The HTML then gets no id attribute,
	''' and the table-of-contents target becomes just "#".
	''' </summary>
	Private myID As String = ""
	Public Property TOCEntry As JSONReportTableOfContentsItem Implements IReportContent.TOCEntry

	Public Property ElementTitle As String Implements IReportContent.ElementTitle
		Get
			Return myTextToShow
		End Get
		Set(aValue As String)
			myTextToShow = aValue
		End Set
	End Property
	''' <summary>
	''' This only aliases ElementTitle, so JsonIgnore keeps the same text from being written a
	''' second time under another name.
	''' </summary>
	<Newtonsoft.Json.JsonIgnore()>
	Public Property TableTitle As String Implements IReportContent.TableTitle
		Get
			Return Me.ElementTitle
		End Get
		Set(value As String)
			Me.ElementTitle = value
		End Set
	End Property

	Public ReadOnly Property TextToShow() As String
		Get
			Return myTextToShow
		End Get
	End Property

	Public Sub New(aTextToShow As String)
		myTextToShow = aTextToShow
	End Sub

	Public Sub New(aTextToShow As String, anID As String)
		myTextToShow = aTextToShow
		myID = anID
	End Sub

	Public Overrides Sub WriteToReport(aReport As Report, aCarProfileManager As BaseCarProfileManager, aSoftwareMode As BrivoVikCoreGlobals.eSoftwareMode, aTableOfContentsList As List(Of JSONReportTableOfContentsItem))
		aReport.AddGenericContentItem(Me)
		' The entry is kept in TOCEntry as well as added to the shared list, so the IReportContent
		' side can reach the same item.
		TOCEntry = New JSONReportTableOfContentsItem With {.title = myTextToShow, .target = "#" & myID}
		aTableOfContentsList.Add(TOCEntry)
	End Sub

	Public Sub AppendHtml(aParentNode As HtmlAgilityPack.HtmlNode) Implements IReportContent.AppendHtml
		Dim lNode As HtmlAgilityPack.HtmlNode = aParentNode.OwnerDocument.CreateElement("h1")
		lNode.SetAttributeValue("class", "section_divider")
		' Encoding makes text such as "A < B" show literally instead of being parsed as markup.
		lNode.InnerHtml = HtmlAgilityPack.HtmlDocument.HtmlEncode(myTextToShow)
		' The id attribute is written only when an ID was given, so an empty string never becomes
		' id="".
		If myID <> "" Then
			lNode.SetAttributeValue("id", myID)
		End If
		aParentNode.AppendChild(lNode)
	End Sub

	Public ReadOnly Property DimModeHeight As ReportingConstants.ReportElementDimensionMode Implements IReportContent.DimModeHeight
		Get
			Return ReportingConstants.ReportElementDimensionMode.Fill
		End Get
	End Property

	Public ReadOnly Property DimModeWidth As ReportingConstants.ReportElementDimensionMode Implements IReportContent.DimModeWidth
		Get
			Return ReportingConstants.ReportElementDimensionMode.Fill
		End Get
	End Property

	Public Property Height_Actual As Double = 10 Implements IReportContent.Height_Actual

	Public Property PageBreakAfter As Boolean = True Implements IReportContent.PageBreakAfter

	Public Property PageBreakBefore As Boolean = True Implements IReportContent.PageBreakBefore

	Public Property PageOrientation As ReportingGlobals.PageOrientation = ReportingGlobals.PageOrientation.Portrait Implements IReportContent.PageOrientation

	''' <summary>
	''' A divider has nothing to measure or prepare before layout.
	''' </summary>
	Public Sub PreLayout() Implements IReportContent.PreLayout

	End Sub

	Public Property Width_MM As Double Implements IReportContent.Width_MM

	Public Overrides Function Clone() As BaseReportElement
		' The clone carries the text and the ID. Page
		' settings go back to their defaults.
		Return New ReportSectionDivider(myTextToShow, myID)
	End Function

	''' <summary>
	''' Returns "" when the divider was built without an ID.
	''' </summary>
	Public ReadOnly Property id As String Implements IReportContent.id
		Get
			Return myID
		End Get
	End Property
End Class
