' Bundles the options a circle track map renderer needs into read-only properties: direction,
' arrow size, followed cars, pit-loss ghosts, colour and filter delegates, sizes and ghost label
' suffixes. The constructor replaces null lists with empty ones, so the follow checks can call
' Contains without null handling. The helper methods turn the raw follow and ghost values into
' yes/no decisions.
Imports BrivoVik.Core.Definitions.DataContainers

''' <summary>
''' Holds configuration settings for car rendering on the circle track map.
''' </summary>
Public Class CarRenderingContext
    ' Display options
    Public ReadOnly Property IsBlackBackground As Boolean
    Public ReadOnly Property IsClockwise As Boolean
    Public ReadOnly Property ArrowSize As Double

    ' Follow car options
    Public ReadOnly Property FollowCarsEnabled As Boolean
    Public ReadOnly Property PrimaryFollowedCarIDs As List(Of String)
    Public ReadOnly Property SecondaryFollowedCarIDs As List(Of String)

    ' Ghost options
    Public ReadOnly Property TimeLostEnabled As Boolean
    Public ReadOnly Property TimeLostForFuelOnly As Double
    Public ReadOnly Property TimeLostForFuelAndTyres As Double
    Public ReadOnly Property RefuelCompensatedPitTimesEnabled As Boolean
    Public ReadOnly Property TimeForTyreAndDriverChange As Double
    Public ReadOnly Property CustomGhosts As List(Of CustomGhost)

    ' Filtering options
    Public ReadOnly Property CarColorResolver As Func(Of CircleTrackMapCar, Color)
    Public ReadOnly Property IsCarAllowedToBeDrawn As Func(Of CircleTrackMapCar, Boolean)

    ' Visual settings
    Public ReadOnly Property FontSize As Double
    Public ReadOnly Property TrackWidth As Double
    Public ReadOnly Property CarMarkerSize As Double

    Public Sub New(isBlackBackground As Boolean, isClockwise As Boolean, arrowSize As Double,
                   followCarsEnabled As Boolean, primaryFollowedCarIDs As List(Of String),
                   secondaryFollowedCarIDs As List(Of String),
                   timeLostEnabled As Boolean, timeLostForFuelOnly As Double,
                   timeLostForFuelAndTyres As Double, refuelCompensatedPitTimesEnabled As Boolean,
                   timeForTyreAndDriverChange As Double, customGhosts As List(Of CustomGhost),
                   carColorResolver As Func(Of CircleTrackMapCar, Color),
                   isCarAllowedToBeDrawn As Func(Of CircleTrackMapCar, Boolean),
                   fontSize As Double, trackWidth As Double, carMarkerSize As Double,
                   fuelOnlyGhostSuffix As String, fuelAndTyresGhostSuffix As String)

        Me.IsBlackBackground = isBlackBackground
        Me.IsClockwise = isClockwise
        Me.ArrowSize = arrowSize

        Me.FollowCarsEnabled = followCarsEnabled
        ' The caller's list object is stored itself, not a copy, so later changes to it show up
        ' here.
        Me.PrimaryFollowedCarIDs = If(primaryFollowedCarIDs, New List(Of String)())
        Me.SecondaryFollowedCarIDs = If(secondaryFollowedCarIDs, New List(Of String)())

        Me.TimeLostEnabled = timeLostEnabled
        Me.TimeLostForFuelOnly = timeLostForFuelOnly
        Me.TimeLostForFuelAndTyres = timeLostForFuelAndTyres
        Me.RefuelCompensatedPitTimesEnabled = refuelCompensatedPitTimesEnabled
        Me.TimeForTyreAndDriverChange = timeForTyreAndDriverChange
        Me.CustomGhosts = If(customGhosts, New List(Of CustomGhost)())

        ' Neither delegate is checked for Nothing, so callers must supply both before invoking
        ' them.
        Me.CarColorResolver = carColorResolver
        Me.IsCarAllowedToBeDrawn = isCarAllowedToBeDrawn

        Me.FontSize = fontSize
        Me.TrackWidth = trackWidth
        Me.CarMarkerSize = carMarkerSize

        ' Unlike the lists, the suffixes are stored as given, including Nothing.
        Me.FuelOnlyGhostSuffix = fuelOnlyGhostSuffix
        Me.FuelAndTyresGhostSuffix = fuelAndTyresGhostSuffix
    End Sub

    Public ReadOnly Property FuelOnlyGhostSuffix As String
    Public ReadOnly Property FuelAndTyresGhostSuffix As String

    ''' <summary>
    ''' List.Contains uses default string equality, so IDs must match exactly, including case.
    ''' </summary>
    Public Function IsPrimaryFollowedCar(carID As String) As Boolean
        Return PrimaryFollowedCarIDs.Contains(carID)
    End Function

    ''' <summary>
    ''' A car counts as followed if it appears in either the primary or the secondary list.
    ''' </summary>
    Public Function IsFollowedCar(carID As String) As Boolean
        Return PrimaryFollowedCarIDs.Contains(carID) OrElse SecondaryFollowedCarIDs.Contains(carID)
    End Function

    ''' <summary>
    ''' Requires time-lost mode plus either a positive fuel-only loss or refuel compensation. For
    ''' example, enabled with a loss of 0 and compensation on gives True, while a loss of 0 and
    ''' compensation off gives False.
    ''' </summary>
    Public Function ShouldDrawFuelGhosts() As Boolean
        Return TimeLostEnabled AndAlso (TimeLostForFuelOnly > 0 OrElse RefuelCompensatedPitTimesEnabled)
    End Function

    ''' <summary>
    ''' With refuel compensation, a positive tyre and driver change time is also needed. For
    ''' example, compensation on with a change time of 0 and a loss of 0 gives False.
    ''' </summary>
    Public Function ShouldDrawFuelAndTyresGhosts() As Boolean
        Return TimeLostEnabled AndAlso (TimeLostForFuelAndTyres > 0 OrElse (RefuelCompensatedPitTimesEnabled AndAlso TimeForTyreAndDriverChange > 0))
    End Function

End Class
