Imports BeldeVel.Core
Imports BeldeVel.Core.ReportingEnums

Public Class JSONStrategyOverview
  Inherits JSONBaseD3Item
  Public Overrides Sub AppendHtml(aParentNode As HtmlAgilityPack.HtmlNode)
    Dim myBaseNode As HtmlAgilityPack.HtmlNode = aParentNode.OwnerDocument.CreateElement("div")
    myBaseNode.SetAttributeValue("class", "center_graph")
    aParentNode.AppendChild(myBaseNode)
    Dim mySVGNode As HtmlAgilityPack.HtmlNode = aParentNode.OwnerDocument.CreateElement("svg")
    mySVGNode.SetAttributeValue("id", Me.id)
    mySVGNode.SetAttributeValue("class", "center_css well RootD3SVG")
    myBaseNode.AppendChild(mySVGNode)
  End Sub

  ''' <summary>
  ''' Sizes the chart so that every car fits on one page. It overwrites heightPerCar and
  ''' dimensions.AR, so a second call starts from the already shrunk height.
  ''' </summary>
  Public Overrides Sub PreLayout()
    'need to calculate the for each car
    'and heightPerCar
    'figure out total height available and 
    'Max y value is total elapsed time of race
    Dim myMaxY As Double = 0
    ' With no cars or no stints, the axis upper bound ends up as 0.
    For Each aCar In cars
      For Each aStint In aCar.stints
        If aStint.endTime > myMaxY Then
          myMaxY = aStint.endTime
        End If
      Next
    Next
    Me.xAxis.domain(1) = myMaxY

    Dim myPageHeight As Double
    ' Any other orientation leaves the page height at 0.
    If Me.PageOrientation = ReportingGlobals.PageOrientation.Landscape Then
      myPageHeight = ReportingConstants.TOTAL_USABLE_PAGE_HEIGHT_LANDSCAPE
    ElseIf Me.PageOrientation = ReportingGlobals.PageOrientation.Portrait Then
      myPageHeight = ReportingConstants.TOTAL_USABLE_PAGE_HEIGHT_PORTRAIT
    End If
    'add two here and forget about top and bottom margins.
    'avoids the risk of a page break because of a few pixels
    Dim myHeight As Double = myPageHeight + 2 - Me.dimensions.margins.top - Me.dimensions.margins.bottom

    Dim myHeightOfCars As Double = GetHeightForCars(heightPerCar)
    ' With no cars the total is 0, so the division below never sees a zero count.
    If myHeightOfCars > myHeight Then
      ' Solves n * h * 21/20 = myHeight. For example, 14 cars and 1000 px give 20 * 1000 / 294 =
      ' 68.03 px per car.
      heightPerCar = 20.0 * myHeight / (21 * cars.Count)
      ' The shrunk chart fills the whole usable page height.
      Me.dimensions.AR = myPageHeight / dimensions.width_px
    Else
      'increase the aspect ratio to allow for the required height
      Dim myReqHeight As Double = myHeightOfCars + dimensions.margins.top + dimensions.margins.bottom
      Me.dimensions.AR = myReqHeight / Me.dimensions.width_px
    End If
  End Sub
  ''' <summary>
  ''' Each car takes its height plus a 1/20 gap. The default of 80 gives 84 per car, so 10 cars
  ''' need 840.
  ''' </summary>
  Private Function GetHeightForCars(heightPerCar As Double) As Double
    Return cars.Count * (heightPerCar + heightPerCar / 20.0)

  End Function
  Public Property title As String
    Get
      Return ElementTitle
    End Get
    Set
      ElementTitle = Value
    End Set
  End Property

  Public Property heightPerCar As Double = 80
  Public Property xAxis As JSONChartAxis
  Public Property cars As List(Of JSONStrategyCarItem) = New List(Of JSONStrategyCarItem)

  Public Sub New()
    Dim i As Double = 0.62
    dimensions = New JSONChartDimensions(700, 700, i)
    dimensions.margins.left = 20
    Dim myMinX As Double = 0.0
    Dim myMaxX As Double = 200.0
    ' The 0 to 200 domain is a starting value only. PreLayout replaces the upper bound with the
    ' longest stint end time. The height passed here is CInt(700 * 0.62) = 434.
    xAxis = New JSONChartXAxis("Elapsed Time", 700, CInt(700 * i), myMinX, myMaxX)
    Me.title = "Strategy Overview"
  End Sub

End Class
