''' <summary>
''' Provides labels for cars with space-sharing for spatially proximate cars.
''' Uses an alternating radius strategy for cars with close angles.
''' </summary>
Public Class AlternatingRadiusLabelResolver
    Implements ICircleTrackMapLabelResolver

    ''' <summary>
    ''' Labels start 3 font sizes beyond the track, and each further level adds 2.5. Example: font
    ''' 10 gives rings at 30, 55, 80 and 105 beyond the radius.
    ''' </summary>
    Private Const BASE_RADIUS_MULTIPLIER As Double = 3.0
    Private Const RADIUS_INCREMENT_MULTIPLIER As Double = 2.5

    Private ReadOnly _settings As AlternatingRadiusLabelResolverSettings

    Public Sub New(settings As AlternatingRadiusLabelResolverSettings)
        _settings = settings
    End Sub

    Public Function GetAllLabels(aGraphics As Graphics, cars As List(Of CircleTrackMapCar), geometry As CircleGeometry, isClockwise As Boolean, fontSize As Double) As Dictionary(Of String, PointF) _
        Implements ICircleTrackMapLabelResolver.GetAllLabels

        ' The proximity threshold is the angle whose arc equals one font size. Example: font 10 on
        ' radius 200 gives 0.05 rad.
        Dim result = New Dictionary(Of String, PointF)()

        If cars Is Nothing OrElse cars.Count = 0 Then
            Return result
        End If

        ' Calculate base radius for the innermost level (at some fixed offset from track)
        Dim baseRadius = fontSize * BASE_RADIUS_MULTIPLIER

        ' Each level is outward from the base radius by a fixed increment
        Dim radiusIncrement = fontSize * RADIUS_INCREMENT_MULTIPLIER

        ' Threshold for considering cars spatially proximate (in radians)
        ' We'll use a threshold based on font size (roughly width of text dividing by radius)
        Dim proximityThreshold = (fontSize / geometry.Radius)

        ' Sort cars by angle for consistent processing
        Dim sortedCars = cars.OrderBy(Function(c) c.GetCurrentAngle(isClockwise)).ToList()

        ' Build clusters of spatially proximate cars
        Dim clusters = BuildClusters(sortedCars, isClockwise, proximityThreshold)

        ' Calculate angle offsets for each cluster
        CalculateClusterAngleOffsets(clusters, isClockwise, proximityThreshold)

        ' Calculate positions for each car in each cluster
        For Each cluster In clusters
            ' In a cluster with several cars, levels cycle through 0 to RadiusLevels − 1, so with
            ' 4 levels the fifth car returns to level 0. A lone car always uses level 0.
            ' RadiusLevels must be at least 1, or Mod throws.
            For i = 0 To cluster.Cars.Count - 1
                ' CarID must be unique across all cars, because Dictionary.Add throws on a
                ' duplicate key.
                Dim car = cluster.Cars(i)

                ' Adjust radius based on position in cluster (alternating pattern)
                Dim carRadiusLevel = If(cluster.Cars.Count = 1, 0, i Mod _settings.RadiusLevels)
                Dim carRadius = baseRadius + carRadiusLevel * radiusIncrement

                ' Apply angle offset if needed
                Dim adjustedAngle = car.GetCurrentAngle(isClockwise) + cluster.AngleOffset

                ' Calculate position at the adjusted angle and radius
                Dim position = geometry.CalculatePointOnCircle(adjustedAngle, carRadius)

                ' Add to result
                result.Add(car.CarID, position)
            Next
        Next

        Return result
    End Function

    ''' <summary>
    ''' Builds clusters of cars that are spatially proximate.
    ''' </summary>
    Private Function BuildClusters(sortedCars As List(Of CircleTrackMapCar), isClockwise As Boolean, proximityThreshold As Double) As List(Of CarCluster)
        Dim clusters As New List(Of CarCluster)()
        Dim currentCluster As New CarCluster()

        ' Chaining compares each car only with the previous one, so one cluster can cover far more
        ' than the threshold. Example: threshold 0.05 with gaps of 0.04 keeps chaining
        ' indefinitely.
        For Each car In sortedCars
            If currentCluster.Cars.Count = 0 Then
                currentCluster.Cars.Add(car)
                Continue For
            End If

            Dim lastCarInCluster = currentCluster.Cars.Last()

            ' Check if this car is proximate to the last car in the cluster
            If AreClose(lastCarInCluster.GetCurrentAngle(isClockwise), car.GetCurrentAngle(isClockwise), proximityThreshold) Then
                currentCluster.Cars.Add(car)
            Else
                ' Start a new cluster
                clusters.Add(currentCluster)
                currentCluster = New CarCluster()
                currentCluster.Cars.Add(car)
            End If
        Next

        ' Don't forget to add the last cluster
        If currentCluster.Cars.Count > 0 Then
            clusters.Add(currentCluster)
        End If

        ' Handle wrap-around case (when the last car and first car are close)
        If clusters.Count > 1 Then
            Dim firstCarAngle = clusters.First().Cars.First().GetCurrentAngle(isClockwise)
            Dim lastCarAngle = clusters.Last().Cars.Last().GetCurrentAngle(isClockwise)

            ' Example: last 6.25, first 0.02 gives 2π − 6.25 + 0.02 ≈ 0.053. The first cluster's
            ' cars are appended after the last, so the order continues across angle zero.
            If AreCloseWrapAround(lastCarAngle, firstCarAngle, proximityThreshold) Then
                ' Merge the last cluster with the first cluster
                clusters.Last().Cars.AddRange(clusters.First().Cars)
                clusters.RemoveAt(0)
            End If
        End If

        Return clusters
    End Function

    ''' <summary>
    ''' Calculates angle offsets for clusters to ensure proper spacing.
    ''' </summary>
    Private Sub CalculateClusterAngleOffsets(clusters As List(Of CarCluster), isClockwise As Boolean, proximityThreshold As Double)
        ' For each adjacent cluster pair, calculate if they're too close and need an angle offset
        If clusters.Count > 1 Then
            ' Offsets only push forward and include the previous cluster's offset, so pushes
            ' accumulate along the list. The first cluster keeps 0. Example: threshold 0.05, gap
            ' 0.03 gives offset 0.02.
            For i = 1 To clusters.Count - 1
                Dim prevCluster = clusters(i - 1)
                Dim currentCluster = clusters(i)

                Dim lastCarAngle = prevCluster.Cars.Last().GetCurrentAngle(isClockwise) + prevCluster.AngleOffset
                ' A negative difference gets 2π added, so the gap is always measured forward
                ' around the circle.
                Dim firstCarAngle = currentCluster.Cars.First().GetCurrentAngle(isClockwise) - lastCarAngle

                ' Normalize angle difference
                If firstCarAngle < 0 Then firstCarAngle += Math.PI * 2

                ' If angle difference is less than threshold, apply offset
                If firstCarAngle < proximityThreshold Then
                    currentCluster.AngleOffset = proximityThreshold - firstCarAngle
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Checks if two angles are close to each other within a threshold.
    ''' </summary>
    Private Function AreClose(angle1 As Double, angle2 As Double, threshold As Double) As Boolean
        ' This takes the shorter arc. Example: 0.1 and 6.2 differ by 6.1, which exceeds π, so it
        ' becomes about 0.183.
        Dim diff = Math.Abs(angle2 - angle1)
        ' Handle wrap-around (e.g. angles near 0 and 2*pi)
        If diff > Math.PI Then diff = (Math.PI * 2) - diff
        Return diff < threshold
    End Function

    ''' <summary>
    ''' Checks if the last angle and first angle are close when considering wrap-around.
    ''' </summary>
    Private Function AreCloseWrapAround(lastAngle As Double, firstAngle As Double, threshold As Double) As Boolean
        ' If there's a wrap-around, calculate the difference accounting for the circle
        Dim diff = (Math.PI * 2) - lastAngle + firstAngle
        Return diff < threshold
    End Function
End Class
