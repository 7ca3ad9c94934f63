' Recomputes the on-screen geometry of the track map and handles right-click car selection and
' Ctrl+wheel zoom. HandleResize drives the geometry in a fixed order: UpdateTransformation fits
' the scale-and-translate transform to the rotated track bounds, CalculatePoints maps each contour
' and its sectors through that transform, and UpdateLabels places the sector, marshall sector,
' slow-zone and corner labels from those results. After that, the overridable
' UpdateCalculatedPoints hook runs, followed by Refresh. Results for the main contour go into
' myMainContourCalculatedContourParameters and results for extra contours go into
' myAdditionalContourCalculatedParameters. CalculatePoints rebuilds that list, and HandleResize
' then reads it by index in the same order.
#Region "Option/Import Statements"

Option Strict On
Option Explicit On
Imports System.Runtime.InteropServices
Imports BrivoVik.Core.Definitions.DataContainers
Imports BeldeVel.Core.Logging.ExtensionMethods

#End Region

Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions
Imports BrivoVik.WinFormsControls.ElementConfiguration.ReportElements
Imports BeldeVel.Core.NETCore
Imports BeldeVel.Core.NETStandard.Logging
Imports BeldeVel.Core.WinForms

Partial Public Class FullTrackMap2
    Inherits BrivoVik.WinFormsControls.TrackMaps.BaseTrackMap.BaseTrackMapControl
    Implements BrivoVik.Core.IReportJsonChartProvider

