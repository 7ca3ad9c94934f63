' Places and draws one named sector marker of a circular track: a short radial tick and a bold
' label, positioned from the sector's angle offset in radians. UpdateSectorDimensions computes the
' tick ends and the label corner, either from a center and radius or from a CircleGeometry, and
' Draw paints them. Draw also measures the label so the next geometry-based update can center it.
' On the first pass the text size is still zero, so the label's corner sits exactly at the
' computed point.
Imports System.Drawing

Public Class CircleTrackMapSector
  Private mySectorName As String
  Private mySectorLength As Double
  Private mySectorAngleOffset As Double
  Private mySectorAngleLength As Double
  Private myNumberOfSteps As Integer = 20
  Private mySectorX As Double
  Private mySectorY As Double
  Private myCenterX As Double
  Private myCenterY As Double
  Private myTextX As Double
  Private myTextY As Double

  Private myTextWidth As Integer
  Private myTextHeight As Integer

  Public ReadOnly Property SectorName() As String
    Get
      Return mySectorName
    End Get
  End Property
  Public ReadOnly Property SectorLength As Double
    Get
      Return mySectorLength
    End Get
  End Property
  Public ReadOnly Property SectorAngleOffset As Double
    Get
      Return mySectorAngleOffset
    End Get
  End Property
  Public ReadOnly Property SectorAngleLength As Double
    Get
      Return mySectorAngleLength
    End Get
  End Property
  Public ReadOnly Property NumberOfSteps As Integer
    Get
      Return myNumberOfSteps
    End Get
  End Property

  Public Sub New(aSectorName As String, aSectorLength As Double, aSectorAngleOffset As Double, aSectorAngleLength As Double)
    mySectorName = aSectorName
    mySectorLength = aSectorLength
    mySectorAngleOffset = aSectorAngleOffset
    mySectorAngleLength = aSectorAngleLength
  End Sub

  Private Const SectorLabelFontSize As Integer = 14

  Public Sub UpdateSectorDimensions(centerX As Double, centerY As Double, circleRadius As Double)
    ' Angle zero points straight up and grows clockwise on a y-down screen: offset π/2 with radius
    ' 100 draws the tick from 90 to 110 right of the center at the center's height and puts the
    ' label at 85.
    myCenterX = centerX + circleRadius * 0.9 * Math.Sin(mySectorAngleOffset)
    myCenterY = centerY - circleRadius * 0.9 * Math.Cos(mySectorAngleOffset)
    mySectorX = centerX + circleRadius * 1.1 * Math.Sin(mySectorAngleOffset)
    mySectorY = centerY - circleRadius * 1.1 * Math.Cos(mySectorAngleOffset)
    myTextX = centerX + circleRadius * 0.85 * Math.Sin(mySectorAngleOffset)
    myTextY = centerY - circleRadius * 0.85 * Math.Cos(mySectorAngleOffset)
  End Sub

  ''' <summary>
  ''' Update sector coordinates using a CircleGeometry
  ''' </summary>
  Public Sub UpdateSectorDimensions(geometry As CircleGeometry, isClockwise As Boolean)
    ' On a counterclockwise track the offset is mirrored by negating it.
    Dim angleckw As Double = If(isClockwise, Me.mySectorAngleOffset, -Me.mySectorAngleOffset)

    ' Compute center points using geometry-based calculations
    Dim centerOffset As Double = 10.0
    Dim centerPoint As PointF = geometry.CalculatePointOnCircle(angleckw, -centerOffset)
    myCenterX = centerPoint.X
    myCenterY = centerPoint.Y

    Dim outerOffset As Double = 10.0
    Dim outerPoint As PointF = geometry.CalculatePointOnCircle(angleckw, outerOffset)
    mySectorX = outerPoint.X
    mySectorY = outerPoint.Y

    ' Compute label coordinates using geometry-based calculations
    Dim textAngle As Double
    If isClockwise Then
      ' The label angle is half a sector length back from the offset, or forward when mirrored:
      ' offset π/2 with length π/3 gives π/3.
      textAngle = Me.mySectorAngleOffset - Me.mySectorAngleLength / 2
    Else
      textAngle = -Me.mySectorAngleOffset + Me.mySectorAngleLength / 2
    End If

    ' The offset is taken relative to the radius, so it equals −0.15·R; a radius of 200 passes
    ' −30.
    Dim labelOffset As Double = geometry.Radius * 0.85 - geometry.Radius
    Dim textPoint As PointF = geometry.CalculatePointOnCircle(textAngle, labelOffset)
    myTextX = textPoint.X - myTextWidth / 2
    myTextY = textPoint.Y - myTextHeight / 2
  End Sub

  Public Sub Draw(myGraphics As Graphics, myPen As Pen, aBrush As Brush)
    myGraphics.DrawLine(myPen, New PointF(CSng(myCenterX), CSng(myCenterY)), New PointF(CSng(mySectorX), CSng(mySectorY)))
    myGraphics.DrawString(mySectorName, New Font("Microsoft Sans Serif", SectorLabelFontSize, FontStyle.Bold), aBrush, New PointF(CSng(myTextX), CSng(myTextY)))
    myTextWidth = CInt(myGraphics.MeasureString(mySectorName, New Font("Microsoft Sans Serif", SectorLabelFontSize, FontStyle.Bold)).Width)
    myTextHeight = CInt(myGraphics.MeasureString(mySectorName, New Font("Microsoft Sans Serif", SectorLabelFontSize, FontStyle.Bold)).Height)
  End Sub

  ''' <summary>
  ''' Copies only the constructor values; coordinates and the measured text size start at zero, so
  ''' the copy needs an UpdateSectorDimensions call before Draw.
  ''' </summary>
  Public Function Clone() As CircleTrackMapSector
    Return New CircleTrackMapSector(mySectorName, mySectorLength, mySectorAngleOffset, mySectorAngleLength)
  End Function

End Class
