''' <summary>
''' Describes a track map as named, coloured sequences of points (segments) plus free-standing text
''' labels, together with the x and y ranges they sit within. AppendHtml adds no shapes: it only
''' places an empty svg element, identified by the item's id, inside a centred div. The title
''' property reads and writes the inherited ElementTitle, so both names hold one value.
''' JSONTrackMapPoint cannot change once it is built, while segments and annotations are plain
''' settable holders.
''' </summary>
Public Class JSONTrackMap
  Inherits JSONBaseD3Item

  ''' <summary>
  ''' Attaches the wrapper div to the parent before nesting the svg in it; a second call adds
  ''' another pair with the same id.
  ''' </summary>
  Public Overrides Sub AppendHtml(aParentNode As HtmlAgilityPack.HtmlNode)
    Dim myBaseNode As HtmlAgilityPack.HtmlNode = aParentNode.OwnerDocument.CreateElement("div")
    myBaseNode.SetAttributeValue("class", "center_graph")
    aParentNode.AppendChild(myBaseNode)
    Dim mySVGNode As HtmlAgilityPack.HtmlNode = aParentNode.OwnerDocument.CreateElement("svg")
    mySVGNode.SetAttributeValue("id", Me.id)
    mySVGNode.SetAttributeValue("class", "center_css well RootD3SVG")
    myBaseNode.AppendChild(mySVGNode)
  End Sub

  Public Property title As String
    Get
      Return ElementTitle
    End Get
    Set
      ElementTitle = Value
    End Set
  End Property

  Public Property segments As List(Of JSONTrackMapSegment) = New List(Of JSONTrackMapSegment)
  Public Property xRange As Double()
  Public Property yRange As Double()
  Public Property textAnnotations As List(Of JSONTrackMapTextAnnotation) = New List(Of JSONTrackMapTextAnnotation)

  ''' <summary>
  ''' Starts from 700 by 700 dimensions with ratio 0.62 and a left margin of 20; xRange and yRange
  ''' stay Nothing until set.
  ''' </summary>
  Public Sub New()
    Dim i As Double = 0.62
    dimensions = New JSONChartDimensions(700, 700, i)
    dimensions.margins.left = 20
    Me.title = "Track Map"

  End Sub
End Class

''' <summary>
''' Coordinates are fixed by the constructor and exposed read-only.
''' </summary>
Public Class JSONTrackMapPoint
  Private myX As Double
  Private myY As Double

  Public ReadOnly Property x As Double
    Get
      Return myX
    End Get
  End Property
  Public ReadOnly Property y As Double
    Get
      Return myY
    End Get
  End Property

  Public Sub New(anX As Double, aY As Double)
    myX = anX
    myY = aY
  End Sub
End Class

Public Class JSONTrackMapSegment
  Public Property name As String
  Public Property colour As String
  Public Property points As List(Of JSONTrackMapPoint) = New List(Of JSONTrackMapPoint)
  Public Property sectorNameX As Double
  Public Property sectorNameY As Double
  Public Sub New()

  End Sub

End Class

Public Class JSONTrackMapTextAnnotation

  Public Property text As String
  Public Property colour As String
  Public Property x As Double
  Public Property y As Double
  Public Property fontSizeEm As Integer
  Public Property addBackground As Boolean
  Public Property backgroundColour As String
  Public Sub New()

  End Sub
  ''' <summary>
  ''' The parameter names match the property names, so Me. is needed to assign the properties
  ''' instead of the parameters.
  ''' </summary>
  Public Sub New(text As String, colour As String, x As Double, y As Double, fontSizeEm As Integer, addBackground As Boolean, backgroundColour As String)
    Me.text = text
    Me.colour = colour
    Me.x = x
    Me.y = y
    Me.fontSizeEm = fontSizeEm
    Me.addBackground = addBackground
    Me.backgroundColour = backgroundColour

  End Sub
End Class
