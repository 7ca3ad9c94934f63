' Paints the full track map control. OnPaint picks opposite black and white pen and background
' colours and sets up either a car-centred transform or a zoom-and-pan transform. It then draws
' each additional contour, the main contour, the cars, the extra and safety cars, the heat map
' text and the virtual finish car, in that order, so later items sit on top. DrawContour renders
' one contour from precomputed points: sector curves, the centre line with a flashing status
' colour, sector and start/finish lines, waved marshal and slow zone overlays, and labels. The
' heat map dictionary is created empty in each OnPaint and handed to CalculateHeatMapModeColours
' only through the main contour's DrawContour call; the heat map text read afterwards takes its
' entries from it. GetSectorColour and SetHeatMapSectorTimeString supply each sector's colour and
' text, and any exception while painting is logged and swallowed.
Option Strict On

Imports System.Drawing.Drawing2D
Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions

Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.WinFormsControls.TrackMaps.Base
Imports BrivoVik.WinFormsControls.TrackMaps.BaseTrackMap
Imports BrivoVik.WinFormsControls.WinFormsControlsUserOptions
Imports BrivoVik.WinFormsControls
Imports BeldeVel.Core.NETStandard.Logging
Imports BrivoVik.WinFormsControls.ElementConfiguration

Partial Public Class FullTrackMap2
    Inherits BrivoVik.WinFormsControls.TrackMaps.BaseTrackMap.BaseTrackMapControl
    Implements BrivoVik.Core.IReportJsonChartProvider

#Region "Declarations"

