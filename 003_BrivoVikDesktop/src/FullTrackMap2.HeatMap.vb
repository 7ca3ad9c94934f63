Partial Public Class FullTrackMap2

    ''' <summary>
    ''' Fills heatMapColours, keyed by sector name, with how the heat-map delta car's sector times
    ''' (of the HeatMapModeDelta kind) compare with the reference: the heat-map reference car's times
    ''' (of the HeatMapModeReference kind), or with no reference car the best of the delta car's
    ''' class. A sector gets an entry only where both sides hold a positive time. Diff is delta minus
    ''' reference in seconds, PercentDiff that as a percentage of the reference; a sector no slower
    ''' than the reference is lime, a slower one red. Rank is the delta car's place for that sector
    ''' among the cars of its class (1 is the fastest). Without a known delta car the dictionary
    ''' stays empty.
    ''' </summary>
    Private Sub CalculateHeatMapModeColours(heatMapColours As Dictionary(Of String, HeatMapSectorCalculationResult))
        heatMapColours.Clear()

        Dim deltaCar As FullTrackMapCar2 = myListOfCars.OfType(Of FullTrackMapCar2).FirstOrDefault(Function(c) c.CarID = myHeatMapDeltaCar)
        If deltaCar Is Nothing Then Exit Sub

        Dim deltaSectors As Dictionary(Of String, Double) = GetHeatMapSectors(deltaCar, myHeatMapModeDelta)
        Dim referenceSectors As Dictionary(Of String, Double) = Nothing
        If String.IsNullOrEmpty(myHeatMapReferenceCar) Then
            Dim classSectors As Dictionary(Of String, Dictionary(Of String, Double)) = GetHeatMapClassSectors(myHeatMapModeReference)
            classSectors.TryGetValue(deltaCar.CategoryID, referenceSectors)
        Else
            Dim referenceCar As FullTrackMapCar2 = myListOfCars.OfType(Of FullTrackMapCar2).FirstOrDefault(Function(c) c.CarID = myHeatMapReferenceCar)
            If referenceCar IsNot Nothing Then referenceSectors = GetHeatMapSectors(referenceCar, myHeatMapModeReference)
        End If
        If deltaSectors Is Nothing OrElse referenceSectors Is Nothing Then Exit Sub

        Dim classCars As List(Of FullTrackMapCar2) = myListOfCars.OfType(Of FullTrackMapCar2).Where(Function(c) c.CategoryID = deltaCar.CategoryID).ToList()

        For Each sector In deltaSectors
            Dim referenceTime As Double
            If sector.Value <= 0 OrElse Not referenceSectors.TryGetValue(sector.Key, referenceTime) OrElse referenceTime <= 0 Then Continue For

            Dim sectorName As String = sector.Key
            Dim sectorTime As Double = sector.Value
            Dim fasterCars As Integer = classCars.Where(Function(c) c IsNot deltaCar).Count(
                Function(c)
                    Dim otherTime As Double
                    Dim otherSectors As Dictionary(Of String, Double) = GetHeatMapSectors(c, myHeatMapModeDelta)
                    Return otherSectors IsNot Nothing AndAlso otherSectors.TryGetValue(sectorName, otherTime) AndAlso otherTime > 0 AndAlso otherTime < sectorTime
                End Function)

            Dim diff As Double = sectorTime - referenceTime
            heatMapColours(sectorName) = New HeatMapSectorCalculationResult With {
                .Diff = diff,
                .PercentDiff = diff / referenceTime * 100,
                .Colour = If(diff <= 0, Color.Lime, Color.Red),
                .Rank = fasterCars + 1
            }
        Next
    End Sub

    ''' <summary>
    ''' The car's sector times of one heat-map kind: best sectors for Theo, the best lap's sectors for
    ''' Best, the best rolling lap's for Rolling and the last lap's for Last.
    ''' </summary>
    Private Shared Function GetHeatMapSectors(aCar As FullTrackMapCar2, aHeatMapType As eFullTrackMapHeatMapType) As Dictionary(Of String, Double)
        Select Case aHeatMapType
            Case eFullTrackMapHeatMapType.Theo
                Return aCar.BestSectors
            Case eFullTrackMapHeatMapType.Best
                Return aCar.BestLapSectors
            Case eFullTrackMapHeatMapType.Rolling
                Return aCar.BestRollingSectors
            Case Else
                Return aCar.LastLapSectors
        End Select
    End Function

    ''' <summary>
    ''' The per-class sector times of one heat-map kind, keyed by class.
    ''' </summary>
    Private Function GetHeatMapClassSectors(aHeatMapType As eFullTrackMapHeatMapType) As Dictionary(Of String, Dictionary(Of String, Double))
        Select Case aHeatMapType
            Case eFullTrackMapHeatMapType.Theo
                Return myBestSectorsByClass
            Case eFullTrackMapHeatMapType.Best
                Return myBestLapSectorsByClass
            Case eFullTrackMapHeatMapType.Rolling
                Return myBestRollingSectorsByClass
            Case Else
                Return myLastLapSectorsByClass
        End Select
    End Function

End Class
