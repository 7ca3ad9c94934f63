' Represents one car on a full-track map. It takes sector, loop, distance or GPS updates, turns
' them into a screen position with an optional direction or radar arrow, and paints the car
' marker, label and highlight flash. The positioning methods read stored sector geometry together
' with the base car's sector ratio. One CalculatePoint method must run before Draw, because Draw
' only paints the coordinates that method left in myX, myY, the arrow ends and the text centre.
' Delayed ghost positions come from CalculateDelayedCarFullTrackMapParameters and are fed back
' through ApplyParameters before the estimated-position method runs. The class also keeps best-lap
' and last-lap timing, building a last lap from sector and lap messages that arrive separately.
Imports System.Drawing.Drawing2D
Imports System.Runtime.CompilerServices
Imports BeldeVel.ProjectFramework
Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions

''' <summary>
''' The sector index, sector ratio, time spent in sector, leader flags, ReportName and display
''' string used below are not declared here and come from the base car.
''' </summary>
Public Class FullTrackMapCar2
    Inherits BrivoVik.WinFormsControls.TrackMaps.BaseTrackMap.BaseTrackMapCar

    ''' <summary>
    ''' Screen-space ends of the line Draw paints with an arrow cap at its start. The calculate
    ''' methods reset them to -100 when no arrow applies, which puts that line off the visible map.
    ''' </summary>
    Protected myStartArrowX As Double
    Protected myStartArrowY As Double
    Protected myEndArrowX As Double
    Protected myEndArrowY As Double
    ''' <summary>
    ''' Arrow length from the last calculate call. Draw also derives the highlight pen width from
    ''' it.
    ''' </summary>
    Protected myArrowSize As Double
    ''' <summary>
    ''' Screen-space centre of the car circle, where Draw centres the label text.
    ''' </summary>
    Protected myCenterTextSqaureX As Double
    Protected myCenterTextSqaureY As Double
    ''' <summary>
    ''' Top-left corner of the 28 x scale square that bounds the car circle: the centre minus
    ''' CAR_CIRCLE_RADIUS x scale on each axis.
    ''' </summary>
    Protected myX As Double
    Protected myY As Double
    'If this value is is changed please conside the value CAR_CIRCLE_MARGIN in the FULLTrackMap2 class
    Protected Const CAR_CIRCLE_RADIUS As Integer = 14

    'Current Values for storing Sector Data used to find position on track
    Private currentSectorLength As Double = 0
    ''' <summary>
    ''' Sector geometry from the eight-argument HandleSectorMessage or from ApplyParameters.
    ''' CalculatePointForEstimatedTrackPosition reads it together with myCurrentSectorRatio.
    ''' </summary>
    Private currentSectorStartDistance As Double = 0
    Private currentSectorStartIndex As Integer = 0
    Private currentSectorEndIndex As Integer = 0
    ''' <summary>
    ''' Wall-clock time of the last sector message, kept apart from the timing-system crossing time.
    ''' </summary>
    Private myLastComputerTimeOfSectorCrossing As Date = Date.Now
    ''' <summary>
    ''' -1 selects the main track contour; any other value indexes AdditionalTrackContourContainers
    ''' in CalculatePointForLoopBasedTrackPosition.
    ''' </summary>
    Private myCurrentContourIndex As Integer = -1
    ''' <summary>
    ''' Sector geometry from the last loop message, read only by the loop-based positioning path.
    ''' </summary>
    Private myCurrentSectorIndexLoopBased As Integer = 0
    Private myCurrentSectorStartDistanceLoopBased As Integer = 0
    Private myCurrentSectorLengthLoopBased As Double = 0
    Private myCurrentSectorStartIndexLoopBased As Integer = 0
    Private myCurrentSectorEndIndexLoopBased As Integer = 0
    Private myLastComputerTimeOfLoopCrossing As Date = Date.Now

    Public ReadOnly Property X As Double
        Get
            Return myX
        End Get
    End Property
    Public ReadOnly Property Y As Double
        Get
            Return myY
        End Get
    End Property

    Public ReadOnly Property LastComputerTimeOfSectorCrossing As Date
        Get
            Return myLastComputerTimeOfSectorCrossing
        End Get
    End Property
    Public ReadOnly Property LastComputerTimeOfLoopCrossing As Date
        Get
            Return myLastComputerTimeOfLoopCrossing
        End Get
    End Property

    ''' <summary>
    ''' Latitude and Longitude are set by UpdateLatLongPositions, which also derives GpsX and GpsY
    ''' for CalculatePointGps. TrackDistance drives the distance-based path.
    ''' </summary>
    Public Latitude As Double = 0
    Public Longitude As Double = 0
    Public GpsX As Double = 0
    Public GpsY As Double = 0
    Public TrackDistance As Double = 0


    Public DeployActive As Boolean = False
    Public RegenActive As Boolean = False

    ''' <summary>
    ''' Draw checks this for the Selected, Favorite and Searching styles.
    ''' </summary>
    Public Property HighlightType As Enums.eCarHighlightType = Enums.eCarHighlightType.NoHighlight

    ''' <summary>
    ''' Sort rank by highlight: 0 for none, searching or any unlisted value, 1 for pit-in lap, 2 for
    ''' pit-out lap, and 3 for favourite or selected.
    ''' </summary>
    Public ReadOnly Property HighlightCategoryForSorting As Integer
        Get
            Select Case HighlightType
                Case Enums.eCarHighlightType.NoHighlight
                    Return 0
                Case Enums.eCarHighlightType.Searching
                    Return 0
                Case Enums.eCarHighlightType.PitInLap
                    Return 1
                Case Enums.eCarHighlightType.PitOutLap
                    Return 2
                Case Enums.eCarHighlightType.Favorite
                    Return 3
                Case Enums.eCarHighlightType.Selected
                    Return 3
            End Select
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' Builds the base car, then sets the sideways track offset that CalculateFullTrackXandY
    ''' applies to the drawn position.
    ''' </summary>
    Sub New(ByVal aCarID As String,
            ByVal aDisplayString As String,
            ByVal aCarColour As Color,
            ByVal aCategoryID As String,
            ByVal aTyreManufacturerID As String)
        MyBase.New(aCarID, aDisplayString, aCarColour, aCategoryID, aTyreManufacturerID)

        calculateTrackOffset()

    End Sub


    ''' <summary>
    ''' myTrackOffset shifts the marker sideways from the contour in the non-radar arrow path. Draw
    ''' paints nothing while drawMe is False.
    ''' </summary>
    Private myTrackOffset As Double = 0
    Private drawMe As Boolean = True

    Private Sub calculateTrackOffset()
        myTrackOffset = 0
    End Sub

    ''' <summary>
    ''' Records which contour and contour sector the car's last loop crossing belongs to. The base
    ''' handler runs first, then the loop-based geometry and both crossing times are stored.
    ''' </summary>
    Public Overrides Sub HandleLoopMessage(contourIndex As Integer, _
                                           contourSector As ProcessedTrackMapSector, _
                                           loopCrossingTime As Double)
        MyBase.HandleLoopMessage(contourIndex, contourSector, loopCrossingTime)

        myCurrentContourIndex = contourIndex
        myCurrentSectorIndexLoopBased = contourSector.Index
        myCurrentSectorStartDistanceLoopBased = contourSector.StartDistance
        myCurrentSectorLengthLoopBased = contourSector.Length
        myCurrentSectorStartIndexLoopBased = contourSector.StartIndex
        myCurrentSectorEndIndexLoopBased = contourSector.EndIndex

        ' Timing-system time of the crossing, as opposed to the wall-clock time stored on the next
        ' line.
        myLastTimeOfLoopCrossing = loopCrossingTime

        myLastComputerTimeOfLoopCrossing = Date.Now
    End Sub

    ''' <summary>
    ''' Runs the four-argument handler first, so the sector index and ratio state are updated, then
    ''' stores the geometry that the estimated-position path needs.
    ''' </summary>
    Public Sub HandleSectorMessage(aSectorIndex As Integer, _
                                   anAverageTime As Double, _
                                   aTimeOfCrossing As Double, _
                                   aSectorLength As Double, _
                                   aSectorStartDistance As Double, _
                                   aSectorStartIndex As Integer, _
                                   aSectorEndIndex As Integer, _
                                   aTrackStatus As Integer)

        HandleSectorMessage(aSectorIndex, anAverageTime, aTimeOfCrossing, aTrackStatus)

        currentSectorLength = aSectorLength
        currentSectorStartDistance = aSectorStartDistance
        currentSectorStartIndex = aSectorStartIndex
        currentSectorEndIndex = aSectorEndIndex

    End Sub

    ''' <summary>
    ''' Updates the sector index and wall-clock crossing time. It then passes the crossing and
    ''' average times to UpdateCurrentSectorValues, which maintains the ratio and time-in-sector
    ''' values read elsewhere.
    ''' </summary>
    Public Sub HandleSectorMessage(aSectorIndex As Integer, _
                                   anAverageTime As Double, _
                                   aTimeOfCrossing As Double, _
                                   aTrackStatus As Integer)


        myCurrentSectorIndex = aSectorIndex
        myLastComputerTimeOfSectorCrossing = Date.Now
        UpdateCurrentSectorValues(aTimeOfCrossing, anAverageTime, aSectorIndex, aTrackStatus)


    End Sub

    ''' <summary>
    ''' Positions the car inside the current timed sector, at the fraction of that sector given by
    ''' myCurrentSectorRatio.
    ''' </summary>
    Public Sub CalculatePointForEstimatedTrackPosition(ByVal aTransform As AutoScaleTranslationTransform, _
                                                       ByVal aTrackDataList As List(Of TrackMapPoint), _
                                                       ByVal aTrackMapScaleValue As Double, _
                                                       ByVal aRangeForTangent As Integer, _
                                                       ByVal aArrowSize As Integer, _
                                                       ByVal aRadarLine As Boolean)
        Dim theSectorIndex As Integer = currentSectorStartIndex
        Dim theSectorRatio As Double = myCurrentSectorRatio
        ' A start index of -1 or less has no point to search from. The search then starts at the
        ' contour's last point with a ratio of 1, which places the car at the sector's end
        ' distance.
        If theSectorIndex <= -1 Then
            theSectorIndex = aTrackDataList.Count - 1
            theSectorRatio = 1
        End If

        ' Example: a start distance of 1200, length 400 and ratio 0.25 give 1200 + 0.25 x 400 =
        ' 1300 along the contour.
        Dim theCurrentDistance As Double = currentSectorStartDistance + theSectorRatio * currentSectorLength
        CalculateFullTrackXandY(aTransform,
                                aTrackDataList,
                                theSectorIndex,
                                currentSectorEndIndex,
                                aTrackMapScaleValue,
                                aRangeForTangent,
                                aArrowSize,
                                aRadarLine,
                                theCurrentDistance)
    End Sub

    ''' <summary>
    ''' Same as the estimated path, but it uses the geometry from the last loop message and the
    ''' contour that loop belongs to.
    ''' </summary>
    Public Sub CalculatePointForLoopBasedTrackPosition(ByVal aTransform As AutoScaleTranslationTransform, _
                                                       ByVal trackMapDefinitionContainer As TrackMapDefinitionContainer, _
                                                       ByVal aTrackMapScaleValue As Double, _
                                                       ByVal aRangeForTangent As Integer, _
                                                       ByVal aArrowSize As Integer, _
                                                       ByVal aRadarLine As Boolean)

        Dim theContour As TrackMapContourContainer
        ' The stored contour index picks the point list, so the sector indices below must refer to
        ' that contour's points.
        If myCurrentContourIndex = -1 Then
            theContour = trackMapDefinitionContainer.MainTrackContourContainer
        Else
            theContour = trackMapDefinitionContainer.AdditionalTrackContourContainers(myCurrentContourIndex)
        End If

        Dim theTrackDataList = theContour.ContourDefinition.Points
        Dim theSectorIndex As Integer = myCurrentSectorStartIndexLoopBased
        Dim theSectorRatio As Double = myCurrentSectorRatio
        If theSectorIndex <= -1 Then
            theSectorIndex = theTrackDataList.Count - 1
            theSectorRatio = 1
        End If

        ' The ratio still comes from the timed-sector state shared with the estimated path. Only
        ' the distance window and indices come from the loop data.
        Dim theCurrentDistance As Double = myCurrentSectorStartDistanceLoopBased + theSectorRatio * myCurrentSectorLengthLoopBased
        CalculateFullTrackXandY(aTransform,
                                theTrackDataList,
                                theSectorIndex,
                                myCurrentSectorEndIndexLoopBased,
                                aTrackMapScaleValue,
                                aRangeForTangent,
                                aArrowSize,
                                aRadarLine,
                                theCurrentDistance)
    End Sub

    ''' <summary>
    ''' Treats the whole contour as one sector, points 0 to Count - 1, and places the car at the
    ''' TrackDistance value set from outside.
    ''' </summary>
    Public Sub CalculatePointForDistanceBasedTrackPosition(ByVal aTransform As AutoScaleTranslationTransform, _
                                                           ByVal aTrackDataList As List(Of TrackMapPoint), _
                                                           ByVal aTrackMapScaleValue As Double, _
                                                           ByVal aRangeForTangent As Integer, _
                                                           ByVal aArrowSize As Integer, _
                                                           ByVal aRadarLine As Boolean)

        CalculateFullTrackXandY(aTransform,
                                aTrackDataList,
                                0,
                                aTrackDataList.Count - 1,
                                aTrackMapScaleValue,
                                aRangeForTangent,
                                aArrowSize,
                                aRadarLine,
                                TrackDistance)
    End Sub
    ''' <summary>
    ''' Places the car at its last GPS position: GpsX and GpsY (UTM easting and northing in metres,
    ''' the frame of the track contour's X and Y) go through the map's transform. There is no track
    ''' point to take a direction from, so only the radar line gets an arrow; otherwise the arrow
    ''' ends stay off the map.
    ''' </summary>
    Public Sub CalculatePointGps(ByVal aTransform As AutoScaleTranslationTransform, _
                                 ByVal aTrackMapScaleValue As Double, _
                                 ByVal aArrowSize As Integer, _
                                 ByVal aRadarLine As Boolean)
        drawMe = True

        Dim theXCoord As Double = GpsX
        Dim theYCoord As Double = GpsY
        myStartArrowX = -100
        myStartArrowY = -100
        myEndArrowX = -100
        myEndArrowY = -100

        ' After this call the coordinates are in map space and are compared with the transform's
        ' centre.
        aTransform.TransformPoint(theXCoord, theYCoord)

        If aRadarLine Then
            ' Angle from the map centre to the car. Stepping back along it by the radius starts
            ' the line at the circle edge nearest the centre, and the line ends at the centre.
            Dim theAngle As Double = Math.Atan2(theYCoord - aTransform.myCenterY, theXCoord - aTransform.myCenterX)
            myStartArrowX = theXCoord - CAR_CIRCLE_RADIUS * aTrackMapScaleValue * Math.Cos(theAngle)
            myStartArrowY = theYCoord - CAR_CIRCLE_RADIUS * aTrackMapScaleValue * Math.Sin(theAngle)
            myEndArrowX = aTransform.myCenterX
            myEndArrowY = aTransform.myCenterY
        End If

        ' Converts the centre point to the top-left of the marker's square, matching the 28 x
        ' scale width that Draw uses.
        myX = theXCoord - CAR_CIRCLE_RADIUS * aTrackMapScaleValue
        myY = theYCoord - CAR_CIRCLE_RADIUS * aTrackMapScaleValue
        myCenterTextSqaureX = theXCoord
        myCenterTextSqaureY = theYCoord
        myArrowSize = aArrowSize
    End Sub

    ''' <summary>
    ''' Shared placement for the contour-based paths. It finds the point list entry at or next to
    ''' the target distance, interpolates between neighbours, maps the result to the screen, and
    ''' then sets the arrow ends and marker box. An arrow is set only when a real track point was
    ''' found.
    ''' </summary>
    Private Sub CalculateFullTrackXandY(ByVal aTransform As AutoScaleTranslationTransform, _
                                        ByVal aTrackDataList As List(Of TrackMapPoint), _
                                        ByVal aCurrentSectorStartIndex As Integer, _
                                        ByVal aCurrentSectorEndIndex As Integer, _
                                        ByVal aTrackMapScaleValue As Double, _
                                        ByVal aRangeForTangent As Integer, _
                                        ByVal aArrowSize As Integer, _
                                        ByVal aRadarLine As Boolean, _
                                        ByVal currentTrackDistance As Double)

        drawMe = True

        ' Stays -1 when the car falls back to the first point. In that case no arrow is computed
        ' and the arrow ends remain at -100.
        Dim theCurrentTrackPointIndex As Integer = -1
        Dim theXCoord As Double = -100
        Dim theYCoord As Double = -100
        myStartArrowX = -100
        myStartArrowY = -100
        myEndArrowX = -100
        myEndArrowY = -100

        ' A distance of zero or less (no progress yet) pins the car to the contour's first point.
        If currentTrackDistance <= 0 Then
            theXCoord = aTrackDataList(0).X
            theYCoord = aTrackDataList(0).Y
        Else
            Dim theCurrentIndex As Integer = GetCurrentIndex(aCurrentSectorStartIndex, _
                                                             aCurrentSectorEndIndex, _
                                                             aTrackDataList, _
                                                             currentTrackDistance)

            ' GetCurrentIndex returns -1 for sector indices outside the list. That also lands the
            ' car on the first point.
            If theCurrentIndex < 0 OrElse theCurrentIndex >= aTrackDataList.Count Then
                theXCoord = aTrackDataList(0).X
                theYCoord = aTrackDataList(0).Y

            Else
                theXCoord = aTrackDataList(theCurrentIndex).X
                theYCoord = aTrackDataList(theCurrentIndex).Y
                theCurrentTrackPointIndex = theCurrentIndex


                ' The found point can lie on either side of the target distance. If it is more
                ' than 0.5 ahead, the code interpolates back toward the previous point; if it is
                ' more than 0.5 behind, toward the next one; otherwise the point is used as is.
                ' Example: points at distances 10 and 20 with a target of 14 give a fraction of
                ' (14 - 10) / 10 = 0.4 of the way from the first point to the second.
                If aTrackDataList(theCurrentIndex).Distance - currentTrackDistance > 0.5 AndAlso theCurrentIndex > 0 Then
                    theXCoord = aTrackDataList(theCurrentIndex - 1).X + (aTrackDataList(theCurrentIndex).X - aTrackDataList(theCurrentIndex - 1).X) * ((currentTrackDistance - aTrackDataList(theCurrentIndex - 1).Distance) / (aTrackDataList(theCurrentIndex).Distance - aTrackDataList(theCurrentIndex - 1).Distance))
                    theYCoord = aTrackDataList(theCurrentIndex - 1).Y + (aTrackDataList(theCurrentIndex).Y - aTrackDataList(theCurrentIndex - 1).Y) * ((currentTrackDistance - aTrackDataList(theCurrentIndex - 1).Distance) / (aTrackDataList(theCurrentIndex).Distance - aTrackDataList(theCurrentIndex - 1).Distance))
                ElseIf aTrackDataList(theCurrentIndex).Distance - currentTrackDistance < -0.5 AndAlso theCurrentIndex < aTrackDataList.Count - 1 Then
                    theXCoord = aTrackDataList(theCurrentIndex).X + (aTrackDataList(theCurrentIndex + 1).X - aTrackDataList(theCurrentIndex).X) * ((currentTrackDistance - aTrackDataList(theCurrentIndex).Distance) / (aTrackDataList(theCurrentIndex + 1).Distance - aTrackDataList(theCurrentIndex).Distance))
                    theYCoord = aTrackDataList(theCurrentIndex).Y + (aTrackDataList(theCurrentIndex + 1).Y - aTrackDataList(theCurrentIndex).Y) * ((currentTrackDistance - aTrackDataList(theCurrentIndex).Distance) / (aTrackDataList(theCurrentIndex + 1).Distance - aTrackDataList(theCurrentIndex).Distance))
                End If

            End If
        End If

        ' Interpolation happens in contour coordinates before this transform, so the arrow
        ' geometry below is computed in screen space.
        aTransform.TransformPoint(theXCoord, theYCoord)

        If theCurrentTrackPointIndex >= 0 Then

            ' Radar mode points the line from the car's circle edge to the map centre. Example:
            ' car at (200,100), centre (100,100), scale 1 gives angle 0, start (186,100), end
            ' (100,100). StartCap puts the arrowhead at the car end.
            If aRadarLine Then
                Dim theAngle As Double = Math.Atan2(theYCoord - aTransform.myCenterY, theXCoord - aTransform.myCenterX)
                Dim theXDirection As Double = Math.Cos(theAngle)
                Dim theYDirection As Double = Math.Sin(theAngle)

                myStartArrowX = theXCoord - CAR_CIRCLE_RADIUS * aTrackMapScaleValue * theXDirection
                myStartArrowY = theYCoord - CAR_CIRCLE_RADIUS * aTrackMapScaleValue * theYDirection
                myEndArrowX = aTransform.myCenterX
                myEndArrowY = aTransform.myCenterY
            Else

                ' The angle comes from track points within aRangeForTangent of the current one.
                ' The arrow starts on the circle edge and extends aArrowSize x scale beyond it.
                Dim theAngle As Double = FullTrackMap2.GetAngleForNormalLine(theCurrentTrackPointIndex, aTrackDataList, aTransform, aRangeForTangent)
                Dim theXDirection As Double = Math.Cos(theAngle)
                Dim theYDirection As Double = Math.Sin(theAngle)
                Dim theOffsetAngle As Double = theAngle + Math.PI / 2.0

                ' With myTrackOffset at 0 this shift adds nothing; a non-zero offset would move
                ' the marker off the contour before the arrow is placed.
                theXCoord += myTrackOffset * Math.Sin(theOffsetAngle)
                theYCoord += myTrackOffset * Math.Cos(theOffsetAngle)

                ' Example: scale 1, arrow size 30 and angle 0 give a start 14 right of the centre
                ' and an end 44 right of it.
                myStartArrowX = theXCoord + CAR_CIRCLE_RADIUS * aTrackMapScaleValue * theXDirection
                myStartArrowY = theYCoord - CAR_CIRCLE_RADIUS * aTrackMapScaleValue * theYDirection
                myEndArrowX = theXCoord + (CAR_CIRCLE_RADIUS * aTrackMapScaleValue + aArrowSize * aTrackMapScaleValue) * theXDirection
                myEndArrowY = theYCoord - (CAR_CIRCLE_RADIUS * aTrackMapScaleValue + aArrowSize * aTrackMapScaleValue) * theYDirection

            End If
        End If

        ' These values are set on every call, including the first-point fallbacks, so Draw never
        ' sees a stale position after a calculate call.
        myX = theXCoord - CAR_CIRCLE_RADIUS * aTrackMapScaleValue
        myY = theYCoord - CAR_CIRCLE_RADIUS * aTrackMapScaleValue
        myCenterTextSqaureX = theXCoord
        myCenterTextSqaureY = theYCoord
        myArrowSize = aArrowSize

    End Sub

    ''' <summary>
    ''' Binary search within one sector of the point list, which must be sorted by ascending
    ''' Distance. Distances outside the sector clamp to its end points. Invalid bounds return -1.
    ''' </summary>
    Private Function GetCurrentIndex(ByVal aSectorStartIndex As Integer, _
                                     ByVal aSectorEndIndex As Integer, _
                                     ByVal aTrackDataList As List(Of TrackMapPoint), _
                                     ByVal aCurrentTrackDistance As Double) As Integer

        'Check input parameters
        If aSectorStartIndex < 0 OrElse _
           aSectorStartIndex >= aTrackDataList.Count OrElse _
           aSectorEndIndex < 0 OrElse _
           aSectorEndIndex >= aTrackDataList.Count Then
            Return -1
        End If

        If aCurrentTrackDistance <= aTrackDataList(aSectorStartIndex).Distance Then
            Return aSectorStartIndex
        ElseIf aCurrentTrackDistance >= aTrackDataList(aSectorEndIndex).Distance Then
            Return aSectorEndIndex
        Else
            Dim theLBound As Integer = aSectorStartIndex
            Dim theHBound As Integer = aSectorEndIndex

            While theHBound > theLBound
                ' Integer division by / here is floating division converted back to Integer, so
                ' halves round to even: (0 + 3) / 2 = 1.5 gives 2, and (0 + 1) / 2 = 0.5 gives 0.
                Dim theIndex As Integer = (theLBound + theHBound) / 2
                Dim theCurrentDataPoint As TrackMapPoint = aTrackDataList(theIndex)
                If theCurrentDataPoint.Distance > aCurrentTrackDistance Then
                    theHBound = theIndex - 1 'Index is to high, decrease HBound
                ElseIf theCurrentDataPoint.Distance < aCurrentTrackDistance Then
                    theLBound = theIndex + 1 'Index is to low, increase LBound
                Else
                    Return theIndex
                End If
            End While

            ' On a miss, the remaining index sits next to the target on either side. Example:
            ' distances 0, 10, 20, 30 with a target of 14 test index 2 (20 > 14, so H = 1), then
            ' index 0 (0 < 14, so L = 1), and return 1. The caller then interpolates toward index
            ' 2.
            Return theHBound
        End If

    End Function

    ''' <summary>
    ''' Paints the marker from the position left by the last calculate call. The border is painted
    ''' first, then the fill, then the flashing arrow line, and the label last.
    ''' </summary>
    Public Overrides Sub Draw(aGraphics As Graphics,
                              carColour As Color,
                              borderColour As Color,
                              categoryColour As Color,
                              aIsBlackBackground As Boolean,
                              anIsHighlighted As Boolean,
                              isGhost As Boolean,
                              aTrackMapScaleValue As Double,
                              highlightLeaders As Boolean)

        Dim theCategoryColour As Color

        If drawMe = True Then

            ' Selected and favourite cars always get the highlighted label size and the red flash
            ' branch below, whatever the caller passed.
            If HighlightType = Enums.eCarHighlightType.Selected OrElse HighlightType = Enums.eCarHighlightType.Favorite Then
                anIsHighlighted = True
            End If


            ' 28 x scale is twice CAR_CIRCLE_RADIUS, so the marker fills the square that starts at
            ' myX and myY.
            Dim theCarWidth As Single = 28 * aTrackMapScaleValue
            Dim theX As Single = Me.myX
            Dim theY As Single = Me.myY
            Dim theAddCarOutLine As Boolean = False


            'Deal with potential search Highlight here
            If HighlightType = Enums.eCarHighlightType.Searching Then
                ' A searching car shrinks to a dot centred in the normal square, and both the
                ' border and the label are skipped. At scale 1 the dot is 7 wide and shifted by 14
                ' - 3.5 = 10.5.
                Dim theCirlceOffset As Double = 7 * aTrackMapScaleValue
                Dim theDifBetweenCirlceAndCar As Single = (theCarWidth / 2) - (theCirlceOffset / 2)
                theAddCarOutLine = True
                theX += theDifBetweenCirlceAndCar
                theY += theDifBetweenCirlceAndCar
                theCarWidth = theCirlceOffset
            End If

            'calculate border Width
            Dim theBorderWidth As Single = 4 * aTrackMapScaleValue

            ' The overall leader gets a full-size star and a class leader a full-size square, each
            ' with the fill inset by the border width. Other cars get a circle grown by the border
            ' width on every side.
            If borderColour <> Color.Empty AndAlso theAddCarOutLine = False Then
                Using theBorderBrush As New SolidBrush(borderColour)
                    If IsOverallLeader Then
                        Dim point As PointF() = GetStarPointArray(theX, theY, theCarWidth, 0)
                        aGraphics.FillPolygon(theBorderBrush, point)
                    ElseIf IsClassLeader Then
                        aGraphics.FillRectangle(theBorderBrush, theX, theY, theCarWidth, theCarWidth)
                    Else
                        ' Example at scale 1: the circle border is 36 wide, drawn from 4 left of
                        ' and 4 above myX and myY.
                        aGraphics.FillEllipse(theBorderBrush, theX - theBorderWidth, theY - theBorderWidth, 2 * theBorderWidth + theCarWidth, 2 * theBorderWidth + theCarWidth)
                    End If
                End Using
            End If


            Using theBrush As New SolidBrush(carColour)
                If IsOverallLeader AndAlso theAddCarOutLine = False Then
                    Dim point As PointF() = GetStarPointArray(theX, theY, theCarWidth, theBorderWidth)
                    aGraphics.FillPolygon(theBrush, point)
                ElseIf IsClassLeader AndAlso theAddCarOutLine = False Then
                    ' Example at scale 1: the fill square is 20 wide, inset by 4, leaving a 4-wide
                    ' border frame.
                    aGraphics.FillRectangle(theBrush, theBorderWidth + theX, theBorderWidth + theY, -2 * theBorderWidth + theCarWidth, -2 * theBorderWidth + theCarWidth)
                Else
                    aGraphics.FillEllipse(theBrush, theX, theY, theCarWidth, theCarWidth)
                End If
            End Using

            'Highlight Class Leaders
            Dim drawSquare As Boolean = False
            ' The class-leader flash takes precedence over the highlight flash. Both use the even
            ' seconds of the clock, so they blink as the map repaints; the class-leader colour
            ' falls back to yellow.
            If highlightLeaders AndAlso IsClassLeader Then
                Dim theS As DateTime = DateTime.Now
                If theS.Second Mod 2 = 0 Then
                    drawSquare = True

                    If categoryColour = Color.Empty Then
                        categoryColour = Color.Yellow
                    End If

                    theCategoryColour = categoryColour

                End If
            ElseIf anIsHighlighted Then
                ' Selected and favourite cars flash a red arrow. Any other highlighted car shows a
                ' steady arrow in its own colour.
                If HighlightType = Enums.eCarHighlightType.Selected OrElse HighlightType = Enums.eCarHighlightType.Favorite Then
                    Dim theS As DateTime = DateTime.Now
                    If theS.Second Mod 2 = 0 Then
                        drawSquare = True
                        theCategoryColour = Color.Red
                    End If
                Else
                    drawSquare = True
                    theCategoryColour = carColour
                End If
            End If

            If drawSquare Then


                ' The pen is 4 wide at arrow size 30 and scale 1, and it scales with both values.
                ' The arrow ends are the direction or radar points from the last calculate call.
                Using theRadarPen As New Pen(theCategoryColour, 4 * myArrowSize / 30 * aTrackMapScaleValue)
                    theRadarPen.StartCap = LineCap.ArrowAnchor

                    aGraphics.DrawLine(theRadarPen, New PointF(myStartArrowX, myStartArrowY), New PointF(myEndArrowX, myEndArrowY))
                End Using
            End If

            Dim theBrushForText = BeldeVel.Core.WinForms.Helpers.ColorFunctionsWinForms.GetBrushForTextColor(carColour)

            ' The size is an Integer, so each scaled value is rounded.
            Dim theTextSize As Integer = 10 * aTrackMapScaleValue
            If anIsHighlighted Then
                theTextSize = 14 * aTrackMapScaleValue
            End If

            Dim theStringFormat As New System.Drawing.StringFormat()
            theStringFormat.Alignment = StringAlignment.Center
            theStringFormat.LineAlignment = StringAlignment.Center

            ' A ghost car shows its display string instead of ReportName.
            Dim theString As String = ReportName

            If isGhost Then
                theString = myDisplayString
            End If

            ' Highlighted labels longer than two characters go back to the normal size, and labels
            ' longer than three shrink further. Example: 10 x 3 / 5 = 6 for five characters, and
            ' 10 x 0.75 = 7.5 rounds to 8 for four.
            If theString.Length > 2 Then
                If anIsHighlighted Then
                    theTextSize = 10 * aTrackMapScaleValue
                End If
            End If

            If theString.Length > 3 Then
                theTextSize *= 3 / theString.Length
            End If

            Dim theFont As Font = BeldeVel.Core.WinForms.Helpers.DrawingFunctions.GetSharedFont(theTextSize, FontStyle.Bold)
            ' No label is drawn over the searching dot.
            If theAddCarOutLine = False Then
                aGraphics.DrawString(theString, theFont, theBrushForText, New PointF(myCenterTextSqaureX, myCenterTextSqaureY), theStringFormat)
            End If
            theStringFormat.Dispose()

        End If

    End Sub

    ''' <summary>
    ''' Sixteen-point outline: a square of side width - 2 x border, inset by the border, with a
    ''' triangular spike of depth side / 4 at the middle of each edge. The quarter points on each
    ''' edge mark where the spikes start.
    ''' </summary>
    Private Function GetStarPointArray(aX As Single, aY As Single, width As Single, borderWidth As Single) As PointF()
        Dim p4 As New PointF(borderWidth + aX, borderWidth + aY)
        Dim p4to1 As New PointF(borderWidth + aX + (-2 * borderWidth + width) / 4, borderWidth + aY)
        ' Example: width 28 and border 4 give a side of 20, so the top spike tip is at (x + 14, y
        ' - 1).
        Dim p1 As New PointF(borderWidth + aX + (-2 * borderWidth + width) / 2, borderWidth + aY - (-2 * borderWidth + width) / 4)
        Dim p1to2 As New PointF(borderWidth + aX + (-2 * borderWidth + width) * (0.75), borderWidth + aY)
        Dim p2 As New PointF(borderWidth + aX + (-2 * borderWidth + width), borderWidth + aY)


        Dim p2to5 As New PointF(borderWidth + aX + (-2 * borderWidth + width), borderWidth + aY + (-2 * borderWidth + width) / 4)
        Dim p5 As New PointF(borderWidth + aX + (-2 * borderWidth + width) * (1.25), borderWidth + aY + (-2 * borderWidth + width) / 2)
        Dim p5to3 As New PointF(borderWidth + aX + (-2 * borderWidth + width), borderWidth + aY + 3 * (-2 * borderWidth + width) / 4)
        Dim p3 As New PointF(borderWidth + aX + (-2 * borderWidth + width), borderWidth + aY + (-2 * borderWidth + width))

        Dim p3to7 As New PointF(borderWidth + aX + (-2 * borderWidth + width) * (0.75), borderWidth + aY + (-2 * borderWidth + width))
        Dim p7 As New PointF(borderWidth + aX + (-2 * borderWidth + width) / 2, borderWidth + aY + (-2 * borderWidth + width) * (1.25))
        Dim p6to4 As New PointF(borderWidth + aX + (-2 * borderWidth + width) / 4, borderWidth + aY + (-2 * borderWidth + width))
        Dim p6 As New PointF(borderWidth + aX, borderWidth + aY + (-2 * borderWidth + width))

        Dim p6to8 As New PointF(borderWidth + aX, borderWidth + aY + 3 * (-2 * borderWidth + width) / 4)
        Dim p8 As New PointF(borderWidth + aX - (-2 * borderWidth + width) / 4, borderWidth + aY + (-2 * borderWidth + width) / 2)
        Dim p8to4 As New PointF(borderWidth + aX, borderWidth + aY + (-2 * borderWidth + width) / 4)


        ' The points are ordered clockwise around the outline, which FillPolygon needs to trace
        ' the shape without crossing edges.
        Dim p As PointF() = {
            p4, 'Top Left
            p4to1,
            p1,
            p1to2,
            p2,
            p2to5,
            p5,
            p5to3,
            p3,   'Bottom Right
            p3to7,
            p7,
            p6to4,
            p6, 'Bottom Left
            p6to8,
            p8,
            p8to4
        }
        Return p
    End Function


    ''' <summary>
    ''' Loads a position from CalculateDelayedCarFullTrackMapParameters, so the next
    ''' estimated-position call draws the car there. It overwrites the live sector geometry and
    ''' ratio.
    ''' </summary>
    Public Sub ApplyParameters(ByVal params As FullTrackMapCarParameters)
        myCurrentSectorRatio = params.CurrentSectorRatio
        currentSectorStartIndex = params.CurrentSectorStartIndex
        currentSectorStartDistance = params.CurrentSectorStartDistance
        currentSectorLength = params.CurrentSectorLength
        currentSectorEndIndex = params.CurrentSectorEndIndex
    End Sub

    ''' <summary>
    ''' Works out where the car was aTimeLoss seconds ago, using average sector times for the track
    ''' status. A negative aTimeLoss gives a point ahead of the car. Example with 8 s in a 20 s
    ''' sector: a loss of 5 stays in the sector with 3 s; a loss of 12 walks back 4 s; a loss of -15
    ''' gives 23 s, which walks forward 3 s.
    ''' </summary>
    Public Function CalculateDelayedCarFullTrackMapParameters(ByVal aTimeLoss As Double, _
                                                              ByVal aTrackStatus As Enums.eTrackStatus, _
                                                              ByVal aFullTrackMapSectorList As List(Of ProcessedTrackMapSector)) As FullTrackMapCarParameters
        ' A positive difference means the delayed point lies before the start of the current
        ' sector.
        Dim theDeltaTime As Double = aTimeLoss - myTimeSpentInCurrentSector
        If theDeltaTime > 0 AndAlso aFullTrackMapSectorList.Count > 0 Then
            'The car current sector should not be updated
            Return IterateSectorsForGhost(aTrackStatus, theDeltaTime, aFullTrackMapSectorList, False)
        Else
            'Car is currenctly "ahead" in the simulation
            Dim theTimeSpentInCurrentSector As Double = myTimeSpentInCurrentSector - aTimeLoss
            ' The Else branch also handles an empty sector list. It reads the current sector's
            ' average time from that list.
            Dim theCurrentSectorTime As Double = GetSectorAverageTime(myCurrentSectorIndex, aTrackStatus, aFullTrackMapSectorList)
            ' Only a negative time loss can push the point past the current sector's end, so
            ' moving forward is limited to that case.
            If theTimeSpentInCurrentSector > theCurrentSectorTime AndAlso aTimeLoss < 0 Then
                'We are currenlty "in" the sector AFTER the current sector
                ' Jump to next sector
                Return IterateSectorsForGhost(aTrackStatus, theTimeSpentInCurrentSector - theCurrentSectorTime, aFullTrackMapSectorList, True)
            Else
                'We are in the same sector as we should have, just update the track map parameters
                Return New FullTrackMapCarParameters(currentSectorStartDistance, _
                                                     currentSectorLength, _
                                                     currentSectorStartIndex, _
                                                     currentSectorEndIndex, _
                                                     theTimeSpentInCurrentSector, _
                                                     theCurrentSectorTime)

            End If
        End If
    End Function

    ''' <summary>
    ''' Walks sector by sector from the current one, backward or forward with wrap-around, using up
    ''' timeLeftToFind. It returns Nothing when a sector has no positive average time or after 1000
    ''' steps.
    ''' </summary>
    Private Function IterateSectorsForGhost(ByVal aTrackStatus As Enums.eTrackStatus, _
                                            ByVal timeLeftToFind As Double, _
                                            ByVal aFullTrackMapSectorList As List(Of ProcessedTrackMapSector), _
                                            ByVal searchForward As Boolean) As FullTrackMapCarParameters
        Dim lookingForCell As Boolean = True
        Dim theNewIndex As Integer
        Dim theSearchDirection As Integer = 1

        ' The index steps by -direction, so -1 moves forward and the default 1 moves backward.
        If searchForward = True Then
            theSearchDirection = -1
        End If

        ' The search starts at the neighbour of the current sector, because the caller has already
        ' accounted for the time in the current one.
        theNewIndex = myCurrentSectorIndex - (1 * theSearchDirection)
        If theNewIndex < 0 Then
            theNewIndex = aFullTrackMapSectorList.Count - 1
        ElseIf theNewIndex > aFullTrackMapSectorList.Count - 1 Then
            theNewIndex = 0
        End If

        Dim counter As Integer = 0

        While lookingForCell = True
            Dim theSectorTime As Double = GetSectorAverageTime(theNewIndex, aTrackStatus, aFullTrackMapSectorList)
            ' Zero or negative average times would never use up the time. The 1000-step cap stops
            ' the loop if sector times stay too small.
            If theSectorTime <= 0 OrElse counter >= 1000 Then
                Exit While
            End If

            ' The first sector whose average time covers the remaining time holds the delayed
            ' point.
            If theSectorTime >= timeLeftToFind Then
                lookingForCell = False
            Else
                timeLeftToFind -= theSectorTime
            End If

            If lookingForCell Then
                theNewIndex = theNewIndex - (1 * theSearchDirection)
                If theNewIndex < 0 Then
                    theNewIndex = aFullTrackMapSectorList.Count - 1
                ElseIf theNewIndex > aFullTrackMapSectorList.Count - 1 Then
                    theNewIndex = 0
                End If
            End If

            counter += 1

        End While

        If lookingForCell = False Then
            Dim theCurrentSectorRatio As Double = GetSectorAverageTime(theNewIndex, aTrackStatus, aFullTrackMapSectorList)

            If theCurrentSectorRatio > 0 AndAlso Not aFullTrackMapSectorList Is Nothing AndAlso aFullTrackMapSectorList.Count > theNewIndex Then
                ' Going forward, the remaining time is measured from the sector start. Going
                ' backward, it is measured from the sector end, so it is subtracted from the
                ' sector time. Example: 4 s back into a 10 s sector gives 6 s into that sector.
                If searchForward Then
                    Return New FullTrackMapCarParameters(aFullTrackMapSectorList(theNewIndex).StartDistance, _
                                                         aFullTrackMapSectorList(theNewIndex).Length, _
                                                         aFullTrackMapSectorList(theNewIndex).StartIndex, _
                                                         aFullTrackMapSectorList(theNewIndex).EndIndex, _
                                                         timeLeftToFind, _
                                                         theCurrentSectorRatio)
                Else
                    Return New FullTrackMapCarParameters(aFullTrackMapSectorList(theNewIndex).StartDistance, _
                                                         aFullTrackMapSectorList(theNewIndex).Length, _
                                                         aFullTrackMapSectorList(theNewIndex).StartIndex, _
                                                         aFullTrackMapSectorList(theNewIndex).EndIndex, _
                                                         theCurrentSectorRatio - timeLeftToFind, _
                                                         theCurrentSectorRatio)

                End If

            End If
        End If

        Return Nothing

    End Function

    'Custom car positioning
    Public Sub UpdateLatLongPositions(aLat As Double, ByVal aLong As Double)
        Latitude = aLat
        Longitude = aLong

        ' Converts the fix to the easting and northing values that CalculatePointGps passes
        ' through the map transform.
        Dim theGeoCoordinates As New BeldeVel.Core.NETStandard.GeographicLib.GeoCoords(Latitude, Longitude, -1)
        GpsX = theGeoCoordinates.Easting
        GpsY = theGeoCoordinates.Northing
    End Sub

    ''' <summary>
    ''' Best times start at Double.MaxValue, so any real time is smaller.
    ''' </summary>
    Public Property BestLap As Double = Double.MaxValue
    Public Property BestTheo As Double = Double.MaxValue
    Public Property BestRolling As Double = Double.MaxValue
    Public Property BestLapSectors As New Dictionary(Of String, Double)
    Public Property BestSectors As New Dictionary(Of String, Double)
    Public Property BestRollingSectors As New Dictionary(Of String, Double)

    Public Sub HandleBestSectorUIUpdateMessage(aMessage As UIUpdate.Implementations.Messages.BestSectorUIUpdateMessage)
        'You may only be the BestSector if you are the best of that category  -> overall best!
        If aMessage.BestType > Enums.eBestType.CategoryBest Then

            ' Adds the sector name if it is new, then overwrites its time, so a repeated name
            ' keeps only the latest value.
            If Not BestSectors.ContainsKey(aMessage.SectorName) Then
                BestSectors.Add(aMessage.SectorName, 0)
            End If
            BestSectors(aMessage.SectorName) = aMessage.SectorTime

            ' The theoretical best is read from element 3 of the message's array.
            BestTheo = aMessage.NewTheoreticalBestLap(3)
        End If
    End Sub

    Public Sub HandleBestLapUIUpdateMessage(aMessage As UIUpdate.Implementations.Messages.BestLapUIUpdateMessage)
        'You may only be the Best Lap if you are the best of that category  -> overall best!
        If aMessage.BestType > Enums.eBestType.CategoryBest Then


            ' Sector times from the best lap are merged by name into BestLapSectors. Names missing
            ' from the message keep their old values.
            If Not aMessage.BestLapBestSectorsInformation Is Nothing Then
                For Each theSector In aMessage.BestLapBestSectorsInformation.SectorTimesFromBestLap
                    If Not Me.BestLapSectors.ContainsKey(theSector.SectorName) Then
                        Me.BestLapSectors.Add(theSector.SectorName, 0)
                    End If
                    Me.BestLapSectors(theSector.SectorName) = theSector.SectorTime
                Next
            End If


            BestLap = aMessage.LapTime
        End If
    End Sub

    Public Sub HandleBestRollingLapUIUpdateMessage(ByVal anUpdateMessage As UIUpdate.Implementations.Messages.BestRollingLapUIUpdateMessage)
        If anUpdateMessage.BestLevel > Enums.eBestType.CategoryBest Then
            ' The whole dictionary is replaced by the message's collection rather than merged.
            BestRollingSectors = anUpdateMessage.ListOfSectorTimes
            BestRolling = anUpdateMessage.BestRollingLapTime
        End If
    End Sub


    ''' <summary>
    ''' Set only by TryCommitLap, from buffered data of one complete lap. LastLapNumber starts at 0,
    ''' so lap numbers 0 and below never commit.
    ''' </summary>
    Public Property LastLap As Double
    Public Property LastLapSectors As New Dictionary(Of String, Double)
    Public Property LastLapNumber As Integer
    Public Property LastLapCompletionTimeOfDay As Double

    ' Buffers that accumulate sector and lap time data per-lap-number
    Private ReadOnly _sectorsByLapNumber As New Dictionary(Of Integer, Dictionary(Of String, Double))
    ''' <summary>
    ''' Lap time and time of day per lap number, waiting until the lap's sectors are complete.
    ''' </summary>
    Private ReadOnly _lapTimesByLapNumber As New Dictionary(Of Integer, Double)
    Private ReadOnly _timeOfDayByLapNumber As New Dictionary(Of Integer, Double)


    ''' <summary>
    ''' Buffers one sector time under its lap and then tries to commit. Sector and lap messages can
    ''' arrive in either order; whichever completes the lap triggers the commit.
    ''' </summary>
    Public Function AccumulateLastLapSector(ByVal sectorName As String, _
                                            ByVal sectorTime As Double, _
                                            ByVal lapNumber As Integer, _
                                            ByVal expectedSectorCount As Integer) As Boolean
        'Add sector to buffer
        If Not _sectorsByLapNumber.ContainsKey(lapNumber) Then _sectorsByLapNumber.Add(lapNumber, New Dictionary(Of String, Double))

        ' A repeated sector name overwrites its earlier time instead of adding to the count.
        Dim theSectorDict As Dictionary(Of String, Double) = _sectorsByLapNumber(lapNumber)
        If Not theSectorDict.ContainsKey(sectorName) Then
            theSectorDict.Add(sectorName, 0)
        End If
        theSectorDict(sectorName) = sectorTime

        ' Example with 3 expected sectors: S1, S2 and the lap message each return False, and S3
        ' returns True. A sector for an already committed lap is buffered but never commits.
        Return TryCommitLap(lapNumber, expectedSectorCount)
    End Function


    ''' <summary>
    ''' Buffers the lap time and time of day, overwriting any earlier values for the same lap
    ''' number, then tries to commit.
    ''' </summary>
    Public Function HandleLapUIUpdateMessage(aMessage As UIUpdate.Implementations.Messages.LapUIUpdateMessage, _
                                             expectedSectorCount As Integer) As Boolean
        'Store lap time and completion time of day for the lap that just finished
        Dim theLapNumber As Integer = aMessage.LapNumber
        _lapTimesByLapNumber(theLapNumber) = aMessage.Laptime
        _timeOfDayByLapNumber(theLapNumber) = aMessage.TimeOfDay

        Return TryCommitLap(theLapNumber, expectedSectorCount)
    End Function

    ''' <summary>
    ''' Attempts to commit a lap by verifying both sector and lap-time data 
    ''' for <paramref name="lapNumber"/> exist and the sector count matches. 
    ''' On success, updates <see cref="LastLapSectors"/>, <see cref="LastLap"/>, 
    ''' <see cref="LastLapNumber"/> and <see cref="LastLapCompletionTimeOfDay"/>, 
    ''' then purges all data for the committed lap and all earlier laps.
    ''' </summary>
    Private Function TryCommitLap(ByVal lapNumber As Integer, ByVal expectedSectorCount As Integer) As Boolean
        'Verify both sector and lap time data exist for this lap number
        If Not _sectorsByLapNumber.ContainsKey(lapNumber) Then Return False
        ' Both halves are required, so a lap with only sectors or only a lap time stays buffered
        ' until a later lap commits and purges it.
        If Not _lapTimesByLapNumber.ContainsKey(lapNumber) Then Return False

        '-----------------------------VALIDATE RECEIVED LAP-----------------------------

        'Discard laps that are not newer than the last committed lap
        If lapNumber <= LastLapNumber Then Return False

        ' An expected count of zero or less skips the completeness check, so any buffered sectors
        ' are enough.
        Dim theSectorDict As Dictionary(Of String, Double) = _sectorsByLapNumber(lapNumber)
        Dim theLapTime As Double = _lapTimesByLapNumber(lapNumber)

        'Verify the completeness of the lap sectors(if at least one sector was not received, then discard the sector)
        If expectedSectorCount > 0 AndAlso theSectorDict.Count <> expectedSectorCount Then Return False

        '--------------------------------COMMIT LAP VALID--------------------------------

        Dim theCommittedSectors As New Dictionary(Of String, Double)(theSectorDict)
        ' A copy is published, so the purge below cannot empty LastLapSectors.
        Me.LastLapSectors = theCommittedSectors
        Me.LastLap = theLapTime
        Me.LastLapNumber = lapNumber

        'Save the completion time of day if available
        If _timeOfDayByLapNumber.ContainsKey(lapNumber) Then
            ' Without a buffered time of day, the previous LastLapCompletionTimeOfDay is kept.
            Me.LastLapCompletionTimeOfDay = _timeOfDayByLapNumber(lapNumber)
        End If

        'Purge the committed lap and all earlier laps from the buffers
        Dim theSectorKeysToRemove = (From k In _sectorsByLapNumber.Keys Where k <= lapNumber).ToList()
        ' The keys are copied with ToList first, because a dictionary cannot be changed while its
        ' Keys are being enumerated.
        For Each theKey In theSectorKeysToRemove
            _sectorsByLapNumber.Remove(theKey)
        Next

        Dim theLapTimeKeysToRemove = (From k In _lapTimesByLapNumber.Keys Where k <= lapNumber).ToList()
        For Each theKey In theLapTimeKeysToRemove
            _lapTimesByLapNumber.Remove(theKey)
        Next

        Dim theTodKeysToRemove = (From k In _timeOfDayByLapNumber.Keys Where k <= lapNumber).ToList()
        For Each theKey In theTodKeysToRemove
            _timeOfDayByLapNumber.Remove(theKey)
        Next

        ' True tells the caller that the last-lap properties now hold a new lap.
        Return True
    End Function

End Class
