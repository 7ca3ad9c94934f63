' Positions and draws one car marker on a circular track map. Sector messages store the angular
' span of the car's current sector (offset and length). CalculateCurrentSectorRatio turns elapsed
' time over an estimated sector time into a fraction of that span. CalculatePoint converts the
' resulting angle into marker, arrow and label coordinates held in protected fields. Draw, DrawCar
' and DrawLabel only read those fields, so CalculatePoint has to run after each ratio update and
' before drawing. CalculateDelayedCarCircleTrackMapParameters and ApplyParameters produce and
' apply a snapshot of sector state for the position the car held a given time earlier.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports BeldeVel.Core.WinForms.Helpers
Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.WinFormsControls.TrackMaps.BaseTrackMap

Public Class CircleTrackMapCar
    Inherits BaseTrackMapCar

    ''' <summary>
    ''' Label font sizes in points; highlighted labels switch from 10 to 16.8.
    ''' </summary>
    Private Const DEFAULT_FONT_SIZE As Integer = 10
    Private Const HIGHLIGHTED_FONT_SIZE As Double = 16.8
    ''' <summary>
    ''' Radius offsets passed to CalculatePointOnCircle for the label. On track the label is 30
    ''' beyond the track line; in the pits it is 15 further in the negative direction than the pit
    ''' marker centre.
    ''' </summary>
    Private Const LABEL_RADIUS_OFFSET As Double = 30.0
    Private Const PIT_LABEL_RADIUS_OFFSET As Double = 15.0
    ''' <summary>
    ''' Added to the marker half-length for class leaders in CalculateTrackPosition and to the
    ''' outline pen width in DrawCar.
    ''' </summary>
    Private Const CLASS_LEADER_WIDTH_BONUS As Integer = 4
    Private Const CLASS_LEADER_PEN_WIDTH_BONUS As Integer = 10
    Private Const DEFAULT_CAR_DOT_RADIUS As Double = 3.0
    Private Const DEFAULT_CAR_DOT_SIZE As Double = 6.0
    ''' <summary>
    ''' The arrow pen width is this fraction of the arrowSize kept by CalculatePoint, so an
    ''' arrowSize of 40 gives a pen width of 4.
    ''' </summary>
    Private Const ARROW_WIDTH_RATIO As Double = 0.1
    ''' <summary>
    ''' Last-resort sector time returned by GetSectorAverageTime when no recorded time, target-speed
    ''' estimate or current average is usable.
    ''' </summary>
    Private Const DEFAULT_SECTOR_AVERAGE_TIME As Double = 20.0

    ''' <summary>
    ''' Coordinates written by CalculatePoint and read by DrawCar. Inner and outer are the two ends
    ''' of the radial marker line.
    ''' </summary>
    Protected innerPositionX As Double
    Protected innerPositionY As Double
    Protected outerPositionX As Double
    Protected outerPositionY As Double
    Protected centerPositionX As Double
    Protected centerPositionY As Double
    Protected arrowStartPositionX As Double
    Protected arrowStartPositionY As Double
    Protected arrowTipPositionX As Double
    Protected arrowTipPositionY As Double
    Protected arrowSize As Double

    ''' <summary>
    ''' Label anchor written by the pit and track position helpers and read by Draw and
    ''' GetLabelPosition.
    ''' </summary>
    Protected labelPositionX As Double
    Protected labelPositionY As Double

    ''' <summary>
    ''' At ratio 0 the car sits at offset - length, and at ratio 1 it sits at offset.
    ''' currentSectorAngle is the part of the length covered so far.
    ''' </summary>
    Private currentSectorAngleOffset As Double = 0
    Private currentSectorAngleLength As Double = 0
    Private currentSectorAngle As Double = 0

    Public Property SectorList As List(Of CircleTrackMapSector)

    Private Const LEADER_INDICATOR_PADDING As Single = 3.0F
    Private Const LEADER_INDICATOR_BORDER_WIDTH As Single = 2.0F

    Public Sub New(aCarID As String, aCarColour As Color, aCategoryID As String, aTyreManufacturerID As String)
        MyBase.New(aCarID, aCarID, aCarColour, aCategoryID, aTyreManufacturerID)
    End Sub

    ' Gets the current label position
    Public Function GetLabelPosition() As PointF
        Return New PointF(CSng(labelPositionX), CSng(labelPositionY))
    End Function

    ' Gets the label position at the given radius offset from the current angle
    Public Function GetLabelPositionAtRadius(geometry As CircleGeometry, radiusOffset As Double, isClockwise As Boolean) As PointF
        ' Unlike GetLabelPosition, this recomputes from the live sector angles, so it does not
        ' depend on CalculatePoint having run.
        Dim currentAngle As Double = GetCurrentAngle(isClockwise)
        Return geometry.CalculatePointOnCircle(currentAngle, radiusOffset)
    End Function

    ' Calculates the actual current angle the car has travelled
    Public Function GetCurrentAngle(isClockwise As Boolean) As Double
        ' Angles increase clockwise, and anticlockwise maps mirror the whole result by negating
        ' it. Example: offset 90, length 30 and covered angle 15 give 75, or -75 anticlockwise.
        If isClockwise Then
            Return currentSectorAngleOffset - currentSectorAngleLength + currentSectorAngle
        Else
            Return -(currentSectorAngleOffset - currentSectorAngleLength + currentSectorAngle)
        End If
    End Function

    ' Stores Sector Angle Information
    Public Sub HandleSectorMessage(aSectorAngleOffset As Double, aSectorAngleLength As Double, aTimeOfCrossing As Double,
                                   anAverageTime As Double, aSectorIndex As Integer, aTrackStatus As Integer)
        ' The new span is stored here, but currentSectorAngle keeps its old value until the next
        ' CalculateCurrentSectorRatio call rescales it against the new length.
        currentSectorAngleOffset = aSectorAngleOffset
        currentSectorAngleLength = aSectorAngleLength

        UpdateCurrentSectorValues(aTimeOfCrossing, anAverageTime, aSectorIndex, aTrackStatus)
    End Sub

    ' Calculates the Ratio of the current time in sector divided by the average sector time
    Public Overrides Sub CalculateCurrentSectorRatio(aTimeOfDay As Double, aTrackStatus As eTrackStatus,
                                                     aTrackMapDefinitionContainer As TrackMapDefinitionContainer)
        ' The base call sets myCurrentSectorRatio from the time since the last crossing and the
        ' estimated sector time. The covered angle is that fraction of the span, so ratio 0.5 of a
        ' length of 30 gives 15.
        MyBase.CalculateCurrentSectorRatio(aTimeOfDay, myTimeOfLastSectorCrossing,
                                    GetSectorAverageTime(aTrackStatus, myCurrentSectorIndex, SectorList))

        currentSectorAngle = currentSectorAngleLength * myCurrentSectorRatio
    End Sub

    ' Calculates the Ratio of the current time in sector divided by the average sector time
    Public Overrides Sub CalculateCurrentSectorRatio(timeLastCrossingComputerTime As Date, aTrackStatus As eTrackStatus,
                                                     aTrackMapDefinitionContainer As TrackMapDefinitionContainer)
        ' Works like the time-of-day overload, except that elapsed time is measured from a
        ' wall-clock crossing time.
        MyBase.CalculateCurrentSectorRatio(timeLastCrossingComputerTime, GetSectorAverageTime(aTrackStatus, myCurrentSectorIndex, SectorList))

        currentSectorAngle = currentSectorAngleLength * myCurrentSectorRatio
    End Sub

    ''' <summary>
    ''' Gives the same angle as GetCurrentAngle, because negating each term before combining them
    ''' equals negating the combined result.
    ''' </summary>
    Private Function CalculateAngleForDirection(isClockwise As Boolean) As Double
        Dim localCurrentSectorAngle As Double
        Dim localCurrentSectorAngleOffset As Double
        Dim localCurrentSectorAngleLength As Double

        If isClockwise Then
            localCurrentSectorAngle = currentSectorAngle
            localCurrentSectorAngleOffset = currentSectorAngleOffset
            localCurrentSectorAngleLength = currentSectorAngleLength
        Else
            localCurrentSectorAngle = -currentSectorAngle
            localCurrentSectorAngleOffset = -currentSectorAngleOffset
            localCurrentSectorAngleLength = -currentSectorAngleLength
        End If

        Return localCurrentSectorAngleOffset - localCurrentSectorAngleLength + localCurrentSectorAngle
    End Function

    Private Sub CalculatePitPosition(geometry As CircleGeometry, angle As Double)
        ' Pit markers sit at radius offset 0.65 × Radius - Radius = -0.35 × Radius. For Radius 200
        ' that is -70, with the marker spanning -82 to -58 and the label at -85.
        Dim pitStart As Double = geometry.Radius * 0.65
        Dim radiusCenter As Double = pitStart - geometry.Radius

        Dim offsetInner As PointF = geometry.CalculatePointOnCircle(angle, radiusCenter - 12)
        innerPositionX = offsetInner.X
        innerPositionY = offsetInner.Y

        Dim outerOffsetPoint As PointF = geometry.CalculatePointOnCircle(angle, radiusCenter + 12)
        outerPositionX = outerOffsetPoint.X
        outerPositionY = outerOffsetPoint.Y

        Dim labelOffsetPoint As PointF = geometry.CalculatePointOnCircle(angle, radiusCenter - PIT_LABEL_RADIUS_OFFSET)
        labelPositionX = labelOffsetPoint.X
        labelPositionY = labelOffsetPoint.Y
    End Sub

    Private Sub CalculateTrackPosition(geometry As CircleGeometry, angle As Double, arrowSize As Double)
        ' Half-length of the radial marker: 12 on either side of the track line, or 16 for class
        ' leaders.
        Dim exaggeratedLineLength As Integer = 12

        If IsClassLeader Then
            exaggeratedLineLength += CLASS_LEADER_WIDTH_BONUS
        End If

        Dim offsetInner As PointF = geometry.CalculatePointOnCircle(angle, -exaggeratedLineLength)
        innerPositionX = offsetInner.X
        innerPositionY = offsetInner.Y

        Dim outerOffsetPoint As PointF = geometry.CalculatePointOnCircle(angle, exaggeratedLineLength)
        outerPositionX = outerOffsetPoint.X
        outerPositionY = outerOffsetPoint.Y

        Dim centerOffsetPoint As PointF = geometry.CalculatePointOnCircle(angle, 0)
        centerPositionX = centerOffsetPoint.X
        centerPositionY = centerOffsetPoint.Y

        ' The arrow runs from the circle's centre to the inner end of the marker.
        arrowStartPositionX = geometry.CenterX
        arrowStartPositionY = geometry.CenterY

        Dim arrowTipPoint As PointF = geometry.CalculatePointOnCircle(angle, -exaggeratedLineLength)
        arrowTipPositionX = arrowTipPoint.X
        arrowTipPositionY = arrowTipPoint.Y

        ' The label sits at offset 30, beyond the outer end of the marker (12, or 16 for leaders).
        Dim labelOffsetPoint As PointF = geometry.CalculatePointOnCircle(angle, LABEL_RADIUS_OFFSET)
        labelPositionX = labelOffsetPoint.X
        labelPositionY = labelOffsetPoint.Y
    End Sub

    ' Calculates the offsetted point given a radius, ratio and direction
    Public Sub CalculatePoint(geometry As CircleGeometry, isClockwise As Boolean, inPits As Boolean, arrowSize As Double)
        ' Call this after the sector ratio has been updated. The chosen helper overwrites the
        ' marker and label fields, and arrowSize is kept for DrawCar's arrow width.
        Dim currentSectorPositionAngle As Double = CalculateAngleForDirection(isClockwise)

        If inPits Then
            CalculatePitPosition(geometry, currentSectorPositionAngle)
        Else
            CalculateTrackPosition(geometry, currentSectorPositionAngle, arrowSize)
        End If

        Me.arrowSize = arrowSize
    End Sub

    ' Draw this Track Map Point onto the supplied buffer
    Public Overrides Sub Draw(aGraphics As Graphics, aColour As Color, borderColour As Color, categoryColour As Color,
                              aIsBlackBackground As Boolean, anIsHighlighted As Boolean,
                              isGhost As Boolean, aTrackMapScaleValue As Double, highlighLeaders As Boolean)
        ' Draws with DrawCar's default marker size, so an outline appears only for class leaders.
        ' The label is drawn last so it sits above the marker.
        DrawCar(aGraphics, aColour, aIsBlackBackground, anIsHighlighted)
        DrawLabel(aGraphics, aIsBlackBackground, anIsHighlighted, New PointF(CSng(labelPositionX), CSng(labelPositionY)),
                  aColour)
    End Sub

    Private Function GetForegroundColor(isBlackBackground As Boolean) As Color
        Return If(isBlackBackground, Color.White, Color.Black)
    End Function

    Public Sub DrawLabel(aGraphics As Graphics, aIsBlackBackground As Boolean, anIsHighlighted As Boolean,
                     aLabelPosition As PointF, labelColor As Color)
        Dim fontSize As Double = DEFAULT_FONT_SIZE
        ' A hyphen in the ID marks a ghost; the renderer builds ghost IDs as the car ID, a hyphen
        ' and a suffix. Highlighted and ghost labels use the car's own colour instead of the
        ' passed colour.
        Dim isGhostCar As Boolean = CarID.Contains("-")

        If anIsHighlighted Then
            fontSize = HIGHLIGHTED_FONT_SIZE
            labelColor = CarColor
        ElseIf isGhostCar Then
            labelColor = CarColor
        End If

        ' Text is centred both ways on the label point, which the leader indicators also use as
        ' their centre.
        Using f As New Font("Arial", CSng(fontSize), FontStyle.Bold), drawFormat As New StringFormat With {
            .Alignment = StringAlignment.Center,
            .LineAlignment = StringAlignment.Center
        }

            Dim textSize As SizeF = aGraphics.MeasureString(CarID, f)
            Dim textBrush As Brush

            ' The overall-leader star takes precedence over the class-leader square. Both are
            ' filled with labelColor, so the text brush comes from GetBrushForTextColor rather
            ' than being a plain labelColor brush.
            If IsOverallLeader Then
                DrawOverallLeaderIndicator(aGraphics, aLabelPosition, textSize, aIsBlackBackground, labelColor)
                textBrush = ColorFunctionsWinForms.GetBrushForTextColor(labelColor)
            ElseIf IsClassLeader Then
                DrawClassLeaderIndicator(aGraphics, aLabelPosition, textSize, aIsBlackBackground, labelColor)
                textBrush = ColorFunctionsWinForms.GetBrushForTextColor(labelColor)
            Else
                textBrush = New SolidBrush(labelColor)
            End If

            aGraphics.DrawString(CarID, f, textBrush, aLabelPosition, drawFormat)

            ' Only the SolidBrush created in this method is disposed here; the brush returned by
            ' GetBrushForTextColor is left as returned.
            If Not IsOverallLeader AndAlso Not IsClassLeader Then
                textBrush.Dispose()
            End If
        End Using
    End Sub

    Private Sub DrawOverallLeaderIndicator(aGraphics As Graphics, labelPosition As PointF, textSize As SizeF,
                                           isBlackBackground As Boolean, fillColor As Color)
        Dim leaderBorderColor As Color = GetForegroundColor(isBlackBackground)

        ' Use the larger dimension as diameter for consistent indicator size
        Dim indicatorDiameter As Single = Math.Max(textSize.Width, textSize.Height) + 6

        ' A star 4 wider is filled in the foreground colour first, then the label-coloured star on
        ' top, which leaves a border. For example, text measuring 20×12 gives a diameter of 26 and
        ' a 30-wide shadow.
        Dim shadowPoints = GetCenteredStarPointArray(labelPosition.X, labelPosition.Y, indicatorDiameter + 4, 0)
        Using starShadowBrush As New SolidBrush(leaderBorderColor)
            aGraphics.FillPolygon(starShadowBrush, shadowPoints)
        End Using

        Dim points = GetCenteredStarPointArray(labelPosition.X, labelPosition.Y, indicatorDiameter, 0)
        Using starBrush As New SolidBrush(fillColor)
            aGraphics.FillPolygon(starBrush, points)
        End Using
    End Sub

    Private Sub DrawClassLeaderIndicator(aGraphics As Graphics, labelPosition As PointF, textSize As SizeF,
                                         isBlackBackground As Boolean, fillColor As Color)
        Dim leaderBorderColor As Color = GetForegroundColor(isBlackBackground)

        'Square indicator
        Dim indicatorDiameter As Single = Math.Max(textSize.Width, textSize.Height) + 6

        ' Square calculations
        Dim squareX = labelPosition.X - indicatorDiameter / 2
        Dim squareY = labelPosition.Y - indicatorDiameter / 2
        ' The shadow square extends 2 beyond the main square on every side and is drawn first, so
        ' it shows as a frame.
        Dim squareBounds As New RectangleF(squareX - 2, squareY - 2, indicatorDiameter + 4, indicatorDiameter + 4)

        ' Draw shadow square
        Using shadowBrush As New SolidBrush(leaderBorderColor)
            aGraphics.FillRectangle(shadowBrush, squareBounds)
        End Using

        ' Draw main square
        Dim bounds As New RectangleF(squareX, squareY, indicatorDiameter, indicatorDiameter)
        Using classLeaderBrush As New SolidBrush(fillColor)
            aGraphics.FillRectangle(classLeaderBrush, bounds)
        End Using
    End Sub

    Public Sub DrawCar(aGraphics As Graphics, aColour As Color, aIsBlackBackground As Boolean, anIsHighlighted As Boolean,
                       Optional carMarkerSize As Double = DEFAULT_CAR_DOT_SIZE, Optional isLeaderOrFollowed As Boolean = False)
        ' Black or white is chosen so the outline contrasts with the background.
        Dim labelColor As Color = GetForegroundColor(aIsBlackBackground)

        ' A wider foreground-coloured line is drawn under the car line. With marker size 6 the
        ' outline pen is 10, which shows 2 on each side of the car colour.
        If isLeaderOrFollowed OrElse IsClassLeader Then
            Using labelcolorPen As New Pen(labelColor, CSng(carMarkerSize + CLASS_LEADER_WIDTH_BONUS))
                labelcolorPen.StartCap = LineCap.Round
                labelcolorPen.EndCap = LineCap.Round

                aGraphics.DrawLine(labelcolorPen,
                                New PointF(CSng(innerPositionX), CSng(innerPositionY)),
                                 New PointF(CSng(outerPositionX), CSng(outerPositionY)))
            End Using
        End If

        Using carPen As New Pen(aColour, CSng(carMarkerSize))
            carPen.StartCap = LineCap.Round
            carPen.EndCap = LineCap.Round

            aGraphics.DrawLine(carPen, New PointF(CSng(innerPositionX), CSng(innerPositionY)),
                                       New PointF(CSng(outerPositionX), CSng(outerPositionY)))
        End Using

        ' Draw an arrow if highlighted.
        If anIsHighlighted Then

            ' The arrowhead cap sits on the start point, the marker's inner end, so the arrow
            ' points from the map centre towards the car.
            Using carpen As New Pen(aColour, CSng(ARROW_WIDTH_RATIO * arrowSize))
                carpen.StartCap = LineCap.ArrowAnchor
                carpen.EndCap = LineCap.Round

                aGraphics.DrawLine(carpen, New PointF(CSng(arrowTipPositionX), CSng(arrowTipPositionY)),
                                           New PointF(CSng(arrowStartPositionX), CSng(arrowStartPositionY)))
            End Using
        End If
    End Sub

    Private Function GetCenteredStarPointArray(centerX As Single, centerY As Single, width As Single, borderWidth As Single) As PointF()
        ' Adjust the width to account for the border
        Dim adjustedWidth As Single = width - 2 * borderWidth

        ' Calculate the positions for the outer points to form a 4-pointed star centered at (centerX, centerY)
        Dim halfWidth As Single = adjustedWidth / 2.0F
        ' The shape is a square of side adjustedWidth centred on the point, with a spike in the
        ' middle of each side reaching a quarter width beyond it. For width 26 the sides are 13
        ' from the centre and the spike tips are 19.5.
        Dim starX As Single = centerX - halfWidth
        Dim starY As Single = centerY - halfWidth

        ' Define the points of the star with adjusted width for the border
        Dim p1 As New PointF(starX, starY)
        ' Points run clockwise on screen from the top-left corner (top spike, right, bottom,
        ' left), so FillPolygon receives one non-crossing outline.
        Dim p2 As New PointF(starX + adjustedWidth / 4.0F, starY)
        Dim p3 As New PointF(starX + adjustedWidth / 2.0F, starY - adjustedWidth / 4.0F)
        Dim p4 As New PointF(starX + 0.75F * adjustedWidth, starY)
        Dim p5 As New PointF(starX + adjustedWidth, starY)
        Dim p6 As New PointF(starX + adjustedWidth, starY + adjustedWidth / 4.0F)
        Dim p7 As New PointF(starX + 1.25F * adjustedWidth, starY + adjustedWidth / 2.0F)
        Dim p8 As New PointF(starX + adjustedWidth, starY + 3.0F * adjustedWidth / 4.0F)
        Dim p9 As New PointF(starX + adjustedWidth, starY + adjustedWidth)
        Dim p10 As New PointF(starX + 0.75F * adjustedWidth, starY + adjustedWidth)
        Dim p11 As New PointF(starX + adjustedWidth / 2.0F, starY + 1.25F * adjustedWidth)
        Dim p12 As New PointF(starX + adjustedWidth / 4.0F, starY + adjustedWidth)
        Dim p13 As New PointF(starX, starY + adjustedWidth)
        Dim p14 As New PointF(starX, starY + 3.0F * adjustedWidth / 4.0F)
        Dim p15 As New PointF(starX - adjustedWidth / 4.0F, starY + adjustedWidth / 2.0F)
        Dim p16 As New PointF(starX, starY + adjustedWidth / 4.0F)

        ' Return the array of points representing the star shape
        Return New PointF() {p1, p2, p3, p4, p5, p6, p7, p8, p9, p10, p11, p12, p13, p14, p15, p16}
    End Function

    Public Sub ApplyParameters(params As CircleTrackMapCarParameters)
        ' Replaces the sector state with a snapshot, for example from
        ' CalculateDelayedCarCircleTrackMapParameters. The angle is ratio × length of the
        ' snapshot's own span, and CalculatePoint must run again before drawing.
        myCurrentSectorRatio = params.CurrentSectorRatio
        currentSectorAngle = params.GetCurrentSectorAngle()
        currentSectorAngleOffset = params.CurrentSectorAngleOffset
        currentSectorAngleLength = params.CurrentSectorAngleLength
    End Sub

    Private Function GetSectorAverageTime(trackStatus As eTrackStatus, sectorIndex As Integer, aSectorList As List(Of CircleTrackMapSector)) As Double
        ' First try to use known average sector times
        If myAverageSectorTimes.Count > trackStatus AndAlso
           myAverageSectorTimes(trackStatus).Count > sectorIndex AndAlso
           myAverageSectorTimes(trackStatus)(sectorIndex) > 0 Then
            Return myAverageSectorTimes(trackStatus)(sectorIndex)

            ' Try to calculate from target speed and sector length
        Else
            ' Example: a sector length of 500 at target speed 50 gives 10. This branch requires a
            ' valid index and a positive length.
            Dim targetSpeed? = GetTargetSpeedForStatus(trackStatus)
            If targetSpeed.HasValue AndAlso aSectorList IsNot Nothing AndAlso
               sectorIndex >= 0 AndAlso sectorIndex < aSectorList.Count AndAlso
               aSectorList(sectorIndex).SectorLength > 0 Then
                Return aSectorList(sectorIndex).SectorLength / targetSpeed.Value

            ' Fall back to current sector average or default
            ElseIf myCurrentSectorAverageTime > 0 Then
                Return myCurrentSectorAverageTime
            Else
                Return DEFAULT_SECTOR_AVERAGE_TIME
            End If
        End If
    End Function

    ' Calculate previous sector index, handling wrap-around for circular tracks
    Private Function GetPreviousSectorIndex(currentIndex As Integer, sectorCount As Integer) As Integer
        ' Wraps around the lap. With 4 sectors, index 0 gives 3 and index 2 gives 1.
        Dim previousIndex As Integer = currentIndex - 1
        If previousIndex < 0 Then
            previousIndex = sectorCount - 1
        End If
        Return previousIndex
    End Function

    Public Function CalculateDelayedCarCircleTrackMapParameters(aTimeLoss As Double, aTrackStatus As eTrackStatus,
                                                                aSectorList As List(Of CircleTrackMapSector)) As CircleTrackMapCarParameters
        ' Subtracting the time already spent in the current sector shows whether the earlier point
        ' is still in this sector (result ≤ 0) or how much time must be walked back through
        ' previous sectors.
        Dim adjustedTimeInSector As Double = aTimeLoss - myTimeSpentInCurrentSector

        If adjustedTimeInSector > 0 AndAlso aSectorList.Count > 0 Then
            ' Iterate backward through sectors until adjustedTimeInSector fits in one sector
            Dim backwardSectorIndex As Integer = GetPreviousSectorIndex(myCurrentSectorIndex, aSectorList.Count)
            Dim keepLooking As Boolean = True

            ' Each pass removes one previous sector's estimated time until the remainder fits.
            ' Example: loss 25 with 5 spent here leaves 20; a previous sector of 12 leaves 8; the
            ' one before, of 15, holds 8, so the car is 15 - 8 = 7 into it.
            While keepLooking
                Dim sectorDuration As Double = GetSectorAverageTime(aTrackStatus, backwardSectorIndex, aSectorList)

                ' A non-positive estimate leaves keepLooking True, so the method falls through to
                ' return Nothing.
                If sectorDuration <= 0 Then
                    Exit While
                End If

                If sectorDuration >= adjustedTimeInSector Then
                    keepLooking = False
                Else
                    adjustedTimeInSector -= sectorDuration
                End If

                If keepLooking Then
                    backwardSectorIndex = GetPreviousSectorIndex(backwardSectorIndex, aSectorList.Count)
                End If
            End While

            ' Found sector where adjustedTimeInSector fits - calculate ratio and return
            If Not keepLooking Then
                Dim foundSectorTime As Double = GetSectorAverageTime(aTrackStatus, backwardSectorIndex, aSectorList)

                If foundSectorTime > 0 AndAlso aSectorList.Count > backwardSectorIndex Then
                    Dim targetSector As CircleTrackMapSector = aSectorList(backwardSectorIndex)
                    ' Uses the found sector's own angles. The time into it is its duration minus
                    ' the time still left to go back, and the constructor turns that into a
                    ' clamped ratio.
                    Return New CircleTrackMapCarParameters(targetSector.SectorAngleLength, targetSector.SectorAngleOffset,
                                                          foundSectorTime - adjustedTimeInSector, foundSectorTime)
                End If
            End If
        Else
            ' Delayed position is still in the current sector - use current sector
            Dim currentTimeInSector As Double = myTimeSpentInCurrentSector - aTimeLoss
            Return New CircleTrackMapCarParameters(currentSectorAngleLength, currentSectorAngleOffset,
                                                  currentTimeInSector, GetSectorAverageTime(aTrackStatus, myCurrentSectorIndex, aSectorList))
        End If

        ' Reached when the walk stopped on a non-positive sector time or the found index is out of
        ' range, so callers must handle Nothing.
        Return Nothing
    End Function
End Class