#End Region

    ''' <summary>
    ''' Draws one contour, and the order of the steps matters because each later stroke paints over
    ''' earlier ones: sector curves, then the centre line, then sector and start/finish lines, waved
    ''' marshal and slow zone overlays, and finally the text labels. heatMapColours is Nothing for
    ''' additional contours, which then use definition colours, and drawSfLine False leaves the last
    ''' three sector lines undrawn.
    ''' </summary>
    Private Sub DrawContour(contourContainer As TrackMapContourContainer, calculatedContourParameters As FullTrackMapCalculatedContourParameters, scalingValue As Double, graphics As Graphics, penColor As Color, heatMapColours As Dictionary(Of String, HeatMapSectorCalculationResult), drawSfLine As Boolean)
        ' Definitions of version 1 and above use the sector-coloured, scaled rendering. Older
        ' definitions fall to the Else branch, which draws only a closed centre line.
        If myTrackMapDefinitionContainer.Version >= 1 Then
            ' Slow zone colouring needs computed slow zone points, at least one of them, and the
            ' SlowZones colour mode; otherwise the ordinary sector branch runs.
            If calculatedContourParameters.CalculatedSlowZoneSectorPoints IsNot Nothing AndAlso
               calculatedContourParameters.CalculatedSlowZoneSectorPoints.Count > 0 AndAlso
               FullTrackMapSectorColourMode = eFullTrackMapSectorColourMode.SlowZones Then
                ' Iterating to the smaller of the two counts keeps both indexes in range when the
                ' computed points and the definition's list differ in length; for example, 5 point
                ' sets and 4 sectors draw 4 curves.
                For i = 0 To Math.Min(calculatedContourParameters.CalculatedSlowZoneSectorPoints.Count, contourContainer.ContourDefinition.SlowZoneSectors.Count) - 1
                    Dim sectorColour As Color = contourContainer.ContourDefinition.SlowZoneSectors(i).Colour
                    ' A white slow zone colour would vanish on the white background, so it becomes
                    ' black; on the black background white is kept.
                    If sectorColour = Color.White AndAlso Not BlackBackground Then
                        sectorColour = Color.Black
                    End If
                    DrawCurve(graphics,
                              sectorColour,
                              scalingValue,
                              10,
                              calculatedContourParameters.CalculatedSlowZoneSectorPoints(i))
                Next

            Else
                ' Draw sectors
                If calculatedContourParameters.CalculatedSectorPoints IsNot Nothing Then
                    If calculatedContourParameters.CalculatedSectorPoints.Count = 1 Then
                        ' Special case for when the contours show double track without sectors
                        ' Simply draw a closed curve to fill the whole area - for very narrow lines,
                        ' this draws visual artefacts 
                        If calculatedContourParameters.CalculatedSectorPoints(0).Count > 3 Then
                            ' The band is 4 × 2.5 = 10 times the scaling, which is 2.5 times the
                            ' centre line pen drawn later, so that centre line covers only the
                            ' middle of the band. For example, at scaling 1.5 the band is 15 px
                            ' and the centre line is 6 px.
                            Using p As New Pen(penColor, CSng(scalingValue * 4 * 2.5))
                                graphics.DrawClosedCurve(p, calculatedContourParameters.CalculatedSectorPoints(0), myTrackMapDefinitionContainer.SplineTension, FillMode.Winding)
                            End Using
                        End If

                    Else
                        ' Only the main contour passes a dictionary. Its colours are obtained
                        ' before the loop so that GetSectorColour can look up each sector by name.
                        If heatMapColours IsNot Nothing Then
                            ' Get the colours for heatmap mode based on the latest selected quali group
                            CalculateHeatMapModeColours(heatMapColours)
                        End If

                        For i = 0 To Math.Min(calculatedContourParameters.CalculatedSectorPoints.Count, contourContainer.ContourDefinition.Sectors.Count) - 1
                            Dim sectorColour As Color = GetSectorColour(penColor, heatMapColours, contourContainer.ContourDefinition.Sectors(i))
                            DrawCurve(graphics,
                                      sectorColour,
                                      scalingValue,
                                      10,
                                      calculatedContourParameters.CalculatedSectorPoints(i))
                        Next
                    End If
                End If
            End If


            If calculatedContourParameters.CalculatedPoints IsNot Nothing AndAlso calculatedContourParameters.CalculatedPoints.Count > 3 Then
                ' The default centre line colour is the background, so it paints over the middle
                ' of the sector curves drawn above. A status colour replaces it only while the
                ' matching status is active and myFlashFlag is set, so the colour follows that
                ' flag from one paint to the next.
                Dim trackColour As Color = BackColor

                If myCurrentTrackStatus = Enums.eTrackStatus.Yellow AndAlso myFlashFlag Then
                    trackColour = TrackStatusYellowColour
                ElseIf myCurrentTrackStatus = Enums.eTrackStatus.FCY AndAlso myFlashFlag Then
                    trackColour = TrackStatusFCYColour
                ElseIf myCurrentTrackStatus = Enums.eTrackStatus.VSC AndAlso myFlashFlag Then
                    trackColour = TrackStatusVSCColour
                ElseIf myCurrentTrackStatus = Enums.eTrackStatus.Red AndAlso myFlashFlag Then
                    ' The Red status has no configurable colour and uses Color.Red directly.
                    trackColour = Color.Red
                End If

                Using p As New Pen(trackColour, CSng(scalingValue * 4))
                    ' Must ensure that any non-closed tracks are drawn with DrawCurve here because calling DrawClosedCurve on a non-closed track leaves
                    ' a line connecting the end points behind even if it was definitely closed earlier. 
                    If contourContainer.ContourDefinition.IsClosed Then
                        graphics.DrawClosedCurve(p, calculatedContourParameters.CalculatedPoints.ToArray, myTrackMapDefinitionContainer.SplineTension, FillMode.Winding)
                    Else
                        graphics.DrawCurve(p, calculatedContourParameters.CalculatedPoints.ToArray)
                    End If
                End Using

            End If
        Else
            If calculatedContourParameters.CalculatedPoints IsNot Nothing AndAlso calculatedContourParameters.CalculatedPoints.Count > 3 Then
                ' The legacy width is a fixed 4 pixels, not multiplied by scalingValue, and the
                ' curve uses the default tension rather than the definition's SplineTension.
                Using p As New Pen(penColor, width:=4)
                    graphics.DrawClosedCurve(p, calculatedContourParameters.CalculatedPoints.ToArray)
                End Using
            End If
        End If

        Using gridPen As New Pen(color:=penColor, width:=CSng(scalingValue * 4))
            ' See trackmap file format specification for the relevance of '4' below
            For i = 0 To calculatedContourParameters.ListOfSectorLines.Count - 4
                graphics.DrawLine(gridPen, calculatedContourParameters.ListOfSectorLines(i).Pt1, calculatedContourParameters.ListOfSectorLines(i).Pt2)
            Next

            ' It is too difficult to draw such a narrow line behind the main start line
            ' and we need all the sector lines anyway which could have several lines behind each other, so we choose another solution
            ' where we draw the start finish line dashed
            If drawSfLine Then
                ' Modification for dashed start finish line
                If calculatedContourParameters.ListOfSectorLines.Count > 3 Then
                    ' The back-colour line is three times the grid pen's width and lies under
                    ' index Count − 3. It wipes the area around that line before the three dashed
                    ' lines are drawn on top.
                    Dim index As Integer = calculatedContourParameters.ListOfSectorLines.Count - 3
                    Using backColorPen As New Pen(color:=BackColor, width:=CSng(scalingValue * 4 * 3))
                        graphics.DrawLine(backColorPen, calculatedContourParameters.ListOfSectorLines(index).Pt1, calculatedContourParameters.ListOfSectorLines(index).Pt2)
                    End Using
                    index = calculatedContourParameters.ListOfSectorLines.Count - 1

                    ' Setting the dash pattern changes the pen for every later DrawLine in this
                    ' Using block, so it has to come after the solid sector lines. The 1,1 pattern
                    ' gives dashes and gaps that are each one pen width long.
                    gridPen.DashPattern = {1.0F, 1.0F}
                    graphics.DrawLine(gridPen, calculatedContourParameters.ListOfSectorLines(index).Pt1, calculatedContourParameters.ListOfSectorLines(index).Pt2)
                    index -= 1
                    graphics.DrawLine(gridPen, calculatedContourParameters.ListOfSectorLines(index).Pt1, calculatedContourParameters.ListOfSectorLines(index).Pt2)
                    index -= 1
                    graphics.DrawLine(gridPen, calculatedContourParameters.ListOfSectorLines(index).Pt1, calculatedContourParameters.ListOfSectorLines(index).Pt2)
                End If
            End If
        End Using

        If myShowMarshallSectors Then
            ' Marshal sector boundaries use the same pen colour and width as the sector lines.
            Using gridPen As New Pen(color:=penColor, width:=CSng(scalingValue * 4))
                For i = 0 To calculatedContourParameters.ListOfMarshallSectorLines.Count - 1
                    graphics.DrawLine(gridPen, calculatedContourParameters.ListOfMarshallSectorLines(i).Pt1, calculatedContourParameters.ListOfMarshallSectorLines(i).Pt2)
                Next
            End Using

            ' Each marshal sector's status is looked up by name, and sectors with no recorded
            ' status are skipped. Only single, double or triple waved sectors are overlaid in
            ' their status colour, and only while myFlashFlag is set; the count check guards the
            ' Index into the computed points.
            For Each marshallSector In contourContainer.MarshallSectorsPP
                Dim status As Enums.eTrackStatus = Enums.eTrackStatus.Green
                If myDictionaryOfMarshallSectorStatuses.TryGetValue(marshallSector.Name, status) Then
                    If status = Enums.eTrackStatus.SingleWaved OrElse status = Enums.eTrackStatus.DoubleWaved OrElse status = Enums.eTrackStatus.TripleWaved Then
                        If myFlashFlag AndAlso calculatedContourParameters.CalculatedMarshallSectorPoints.Count > marshallSector.Index Then
                            DrawCurve(graphics,
                                      GetTrackStatusColour(status),
                                      scalingValue,
                                      4,
                                      calculatedContourParameters.CalculatedMarshallSectorPoints(marshallSector.Index))
                        End If
                    End If
                End If
            Next
        End If

        If myShowSlowZoneSectors Then
            Using gridPen As New Pen(color:=penColor, width:=CSng(scalingValue * 4))
                For i = 0 To calculatedContourParameters.ListOfSlowZoneSectorLines.Count - 1
                    graphics.DrawLine(gridPen, calculatedContourParameters.ListOfSlowZoneSectorLines(i).Pt1, calculatedContourParameters.ListOfSlowZoneSectorLines(i).Pt2)
                Next
            End Using

            ' Follows the same rules as the marshal sector overlay, keyed by slow zone name and
            ' indexed into the slow zone points.
            For Each slowZoneSector In contourContainer.SlowZoneSectorsPP
                Dim status As Enums.eTrackStatus = Enums.eTrackStatus.Green
                If myDictionaryOfSlowZoneSectorStatuses.TryGetValue(slowZoneSector.Name, status) Then
                    If status = Enums.eTrackStatus.SingleWaved OrElse status = Enums.eTrackStatus.DoubleWaved OrElse status = Enums.eTrackStatus.TripleWaved Then
                        If myFlashFlag AndAlso calculatedContourParameters.CalculatedSlowZoneSectorPoints.Count > slowZoneSector.Index Then
                            DrawCurve(graphics,
                                      GetTrackStatusColour(status),
                                      scalingValue,
                                      4,
                                      calculatedContourParameters.CalculatedSlowZoneSectorPoints(slowZoneSector.Index))
                        End If
                    End If
                End If
            Next
        End If

        ' Labels use the colour that contrasts with the background, independent of penColor.
        Dim labelBrush As Brush
        If BlackBackground Then
            labelBrush = Brushes.White
        Else
            labelBrush = Brushes.Black
        End If

        ' Labels appear only when the contour has more than one sector.
        If myShowSectorLabels AndAlso contourContainer.SectorsPP.Count > 1 Then
            ' The size is 12 per unit of scaling, at least 8, then multiplied by SectorLabelSize /
            ' 5, so 5 leaves it unchanged. For example, at scaling 0.5 the value 6 is raised to 8,
            ' and with SectorLabelSize 10 the font is 16.
            Dim iFontSize As Integer = CInt(12 * scalingValue)
            iFontSize = Math.Max(iFontSize, 8)
            iFontSize = CInt(SectorLabelSize / 5 * iFontSize)
            Dim sectorLabelFont As Font = BeldeVel.Core.WinForms.Helpers.DrawingFunctions.GetSharedFont(CSng(iFontSize), FontStyle.Bold)

            Dim format As New StringFormat
            format.Alignment = StringAlignment.Center
            format.LineAlignment = StringAlignment.Center

            ' The StringFormat centres each name on its label point, and a circle is then drawn
            ' around it.
            For i = 0 To Math.Min(calculatedContourParameters.ListOfSectorLabelPoints.Count, contourContainer.ContourDefinition.Sectors.Count) - 1
                Dim p1 As PointF = calculatedContourParameters.ListOfSectorLabelPoints(i)
                graphics.DrawString(contourContainer.ContourDefinition.Sectors(i).Name, sectorLabelFont, labelBrush, New PointF(p1.X, p1.Y), format)
                Dim size As SizeF = graphics.MeasureString(contourContainer.ContourDefinition.Sectors(i).Name, sectorLabelFont)

                ' The circle's diameter is the larger text dimension plus 10 percent, centred on
                ' the label point. For example, a 20 × 14 text gives a circle of diameter 22
                ' running from X − 11 to X + 11.
                Dim width As Double = Math.Max(size.Width, size.Height) * 1.1
                Using markerPen As New Pen(color:=penColor, width:=2)
                    graphics.DrawEllipse(markerPen, New RectangleF(CSng(calculatedContourParameters.ListOfSectorLabelPoints(i).X - (width / 2)), CSng(calculatedContourParameters.ListOfSectorLabelPoints(i).Y - (width / 2)), CSng(width), CSng(width)))
                End Using
            Next
            format.Dispose()
        End If

        If myShowMarshallSectorLabels AndAlso contourContainer.MarshallSectorsPP.Count > 1 Then
            ' Marshal labels start from half the sector label base, so at scaling 2 the base is 12
            ' rather than 24. The same minimum of 8 and SectorLabelSize factor then apply.
            Dim iFontSize As Integer = CInt(12 * scalingValue * 0.5)
            iFontSize = Math.Max(iFontSize, 8)
            iFontSize = CInt(SectorLabelSize / 5 * iFontSize)
            Dim sectorLabelFont As Font = BeldeVel.Core.WinForms.Helpers.DrawingFunctions.GetSharedFont(CSng(iFontSize), FontStyle.Bold)

            Dim format As New StringFormat
            format.Alignment = StringAlignment.Center
            format.LineAlignment = StringAlignment.Center

            For i = 0 To Math.Min(calculatedContourParameters.ListOfMarshallSectorLabelPoints.Count, contourContainer.ContourDefinition.MarshallSectors.Count) - 1
                Dim p1 As PointF = calculatedContourParameters.ListOfMarshallSectorLabelPoints(i)
                graphics.DrawString(contourContainer.ContourDefinition.MarshallSectors(i).Name, sectorLabelFont, labelBrush, New PointF(p1.X, p1.Y), format)
            Next
            format.Dispose()
        End If

        ' Slow zone labels use the same sizing as sector labels but have no circle.
        If myShowSlowZoneSectorLabels AndAlso contourContainer.SlowZoneSectorsPP.Count > 1 Then
            Dim iFontSize As Integer = CInt(12 * scalingValue)
            iFontSize = Math.Max(iFontSize, 8)
            iFontSize = CInt(SectorLabelSize / 5 * iFontSize)
            Dim sectorLabelFont As Font = BeldeVel.Core.WinForms.Helpers.DrawingFunctions.GetSharedFont(CSng(iFontSize), FontStyle.Bold)

            Dim format As New StringFormat
            format.Alignment = StringAlignment.Center
            format.LineAlignment = StringAlignment.Center

            For i = 0 To Math.Min(calculatedContourParameters.ListOfSlowZoneSectorLabelPoints.Count, contourContainer.ContourDefinition.SlowZoneSectors.Count) - 1
                Dim p1 As PointF = calculatedContourParameters.ListOfSlowZoneSectorLabelPoints(i)
                graphics.DrawString(contourContainer.ContourDefinition.SlowZoneSectors(i).Name, sectorLabelFont, labelBrush, New PointF(p1.X, p1.Y), format)
            Next
            format.Dispose()
        End If

        ' Corner labels have no count threshold and scale by CornerScaling / 5 instead of
        ' SectorLabelSize.
        If myShowCornerLabels Then
            Dim iFontSize As Integer = CInt(12 * scalingValue)
            iFontSize = Math.Max(iFontSize, 8)
            iFontSize = CInt(CornerScaling / 5 * iFontSize)


            Dim sectorLabelFont As Font = BeldeVel.Core.WinForms.Helpers.DrawingFunctions.GetSharedFont(CSng(iFontSize), FontStyle.Bold)

            Dim format As New StringFormat
            format.Alignment = StringAlignment.Center
            format.LineAlignment = StringAlignment.Center

            For i = 0 To Math.Min(calculatedContourParameters.ListOfCornerLabelPoints.Count, contourContainer.ContourDefinition.Corners.Count) - 1
                Dim p1 As PointF = calculatedContourParameters.ListOfCornerLabelPoints(i)
                graphics.DrawString(contourContainer.ContourDefinition.Corners(i).Name, sectorLabelFont, labelBrush, New PointF(p1.X, p1.Y), format)
            Next
            format.Dispose()
        End If

    End Sub

    ''' <summary>
    ''' Returns True only when the option is on and the track status is a caution state: Yellow,
    ''' FCY, VSC or any waved state. The extra car and safety car Draw calls in OnPaint receive this
    ''' value.
    ''' </summary>
    Protected Overrides Function ShouldHighlightLeaders() As Boolean
        Return HighlightLeadersUnderYellow AndAlso (myTrackStatus = Enums.eTrackStatus.Yellow OrElse myTrackStatus = Enums.eTrackStatus.FCY OrElse myTrackStatus = Enums.eTrackStatus.VSC OrElse myTrackStatus = Enums.eTrackStatus.SingleWaved OrElse myTrackStatus = Enums.eTrackStatus.DoubleWaved OrElse myTrackStatus = Enums.eTrackStatus.TripleWaved)
    End Function

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Try
            Dim graphics As Graphics = e.Graphics
            graphics.SmoothingMode = SmoothingMode.HighQuality

            ' A zoom value of 0 gives a factor of 1, meaning no zoom, and each further 10 adds one
            ' more multiple of the size. For example, 5 gives 1.5 and 20 gives 3.
            Dim iZoomScaleFactor = CSng(1 + myZoomValue / 10)
            Dim penColor As Color

            ' Setting BackColor here keeps the background-coloured strokes in DrawContour and the
            ' heat map fill matched to the option.
            If BlackBackground = False Then
                penColor = Color.Black
                Me.BackColor = Color.White
            Else
                penColor = Color.White
                Me.BackColor = Color.Black
            End If

            Dim generalScalingMultiplier As Double = GetConstrainedScalingValue(myAutoScaleTranslationTransform)
            Dim carScalingMultiplier As Double = CarScalingValue
            Dim refCarScalingMultiplier As Double = RefCarScalingValue

            ' A new empty dictionary is created on every paint. It reaches
            ' CalculateHeatMapModeColours only through the main contour's DrawContour call, and
            ' the heat map text below reads its entries.
            Dim heatMapColours = New Dictionary(Of String, HeatMapSectorCalculationResult)

            If myFocusOnCarRef Then
                ' The scale is appended and the translation prepended by default, so points are
                ' shifted first and then scaled: (x − refX + W/2/z) × z = (x − refX) × z + W/2.
                ' For example, with width 800, zoom 2 and refX 300 the shift is −100, and the car
                ' at 300 lands at 400, the centre.
                graphics.ScaleTransform(iZoomScaleFactor, iZoomScaleFactor, MatrixOrder.Append)
                ' Show the selected car at the centre of the screen
                graphics.TranslateTransform(CSng(Me.Width / 2 / iZoomScaleFactor - myRefCarX), CSng(Me.Height / 2 / iZoomScaleFactor - myRefCarY))
                ' When we manually centre the reference car, scale factor of car sizes manual sizing is already handled by zoom value of the map so we should drop the
                ' manual scale for cars so that they don't grow too fast
                generalScalingMultiplier = generalScalingMultiplier
                ' The zoom already enlarges the cars, so dividing by the factor keeps their
                ' on-screen size near the unzoomed setting. At factor 2, a scaling of 100 becomes
                ' 50, which the transform then doubles.
                carScalingMultiplier /= iZoomScaleFactor
                refCarScalingMultiplier /= iZoomScaleFactor
            Else
                ' Implement manual panning 
                If iZoomScaleFactor > 1 Then
                    ' Use zoom centre point if set (set in thread while scrolling the map)
                    Dim zoomCenterX As Single = CSng(Me.Width / 2)
                    Dim zoomCenterY As Single = CSng(Me.Height / 2)
                    ' A NaN coordinate marks an unset centre, leaving the middle of the control as
                    ' the fixed point.
                    If Not Double.IsNaN(myZoomCenterWorldX) AndAlso Not Double.IsNaN(myZoomCenterWorldY) Then
                        Dim centerX As Double = myZoomCenterWorldX
                        Dim centerY As Double = myZoomCenterWorldY
                        ' The stored centre is passed through myAutoScaleTranslationTransform to
                        ' get the matching control coordinates.
                        myAutoScaleTranslationTransform.TransformPoint(centerX, centerY)
                        zoomCenterX = CSng(centerX)
                        zoomCenterY = CSng(centerY)
                    End If
                    ' Apply Zoom centred on the mouse (or centre point if not set)
                    ' This plays the role of a "translation to zero, scaling, translation back" sequence, but doesn't require matrix inversion
                    ' which, as it implies a division in the arguments, could fault with DIV0.
                    graphics.TranslateTransform(-zoomCenterX, -zoomCenterY, MatrixOrder.Append)
                    ' All three transforms are appended, so the zoom centre stays fixed. For
                    ' example, with centre 400 and factor 1.5, x = 500 maps to (500 − 400) × 1.5 +
                    ' 400 = 550, while x = 400 stays at 400.
                    graphics.ScaleTransform(iZoomScaleFactor, iZoomScaleFactor, MatrixOrder.Append)
                    graphics.TranslateTransform(zoomCenterX, zoomCenterY, MatrixOrder.Append)
                End If
            End If

            ' When no definition is loaded, only the background is painted.
            If myTrackMapDefinitionContainer IsNot Nothing Then
                ' Draw additional contours now (if declared)
                For k = 0 To myTrackMapDefinitionContainer.AdditionalTrackContourContainers.Count - 1
                    ' Additional contours are drawn first so the main contour sits over them, and
                    ' they get no heat map dictionary and no start/finish line.
                    ' myAdditionalContourCalculatedParameters is indexed by the same k as the
                    ' container list, so the two must match in order and length.
                    DrawContour(contourContainer:=myTrackMapDefinitionContainer.AdditionalTrackContourContainers(k),
                                calculatedContourParameters:=myAdditionalContourCalculatedParameters(k),
                                scalingValue:=generalScalingMultiplier,
                                graphics:=graphics,
                                penColor:=penColor,
                                heatMapColours:=Nothing,
                                drawSfLine:=False)
                Next

                ' Draw main contour
                DrawContour(contourContainer:=myTrackMapDefinitionContainer.MainTrackContourContainer,
                            calculatedContourParameters:=myMainContourCalculatedContourParameters,
                            scalingValue:=generalScalingMultiplier,
                            graphics:=graphics,
                            penColor:=penColor,
                            heatMapColours:=heatMapColours,
                            drawSfLine:=True)

                ' One highlighted car is enough, so the loop stops at the first. Every car in the
                ' list is cast to FullTrackMapCar2.
                Dim highlightExists = False
                For Each car In myListOfCars
                    If CType(car, FullTrackMapCar2).HighlightType <> Enums.eCarHighlightType.None Then
                        highlightExists = True
                        Exit For
                    End If
                Next

                ' Car sizes are percentages of the general scaling. For example, with general
                ' scaling 1.2, a CarScalingValue of 100 passes 1.2 and a value of 50 passes 0.6.
                DrawCars(graphics, generalScalingMultiplier * (carScalingMultiplier / 100), generalScalingMultiplier * (refCarScalingMultiplier / 100), highlightExists)

                ' Draw extra cars
                For Each car In myListOfCars
                    Dim fullTrackMapCar = CType(car, FullTrackMapCar2)
                    ' Cars that are hidden, not in the pits and listed in myExtraCars are drawn
                    ' here, on top of the normal cars. The Nothing check runs before Contains.
                    If car.IsVisible = False AndAlso
                       fullTrackMapCar.IsInPits = False AndAlso
                       myExtraCars IsNot Nothing AndAlso
                       myExtraCars.Contains(car.CarID) Then
                        Dim borderColour = GetBorderColour(fullTrackMapCar)
                        fullTrackMapCar.Draw(graphics, car.CarColor, borderColour, myUICarCarManager.GetCategoryColour(car.CategoryID), BlackBackground, False, False, generalScalingMultiplier * (carScalingMultiplier / 100), ShouldHighlightLeaders())
                    End If
                Next

                ' Safety cars are drawn only under SafetyCar status. A followed safety car uses
                ' the reference car scale and passes True where the others pass False.
                If myTrackStatus = Enums.eTrackStatus.SafetyCar Then
                    For Each safetyCar In myListOfSafetyCars
                        If myFollowCarsEnabled AndAlso (myListOfCarsToFollow.Contains(safetyCar.CarID) OrElse myListOfSecondaryCarsToFollow.Contains(safetyCar.CarID)) Then
                            Dim borderColour = GetBorderColour(safetyCar)
                            safetyCar.Draw(graphics, safetyCar.CarColor, borderColour, Color.Empty, BlackBackground, True, False, generalScalingMultiplier * (refCarScalingMultiplier / 100), ShouldHighlightLeaders())
                        Else
                            Dim borderColour = GetBorderColour(safetyCar)
                            safetyCar.Draw(graphics, safetyCar.CarColor, borderColour, Color.Empty, BlackBackground, False, False, generalScalingMultiplier * (carScalingMultiplier / 100), ShouldHighlightLeaders())
                        End If
                    Next
                End If

                ' Heat map text needs both the option and the HeatMap colour mode. It appears
                ' either as labels on the track or as a table at the top right.
                If ShowHeatMapText AndAlso FullTrackMapSectorColourMode = eFullTrackMapSectorColourMode.HeatMap Then
                    Dim heatMapFont As Font = BeldeVel.Core.WinForms.Helpers.DrawingFunctions.GetSharedFont(Math.Max(CInt(10 * generalScalingMultiplier), 8), FontStyle.Bold)

                    If myShowHeatMapValuesOnTrack Then
                        For Each sectorAbbr In heatMapColours.Keys
                            ' Get the coords for the sector represented by sectorAbbr
                            Dim index As Integer = myTrackMapDefinitionContainer.MainTrackContourContainer.ContourDefinition.Sectors.FindIndex(Function(s) s.Name = sectorAbbr)
                            Dim location As PointF = myMainContourCalculatedContourParameters.ListOfMidSectorPoints(index)
                            SetHeatMapSectorTimeString(heatMapColours(sectorAbbr))

                            ' Write results on the track based on the map's own scaling
                            Dim textString As String = $"{sectorAbbr} ({heatMapColours(sectorAbbr).Rank}){vbNewLine}{heatMapColours(sectorAbbr).SectorTimeString}"

                            Dim textSize As SizeF = graphics.MeasureString(textString, heatMapFont)
                            ' The text block is centred on the point. For example, a 40 × 20 text
                            ' at (100, 50) starts at (80, 40), and the fill rectangle starts at
                            ' (79, 39) with size 39 × 19.
                            Dim leftX As Single = location.X - textSize.Width / 2
                            Dim topY As Single = location.Y - textSize.Height / 2
                            Dim backOffset As Single = 1
                            Dim sizeReduction As Single = backOffset * -1
                            Dim backLeftX As Single = leftX - backOffset
                            Dim backTopY As Single = topY - backOffset

                            Using fillBrush As New SolidBrush(Me.BackColor)
                                Using textBrush As New SolidBrush(heatMapColours(sectorAbbr).Colour)
                                    ' Thin border around the text to enhance readibility
                                    graphics.FillRectangle(fillBrush, backLeftX, backTopY, textSize.Width + sizeReduction, textSize.Height + sizeReduction)
                                    graphics.DrawString(textString, heatMapFont, textBrush, New PointF(leftX, topY))
                                End Using
                            End Using
                        Next
                    Else
                        ' The table takes two passes. The first measures every row to find the
                        ' widest name, the widest time and the tallest text, so the second pass
                        ' can align both columns.
                        Dim sectorNameMaxWidth As Double = 0
                        Dim sectorTimeMaxWidth As Double = 0
                        Dim maxTextHeight As Double = 0
                        ' nameToTimeMargin = margin after sector name text
                        Dim nameToTimeMargin As Double = 5 * generalScalingMultiplier

                        For Each sectorAbbr In heatMapColours.Keys
                            Dim sectorNameString As String = $"{sectorAbbr} ({heatMapColours(sectorAbbr).Rank})"
                            ' Text size for sector name
                            SetHeatMapSectorTimeString(heatMapColours(sectorAbbr))
                            heatMapColours(sectorAbbr).SectorNameTextSize = graphics.MeasureString(sectorNameString, heatMapFont)
                            ' Text size for sector time
                            heatMapColours(sectorAbbr).SectorTimeTextSize = graphics.MeasureString(heatMapColours(sectorAbbr).SectorTimeString, heatMapFont)

                            ' Get max widths and heights
                            sectorNameMaxWidth = Math.Max(heatMapColours(sectorAbbr).SectorNameTextSize.Width, sectorNameMaxWidth)
                            sectorTimeMaxWidth = Math.Max(heatMapColours(sectorAbbr).SectorTimeTextSize.Width, sectorTimeMaxWidth)
                            maxTextHeight = Math.Max(heatMapColours(sectorAbbr).SectorNameTextSize.Height, maxTextHeight)
                            maxTextHeight = Math.Max(heatMapColours(sectorAbbr).SectorTimeTextSize.Height, maxTextHeight)
                        Next

                        ' rightMargin = margin of the text block from the right border of the map
                        Dim rightMargin As Double = 10 * generalScalingMultiplier
                        ' nameToTimeMargin = margin between sector name and sector time
                        Dim rightX As Double = Me.Width - sectorNameMaxWidth - sectorTimeMaxWidth - rightMargin - nameToTimeMargin
                        ' Rows start 35 pixels from the top, independent of scaling.
                        Dim topY As Integer = 35

                        For Each sectorAbbr In heatMapColours.Keys
                            Dim sectorNameString As String = $"{sectorAbbr} ({heatMapColours(sectorAbbr).Rank})"

                            Using textBrush As New SolidBrush(heatMapColours(sectorAbbr).Colour)
                                ' Draw sector name (rank) text
                                graphics.DrawString(sectorNameString, heatMapFont, textBrush, New PointF(CSng(rightX), topY))
                                ' Draw sector time text
                                graphics.DrawString(heatMapColours(sectorAbbr).SectorTimeString, heatMapFont, textBrush, New PointF(CSng(rightX + nameToTimeMargin + sectorNameMaxWidth), topY))
                            End Using

                            ' This is the move to the next line in the text block
                            topY = CInt(topY + maxTextHeight * 1.1)
                        Next
                    End If
                End If

                ' The virtual finish car is drawn in red. Its lap number can appear on the dot
                ' and, separately, at the top left of the control.
                If myShowVirtualFinishCar Then
                    myVirtualFinishCar.Draw(graphics, Color.Red, Color.Red, BlackBackground, generalScalingMultiplier * (carScalingMultiplier / 100), myShowVirtualCarLapOnDot)
                    If myShowVirtualCarLapTopLeft Then
                        myVirtualFinishCar.DrawLapNumberTopLeft(graphics, Width, Height, BlackBackground)
                    End If
                End If
                ' The hook runs last under the same transforms, so anything an override draws
                ' appears on top of the map.
                HandleAdditionalPainting(e, generalScalingMultiplier)
            End If

        Catch ex As Exception
            ' The exception is logged and swallowed, so a painting failure leaves the frame partly
            ' drawn instead of leaving the paint handler.
            logger.Error(ex, "{44B3185C-67FD-4913-B5A7-0BA160E63E20}", "Error painting the full track map.")
        End Try
    End Sub

    ''' <summary>
    ''' When deploy and regen display is on, deploy shows red and wins over regen, which shows lime.
    ''' Other car types, or cars with neither flag set, get the base colour.
    ''' </summary>
    Protected Overrides Function GetBorderColour(car As BaseTrackMapCar) As Color
        If TypeOf car Is FullTrackMapCar2 AndAlso myShowDeployAndRegen Then
            Dim fullTrackMapCar As FullTrackMapCar2 = CType(car, FullTrackMapCar2)
            If fullTrackMapCar.DeployActive Then
                Return Color.Red
            ElseIf fullTrackMapCar.RegenActive Then
                Return Color.Lime
            End If
        End If

        Return MyBase.GetBorderColour(car)
    End Function

    Protected Overrides Function DrawFuelCarsOnMap() As Boolean
        ' This override returns a constant True in place of the base answer.
        Return True
    End Function

    ''' <summary>
    ''' Sets time string to display for sector time in heat map mode, based on preferences.
    ''' </summary>
    ''' <param name="calcResult">Sector heat map color and time value for a given sector</param>
    Private Sub SetHeatMapSectorTimeString(calcResult As HeatMapSectorCalculationResult)
        ' Adjust the string based on the inclusion of time decimals
        If myShowHeatMapValuesAsPercent Then
            ' The format sections are positive;negative;zero, so a zero difference reads "+0.00
            ' %". For example, −1.234 gives "-1.23 %"; in the time form, 0.5 gives "+0.500 s".
            ' Percentages use two decimals and seconds use three.
            calcResult.SectorTimeString = $"{calcResult.PercentDiff.ToString("+0.00;-0.00;+0.00")} %"
        Else
            calcResult.SectorTimeString = $"{calcResult.Diff.ToString("+0.000;-0.000;+0.000")} s"
        End If
    End Sub

    ''' <summary>
    ''' Finds the right sector color from heatMapColours dictionary. If none found or heatMapColours == nothing, uses the default sector colors or pen color.
    ''' </summary>
    ''' <param name="penColor">Pen color to use if no other colors found</param>
    ''' <param name="heatMapColours">Dictionary with key as sector abbr & value as the heat map color for that sector</param>
    ''' <param name="trackMapSector">Sector to get color for</param>
    ''' <returns>Sector color</returns>
    Private Function GetSectorColour(penColor As Color, heatMapColours As Dictionary(Of String, HeatMapSectorCalculationResult), trackMapSector As TrackMapSector) As Color
        ' The default is the colour that contrasts with the background. It is kept when HeatMap
        ' mode has no entry for the sector or when another mode is active.
        Dim sectorColour As Color
        If BlackBackground Then
            sectorColour = Color.White
        Else
            sectorColour = Color.Black
        End If

        ' Definition colours are used in Sectors mode, or in any mode when no dictionary was
        ' passed, as for additional contours.
        If FullTrackMapSectorColourMode = eFullTrackMapSectorColourMode.Sectors OrElse heatMapColours Is Nothing Then
            sectorColour = trackMapSector.Colour

        ElseIf FullTrackMapSectorColourMode = eFullTrackMapSectorColourMode.HeatMap Then
            Dim sectorAbbr As String = trackMapSector.Name
            If heatMapColours.ContainsKey(sectorAbbr) Then
                sectorColour = heatMapColours(sectorAbbr).Colour
            End If
        End If

        ' The final adjustment keeps sectors visible: white on a white background becomes black,
        ' black on a black background becomes white, and an empty colour takes penColor.
        If sectorColour = Color.White AndAlso Not BlackBackground Then
            sectorColour = Color.Black
        ElseIf sectorColour = Color.Black AndAlso BlackBackground Then
            sectorColour = Color.White
        ElseIf sectorColour = Color.Empty Then
            sectorColour = penColor
        End If
        Return sectorColour
    End Function

    ''' <summary>
    ''' An empty extension point, called at the end of OnPaint with the same scaling value used for
    ''' the map.
    ''' </summary>
    Protected Overridable Sub HandleAdditionalPainting(e As System.Windows.Forms.PaintEventArgs, scalingValue As Double)
    End Sub


End Class
