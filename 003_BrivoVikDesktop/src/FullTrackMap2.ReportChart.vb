' Turns the full track map into a JSON chart for reports, along with a pit-commit drawing rule for
' one car position mode. GetJSONChartItem first fills a dictionary of per-sector heat map results,
' then builds a scaling transform sized to the chart's pixel area. That transform feeds the
' contour, sector line and corner label calculations, whose screen points become JSON segments and
' text annotations. Every Y coordinate is negated on output, so the chart's y range runs from
' minus the height up to zero.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports BrivoVik.Core.Definitions.Timeline
Imports BrivoVik.WinFormsControls.TrackMaps

Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions.Timeline.ProcessedData
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.WinFormsControls.TrackMaps.BaseTrackMap
Imports BrivoVik.Desktop.FullTrackMap2
Imports BrivoVik.Core.Plotting

Partial Public Class FullTrackMap2
    Inherits BrivoVik.WinFormsControls.TrackMaps.BaseTrackMap.BaseTrackMapControl
    Implements IReportJsonChartProvider

    ''' <summary>
    ''' Builds one portrait JSON track map from the report definition container rather than the
    ''' on-screen one, using the same helper calls as the drawing path. The single-element array
    ''' holds the finished chart.
    ''' </summary>
    Public Function GetJSONChartItem() As JSONBaseD3Item() Implements IReportJsonChartProvider.GetJSONChartItem
        'Build Dictionary Of Sector Name / HeatMap Result
        Dim theJsonChart As New JSONTrackMap
        theJsonChart.PageOrientation = ReportingGlobals.PageOrientation.Portrait
        ' Sector names are the keys, and the heat map text loop below looks them up in the
        ' contour's sector list. CalculateHeatMapModeColours fills the dictionary in place, so it
        ' must run before GetSectorColour and the heat map text read it.
        Dim theHeatMapSectors As New Dictionary(Of String, HeatMapSectorCalculationResult)
        CalculateHeatMapModeColours(theHeatMapSectors)

        'Find out how we are going to scale and rotate the track map

        Dim theAutoScaleTransform As New AutoScaleTranslationTransform
        ' The target height is width times aspect ratio, so a width of 800 with an AR of 0.75 fits
        ' the map into 800 by 600. The same numbers set xRange and yRange at the end, which keeps
        ' the transform and the chart axes matched.
        UpdateTransformation(RotationAngleRadians,
                             myReportTrackMapDefinitionContainer,
                             theAutoScaleTransform,
                             theJsonChart.dimensions.width_px, theJsonChart.dimensions.width_px * theJsonChart.dimensions.AR,
                             myXScaleLog,
                             myYScaleLog,
                             Nothing, Nothing, Nothing, Nothing)

        'Calculate the points required to draw the track, sectors etc
        Dim theCalculatedContourParameters As New FullTrackMapCalculatedContourParameters
        ' Fills theCalculatedContourParameters with sector points, label points and mid-sector
        ' points. Everything read from that object below depends on this call.
        CalculatePoints(RotationAngleRadians, myReportTrackMapDefinitionContainer,
                        theAutoScaleTransform, myXScaleLog, myYScaleLog, myReportTrackMapDefinitionContainer.MainTrackContourContainer, theCalculatedContourParameters)

        'Set Sector Lines
        SetDerivativesForSectorLines(False,
                                     RotationAngleRadians,
                                     myReportTrackMapDefinitionContainer,
                                     myReportTrackMapDefinitionContainer.MainTrackContourContainer,
                                     theAutoScaleTransform,
                                     theCalculatedContourParameters.ListOfSectorLines,
                                     theCalculatedContourParameters.ListOfSectorLabelPoints,
                                     myReportTrackMapDefinitionContainer.MainTrackContourContainer.SectorsPP, Nothing,
                                     theCalculatedContourParameters.CalculatedSectorPoints,
                                     DEFAULT_SECTOR_LINE_LENGTH)

        'Set Sector Lines
        SetDerivativesForSectorLines(False, RotationAngleRadians,
                                     myReportTrackMapDefinitionContainer,
                                     myReportTrackMapDefinitionContainer.MainTrackContourContainer,
                                     theAutoScaleTransform,
                                     theCalculatedContourParameters.ListOfSectorLines,
                                     theCalculatedContourParameters.ListOfSectorLabelPoints,
                                     myReportTrackMapDefinitionContainer.MainTrackContourContainer.SectorsPP, Nothing,
                                     theCalculatedContourParameters.CalculatedSectorPoints,
                                     DEFAULT_SECTOR_LINE_LENGTH)

        'Text Bit
        Dim theHeatMapModeString As String = ""
        ' The title is only built in heat map mode; otherwise it stays empty. It reads as delta
        ' car, delta mode, "vs", then the reference car or "Overall" when no reference car is set,
        ' then the reference mode.
        If myFullTrackMapSectorColourMode = eFullTrackMapSectorColourMode.HeatMap Then
            theHeatMapModeString = $"{HeatMapDeltaCar} {HeatMapModeDelta} vs "
            If Not String.IsNullOrEmpty(HeatMapReferenceCar) Then
                theHeatMapModeString &= $"{HeatMapReferenceCar} "
            Else
                theHeatMapModeString &= $"Overall "
            End If
            theHeatMapModeString &= $"{HeatMapModeReference}"
        End If
        theJsonChart.title = theHeatMapModeString

        ' One scaling value sizes every label font, so labels shrink or grow with the map.
        Dim theConstrainedScalingValue As Double = GetConstrainedScalingValue(theAutoScaleTransform)

        'First Draw the Sectors
        For n As Integer = 0 To Math.Min(theCalculatedContourParameters.CalculatedSectorPoints.Count, myReportTrackMapDefinitionContainer.MainTrackContourContainer.ContourDefinition.Sectors.Count) - 1
            ' The result is reduced to opaque RGB below, so any alpha in it is dropped from the
            ' JSON colour.
            Dim sectorLineColour As Color = GetSectorColour(Color.White, theHeatMapSectors, myReportTrackMapDefinitionContainer.MainTrackContourContainer.ContourDefinition.Sectors(n))
            Dim sectorPoints() As PointF = theCalculatedContourParameters.CalculatedSectorPoints(n)
            ' Screen Y grows downward but the chart's Y grows upward. Negating each Y puts a
            ' screen point at y = 150 at -150, inside the yRange of -height to 0.
            Dim theJSONTrackMapPoints = sectorPoints.Select(Function(x) New JSONTrackMapPoint(x.X, x.Y * -1)).ToList
            Dim theSegment As New JSONTrackMapSegment
            theSegment.colour = System.Drawing.ColorTranslator.ToHtml(System.Drawing.Color.FromArgb(255, sectorLineColour.R, sectorLineColour.G, sectorLineColour.B))
            theSegment.name = myReportTrackMapDefinitionContainer.MainTrackContourContainer.ContourDefinition.Sectors(n).Name
            theSegment.points = theJSONTrackMapPoints
            theSegment.sectorNameX = theCalculatedContourParameters.ListOfSectorLabelPoints(n).X
            theSegment.sectorNameY = theCalculatedContourParameters.ListOfSectorLabelPoints(n).Y * -1.0
            If myShowSectorLabels Then
                ' The font scales from a base of 12 with a floor of 8. A scaling of 0.5 gives 6,
                ' which is raised to 8; a scaling of 2 gives 24.
                Dim theFontSize As Double = 12 * theConstrainedScalingValue
                theFontSize = Math.Max(theFontSize, 8)
                theJsonChart.textAnnotations.Add(New JSONTrackMapTextAnnotation(myReportTrackMapDefinitionContainer.MainTrackContourContainer.ContourDefinition.Sectors(n).Name, "#000000", theCalculatedContourParameters.ListOfSectorLabelPoints(n).X, theCalculatedContourParameters.ListOfSectorLabelPoints(n).Y * -1.0, CInt(theFontSize), False, Nothing))
            End If
            theJsonChart.segments.Add(theSegment)
        Next

        ' Corner label positions are computed only when the labels are shown. The loop stops at
        ' the shorter of the position list and the corner definitions, so a count mismatch drops
        ' the extra entries rather than overrunning either list.
        If myShowCornerLabels Then
            Dim theCornerLabelLocations As New List(Of PointF)
            SetCornerNumberLabelPositions(RotationAngleRadians,
                                            myReportTrackMapDefinitionContainer,
                                            theAutoScaleTransform,
                                            theCornerLabelLocations,
                                            Nothing,
                                            myReportTrackMapDefinitionContainer.MainTrackContourContainer.CornersPP)

            ' Uses the same 12-point base and 8-point floor as the sector labels.
            Dim theFontSize As Double = 12 * theConstrainedScalingValue
            theFontSize = Math.Max(theFontSize, 8)


            For n As Integer = 0 To Math.Min(theCornerLabelLocations.Count, myReportTrackMapDefinitionContainer.MainTrackContourContainer.ContourDefinition.Corners.Count) - 1
                theJsonChart.textAnnotations.Add(New JSONTrackMapTextAnnotation(myReportTrackMapDefinitionContainer.MainTrackContourContainer.ContourDefinition.Corners(n).Name, "#000000", theCornerLabelLocations(n).X, theCornerLabelLocations(n).Y * -1.0, CInt(theFontSize), False, Nothing))
            Next
        End If

        If myShowHeatMapText AndAlso myFullTrackMapSectorColourMode = eFullTrackMapSectorColourMode.HeatMap Then
            'Write The HeatMap Text Bit
            For Each kvp In theHeatMapSectors.Keys
                ' The sector's position in the contour definition indexes ListOfMidSectorPoints,
                ' which anchors the text at that sector's middle.
                Dim theIndex As Integer = myReportTrackMapDefinitionContainer.MainTrackContourContainer.ContourDefinition.Sectors.FindIndex(Function(x) x.Name = kvp)
                Dim theCenterPoint As PointF = theCalculatedContourParameters.ListOfMidSectorPoints(theIndex)
                ' Fills SectorTimeString on the result object, which the next lines read, so this
                ' call must come first.
                SetHeatMapSectorTimeString(theHeatMapSectors(kvp))

                Dim theFirstLine As String = $"{kvp} ({theHeatMapSectors(kvp).Rank})"
                Dim theText As String = $"{theFirstLine}{vbCrLf}{theHeatMapSectors(kvp).SectorTimeString}"
                ' Width is estimated at 6.6 pixels per character of the first line rather than
                ' measured. For "S1 (3)", which is 6 characters, that gives 39.6, so the text
                ' starts 19.8 left of the mid point.
                Dim theSectorNameSize As Single = CSng(theFirstLine.Length * 6.6)
                Dim theSectorTimeSize As New SizeF(25.5F, 25)

                Dim theXLocationOffset As Single = theSectorNameSize / 2.0F
                Dim theYLocationOffset As Single = theSectorTimeSize.Height / 2.0F

                Dim theTextLocationX As Single = theCenterPoint.X - theXLocationOffset
                ' The vertical offset is half of the fixed 25-pixel height, 12.5, and is
                ' subtracted in screen space before the Y flip.
                Dim theTextLocationY As Single = theCenterPoint.Y - theYLocationOffset

                theJsonChart.textAnnotations.Add(New JSONTrackMapTextAnnotation(theText, System.Drawing.ColorTranslator.ToHtml(theHeatMapSectors(kvp).Colour), theTextLocationX, theTextLocationY * -1.0, 1, True, "#000000"))
            Next

        End If

        ' The ranges match the area passed to UpdateTransformation, with Y negative because of the
        ' flip applied to every point.
        theJsonChart.xRange = {0, theJsonChart.dimensions.width_px}
        theJsonChart.yRange = {-1 * theJsonChart.dimensions.width_px * theJsonChart.dimensions.AR, 0}
        Return {theJsonChart}

    End Function

    ''' <summary>
    ''' In extrapolated-loops mode cars are always drawable regardless of pit commit; every other
    ''' mode defers to the base class rule.
    ''' </summary>
    Protected Overrides Function IsCarAllowedToBeDrawnDueToPitCommit(car As BaseTrackMapCar) As Boolean
        If myCarPositionMode = eFullTrackMapCarPositionMode.ExtrapolatedLoops Then Return True
        Return MyBase.IsCarAllowedToBeDrawnDueToPitCommit(car)
    End Function

    ''' <summary>
    ''' Per-sector heat map output keyed by sector name. Colour tints the heat map text, while Rank
    ''' and SectorTimeString form its two lines.
    ''' </summary>
    Private Class HeatMapSectorCalculationResult
        Public Property Colour As Color
        Public Property Diff As Double
        Public Property PercentDiff As Double
        Public Property SectorNameTextSize As SizeF
        Public Property SectorTimeTextSize As SizeF
        Public Property SectorTimeString As String
        Public Property Rank As Integer
    End Class
End Class
