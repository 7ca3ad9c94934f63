' Base for report items drawn as D3 charts. It implements IReportContent for page layout, while
' JsonIgnore keeps the layout-only properties out of the chart JSON, leaving id and dimensions in
' it. Height is never stored; it is derived as width times aspect ratio from dimensions.
' dimensions must therefore be assigned before Height_Actual, Width_MM or PageOrientation is used.
' Subclasses supply AppendHtml.
Imports HtmlAgilityPack
Imports Newtonsoft.Json


Public MustInherit Class JSONBaseD3Item
	Implements IReportContent


	<JsonIgnore()>
	Public Property ElementTitle As String = "" Implements IReportContent.ElementTitle
	<Newtonsoft.Json.JsonIgnore()>
	Public Property TOCEntry As JSONReportTableOfContentsItem Implements IReportContent.TOCEntry
	<Newtonsoft.Json.JsonIgnore()>
	Public Property TableTitle As String Implements IReportContent.TableTitle
		Get
			Return Me.ElementTitle
		End Get
		Set(value As String)
			Me.ElementTitle = value
		End Set
	End Property

	''' <summary>
	''' Generated once per instance and never changed, so the element written by AppendHtml and the
	''' serialized id match.
	''' </summary>
	Private myID As String = Globals.GetRandomID()
	Public ReadOnly Property id As String Implements IReportContent.id
		Get
			Return myID
		End Get
	End Property

	Public Property dimensions As JSONChartDimensions

	<JsonIgnore()>
	Public ReadOnly Property DimModeHeight As ReportingConstants.ReportElementDimensionMode Implements IReportContent.DimModeHeight
		Get
			Return ReportingConstants.ReportElementDimensionMode.Fixed
		End Get
	End Property

	<JsonIgnore()>
	Public ReadOnly Property DimModeWidth As ReportingConstants.ReportElementDimensionMode Implements IReportContent.DimModeWidth
		Get
			Return ReportingConstants.ReportElementDimensionMode.Fixed
		End Get
	End Property

	<JsonIgnore()>
	Public Property Height_Actual As Double Implements IReportContent.Height_Actual
		Get
			' Example: width_actual 700 and AR 0.5 give 350. The setter inverts this by changing
			' AR and leaves the width untouched.
			Return dimensions.width_actual * dimensions.AR
		End Get
		Set(value As Double)
			dimensions.AR = value / dimensions.width_actual
		End Set
	End Property

	<JsonIgnore()>
	Public Property Width_MM As Double Implements IReportContent.Width_MM
		Get
			Return dimensions.width_actual
		End Get
		Set(value As Double)
			' Convert.ToInt32 rounds half to even, so 700.5 stores 700 and 701.5 stores 702.
			dimensions.width_actual = Convert.ToInt32(value)
		End Set
	End Property

	<JsonIgnore()>
	Public Property PageBreakBefore As Boolean = False Implements IReportContent.PageBreakBefore

	<JsonIgnore()>
	Public Property PageBreakAfter As Boolean = False Implements IReportContent.PageBreakAfter

	Private myPageOrientation As ReportingGlobals.PageOrientation = ReportingGlobals.PageOrientation.Portrait
	Public Property PageOrientation As ReportingGlobals.PageOrientation Implements IReportContent.PageOrientation
		Get
			Return myPageOrientation
		End Get
		Set(value As ReportingGlobals.PageOrientation)
			myPageOrientation = value

			' Portrait keeps the current AR, so height scales with the new width. Landscape also
			' resets AR to 0.76, giving 960*0.76=729.6. Any other value only stores the
			' orientation.
			Select Case myPageOrientation
				Case ReportingGlobals.PageOrientation.Portrait
					dimensions.width_actual = 700
					dimensions.width_px = 700
				Case ReportingGlobals.PageOrientation.Landscape
					dimensions.width_actual = 960
					dimensions.width_px = 960
					dimensions.AR = 0.76

			End Select
		End Set
	End Property

	Public Overridable Sub PreLayout() Implements IReportContent.PreLayout

	End Sub

	Public MustOverride Sub AppendHtml(aParentNode As HtmlAgilityPack.HtmlNode) Implements IReportContent.AppendHtml
End Class
