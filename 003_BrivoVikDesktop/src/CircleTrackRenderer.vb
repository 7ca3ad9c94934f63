Imports System.Drawing

''' <summary>
''' Renders circle tracks
''' </summary>
Public Class CircleTrackRenderer
  Implements ICircleTrackRenderer

  Private ReadOnly _sectors As List(Of CircleTrackMapSector)
  Private ReadOnly _isClockwise As Boolean

  ''' <summary>
  ''' Creates a circle track renderer
  ''' </summary>
  Public Sub New(sectors As List(Of CircleTrackMapSector), isClockwise As Boolean)
    ' The list is kept by reference, so later changes to it by the caller show up in later
    ' renders.
    _sectors = sectors
    _isClockwise = isClockwise
  End Sub

  ''' <summary>
  ''' Renders the circle track using the provided geometry
  ''' </summary>
  Public Function RenderTrack(graphics As Graphics, geometry As CircleGeometry,
                             penColor As Color, brush As Brush, trackWidth As Double) As Boolean Implements ICircleTrackRenderer.RenderTrack
    ' Nothing is drawn when either argument is Nothing. A Nothing sector list draws only the
    ' circle.
    If graphics Is Nothing OrElse geometry Is Nothing Then Return False

    ' The circle is drawn first so that sector lines and labels paint over it.
    DrawTrackCircle(graphics, geometry, penColor, trackWidth)

    If _sectors IsNot Nothing Then
      DrawSectors(graphics, geometry, penColor, brush, trackWidth)
    End If

    Return True
  End Function

  Private Sub DrawTrackCircle(graphics As Graphics, geometry As CircleGeometry, penColor As Color, trackWidth As Double)
    Using pen As New Pen(penColor, CSng(trackWidth))
      Dim x As Integer = CInt(geometry.TopLeftX)
      Dim y As Integer = CInt(geometry.TopLeftY)
      Dim diameter As Integer = CInt(geometry.Diameter)
      graphics.DrawEllipse(pen, x, y, diameter, diameter)
    End Using
  End Sub

  Private Sub DrawSectors(graphics As Graphics, geometry As CircleGeometry,
                         penColor As Color, brush As Brush, trackWidth As Double)
    ' Sector lines are 75% of the track width. Example: width 8 gives 6.
    Dim penWidth As Single = CSng(trackWidth * 0.75)
    ' The pen is disposed after the loop, so Draw must not keep a reference to it.
    Using sectorPen As New Pen(penColor, penWidth)
      For Each sector As CircleTrackMapSector In Me._sectors
        ' Each sector is placed on this geometry first, so a resize or a new sector list draws
        ' where the circle is.
        sector.UpdateSectorDimensions(geometry, _isClockwise)
        sector.Draw(graphics, sectorPen, brush)
      Next
    End Using
  End Sub

End Class
