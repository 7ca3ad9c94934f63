' Holds six expression strings that a chart template uses to style lines and markers, plus the
' TemplateID of that template.
Imports Newtonsoft.Json
''' <summary>
''' Serialization is opt-in, so only the JsonProperty-marked strings go to JSON, and TemplateID is
''' not restored when an object is loaded.
''' </summary>
<JsonObject(MemberSerialization.OptIn)>
Public Class ReportChartTemplateOptions
	Public Property TemplateID As Guid
	<JsonProperty> Public Property FunctionForLineStyle As String = ""
	<JsonProperty> Public Property FunctionForLineColour As String = ""
	<JsonProperty> Public Property FunctionForLineWidth As String = ""
	<JsonProperty> Public Property FunctionForMarkerStyle As String = ""
	<JsonProperty> Public Property FunctionForMarkerColour As String = ""
	<JsonProperty> Public Property FunctionForMarkerSize As String = ""


	Public Sub New()

	End Sub

	Public Sub New(aTemplateID As Guid)
		Me.TemplateID = aTemplateID
	End Sub

End Class