#Region "Land Resize"

    ''' <summary>
    ''' Trimmed version of HandleResize. Resizes, then verifies the result with one more resize and redraws.
    ''' </summary>
    Private Sub HandleResize()
        ' Passes True, so the whole pass runs a second time to check the first result.
        HandleResize(True)
    End Sub

    ''' <summary>
    ''' Handle the logic in resizing and trigger redraw.
    ''' </summary>
    ''' <param name="firstCall">If firstCall then one more resize is done to verify that contour is adapted to control size</param>
    Private Sub HandleResize(firstCall As Boolean)
        ' Order matters here. The transform must be updated before CalculatePoints uses it.
        ' CalculatePoints must also rebuild myAdditionalContourCalculatedParameters before the
        ' loop below indexes it. Entry i of that list was created for additional contour i in the
        ' same loop order.
        Try
            UpdateTransformation(RotationAngleRadians)
            CalculatePoints(RotationAngleRadians)

            If myTrackMapDefinitionContainer IsNot Nothing Then
                UpdateLabels(myTrackMapDefinitionContainer, myAutoScaleTranslationTransform, myTrackMapDefinitionContainer.MainTrackContourContainer, myMainContourCalculatedContourParameters)
                For i As Integer = 0 To myTrackMapDefinitionContainer.AdditionalTrackContourContainers.Count - 1 Step 1
                    UpdateLabels(myTrackMapDefinitionContainer, myAutoScaleTranslationTransform, myTrackMapDefinitionContainer.AdditionalTrackContourContainers(i), myAdditionalContourCalculatedParameters(i))
                Next
            End If

            ' The derived-class hook runs after the points and labels are final and before the
            ' repaint, so overrides see the current geometry.
            UpdateCalculatedPoints()
            Refresh()

            If firstCall Then
                ' The second pass repeats every step with False, so the recursion stops after
                ' exactly one extra pass.
                HandleResize(False)
            End If

        Catch ex As Exception
            ' Any exception from any step is logged and swallowed. The geometry keeps whatever the
            ' steps had reached before the failure.
            logger.Error(ex, "{D96274B6-B78D-4F28-970C-24A0CE68B5D1}", "Error in HandleResize")
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Places the labels for one contour: three sector-line sets and one set of corner labels. It
    ''' relies on the sector polylines that CalculatePoints has just written into
    ''' calculatedContourParameters, so it must run after CalculatePoints for the same rotation
    ''' angle.
    ''' </summary>
    Private Sub UpdateLabels(aTrackDefinitionContainer As TrackMapDefinitionContainer,
                             anAutoScaleTranslationTransform As AutoScaleTranslationTransform,
                             contourContainer As TrackMapContourContainer,
                             calculatedContourParameters As FullTrackMapCalculatedContourParameters)

        'Sectors and corners update

        'This function also calculates the label points
        SetDerivativesForSectorLines(True, RotationAngleRadians, aTrackDefinitionContainer, contourContainer, anAutoScaleTranslationTransform, calculatedContourParameters.ListOfSectorLines, calculatedContourParameters.ListOfSectorLabelPoints, contourContainer.SectorsPP, calculatedContourParameters.ListOfSectorLabelTrackPoints, calculatedContourParameters.CalculatedSectorPoints, DEFAULT_SECTOR_LINE_LENGTH)
        ' Marshall and slow-zone lines reuse the same routine with False and a fixed length of 4,
        ' where the main sectors use True and DEFAULT_SECTOR_LINE_LENGTH.
        SetDerivativesForSectorLines(False, RotationAngleRadians, aTrackDefinitionContainer, contourContainer, anAutoScaleTranslationTransform, calculatedContourParameters.ListOfMarshallSectorLines, calculatedContourParameters.ListOfMarshallSectorLabelPoints, contourContainer.MarshallSectorsPP, calculatedContourParameters.ListOfMarshallSectorLabelTrackPoints, calculatedContourParameters.CalculatedMarshallSectorPoints, 4)
        SetDerivativesForSectorLines(False, RotationAngleRadians, aTrackDefinitionContainer, contourContainer, anAutoScaleTranslationTransform, calculatedContourParameters.ListOfSlowZoneSectorLines, calculatedContourParameters.ListOfSlowZoneSectorLabelPoints, contourContainer.SlowZoneSectorsPP, calculatedContourParameters.ListOfSlowZoneSectorLabelTrackPoints, calculatedContourParameters.CalculatedSlowZoneSectorPoints, 4)
        SetCornerNumberLabelPositions(RotationAngleRadians, aTrackDefinitionContainer, anAutoScaleTranslationTransform, calculatedContourParameters.ListOfCornerLabelPoints, calculatedContourParameters.ListOfCornerLabelTrackPoints, contourContainer.CornersPP)

    End Sub

    ''' <summary>
    ''' Empty by default. HandleResize calls it once per pass, after labels and before Refresh.
    ''' </summary>
    Protected Overridable Sub UpdateCalculatedPoints()
    End Sub

    Private Sub UpdateTransformation(rotationAngle As Double)
        ' The lambdas wrap the overridable extent functions, so the shared overload calls any
        ' derived-class versions without needing the instance.
        UpdateTransformation(rotationAngle, myTrackMapDefinitionContainer, myAutoScaleTranslationTransform, Width, Height, myXScaleLog, myYScaleLog,
                             Function(x) GetExtraMinXPoint(x), Function(x) GetExtraMaxXPoint(x),
                             Function(x) GetExtraMinYPoint(x), Function(x) GetExtraMaxYPoint(x))
    End Sub

    ''' <summary>
    ''' Fits the transform to the track. It takes the rotated bounds of the track definition, widens
    ''' them by the extra extents, and hands the box, the control size and the rotation's sin/cos to
    ''' the transform.
    ''' </summary>
    Private Shared Sub UpdateTransformation(rotationAngle As Double,
                                            aTrackDefinitionContainer As TrackMapDefinitionContainer,
                                            anAutoScaleTranslationTransform As AutoScaleTranslationTransform,
                                            aWidth As Double,
                                            aHeight As Double,
                                            aXScaleLog As Double,
                                            aYScaleLog As Double,
                                            aGetExtraMinXPoint As Func(Of Double, Double),
                                            aGetExtraMaxXPoint As Func(Of Double, Double),
                                            aGetExtraMinYPoint As Func(Of Double, Double),
                                            aGetExtraMaxYPoint As Func(Of Double, Double))
        If aTrackDefinitionContainer IsNot Nothing Then

            ' Only the main contour's points are checked. A missing or empty main contour logs and
            ' returns, leaving the transform as it was before.
            Dim contourPoints = aTrackDefinitionContainer?.MainTrackContourContainer?.ContourDefinition?.Points
            If contourPoints Is Nothing OrElse contourPoints.Count = 0 Then
                logger.InfoExt("{D96274B6-B78D-4F28-970C-24A0CE68B5D1}", "Skipping resize: track definition has no points")
                Return
            End If

            ' Bounds are recomputed for the given angle, so the Min/Max values copied below
            ' describe the rotated track, not the raw coordinates.
            aTrackDefinitionContainer.UpdateMinMax(rotationAngle)

            anAutoScaleTranslationTransform.myMinListX = aTrackDefinitionContainer.MinX
            anAutoScaleTranslationTransform.myMaxListX = aTrackDefinitionContainer.MaxX
            anAutoScaleTranslationTransform.myMinListY = aTrackDefinitionContainer.MinY
            anAutoScaleTranslationTransform.myMaxListY = aTrackDefinitionContainer.MaxY

            ' The defaults return Double.MaxValue for the minima and Double.MinValue for the
            ' maxima, so Math.Min/Math.Max keep the track bounds unless an override reaches past
            ' them. For example, a track MinX of 10 against the default extra stays 10, while an
            ' override returning 4 widens it to 4. The Nothing checks let callers omit any of the
            ' four functions.
            If aGetExtraMinXPoint IsNot Nothing Then anAutoScaleTranslationTransform.myMinListX = Math.Min(anAutoScaleTranslationTransform.myMinListX, aGetExtraMinXPoint(rotationAngle))
            If aGetExtraMaxXPoint IsNot Nothing Then anAutoScaleTranslationTransform.myMaxListX = Math.Max(anAutoScaleTranslationTransform.myMaxListX, aGetExtraMaxXPoint(rotationAngle))
            If aGetExtraMinYPoint IsNot Nothing Then anAutoScaleTranslationTransform.myMinListY = Math.Min(anAutoScaleTranslationTransform.myMinListY, aGetExtraMinYPoint(rotationAngle))
            If aGetExtraMaxYPoint IsNot Nothing Then anAutoScaleTranslationTransform.myMaxListY = Math.Max(anAutoScaleTranslationTransform.myMaxListY, aGetExtraMaxYPoint(rotationAngle))

            Dim sin = Math.Sin(rotationAngle)
            Dim cos = Math.Cos(rotationAngle)
            ' sin and cos are computed once per call and passed in, rather than recomputed per
            ' point.
            anAutoScaleTranslationTransform.UpdateTransformation(aWidth, aHeight, sin, cos, aXScaleLog, aYScaleLog)
        End If
    End Sub

    ''' <summary>
    ''' Returns the largest double so it can never lower the minimum. Override it to reserve room
    ''' for content beyond the track outline.
    ''' </summary>
    Protected Overridable Function GetExtraMinXPoint(aRotationAngle As Double) As Double
        Return Double.MaxValue
    End Function

    Protected Overridable Function GetExtraMaxXPoint(aRotationAngle As Double) As Double
        Return Double.MinValue
    End Function

    Protected Overridable Function GetExtraMinYPoint(aRotationAngle As Double) As Double
        Return Double.MaxValue
    End Function

    Protected Overridable Function GetExtraMaxYPoint(aRotationAngle As Double) As Double
        Return Double.MinValue
    End Function

    ''' <summary>
    ''' Does the actual work of transforming points etc.
    ''' </summary>
    Private Sub CalculatePoints(rotationAngle As Double)
        ' With no definition nothing is recomputed, and the additional-contour list keeps its
        ' previous entries.
        If myTrackMapDefinitionContainer IsNot Nothing Then

            CalculatePoints(rotationAngle,
                            myTrackMapDefinitionContainer,
                            myAutoScaleTranslationTransform,
                            myXScaleLog,
                            myYScaleLog,
                            myTrackMapDefinitionContainer.MainTrackContourContainer,
                            myMainContourCalculatedContourParameters)

            ' The list is emptied and refilled with one new parameters object per additional
            ' contour. After this loop its count and order match AdditionalTrackContourContainers,
            ' which HandleResize depends on.
            myAdditionalContourCalculatedParameters.Clear()
            For i As Integer = 0 To myTrackMapDefinitionContainer.AdditionalTrackContourContainers.Count - 1 Step 1
                myAdditionalContourCalculatedParameters.Add(New FullTrackMapCalculatedContourParameters())

                CalculatePoints(rotationAngle,
                    myTrackMapDefinitionContainer,
                    myAutoScaleTranslationTransform,
                    myXScaleLog,
                    myYScaleLog,
                    myTrackMapDefinitionContainer.AdditionalTrackContourContainers(i),
                    myAdditionalContourCalculatedParameters(i))
            Next
        End If
    End Sub

    ''' <summary>
    ''' Turns one contour into screen coordinates. It builds a thinned, closed polyline of the
    ''' contour, one screen point per sector midpoint, and one polyline per sector for the normal,
    ''' marshall and slow-zone sector lists.
    ''' </summary>
    Private Shared Sub CalculatePoints(rotationAngle As Double,
                                       aTrackDefinitionContainer As TrackMapDefinitionContainer,
                                       anAutoScaleTranslationTransform As AutoScaleTranslationTransform,
                                       aXScaleLog As Double,
                                       aYScaleLog As Double,
                                       contourContainer As TrackMapContourContainer,
                                       calculatedContourParameters As FullTrackMapCalculatedContourParameters)

        Dim x, y As Double
        Dim sin = Math.Sin(rotationAngle)
        Dim cos = Math.Cos(rotationAngle)
        ' Only these two lists are cleared here. With three or fewer contour points they stay
        ' empty, and the sector polyline lists are not touched because ComputeSectorPoints, which
        ' clears them, is skipped.
        calculatedContourParameters.CalculatedPoints.Clear()
        calculatedContourParameters.ListOfMidSectorPoints.Clear()

        If aTrackDefinitionContainer IsNot Nothing Then

            If contourContainer.ContourDefinition.Points.Count > 3 Then
                Dim listOfPoints = New List(Of PointF)

                Dim step_ As Integer
                ' The stride is (point count / distance of the last point) / 0.05, which keeps
                ' roughly one sample every 20 distance units. For example, 4000 points over a
                ' distance of 2000 give 2 points per unit, divided by 0.05 gives a stride of 40. A
                ' last distance of zero makes the quotient infinite, and CInt then raises
                ' OverflowException, which HandleResize logs.
                step_ = CInt((contourContainer.ContourDefinition.Points.Count / contourContainer.ContourDefinition.Points(contourContainer.ContourDefinition.Points.Count - 1).Distance) / 0.05)
                ' Sparse contours use every point. For example, 100 points over 5000 units give
                ' 0.4, which CInt rounds to 0, so the stride becomes 1.
                If step_ <= 1 Then step_ = 1

                For i = 0 To contourContainer.ContourDefinition.Points.Count - 1 Step step_
                    x = (contourContainer.ContourDefinition.Points(i).X)
                    y = (contourContainer.ContourDefinition.Points(i).Y)
                    anAutoScaleTranslationTransform.TransformPoint(x, y, sin, cos, aXScaleLog, aYScaleLog)
                    listOfPoints.Add(New PointF(CSng(x), CSng(y)))
                Next

                ' Appends the final point when the stride did not land on it. With 101 points and
                ' a stride of 40, the loop takes 0, 40 and 80; since 100 Mod 40 = 20, index 100 is
                ' added so the outline reaches its end.
                If (contourContainer.ContourDefinition.Points.Count - 1) Mod step_ <> 0 Then
                    With contourContainer.ContourDefinition.Points.Last
                        x = (.X)
                        y = (.Y)
                        anAutoScaleTranslationTransform.TransformPoint(x, y, sin, cos, aXScaleLog, aYScaleLog)
                        listOfPoints.Add(New PointF(CSng(x), CSng(y)))
                    End With
                End If

                calculatedContourParameters.CalculatedPoints.AddRange(listOfPoints)

                'Sector Coordinates
                For Each sector In contourContainer.SectorsPP
                    ' Midpoints use the shorter TransformPoint overload. The list gets one entry
                    ' per SectorsPP entry, in the same order.
                    x = (sector.MidpointCoordinate.X)
                    y = (sector.MidpointCoordinate.Y)
                    anAutoScaleTranslationTransform.TransformPoint(x, y)
                    calculatedContourParameters.ListOfMidSectorPoints.Add(New PointF(CSng(x), CSng(y)))
                Next

                ' The three sector kinds share one routine. Each call clears and refills its own
                ' target list from the same contour points.
                ComputeSectorPoints(contourContainer.SectorsPP,
                                    calculatedContourParameters.CalculatedSectorPoints,
                                    contourContainer,
                                    rotationAngle,
                                    aTrackDefinitionContainer,
                                    anAutoScaleTranslationTransform,
                                    aXScaleLog,
                                    aYScaleLog)

                ComputeSectorPoints(contourContainer.MarshallSectorsPP,
                                    calculatedContourParameters.CalculatedMarshallSectorPoints,
                                    contourContainer,
                                    rotationAngle,
                                    aTrackDefinitionContainer,
                                    anAutoScaleTranslationTransform,
                                    aXScaleLog,
                                    aYScaleLog)

                ComputeSectorPoints(contourContainer.SlowZoneSectorsPP,
                                    calculatedContourParameters.CalculatedSlowZoneSectorPoints,
                                    contourContainer,
                                    rotationAngle,
                                    aTrackDefinitionContainer,
                                    anAutoScaleTranslationTransform,
                                    aXScaleLog,
                                    aYScaleLog)

            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds one screen-space polyline per sector. Each polyline has an optional interpolated
    ''' start, thinned interior contour points, the EndIndex point, and an end corrected to the
    ''' exact sector distance. The output list holds one array per input sector, in the same order.
    ''' </summary>
    Private Shared Sub ComputeSectorPoints(aListOfPPSectors As List(Of ProcessedTrackMapSector),
                                           aListOfCalculatedPoints As List(Of PointF()),
                                           contourContainer As TrackMapContourContainer,
                                           aRotationAngle As Double,
                                           aTrackMapDefinitionContainer As TrackMapDefinitionContainer,
                                           anAutoScaleTranslationTransform As AutoScaleTranslationTransform,
                                           aXScaleLog As Double,
                                           aYScaleLog As Double)

        Dim sin = Math.Sin(aRotationAngle)
        Dim cos = Math.Cos(aRotationAngle)

        Dim x As Double
        Dim listOfPoints As List(Of PointF)
        Dim y As Double
        Dim step_ As Integer
        aListOfCalculatedPoints.Clear()

        For Each sector In aListOfPPSectors
            listOfPoints = New List(Of PointF)

            ' Same thinning rule as the whole contour, applied per sector. For example, EndIndex -
            ' StartIndex = 200 over a Length of 100 gives 2/0.05 = 40.
            step_ = CInt(((sector.EndIndex - sector.StartIndex) / sector.Length) / 0.05)
            If step_ <= 1 Then step_ = 1
            Dim startIndex As Integer = sector.StartIndex

            ' If the point at StartIndex lies more than 0.5 distance units past StartDistance, the
            ' exact start is interpolated between StartIndex-1 and StartIndex. For example,
            ' neighbours at 98 and 102 with a start of 100 give a fraction of 0.5, the midpoint.
            ' The StartIndex > 0 check keeps index -1 out of the lookup.
            If contourContainer.ContourDefinition.Points(sector.StartIndex).Distance - sector.StartDistance > 0.5 AndAlso sector.StartIndex > 0 Then
                Dim x1 = contourContainer.ContourDefinition.Points(sector.StartIndex - 1).X + (contourContainer.ContourDefinition.Points(sector.StartIndex).X - contourContainer.ContourDefinition.Points(sector.StartIndex - 1).X) * ((sector.StartDistance - contourContainer.ContourDefinition.Points(sector.StartIndex - 1).Distance) / (contourContainer.ContourDefinition.Points(sector.StartIndex).Distance - contourContainer.ContourDefinition.Points(sector.StartIndex - 1).Distance))
                Dim y1 = contourContainer.ContourDefinition.Points(sector.StartIndex - 1).Y + (contourContainer.ContourDefinition.Points(sector.StartIndex).Y - contourContainer.ContourDefinition.Points(sector.StartIndex - 1).Y) * ((sector.StartDistance - contourContainer.ContourDefinition.Points(sector.StartIndex - 1).Distance) / (contourContainer.ContourDefinition.Points(sector.StartIndex).Distance - contourContainer.ContourDefinition.Points(sector.StartIndex - 1).Distance))
                anAutoScaleTranslationTransform.TransformPoint(x1, y1, sin, cos, aXScaleLog, aYScaleLog)
                listOfPoints.Add(New PointF(CSng(x1), CSng(y1)))

            ElseIf contourContainer.ContourDefinition.Points(sector.StartIndex).Distance - sector.StartDistance < -0.5 Then
                ' If the point at StartIndex lies more than 0.5 before the sector start, that
                ' point is skipped and the start is interpolated toward the next point instead. On
                ' the last contour point no start point is added, but the index still advances.
                startIndex += 1
                If sector.StartIndex < contourContainer.ContourDefinition.Points.Count - 1 Then
                    Dim x1 = contourContainer.ContourDefinition.Points(sector.StartIndex).X + (contourContainer.ContourDefinition.Points(sector.StartIndex + 1).X - contourContainer.ContourDefinition.Points(sector.StartIndex).X) * ((sector.StartDistance - contourContainer.ContourDefinition.Points(sector.StartIndex).Distance) / (contourContainer.ContourDefinition.Points(sector.StartIndex + 1).Distance - contourContainer.ContourDefinition.Points(sector.StartIndex).Distance))
                    Dim y1 = contourContainer.ContourDefinition.Points(sector.StartIndex).Y + (contourContainer.ContourDefinition.Points(sector.StartIndex + 1).Y - contourContainer.ContourDefinition.Points(sector.StartIndex).Y) * ((sector.StartDistance - contourContainer.ContourDefinition.Points(sector.StartIndex).Distance) / (contourContainer.ContourDefinition.Points(sector.StartIndex + 1).Distance - contourContainer.ContourDefinition.Points(sector.StartIndex).Distance))
                    anAutoScaleTranslationTransform.TransformPoint(x1, y1, sin, cos, aXScaleLog, aYScaleLog)
                    listOfPoints.Add(New PointF(CSng(x1), CSng(y1)))
                End If
            End If

            ' Samples stop at EndIndex - step_ so the end point, added separately below, is not
            ' repeated. For example, start 0, end 200 and stride 40 give 0, 40, 80, 120 and 160.
            ' If the sector is shorter than one stride, no interior points are added.
            For i As Integer = startIndex To sector.EndIndex - step_ Step step_
                x = (contourContainer.ContourDefinition.Points(i).X)
                y = (contourContainer.ContourDefinition.Points(i).Y)
                anAutoScaleTranslationTransform.TransformPoint(x, y, sin, cos, aXScaleLog, aYScaleLog)
                listOfPoints.Add(New PointF(CSng(x), CSng(y)))
            Next

            ' The EndIndex point is always appended, then replaced or extended below when it
            ' misses the sector end by more than 0.5.
            With contourContainer.ContourDefinition.Points(sector.EndIndex)
                x = (.X)
                y = (.Y)
                anAutoScaleTranslationTransform.TransformPoint(x, y, sin, cos, aXScaleLog, aYScaleLog)
                listOfPoints.Add(New PointF(CSng(x), CSng(y)))
            End With

            ' The sector end is StartDistance + Length. When the EndIndex point overshoots it,
            ' that point is removed and replaced by a point interpolated between EndIndex-1 and
            ' EndIndex, so the line stops exactly at the end.
            If contourContainer.ContourDefinition.Points(sector.EndIndex).Distance - (sector.StartDistance + sector.Length) > 0.5 Then
                If sector.EndIndex > 0 Then
                    Dim x1 = contourContainer.ContourDefinition.Points(sector.EndIndex - 1).X + (contourContainer.ContourDefinition.Points(sector.EndIndex).X - contourContainer.ContourDefinition.Points(sector.EndIndex - 1).X) * ((sector.StartDistance + sector.Length - contourContainer.ContourDefinition.Points(sector.EndIndex - 1).Distance) / (contourContainer.ContourDefinition.Points(sector.EndIndex).Distance - contourContainer.ContourDefinition.Points(sector.EndIndex - 1).Distance))
                    Dim y1 = contourContainer.ContourDefinition.Points(sector.EndIndex - 1).Y + (contourContainer.ContourDefinition.Points(sector.EndIndex).Y - contourContainer.ContourDefinition.Points(sector.EndIndex - 1).Y) * ((sector.StartDistance + sector.Length - contourContainer.ContourDefinition.Points(sector.EndIndex - 1).Distance) / (contourContainer.ContourDefinition.Points(sector.EndIndex).Distance - contourContainer.ContourDefinition.Points(sector.EndIndex - 1).Distance))
                    anAutoScaleTranslationTransform.TransformPoint(x1, y1, sin, cos, aXScaleLog, aYScaleLog)
                    listOfPoints.RemoveAt(listOfPoints.Count - 1)
                    listOfPoints.Add(New PointF(CSng(x1), CSng(y1)))
                End If
            ElseIf contourContainer.ContourDefinition.Points(sector.EndIndex).Distance - (sector.StartDistance + sector.Length) < -0.5 Then
                ' When the EndIndex point falls short of the end, an interpolated point toward
                ' EndIndex+1 is appended after it. At the last contour point, nothing is added.
                If sector.EndIndex < contourContainer.ContourDefinition.Points.Count - 1 Then
                    Dim next_ = contourContainer.ContourDefinition.Points(sector.EndIndex + 1)
                    Dim x1 = contourContainer.ContourDefinition.Points(sector.EndIndex).X + (contourContainer.ContourDefinition.Points(sector.EndIndex + 1).X - contourContainer.ContourDefinition.Points(sector.EndIndex).X) * ((sector.StartDistance + sector.Length - contourContainer.ContourDefinition.Points(sector.EndIndex).Distance) / (contourContainer.ContourDefinition.Points(sector.EndIndex + 1).Distance - contourContainer.ContourDefinition.Points(sector.EndIndex).Distance))
                    Dim y1 = contourContainer.ContourDefinition.Points(sector.EndIndex).Y + (contourContainer.ContourDefinition.Points(sector.EndIndex + 1).Y - contourContainer.ContourDefinition.Points(sector.EndIndex).Y) * ((sector.StartDistance + sector.Length - contourContainer.ContourDefinition.Points(sector.EndIndex).Distance) / (contourContainer.ContourDefinition.Points(sector.EndIndex + 1).Distance - contourContainer.ContourDefinition.Points(sector.EndIndex).Distance))
                    anAutoScaleTranslationTransform.TransformPoint(x1, y1, sin, cos, aXScaleLog, aYScaleLog)
                    listOfPoints.Add(New PointF(CSng(x1), CSng(y1)))
                End If
            End If


            ' One array per sector keeps output index i paired with input sector i.
            aListOfCalculatedPoints.Add(listOfPoints.ToArray)
        Next
    End Sub

    ''' <summary>
    ''' A right click picks the car nearest the click, within 50 pixels, and toggles its ID in the
    ''' comma-separated CarToFollowOnTrackMap option.
    ''' </summary>
    Private Sub HandleTrackMapClick(sender As Object, e As MouseEventArgs)
        If e.Button = MouseButtons.Right Then
            'Go through the cars of the active passing
            Dim active = DirectCast(sender, FullTrackMap2)

            Dim col As Integer = e.X
            Dim row As Integer = e.Y

            ' The threshold starts at 50 and shrinks to each closer match, so the nearest car
            ' wins. On a tie, the first car in ListOfCars is kept.
            Dim distance As Double = 50
            Dim newCarID As String = String.Empty
            For Each car As FullTrackMapCar2 In active.ListOfCars
                Dim x1 = car.X
                Dim y1 = car.Y
                ' Car X/Y are compared directly with the mouse position in control coordinates,
                ' using plain Euclidean distance.
                Dim dist = Math.Sqrt(Math.Pow(x1 - col, 2) + Math.Pow(y1 - row, 2))
                If dist < distance Then
                    'We're getting closer
                    distance = dist
                    newCarID = car.CarID
                End If
            Next

            If Not String.IsNullOrEmpty(newCarID) Then
                'We found a car that is close enough to add
                Dim options = UserOptions.GetInstance()
                Dim carToFollow = options.CarToFollowOnTrackMap
                Dim carsToFollow As List(Of String)
                ' Parses the stored option: empty gives no cars, a comma means a list, anything
                ' else is a single ID. StringSplitOptions.None keeps empty entries, so "a,,b"
                ' yields three items, one of them empty.
                If String.IsNullOrEmpty(carToFollow) Then
                    carsToFollow = New List(Of String)
                ElseIf carToFollow.Contains(",") Then
                    carsToFollow = carToFollow.Split(",", StringSplitOptions.None).ToList
                Else
                    carsToFollow = New List(Of String) From {carToFollow}
                End If

                ' Toggles the clicked car. List.Remove drops only the first matching occurrence.
                If carsToFollow.Contains(newCarID) Then
                    carsToFollow.Remove(newCarID)
                Else
                    carsToFollow.Add(newCarID)
                End If

                ' Rebuilds the option string. For example, "12,7" with car 7 clicked becomes "12",
                ' and clicking 12 again gives "".
                If carsToFollow.Count > 1 Then
                    carToFollow = String.Join(",", carsToFollow.ToArray)
                ElseIf carsToFollow.Count = 1 Then
                    carToFollow = carsToFollow(0)
                Else
                    carToFollow = ""
                End If
                ' Writing the option back is this handler's only effect; nothing is redrawn here.
                options.CarToFollowOnTrackMap = carToFollow
            End If
        End If
    End Sub

    Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
        ' The custom zoom applies only with Ctrl held and while not following a car. Every other
        ' wheel event goes straight to the base class.
        If (ModifierKeys And Keys.Control) <> Keys.Control OrElse myFocusOnCarRef Then
            'Either Ctrl not pressed, or focus is on car - default behavior
            MyBase.OnMouseWheel(e)
            Return
        End If

        'Custom zoom - zoom in/out only on the center of zoom - from normal only the direction on the wheel (+/-)
        'Center of zoom latest position is myZoomCenterWorldX/Y - set here
        Dim centerX As Double = e.X
        Dim centerY As Double = e.Y
        ' When a zoom is already active, the mouse position is mapped back through the old zoom,
        ' treated as a scaling of 1 + zoom/10 about the old centre. For example, a zoom of 20
        ' gives a scale of 3; with the old centre at screen 300 and the mouse at 360, the new
        ' centre is 300 + 60/3 = 320.
        If (Not Double.IsNaN(myZoomCenterWorldX) AndAlso Not Double.IsNaN(myZoomCenterWorldY)) AndAlso myZoomValue > 0 Then
            Dim oldPointX As Double = myZoomCenterWorldX
            Dim oldPointY As Double = myZoomCenterWorldY
            ' The stored centre is in world coordinates, so it is projected to the screen before
            ' being combined with the mouse position.
            myAutoScaleTranslationTransform.TransformPoint(oldPointX, oldPointY)
            Dim scaleOld As Double = 1 + myZoomValue / 10
            centerX = (e.X - oldPointX) / scaleOld + oldPointX
            centerY = (e.Y - oldPointY) / scaleOld + oldPointY
        End If

        myZoomCenterWorldX = centerX
        myZoomCenterWorldY = centerY
        ' The centre is stored back in world coordinates, so it stays tied to the same track spot
        ' when the transform is rebuilt on resize or rotation.
        myAutoScaleTranslationTransform.InverseTransformPoint(myZoomCenterWorldX, myZoomCenterWorldY)

        If e.Delta > 0 Then
            ' Each wheel notch changes ZoomValue by 10, clamped to the range 0 to 200. Only the
            ' sign of Delta matters, not its size.
            ZoomValue = Math.Min(200, ZoomValue + 10)
        Else
            ZoomValue = Math.Max(0, ZoomValue - 10)
        End If

        Refresh()

        ' After the custom zoom and repaint, the base class still receives the wheel event.
        MyBase.OnMouseWheel(e)
    End Sub

End Class
