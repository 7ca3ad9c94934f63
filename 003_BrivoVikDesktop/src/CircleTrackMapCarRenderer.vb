' Draws every car on the circular map in three passes: ordinary cars, class leaders, then followed
' cars, so each later group paints over the earlier ones. Every car drawn, ghosts included, is
' collected into the returned list. The three predicates share the visibility, pit and permission
' checks and split cars by class-leader and followed status, so no car passes more than one of
' them. Ghost cars are fetched through the injected lookup by a composed ID and drawn just before
' the primary followed car, only while the injected fuel-car switch returns True.
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.WinFormsControls.ElementConfiguration

Public Class CircleTrackMapCarRenderer
    Implements ICircleTrackMapCarRendered

    ''' <summary>
    ''' Looks up a ghost car by its composed ID. The Boolean is False for fuel ghosts and True for
    ''' custom ghosts, and a Nothing result means that ghost is skipped.
    ''' </summary>
    Private ReadOnly _getGhostCar As Func(Of String, Boolean, CircleTrackMapCar)
    ''' <summary>
    ''' Checked on each render. When it returns False, no ghosts of any kind are drawn, custom ones
    ''' included.
    ''' </summary>
    Private ReadOnly _drawFuelCarsOnMap As Func(Of Boolean)

    Public Sub New(getGhostCar As Func(Of String, Boolean, CircleTrackMapCar), drawFuelCarsOnMap As Func(Of Boolean))
        _getGhostCar = getGhostCar
        _drawFuelCarsOnMap = drawFuelCarsOnMap
    End Sub

    Public Function RenderAllCars(graphics As Graphics, geometry As CircleGeometry, cars As List(Of CircleTrackMapCar),
                                  ghostCars As List(Of CircleTrackMapCar), context As CarRenderingContext) As List(Of CircleTrackMapCar) Implements ICircleTrackMapCarRendered.RenderAllCars
        Dim drawnCars As New List(Of CircleTrackMapCar)

        ' Followed cars are drawn last so their highlighted markers and arrows are not covered by
        ' other cars.
        RenderNormalCars(graphics, cars, context, drawnCars)
        RenderClassLeaders(graphics, cars, context, drawnCars)
        RenderFollowedCars(graphics, cars, context, drawnCars)

        Return drawnCars
    End Function

    Private Sub RenderNormalCars(graphics As Graphics, cars As List(Of CircleTrackMapCar),
                                context As CarRenderingContext, drawnCars As List(Of CircleTrackMapCar))
        For Each car As CircleTrackMapCar In cars
            If ShouldDrawNormalCar(car, context) Then
                Dim carColor As Color = context.CarColorResolver.Invoke(car)
                ' Ordinary cars get the resolver's colour, with no highlight and no outline.
                car.DrawCar(graphics, carColor, context.IsBlackBackground, False, context.CarMarkerSize, False)
                drawnCars.Add(car)
            End If
        Next
    End Sub

    Private Sub RenderClassLeaders(graphics As Graphics, cars As List(Of CircleTrackMapCar),
                                  context As CarRenderingContext, drawnCars As List(Of CircleTrackMapCar))
        For Each car As CircleTrackMapCar In cars
            If ShouldDrawClassLeader(car, context) Then
                Dim carColor As Color = context.CarColorResolver.Invoke(car)
                ' Class leaders pass True, so DrawCar adds the foreground outline under the
                ' marker.
                car.DrawCar(graphics, carColor, context.IsBlackBackground, False, context.CarMarkerSize, True)
                drawnCars.Add(car)
            End If
        Next
    End Sub

    Private Sub RenderFollowedCars(graphics As Graphics, cars As List(Of CircleTrackMapCar),
                                  context As CarRenderingContext, drawnCars As List(Of CircleTrackMapCar))
        For Each car As CircleTrackMapCar In cars
            If ShouldDrawFollowedCar(car, context) Then
                ' Ghosts are drawn before the followed car so the real marker stays on top. Only
                ' the primary followed car gets them.
                If context.IsPrimaryFollowedCar(car.CarID) Then
                    DrawAllGhostCars(graphics, car, context, drawnCars)
                End If
                ' Followed cars skip the colour resolver and use their own colour, highlighted
                ' with the arrow whose width comes from the arrowSize set in CalculatePoint.
                car.DrawCar(graphics, car.CarColor, context.IsBlackBackground, True, context.CarMarkerSize, True)
                drawnCars.Add(car)
            End If
        Next
    End Sub

    Private Sub DrawAllGhostCars(graphics As Graphics, car As CircleTrackMapCar,
                                context As CarRenderingContext, drawnCars As List(Of CircleTrackMapCar))
        If Not _drawFuelCarsOnMap() Then
            Exit Sub
        End If

        Dim carColor As Color = car.CarColor

        If context.ShouldDrawFuelGhosts() Then
            DrawFuelOnlyGhostCar(graphics, car, carColor, context, drawnCars)
        End If

        If context.ShouldDrawFuelAndTyresGhosts() Then
            DrawFuelAndTyresGhostCar(graphics, car, carColor, context, drawnCars)
        End If

        DrawCustomGhostCars(graphics, car, carColor, context, drawnCars)
    End Sub

    Private Sub DrawFuelOnlyGhostCar(graphics As Graphics, car As CircleTrackMapCar, carColor As Color,
                                    context As CarRenderingContext, drawnCars As List(Of CircleTrackMapCar))
        ' The ID is the car ID, a hyphen and the suffix, so car 12 with suffix X becomes 12-X.
        ' That hyphen is what DrawLabel tests to recognise ghosts.
        Dim ghostCarId As String = $"{car.CarID}-{context.FuelOnlyGhostSuffix}"
        Dim ghostCar = _getGhostCar(ghostCarId, False)
        If ghostCar IsNot Nothing Then
            ghostCar.DrawCar(graphics, carColor, context.IsBlackBackground, False, context.CarMarkerSize, False)
            drawnCars.Add(ghostCar)
        End If
    End Sub

    Private Sub DrawFuelAndTyresGhostCar(graphics As Graphics, car As CircleTrackMapCar, carColor As Color,
                                        context As CarRenderingContext, drawnCars As List(Of CircleTrackMapCar))
        Dim ghostCarId As String = $"{car.CarID}-{context.FuelAndTyresGhostSuffix}"
        Dim ghostCar = _getGhostCar(ghostCarId, False)
        If ghostCar IsNot Nothing Then
            ghostCar.DrawCar(graphics, carColor, context.IsBlackBackground, False, context.CarMarkerSize, False)
            drawnCars.Add(ghostCar)
        End If
    End Sub

    Private Sub DrawCustomGhostCars(graphics As Graphics, car As CircleTrackMapCar, carColor As Color,
                                   context As CarRenderingContext, drawnCars As List(Of CircleTrackMapCar))
        ' Each custom ghost uses its display name as the suffix, so two ghosts with the same name
        ' resolve to the same car and it is drawn twice.
        For Each ghost As CustomGhost In context.CustomGhosts
            Dim ghostCarId As String = $"{car.CarID}-{ghost.DisplayName}"
            Dim ghostCar = _getGhostCar(ghostCarId, True)
            If ghostCar IsNot Nothing Then
                ghostCar.DrawCar(graphics, carColor, context.IsBlackBackground, False, context.CarMarkerSize, False)
                drawnCars.Add(ghostCar)
            End If
        Next
    End Sub

    Private Function ShouldDrawNormalCar(car As CircleTrackMapCar, context As CarRenderingContext) As Boolean
        ' Hidden cars, cars in the pits and cars rejected by the context filter are never drawn.
        ' While following is enabled, followed cars are left for RenderFollowedCars.
        Return car.IsVisible AndAlso
               Not car.IsClassLeader AndAlso
               (Not context.FollowCarsEnabled OrElse Not context.IsFollowedCar(car.CarID)) AndAlso
               Not car.IsInPits AndAlso
               context.IsCarAllowedToBeDrawn.Invoke(car)
    End Function

    Private Function ShouldDrawClassLeader(car As CircleTrackMapCar, context As CarRenderingContext) As Boolean
        Return car.IsVisible AndAlso
               car.IsClassLeader AndAlso
               (Not context.FollowCarsEnabled OrElse Not context.IsFollowedCar(car.CarID)) AndAlso
               Not car.IsInPits AndAlso
               context.IsCarAllowedToBeDrawn.Invoke(car)
    End Function

    Private Function ShouldDrawFollowedCar(car As CircleTrackMapCar, context As CarRenderingContext) As Boolean
        ' Class leaders that are followed are drawn only here, in the followed style, because the
        ' class-leader predicate excludes followed cars.
        Return car.IsVisible AndAlso
               context.FollowCarsEnabled AndAlso
               context.IsFollowedCar(car.CarID) AndAlso
               Not car.IsInPits AndAlso
               context.IsCarAllowedToBeDrawn.Invoke(car)
    End Function

End Class
