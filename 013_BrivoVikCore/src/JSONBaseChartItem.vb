''' <summary>
''' Describes a chart that is serialized to JSON, and writes its HTML anchor: a centered div holding
''' an empty svg that carries the item's id. The same id is also serialized, so the markup and the
''' JSON share one key. title reads and writes the inherited ElementTitle, so setting the chart
''' title also sets the bookmark text and TableTitle. Series values are typed by T.
''' </summary>
Public Class JSONBaseChartItem(Of T)
	Inherits JSONBaseD3Item

	Protected myWidth As Integer
	Protected myHeight As Integer

	Public Property type As String = "line"
	Public Property interpolate As String = "linear"
	Public Property title As String
		Get
			Return ElementTitle
		End Get
		Set(value As String)
			ElementTitle = value
		End Set
	End Property
	Public Property xAxis As JSONChartAxis
	Public Property yAxes As New List(Of JSONChartAxis)

       Public Property additionalDataKeys As New List(Of AdditionalDataKeyItem)
       Public Property series As List(Of IJSONChartSeries(Of T))

       Public Overrides Sub AppendHtml(aParentNode As HtmlAgilityPack.HtmlNode)
           Dim lCntrDiv As HtmlAgilityPack.HtmlNode = aParentNode.OwnerDocument.CreateElement("div")
           lCntrDiv.SetAttributeValue("class", "center_graph")
           aParentNode.AppendChild(lCntrDiv)

           'Add the SVG element
           Dim lSVG As HtmlAgilityPack.HtmlNode = aParentNode.OwnerDocument.CreateElement("svg")
           lSVG.SetAttributeValue("id", id)
           lSVG.SetAttributeValue("class", "center_css well RootD3SVG")
           lCntrDiv.AppendChild(lSVG)
       End Sub
   End Class


Public Class AdditionalDataKeyItem
	Public Property name As String
	Public Property formatString As String = ""

	Public Sub New(aName As String, aFormatString As String)
		name = aName
		formatString = aFormatString
	End Sub
End Class

Public Class AdditionalDataKeyItemEqualityComparer
	Implements System.Collections.Generic.IEqualityComparer(Of AdditionalDataKeyItem)

	''' <summary>
	''' Equality rests on name alone and formatString is ignored, so two keys with the same name but
	''' different formats count as duplicates in Distinct or a HashSet.
	''' </summary>
	Public Overloads Function Equals(x As AdditionalDataKeyItem, y As AdditionalDataKeyItem) As Boolean Implements System.Collections.Generic.IEqualityComparer(Of AdditionalDataKeyItem).Equals
		Return x.name = y.name
	End Function

	''' <summary>
	''' Uses only name's length, first char and last char, so it stays consistent with Equals.
	''' Example "abc": 97+3=100, then 89*100+99+3=9002. An empty name gives 0.
	''' </summary>
	Public Overloads Function GetHashCode(obj As AdditionalDataKeyItem) As Integer Implements System.Collections.Generic.IEqualityComparer(Of AdditionalDataKeyItem).GetHashCode
		Dim result As Integer = 0

		If obj Is Nothing Then Return 0

		Dim hashLen As Integer = obj.name.Length
		If hashLen > 0 Then
			Dim firstChar As Integer = AscW(obj.name.Chars(0))
			Dim lastChar As Integer = AscW(obj.name.Chars(hashLen - 1))

			Dim hashA As Integer = firstChar + hashLen
			result = 89 * hashA + lastChar + hashLen
		End If

		Return result
	End Function
End Class

Public Class DotNetToJSFormatConverter
	''' <summary>
	''' The three-section signed .NET pattern collapses to "+0.000". Every other string, including
	''' "0.000", passes through unchanged.
	''' </summary>
	Public Shared Function ConvertNumberFormatToJS(aDotNetString As String) As String
		Select Case aDotNetString
			Case "0.000"
				Return "0.000"
			Case "+0.000;-0.000;0.000"
				Return "+0.000"
			Case Else
				Return aDotNetString
		End Select
	End Function
End Class
