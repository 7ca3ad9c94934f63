' Feeds best-sector and best-lap messages to the matching car and records per-class best sector
' times, computes sector-line, start/finish-line and label positions in transformed map
' coordinates, and writes the map's display settings to XML. Message handlers find the car in
' myListOfCars by CarID and then update myBestSectorsByClass or myBestLapSectorsByClass, which are
' keyed by category ID and then by sector name. SetDerivativesForSectorLines and
' SetCornerNumberLabelPositions clear caller-owned lists and refill them. Both rely on
' GetAngleForNormalLine and on the same AutoScaleTranslationTransform. SaveToXML lets the base
' class write first and then appends this control's settings.
Imports BeldeVel.Core
Imports BrivoVik.Core.Definitions.DataContainerExtensions
Imports System.Drawing.Drawing2D
Imports System.Xml
Imports DevComponents.AdvTree
Imports DevComponents.DotNetBar
Imports BrivoVik.Core
Imports BeldeVel.Core.NETStandard
Imports BeldeVel.Core.NETStandard.Helpers
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.WinFormsControls.ElementConfiguration
Imports BrivoVik.WinFormsControls.TrackMaps.BaseTrackMap

Partial Public Class FullTrackMap2
    Inherits BaseTrackMapControl

    ''' <summary>
    ''' Forwards a best-sector message to its car and, for personal bests or better, records the
    ''' time under the car's class and the sector name.
    ''' </summary>
    Private Sub HandleBestSectorUIUpdateMessage(bestSectorMsg As BestSectorUIUpdateMessage)
        ' Messages for any sector type other than the finish line are dropped before the car ever
        ' sees them.
        If bestSectorMsg.SectorType <> Enums.eSectorTypes.FinishLine Then
            Return
        End If
        ' Messages for a CarID not present in myListOfCars are ignored.
        Dim carObj As FullTrackMapCar2 = myListOfCars.FirstOrDefault(Function(c) c.CarID = bestSectorMsg.CarID)
        If carObj Is Nothing Then
            Return
        End If

        carObj.HandleBestSectorUIUpdateMessage(bestSectorMsg)

        ' The comparison relies on enum order, so PersonalBest and every value declared after it
        ' qualify.
        If bestSectorMsg.BestType >= Enums.eBestType.PersonalBest Then
            ' Missing class and sector entries are created on demand, so the nested lookup below
            ' cannot throw.
            If Not myBestSectorsByClass.ContainsKey(carObj.CategoryID) Then
                myBestSectorsByClass.Add(carObj.CategoryID, New Dictionary(Of String, Double))
            End If

            If Not myBestSectorsByClass(carObj.CategoryID).ContainsKey(bestSectorMsg.SectorName) Then
                myBestSectorsByClass(carObj.CategoryID).Add(bestSectorMsg.SectorName, 0)
            End If

            ' The stored time is overwritten without comparison, so the most recent qualifying
            ' message wins even if it is slower.
            myBestSectorsByClass(carObj.CategoryID)(bestSectorMsg.SectorName) = bestSectorMsg.SectorTime
        End If
    End Sub

    ''' <summary>
    ''' Forwards a best-lap message to its car and, for personal bests or better, copies every
    ''' sector time of that lap into the car class's table.
    ''' </summary>
    Private Sub HandleBestLapUIUpdateMessage(bestLapMsg As BestLapUIUpdateMessage)
        Dim carObj As FullTrackMapCar2 = myListOfCars.FirstOrDefault(Function(c) c.CarID = bestLapMsg.CarID)
        If carObj Is Nothing Then
            Return
        End If

        carObj.HandleBestLapUIUpdateMessage(bestLapMsg)

        ' A lap without sector information still reaches the car but leaves the class table
        ' untouched.
        If bestLapMsg.BestType >= Enums.eBestType.PersonalBest AndAlso bestLapMsg.BestLapBestSectorsInformation IsNot Nothing Then
            For Each sectorTime In bestLapMsg.BestLapBestSectorsInformation.SectorTimesFromBestLap
                If Not myBestLapSectorsByClass.ContainsKey(carObj.CategoryID) Then
                    myBestLapSectorsByClass.Add(carObj.CategoryID, New Dictionary(Of String, Double))
                End If

                If Not myBestLapSectorsByClass(carObj.CategoryID).ContainsKey(sectorTime.SectorName) Then
                    myBestLapSectorsByClass(carObj.CategoryID).Add(sectorTime.SectorName, 0)
                End If

                ' As with best sectors, each sector time is overwritten unconditionally, so the
                ' last qualifying lap defines the class entry.
                myBestLapSectorsByClass(carObj.CategoryID)(sectorTime.SectorName) = sectorTime.SectorTime
            Next
        End If
    End Sub

    ''' <summary>
    ''' Resolves a name to the canonical name of the first sector that matches it directly or
    ''' through one of its aliases, checking sectors in list order.
    ''' </summary>
    Private Function GetSectorNameFromAlias(aName As String, aListOfSectors As List(Of ProcessedTrackMapSector)) As String
        For Each sector In aListOfSectors
            If sector.Name = aName Then
                Return aName
            End If

            If sector.AliasNames IsNot Nothing AndAlso sector.AliasNames.Contains(aName) Then
                Return sector.Name
            End If
        Next

        ' When nothing matches, a fixed marker string is returned instead of Nothing, so callers
        ' compare against it rather than test for null.
        Return "%^&*&^%"
    End Function
    ''' <summary>
    ''' Rebuilds the sector lines and one label point per sector, in the same order as
    ''' aListOfPostProcessedSectors. aListOfCalculatedSectorPoints must hold a non-empty point array
    ''' at each sector index, and the last point of that array marks the sector end.
    ''' </summary>
    Private Shared Sub SetDerivativesForSectorLines(aComputeSFLine As Boolean,
                                                    rotationAngle As Double,
                                                    aTrackDefinitionContainer As TrackMapDefinitionContainer,
                                                    contourContainer As TrackMapContourContainer,
                                                    anAutoScaleTranslationTransform As AutoScaleTranslationTransform,
                                                    aListOfSectorLines As List(Of LineDefinition),
                                                    aListOfLabelPoints As List(Of PointF),
                                                    aListOfPostProcessedSectors As List(Of ProcessedTrackMapSector),
                                                    aListOfLabelTrackPoints As List(Of PointF),
                                                    aListOfCalculatedSectorPoints As List(Of PointF()),
                                                    aSectorLineLength As Integer)
        ' Both output lists are cleared before the early exit, so a missing definition or an empty
        ' sector list leaves them empty rather than stale.
        aListOfSectorLines.Clear()
        aListOfLabelPoints.Clear()


        If aTrackDefinitionContainer Is Nothing OrElse aListOfPostProcessedSectors.Count = 0 Then
            Return
        End If

        ' Every offset below is multiplied by this factor, so line lengths and label distances
        ' scale with the map zoom.
        Dim aFactor As Double = GetConstrainedScalingValue(anAutoScaleTranslationTransform)

        For aSectorIndex As Integer = 0 To aListOfPostProcessedSectors.Count - 1
            ' The normal is taken at the sector's end index on the raw contour, which is where the
            ' line is drawn.
            Dim angleForNormalLine = GetAngleForNormalLine(aListOfPostProcessedSectors(aSectorIndex).EndIndex,
                                                           contourContainer.ContourDefinition.Points,
                                                           anAutoScaleTranslationTransform,
                                                           aTrackDefinitionContainer.RangeForTangent)
            ' The end point is used as stored, with no call to TransformPoint, whereas the label
            ' coordinates below are transformed explicitly.
            Dim cX1 As Double = aListOfCalculatedSectorPoints(aSectorIndex)(aListOfCalculatedSectorPoints(aSectorIndex).Count - 1).X
            Dim cY1 As Double = aListOfCalculatedSectorPoints(aSectorIndex)(aListOfCalculatedSectorPoints(aSectorIndex).Count - 1).Y

            ' The endpoints lie on either side of the end point along the normal. With factor 1,
            ' length 10 and angle 0 they are (cX1+10, cY1) and (cX1-10, cY1). The sine term is
            ' subtracted for the first endpoint, matching the sign convention of
            ' GetAngleForNormalLine.
            Dim xt1 As Double = cX1 + aFactor * aSectorLineLength * Math.Cos(angleForNormalLine)
            Dim yt1 As Double = cY1 - aFactor * aSectorLineLength * Math.Sin(angleForNormalLine)

            Dim xt2 As Double = cX1 - aFactor * aSectorLineLength * Math.Cos(angleForNormalLine)
            Dim yt2 As Double = cY1 + aFactor * aSectorLineLength * Math.Sin(angleForNormalLine)

            aListOfSectorLines.Add(New LineDefinition() With {
                                                              .Pt1 = New PointF(xt1, yt1),
                                                              .Pt2 = New PointF(xt2, yt2)
                                                             }
                                  )

            ' For the last sector, two extra lines are appended, so with this flag the list holds
            ' sector count plus two lines. The first N lines still line up with the sectors by
            ' index.
            If aComputeSFLine AndAlso aSectorIndex = aListOfPostProcessedSectors.Count - 1 Then
                ' The first extra line's centre is shifted 4*factor perpendicular to the sector
                ' line. The line spans 24*factor each way along the normal, parallel to the finish
                ' line.
                Dim angleUp As Double = angleForNormalLine + Math.PI / 2
                Dim xBase As Double = cX1 + aFactor * 4 * Math.Cos(angleUp)
                Dim yBase As Double = cY1 - aFactor * 4 * Math.Sin(angleUp)

                xt1 = xBase + aFactor * 24 * Math.Cos(angleForNormalLine)
                yt1 = yBase - aFactor * 24 * Math.Sin(angleForNormalLine)

                xt2 = xBase - aFactor * 24 * Math.Cos(angleForNormalLine)
                yt2 = yBase + aFactor * 24 * Math.Sin(angleForNormalLine)

                aListOfSectorLines.Add(New LineDefinition() With {
                                                                  .Pt1 = New PointF(xt1, yt1),
                                                                  .Pt2 = New PointF(xt2, yt2)
                                                                 }
                                      )

                ' The second extra line mirrors the first on the opposite side, giving a pair
                ' 8*factor apart.
                angleUp = angleForNormalLine - Math.PI / 2
                xBase = cX1 + aFactor * 4 * Math.Cos(angleUp)
                yBase = cY1 - aFactor * 4 * Math.Sin(angleUp)

                xt1 = xBase + aFactor * 24 * Math.Cos(angleForNormalLine)
                yt1 = yBase - aFactor * 24 * Math.Sin(angleForNormalLine)

                xt2 = xBase - aFactor * 24 * Math.Cos(angleForNormalLine)
                yt2 = yBase + aFactor * 24 * Math.Sin(angleForNormalLine)

                aListOfSectorLines.Add(New LineDefinition() With {
                                                                  .Pt1 = New PointF(xt1, yt1),
                                                                  .Pt2 = New PointF(xt2, yt2)
                                                                 }
                                      )
            End If

            ' Definitions with Version above zero carry an explicit label coordinate and
            ' orientation. Older ones derive the label from the contour midpoint.
            If aTrackDefinitionContainer.Version > 0 Then
                cX1 = aListOfPostProcessedSectors(aSectorIndex).LabelCoordinate.X
                cY1 = aListOfPostProcessedSectors(aSectorIndex).LabelCoordinate.Y

                anAutoScaleTranslationTransform.TransformPoint(cX1, cY1)

                ' The stored orientation is in map terms, so the display rotation is added before
                ' the label is pushed 50*factor outward.
                angleForNormalLine = aListOfPostProcessedSectors(aSectorIndex).LabelOrientation + rotationAngle
                Dim xLabel As Double = cX1 + 50 * aFactor * Math.Cos(angleForNormalLine)
                Dim yLabel As Double = cY1 - 50 * aFactor * Math.Sin(angleForNormalLine)

                aListOfLabelPoints.Add(New PointF(xLabel, yLabel))

            Else
                ' CInt rounds half to even. For StartIndex 10 and EndIndex 21 the value is 11/2+10
                ' = 15.5, which rounds to index 16.
                Dim aListIndex As Integer = CInt((aListOfPostProcessedSectors(aSectorIndex).EndIndex - aListOfPostProcessedSectors(aSectorIndex).StartIndex) / 2 + aListOfPostProcessedSectors(aSectorIndex).StartIndex)

                angleForNormalLine = GetAngleForNormalLine(aListIndex,
                                                           contourContainer.ContourDefinition.Points,
                                                           anAutoScaleTranslationTransform,
                                                           aTrackDefinitionContainer.RangeForTangent)

                cX1 = contourContainer.ContourDefinition.Points(aListIndex).X
                cY1 = contourContainer.ContourDefinition.Points(aListIndex).Y

                anAutoScaleTranslationTransform.TransformPoint(cX1, cY1)

                ' Fallback labels sit 30*factor from the contour, closer than the 50*factor used
                ' for versioned definitions.
                Dim xLabel As Double = cX1 + 30 * aFactor * Math.Cos(angleForNormalLine)
                Dim yLabel As Double = cY1 - 30 * aFactor * Math.Sin(angleForNormalLine)

                aListOfLabelPoints.Add(New PointF(xLabel, yLabel))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Convenience overload that measures the chord ten points either side of the index.
    ''' </summary>
    Public Shared Function GetAngleForNormalLine(anIndex As Integer,
                                           aListOfPoints As List(Of TrackMapPoint),
                                           aTransform As AutoScaleTranslationTransform) As Double
        Return GetAngleForNormalLine(anIndex, aListOfPoints, aTransform, 10)
    End Function

    ''' <summary>
    ''' Returns the angle of the line perpendicular to the chord between the points aRange before
    ''' and after anIndex, after both are transformed. The angle follows the convention (cos, -sin)
    ''' that the callers use to place points.
    ''' </summary>
    Public Shared Function GetAngleForNormalLine(anIndex As Integer,
                                                 aListOfPoints As List(Of TrackMapPoint),
                                                 aTransform As AutoScaleTranslationTransform,
                                                 aRange As Integer) As Double
        ' aCount is one less than the point count, so the wrap treats the contour as closed with
        ' its last point a repeat of the first.
        Dim aCount As Integer = aListOfPoints.Count - 1
        Dim aDiff As Integer = aRange
        Dim aLeftIndex As Integer = anIndex - aDiff
        Dim aRightIndex As Integer = anIndex + aDiff

        ' A negative left index wraps from the end. With 101 points, aCount is 100, and index 5
        ' with range 10 gives a left index of 95.
        If aLeftIndex < 0 Then
            aLeftIndex = aCount + aLeftIndex
        End If

        If aRightIndex < 0 Then
            aRightIndex = aCount + aRightIndex
        End If

        ' Mod brings indices past the end back to the start. Index 95 with range 10 has a right
        ' index of 105, which becomes 5.
        Dim aP1x As Double = aListOfPoints(aLeftIndex Mod aCount).X
        Dim aP1y As Double = aListOfPoints(aLeftIndex Mod aCount).Y
        Dim aP2x As Double = aListOfPoints(aRightIndex Mod aCount).X
        Dim aP2y As Double = aListOfPoints(aRightIndex Mod aCount).Y

        aTransform.TransformPoint(aP1x, aP1y)
        aTransform.TransformPoint(aP2x, aP2y)

        Dim localValue As Double
        ' Solving dx*cos(a) = dy*sin(a) gives tan(a) = dx/dy. A near-zero dy, meaning a horizontal
        ' chord, is mapped to infinity so that Atan yields plus or minus pi/2, a vertical normal.
        ' An exactly zero dy takes the negative branch.
        If Math.Abs(aP2y - aP1y) < 0.000001 Then
            If aP2y - aP1y > 0 Then
                localValue = Double.PositiveInfinity
            Else
                localValue = Double.NegativeInfinity
            End If
        Else
            localValue = (aP2x - aP1x) / (aP2y - aP1y)
        End If
        Dim aSlope As Double = localValue
        ' Atan returns values within -pi/2 to pi/2, so the result fixes the line's direction but
        ' not which side of the track it faces.
        Return Math.Atan(aSlope)
    End Function

    ''' <summary>
    ''' Refills listOfCornerLabelPoints with one point per corner, in cornersPP order, each offset
    ''' 30*factor from the transformed corner coordinate along the corner's label orientation plus
    ''' the display rotation.
    ''' </summary>
    Private Shared Sub SetCornerNumberLabelPositions(rotationAngle As Double, aTrackDefinitionContainer As TrackMapDefinitionContainer, anAutoScaleTranslationTransform As AutoScaleTranslationTransform, listOfCornerLabelPoints As List(Of PointF), listOfCorderLabelTrackPoints As List(Of PointF), cornersPP As List(Of ProcessedTrackMapCorner))
        ' The list is cleared before the null check, so a missing definition leaves no stale
        ' corner labels.
        listOfCornerLabelPoints.Clear()

        If aTrackDefinitionContainer Is Nothing Then
            Return
        End If

        Dim aFactor As Double = GetConstrainedScalingValue(anAutoScaleTranslationTransform)

        For Each aCorner In cornersPP
            Dim cX1 As Double = aCorner.ActualCoordinate.X
            Dim cY1 As Double = aCorner.ActualCoordinate.Y

            anAutoScaleTranslationTransform.TransformPoint(cX1, cY1)

            Dim angleForNormalLine = aCorner.LabelOrientation + rotationAngle

            Dim xLabel As Double = cX1 + 30 * aFactor * Math.Cos(angleForNormalLine)
            Dim yLabel As Double = cY1 - 30 * aFactor * Math.Sin(angleForNormalLine)

            listOfCornerLabelPoints.Add(New PointF(xLabel, yLabel))
        Next
    End Sub

    ''' <summary>
    ''' Ghost cars are created in white with both text arguments empty.
    ''' </summary>
    Protected Overrides Function GetNewCarForGhost(anID As String, aSuffix As String) As BaseUICar
        Return New FullTrackMapCar2(anID, aSuffix, Color.White, String.Empty, String.Empty)
    End Function

    ''' <summary>
    ''' The ribbon bars are returned in the order given here.
    ''' </summary>
    Public Overrides Function GetRibbonBar() As RibbonBar()
        Return New RibbonBar() {RibbonBar2, rbn_RotationAndScaling, rbn_ContourLabels, rbn_VirtualCar}
    End Function

#Region "Serialization"
    ''' <summary>
    ''' The base class writes its settings first, then this control appends its own as child
    ''' elements of the same parent.
    ''' </summary>
    Public Overrides Sub SaveToXML(parentXMLElement As XmlElement)
        MyBase.SaveToXML(parentXMLElement)

        ' Element names come from NameOf, so renaming a property changes its XML key, and a loader
        ' expecting the old name stops finding the value.
        XMLHelperFunctions.WriteToXML(parentXMLElement.OwnerDocument, NameOf(RotationAngleDegrees), RotationAngleDegrees, parentXMLElement)
        ' Doubles are written with ToStringInvariant so the decimal separator does not depend on
        ' the user's culture.
        XMLHelperFunctions.WriteToXML(parentXMLElement.OwnerDocument, NameOf(XScale), XScale.ToStringInvariant, parentXMLElement)
        XMLHelperFunctions.WriteToXML(parentXMLElement.OwnerDocument, NameOf(YScale), YScale.ToStringInvariant, parentXMLElement)
        XMLHelperFunctions.WriteToXML(parentXMLElement.OwnerDocument, NameOf(ZoomValue), ZoomValue.ToStringInvariant, parentXMLElement)
        ' The zoom centre is written only when both coordinates are set, so a reader must treat
        ' missing elements as no stored centre.
        If Double.IsNaN(myZoomCenterWorldX) = False AndAlso Double.IsNaN(myZoomCenterWorldY) = False Then

            XMLHelperFunctions.WriteToXML(parentXMLElement.OwnerDocument, "ZoomCenterWorldX", myZoomCenterWorldX.ToStringInvariant, parentXMLElement)
            XMLHelperFunctions.WriteToXML(parentXMLElement.OwnerDocument, "ZoomCenterWorldY", myZoomCenterWorldY.ToStringInvariant, parentXMLElement)
        End If
        XMLHelperFunctions.WriteToXML(parentXMLElement.OwnerDocument, NameOf(HighlightClassLeaders), HighlightClassLeaders, parentXMLElement)
        XMLHelperFunctions.WriteToXML(parentXMLElement.OwnerDocument, NameOf(HighlightMyClasses), HighlightMyClasses, parentXMLElement)
        XMLHelperFunctions.WriteToXML(parentXMLElement.OwnerDocument, NameOf(HighlightClasses), HighlightClasses, parentXMLElement)
        XMLHelperFunctions.WriteToXML(parentXMLElement.OwnerDocument, NameOf(ShowSectorLabels), ShowSectorLabels, parentXMLElement)
        XMLHelperFunctions.WriteToXML(parentXMLElement.OwnerDocument, NameOf(ShowCornerLabels), ShowCornerLabels, parentXMLElement)
        XMLHelperFunctions.WriteToXML(parentXMLElement.OwnerDocument, NameOf(ShowMarshalSectorLabels), ShowMarshalSectorLabels, parentXMLElement)
        XMLHelperFunctions.WriteToXML(parentXMLElement.OwnerDocument, NameOf(ShowMarshalSectors), ShowMarshalSectors, parentXMLElement)
        XMLHelperFunctions.WriteToXML(parentXMLElement.OwnerDocument, NameOf(FocusOnCarRef), FocusOnCarRef, parentXMLElement)
        XMLHelperFunctions.WriteToXML(parentXMLElement.OwnerDocument, NameOf(ReferenceCar), ReferenceCar, parentXMLElement)
        XMLHelperFunctions.WriteToXML(parentXMLElement.OwnerDocument, NameOf(ShowSlowZoneSectorLabels), ShowSlowZoneSectorLabels, parentXMLElement)
        XMLHelperFunctions.WriteToXML(parentXMLElement.OwnerDocument, NameOf(ShowSlowZoneSectors), ShowSlowZoneSectors, parentXMLElement)
        XMLHelperFunctions.WriteToXML(parentXMLElement.OwnerDocument, NameOf(CarPositionMode), CarPositionMode, parentXMLElement)
        ' This value is saved under a fixed key that differs from the property name, and loading
        ' must use that same key.
        XMLHelperFunctions.WriteToXML(parentXMLElement.OwnerDocument, "HeatMapReferenceCarNew", HeatMapReferenceCar, parentXMLElement)
        XMLHelperFunctions.WriteToXML(parentXMLElement.OwnerDocument, NameOf(HeatMapDeltaCar), HeatMapDeltaCar, parentXMLElement)
        XMLHelperFunctions.WriteToXML(parentXMLElement.OwnerDocument, NameOf(HeatMapModeDelta), HeatMapModeDelta, parentXMLElement)
        XMLHelperFunctions.WriteToXML(parentXMLElement.OwnerDocument, NameOf(HeatMapModeReference), HeatMapModeReference, parentXMLElement)
        XMLHelperFunctions.WriteToXML(parentXMLElement.OwnerDocument, NameOf(FullTrackMapSectorColourMode), FullTrackMapSectorColourMode, parentXMLElement)
        XMLHelperFunctions.WriteToXML(parentXMLElement.OwnerDocument, NameOf(ShowHeatMapText), ShowHeatMapText, parentXMLElement)
        XMLHelperFunctions.WriteToXML(parentXMLElement.OwnerDocument, NameOf(ShowHeatMapValuesAsPercent), ShowHeatMapValuesAsPercent, parentXMLElement)
        XMLHelperFunctions.WriteToXML(parentXMLElement.OwnerDocument, NameOf(ShowHeatMapValuesOnTrack), ShowHeatMapValuesOnTrack, parentXMLElement)
        XMLHelperFunctions.WriteToXML(parentXMLElement.OwnerDocument, NameOf(ShowStoppedCarsArrow), ShowStoppedCarsArrow, parentXMLElement)
        XMLHelperFunctions.WriteToXML(parentXMLElement.OwnerDocument, NameOf(ShowDeployAndRegen), ShowDeployAndRegen, parentXMLElement)

        ' From here on, an overload that takes no owner document is used, for the same kind of
        ' element write.
        XMLHelperFunctions.WriteToXML(NameOf(CarScalingValue), CarScalingValue.ToStringInvariant, parentXMLElement)
        XMLHelperFunctions.WriteToXML(NameOf(RefCarScalingValue), RefCarScalingValue.ToStringInvariant, parentXMLElement)
        XMLHelperFunctions.WriteToXML(NameOf(ArrowSize), ArrowSize.ToStringInvariant, parentXMLElement)
        XMLHelperFunctions.WriteToXML(NameOf(CornerScaling), CornerScaling.ToStringInvariant, parentXMLElement)
        XMLHelperFunctions.WriteToXML(NameOf(SectorLabelSize), SectorLabelSize.ToStringInvariant, parentXMLElement)
        XMLHelperFunctions.WriteToXML(NameOf(HighlightLeadersUnderYellow), HighlightLeadersUnderYellow, parentXMLElement)
        XMLHelperFunctions.WriteToXML(NameOf(ShowVirtualFinishCar), ShowVirtualFinishCar, parentXMLElement)
        XMLHelperFunctions.WriteToXML(NameOf(ShowVirtualCarLapOnDot), ShowVirtualCarLapOnDot, parentXMLElement)
        XMLHelperFunctions.WriteToXML(NameOf(ShowVirtualCarLapTopLeft), ShowVirtualCarLapTopLeft, parentXMLElement)
        XMLHelperFunctions.WriteToXML(NameOf(VirtualCarAverageLapTime), VirtualCarAverageLapTime, parentXMLElement)
    End Sub

#End Region

End Class
