' Once per UI update message, the control refreshes its session state and then works out where
' every car should be drawn. It reads the message into the session-started flag and the track
' statuses, sets the safety car blink colours and clears the marshal and slow-zone sector maps on
' green. Next it recomputes class highlighting if the highlights are stale. It then places each
' car by one of four methods chosen by CarPositionMode: sector-timing extrapolation, GPS,
' distance, or loop-timing extrapolation. For followed cars it also places delayed ghost cars, and
' it places a virtual finish car. Each car's own timing ratio is computed before its position and
' before its ghosts, because the ghosts are derived from the car's current state.
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices
Imports DevComponents.DotNetBar
Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Core.Definitions.Helpers
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.WinFormsControls
Imports BrivoVik.WinFormsControls.TrackMaps
Imports BrivoVik.WinFormsControls.TrackMaps.BaseTrackMap
Imports Microsoft.Win32.SafeHandles

Partial Public Class FullTrackMap2

  Inherits BaseTrackMapControl
  Implements IReportJsonChartProvider

  Public Overrides Sub PaintControl(aSessionUIUpdateMessage As SessionStatusUIUpdateMessage, aFlashFlag As Boolean)
    ' Zoom factor used only when focusing on the reference car. For example, a zoom value of 5
    ' gives 1 + 0.5 = 1.5, and every car scale is then divided by 1.5.
    Dim lZoomValueFocusFactor As Single = 1 + (myZoomValue / 10)
    ' With no cars the flag is forced on, so UpdateClassHighlight runs on every pass until cars
    ' exist and highlights can be worked out from them.
    If myListOfCars Is Nothing OrElse myListOfCars.Count = 0 Then myNeedToUpdateClassHighlight = True
    If BlackBackground Then
      lbl_ShowExtra.BackColor = Color.Black
      lbl_ShowExtra.ForeColor = Color.White
    Else
      lbl_ShowExtra.BackColor = Color.White
      lbl_ShowExtra.ForeColor = Color.Black
    End If
    ' A session-ended status clears the started flag and a positive session time sets it. Any
    ' other case, such as zero time before the end, keeps the previous value.
    ' ShouldRunExtrapolated reads this flag.
    If aSessionUIUpdateMessage.TrackStatus = eTrackStatus.SessionEnded Then
      mySessionIsStarted = False
    ElseIf aSessionUIUpdateMessage.SessionTime > 0.0 Then
      mySessionIsStarted = True
    End If
    ' During a session switch the last real status is kept, so the timing calculations below do
    ' not see the transitional status.
    If aSessionUIUpdateMessage.TrackStatus <> eTrackStatus.switchingSessions Then myTrackStatus = aSessionUIUpdateMessage.TrackStatus
    ' Safety cars blink: yellow when the flash flag is off, and white or black when it is on,
    ' picked to contrast with the background.
    For Each lSafetyCar In myListOfSafetyCars
      If aFlashFlag = False Then
        lSafetyCar.CarColor = Color.Yellow
      ElseIf BlackBackground Then
        lSafetyCar.CarColor = Color.White
      Else
        lSafetyCar.CarColor = Color.Black
      End If
    Next
    myFlashFlag = aFlashFlag
    Dim lSessionTime = aSessionUIUpdateMessage.SessionTime
    ' myCurrentTrackStatus ignores raceWon as well as switchingSessions, unlike myTrackStatus, so
    ' the auto-extrapolation decision keeps the last racing status after the win. Under green, the
    ' marshal and slow-zone sector maps are emptied on every pass so old sector flags do not
    ' linger.
    If aSessionUIUpdateMessage.TrackStatus <> eTrackStatus.raceWon AndAlso aSessionUIUpdateMessage.TrackStatus <> eTrackStatus.switchingSessions Then
      If aSessionUIUpdateMessage.TrackStatus <> myCurrentTrackStatus Then
        myCurrentTrackStatus = aSessionUIUpdateMessage.TrackStatus
      End If
      If myCurrentTrackStatus = eTrackStatus.green Then
        myDictionaryOfMarshallSectorStatuses.Clear()
        myDictionaryOfSlowZoneSectorStatuses.Clear()
      End If
    End If
    If myHighlightMyClasses AndAlso Not String.IsNullOrEmpty(myHighlightClasses) Then
      For Each lCar As FullTrackMapCar2 In myListOfCars
        ' Highlights are stale if a class leader still has a personal highlight while leader
        ' highlighting is on, or if a non-leader still has a class highlight. The first match is
        ' enough to trigger a full recompute.
        If (lCar.IsClassLeader AndAlso myHighlightClassLeaders AndAlso lCar.HighlightType = eCarHighlightType.PersonalHighlight) OrElse
           (Not lCar.IsClassLeader AndAlso lCar.HighlightType = eCarHighlightType.ClassHighlight) Then
          myNeedToUpdateClassHighlight = True
          Exit For
        End If
      Next
    End If
    If myNeedToUpdateClassHighlight Then
      UpdateClassHighlight()
      ' The flag is cleared only after the recompute, so one call handles both the empty-list case
      ' and the stale-highlight case.
      myNeedToUpdateClassHighlight = False
    End If
    ' Car size is the constrained auto-scale times a percentage. For example, a constrained scale
    ' of 2.0 and CarScalingValue 50 give 1.0; with focus on and zoom 5 that becomes 1.0 / 1.5 ≈
    ' 0.67. The RefCarScalingValue variant is used for followed and secondary followed cars.
    Dim localScalingValue As Double = GetConstrainedScalingValue(myAutoScaleTranslationTransform) * (CarScalingValue / 100)
    Dim lsZoomedRefCarScaling As Double = GetConstrainedScalingValue(myAutoScaleTranslationTransform) * (RefCarScalingValue / 100)
    If FocusOnCarRef Then
      localScalingValue /= lZoomValueFocusFactor
      lsZoomedRefCarScaling /= lZoomValueFocusFactor
    End If
    ' AutoExtrapolated uses sector extrapolation only while the session is started and not red.
    ' Otherwise it falls through to the loop-based branch further down.
    If CarPositionMode = eFullTrackMapCarPositionMode.Extrapolated _
    OrElse (CarPositionMode = eFullTrackMapCarPositionMode.AutoExtrapolated AndAlso ShouldRunExtrapolated) Then
      Dim leTrackStatusForDelayCalculation As eTrackStatus = myTrackStatus
      ' Yellow sector and full course caution are treated as green only for ghost delay
      ' calculations. The car's own sector ratio below still gets the real status.
      If myTrackStatus = eTrackStatus.yellowSector OrElse myTrackStatus = eTrackStatus.fullCourseCautionPeriod Then leTrackStatusForDelayCalculation = eTrackStatus.green
      For Each lCar As FullTrackMapCar2 In myListOfCars
        Dim lVlocalScalingValue = localScalingValue
        ' The reference car's coordinates are read before this pass recomputes the car, so they
        ' hold its position from the previous pass.
        If ReferenceCar = lCar.CarID AndAlso myFocusOnCarRef Then
          myRefCarX = lCar.X
          myRefCarY = lCar.Y
        End If
        If myFollowCarsEnabled Then
          If myListOfCarsToFollow.Contains(lCar.CarID) OrElse
             myListOfSecondaryCarsToFollow.Contains(lCar.CarID) Then
            lVlocalScalingValue = lsZoomedRefCarScaling
          End If
        End If
        ' The sector ratio is timed against the computer clock of the last crossing, or against
        ' session time. Before session time becomes positive, the computer clock is used and the
        ' status is forced to inPit.
        If UseComputerTimeToDrawTrackMap Then
          lCar.CalculateCurrentSectorRatio(lCar.LastComputerTimeOfSectorCrossing, myTrackStatus, myTrackMapDefinitionContainer)
        Else
          If aSessionUIUpdateMessage.SessionTime <= 0.0 Then
            lCar.CalculateCurrentSectorRatio(lCar.LastComputerTimeOfSectorCrossing, eTrackStatus.inPit, myTrackMapDefinitionContainer)
          Else
            lCar.CalculateCurrentSectorRatio(lSessionTime, myTrackStatus, myTrackMapDefinitionContainer)
          End If
        End If
        ' Without a track definition no position is recomputed and cars keep their previous X and
        ' Y. Only primary followed cars get fuel, tyre and custom ghosts; secondary followed cars
        ' only get the larger scale.
        If myTrackMapDefinitionContainer IsNot Nothing Then
          lCar.CalculatePointForEstimatedTrackPosition(myAutoScaleTranslationTransform, myTrackMapDefinitionContainer.MainTrackContourContainer.ContourDefinition.Points, lVlocalScalingValue, myTrackMapDefinitionContainer.RangeForTangent, ArrowSize, MyBase.RadarLine)
          If myListOfCarsToFollow.Contains(lCar.CarID) Then
            CalculateFuelAndTyreEstimatedPosition(lCar, leTrackStatusForDelayCalculation, lVlocalScalingValue)
            CalculateCustomGhostCars(lCar, leTrackStatusForDelayCalculation, lVlocalScalingValue)
          End If
          ' The virtual finish car is recomputed once per car with the same track length and time
          ' remaining, so its final scale comes from the last car in the list.
          myVirtualFinishCar.CalculateFullTrackXandY(myAutoScaleTranslationTransform, myCurrentTrackLength, aSessionUIUpdateMessage.TimeRemaining, myTrackMapDefinitionContainer.MainTrackContourContainer.ContourDefinition.Points, lVlocalScalingValue, myTrackMapDefinitionContainer.RangeForTangent)
        End If
      Next
      ' Safety cars always use the unzoomed scale, never get ghosts and are never checked as the
      ' reference car in this mode.
      For Each lSafetyCar In myListOfSafetyCars
        If UseComputerTimeToDrawTrackMap Then
          lSafetyCar.CalculateCurrentSectorRatio(lSafetyCar.LastComputerTimeOfSectorCrossing, myTrackStatus, myTrackMapDefinitionContainer)
        Else
          If aSessionUIUpdateMessage.SessionTime <= 0.0 Then
            lSafetyCar.CalculateCurrentSectorRatio(lSafetyCar.LastComputerTimeOfSectorCrossing, eTrackStatus.inPit, myTrackMapDefinitionContainer)
          Else
            lSafetyCar.CalculateCurrentSectorRatio(lSessionTime, myTrackStatus, myTrackMapDefinitionContainer)
          End If
        End If
        If myTrackMapDefinitionContainer IsNot Nothing Then
          lSafetyCar.CalculatePointForEstimatedTrackPosition(myAutoScaleTranslationTransform, myTrackMapDefinitionContainer.MainTrackContourContainer.ContourDefinition.Points, localScalingValue, myTrackMapDefinitionContainer.RangeForTangent, ArrowSize, MyBase.RadarLine)
        End If
      Next
    ElseIf CarPositionMode = eFullTrackMapCarPositionMode.GPS Then
      ' In GPS mode the position comes straight from GPS, so the reference car is captured after
      ' its point is calculated in this pass.
      For Each lCar As FullTrackMapCar2 In myListOfCars
        If myTrackMapDefinitionContainer IsNot Nothing Then
          Dim lVlocalScalingValue = localScalingValue
          If myFollowCarsEnabled Then
            If myListOfCarsToFollow.Contains(lCar.CarID) OrElse
               myListOfSecondaryCarsToFollow.Contains(lCar.CarID) Then
              lVlocalScalingValue = lsZoomedRefCarScaling
            End If
          End If
          lCar.CalculatePointGps(myAutoScaleTranslationTransform, lVlocalScalingValue, ArrowSize, MyBase.RadarLine)
          If ReferenceCar = lCar.CarID AndAlso myFocusOnCarRef Then
            myRefCarX = lCar.X
            myRefCarY = lCar.Y
          End If
          If myListOfCarsToFollow.Contains(lCar.CarID) Then
            Dim leTrackStatusForDelayCalculation As eTrackStatus = myTrackStatus
            If myTrackStatus = eTrackStatus.yellowSector OrElse myTrackStatus = eTrackStatus.fullCourseCautionPeriod Then leTrackStatusForDelayCalculation = eTrackStatus.green
            ' The sector ratio is only needed here to derive ghost delays, so it is computed just
            ' for primary followed cars, always from session time and never the computer clock.
            lCar.CalculateCurrentSectorRatio(lSessionTime, myTrackStatus, myTrackMapDefinitionContainer)
            CalculateFuelAndTyreEstimatedPosition(lCar, leTrackStatusForDelayCalculation, lVlocalScalingValue)
            CalculateCustomGhostCars(lCar, leTrackStatusForDelayCalculation, lVlocalScalingValue)
          End If
          myVirtualFinishCar.CalculateFullTrackXandY(myAutoScaleTranslationTransform, myCurrentTrackLength, aSessionUIUpdateMessage.TimeRemaining, myTrackMapDefinitionContainer.MainTrackContourContainer.ContourDefinition.Points, lVlocalScalingValue, myTrackMapDefinitionContainer.RangeForTangent)
        End If
      Next
      ' In GPS mode, safety cars can be the reference car or be followed, unlike in the
      ' extrapolated branch.
      For Each lCar In myListOfSafetyCars
        Dim lVlocalScalingValue = localScalingValue
        If ReferenceCar = lCar.CarID AndAlso myFocusOnCarRef Then
          myRefCarX = lCar.X
          myRefCarY = lCar.Y
        End If
        If myFollowCarsEnabled Then
          If myListOfCarsToFollow.Contains(lCar.CarID) OrElse
             myListOfSecondaryCarsToFollow.Contains(lCar.CarID) Then
            lVlocalScalingValue = lsZoomedRefCarScaling
          End If
        End If
        lCar.CalculatePointGps(myAutoScaleTranslationTransform, lVlocalScalingValue, ArrowSize, MyBase.RadarLine)
      Next
    ElseIf CarPositionMode = eFullTrackMapCarPositionMode.Distance Then
      ' 2. Lets go through all the cars and calculate distance
      If myTrackMapDefinitionContainer IsNot Nothing Then
        ' Distance mode places only regular cars. It leaves the reference point, ghosts, safety
        ' cars and the virtual finish car untouched.
        For Each lCar As FullTrackMapCar2 In myListOfCars
          Dim lVlocalScalingValue = localScalingValue
          If myFollowCarsEnabled Then
            If myListOfCarsToFollow.Contains(lCar.CarID) OrElse
               myListOfSecondaryCarsToFollow.Contains(lCar.CarID) Then
              lVlocalScalingValue = lsZoomedRefCarScaling
            End If
          End If
          lCar.CalculatePointForDistanceBasedTrackPosition(myAutoScaleTranslationTransform, myTrackMapDefinitionContainer.MainTrackContourContainer.ContourDefinition.Points, lVlocalScalingValue, myTrackMapDefinitionContainer.RangeForTangent, ArrowSize, MyBase.RadarLine)
        Next
      End If
    ElseIf CarPositionMode = eFullTrackMapCarPositionMode.ExtrapolatedLoops OrElse
           (CarPositionMode = eFullTrackMapCarPositionMode.AutoExtrapolated AndAlso ShouldRunExtrapolated = False) Then
      Dim leTrackStatusForDelayCalculation As eTrackStatus = myTrackStatus
      If myTrackStatus = eTrackStatus.yellowSector OrElse myTrackStatus = eTrackStatus.fullCourseCautionPeriod Then leTrackStatusForDelayCalculation = eTrackStatus.green
      For Each lCar As FullTrackMapCar2 In myListOfCars
        Dim lVlocalScalingValue = localScalingValue
        If ReferenceCar = lCar.CarID AndAlso myFocusOnCarRef Then
          myRefCarX = lCar.X
          myRefCarY = lCar.Y
        End If
        If myFollowCarsEnabled Then
          If myListOfCarsToFollow.Contains(lCar.CarID) OrElse
             myListOfSecondaryCarsToFollow.Contains(lCar.CarID) Then
            lVlocalScalingValue = lsZoomedRefCarScaling
          End If
        End If
        ' Loop mode times each car against its last loop crossing and the expected time for that
        ' loop sector. It uses the computer-clock crossing when that option is set or session time
        ' is not yet positive.
        If UseComputerTimeToDrawTrackMap OrElse aSessionUIUpdateMessage.SessionTime <= 0.0 Then
          lCar.CalculateCurrentSectorRatio(lCar.LastComputerTimeOfLoopCrossing, lCar.LoopSectorExpectedTime)
        Else
          lCar.CalculateCurrentSectorRatio(lSessionTime, lCar.LastTimeOfLoopCrossing, lCar.LoopSectorExpectedTime)
        End If

        If myTrackMapDefinitionContainer IsNot Nothing Then
          ' The whole track definition is passed, not just the contour points, because loop-based
          ' placement needs more than the main contour.
          lCar.CalculatePointForLoopBasedTrackPosition(myAutoScaleTranslationTransform, myTrackMapDefinitionContainer, lVlocalScalingValue, myTrackMapDefinitionContainer.RangeForTangent, ArrowSize, MyBase.RadarLine)
          If myListOfCarsToFollow.Contains(lCar.CarID) Then
            CalculateFuelAndTyreEstimatedPosition(lCar, leTrackStatusForDelayCalculation, lVlocalScalingValue)
            CalculateCustomGhostCars(lCar, leTrackStatusForDelayCalculation, lVlocalScalingValue)
          End If
          myVirtualFinishCar.CalculateFullTrackXandY(myAutoScaleTranslationTransform, myCurrentTrackLength, aSessionUIUpdateMessage.TimeRemaining, myTrackMapDefinitionContainer.MainTrackContourContainer.ContourDefinition.Points, lVlocalScalingValue, myTrackMapDefinitionContainer.RangeForTangent)
        End If
      Next
    Else
      ' Any mode not handled above stops painting with an exception instead of drawing stale
      ' positions.
      Throw New NotImplementedException($"Unknown car position mode {CarPositionMode}")
    End If
    ' Refresh repaints at once, so the drawing uses the positions just computed.
    Me.Refresh()
  End Sub

  ''' <summary>
  ''' Extrapolation only makes sense while cars are running: before the session starts, after it
  ''' ends, or under a red status, AutoExtrapolated switches to loop timing.
  ''' </summary>
  Private Function ShouldRunExtrapolated() As Boolean
    Return mySessionIsStarted AndAlso myCurrentTrackStatus <> eTrackStatus.Red
  End Function

  ''' <summary>
  ''' For each enabled custom ghost, a ghost car is fetched by the car ID joined to the ghost's
  ''' display name with a dash. Its delay comes from the stint lap, the drive-through loss, the fuel
  ''' time and the car's energy refill time. The car's state shifted by that delay gives the ghost's
  ''' parameters, and the ghost is then placed on the main contour. Disabled ghosts are not updated
  ''' at all.
  ''' </summary>
  Private Sub CalculateCustomGhostCars(car As FullTrackMapCar2, trackStatusForDelayCalculation As eTrackStatus, localScalingValue As Double)

    For Each lCustomGhost As CustomGhost In _customGhosts

      If lCustomGhost.IsEnabled Then

        ' Now we can do the calculation
        Dim lGhostCarParameters As FullTrackMapCarParameters
        Dim lGhostCar As FullTrackMapCar2 = GetGhostCar(car.CarID & "-" & lCustomGhost.DisplayName, True)
        If lGhostCar IsNot Nothing Then

          ' Check if additional timelost must be applied
          Dim lTimeForFuel As Double = TrackGhostsHelpers.GetFuelTimeForCustomGhost(_refuelCompensatedPitTimesEnabled,
           _refuelRates IsNot Nothing,
           GetRefuelRateForCar(car.CarID),
           myTimeLostEnabled,
           myTimeLostForFuelOnly)

          Dim lTimeForTyres As Double = 0.0
          ' Tyre time is taken from the car's energy refill time, replacing the zero it starts
          ' with.
          lTimeForTyres = car.EnergyRefillTime

          Dim lDelayedTime As Double = TrackGhostsHelpers.GetGhostTime(lCustomGhost,
            GetCarStintLapNumber(car.CarID),
            _pitLaneDriveThroughTimeLoss,
            lTimeForFuel,
            lTimeForTyres)

          ' The delay is applied against the sector definitions of the main contour, together with
          ' the adjusted track status passed in by the caller.
          lGhostCarParameters = car.CalculateDelayedCarFullTrackMapParameters(lDelayedTime, trackStatusForDelayCalculation, myTrackMapDefinitionContainer.MainTrackContourContainer.SectorsPP)
          ' When no delayed parameters can be derived, the ghost is left at its previous position.
          If lGhostCarParameters IsNot Nothing Then
            lGhostCar.ApplyParameters(lGhostCarParameters)
            lGhostCar.CalculatePointForEstimatedTrackPosition(myAutoScaleTranslationTransform,
            myTrackMapDefinitionContainer.MainTrackContourContainer.ContourDefinition.Points,
            localScalingValue,
            myTrackMapDefinitionContainer.RangeForTangent,
            ArrowSize,
            RadarLine)
          End If
        End If
      End If
    Next
  End Sub

  ''' <summary>
  ''' Places the "-F" and "-F&amp;T" ghosts for a followed car. Their delays are built from per-car
  ''' refuel rates when refuel compensation is fully set up, and otherwise from the two fixed
  ''' time-lost settings.
  ''' </summary>
  Private Sub CalculateFuelAndTyreEstimatedPosition(car As FullTrackMapCar2, trackStatusForDelayCalculation As eTrackStatus, localScalingValue As Double)
    Dim lCarParameters As FullTrackMapCarParameters
    ' All three conditions must hold for the per-car path; if any one fails, the fixed-time path
    ' below runs instead.
    If myTimeLostEnabled AndAlso _refuelCompensatedPitTimesEnabled AndAlso _refuelRates IsNot Nothing Then
      Dim lLocalRefuelRate = GetRefuelRateForCar(car.CarID)
      ' When the car's rate equals Double.MaxValue, neither ghost is updated on this pass and the
      ' fixed-time path is not tried.
      If lLocalRefuelRate <> Double.MaxValue Then
        ' This is now Car.Carid_F
        Dim lDelayedTimeRefuelOnly As Double = _pitLaneDriveThroughTimeLoss + lLocalRefuelRate
        ' This is now Car.carid_F&T
        Dim lDelayedTimeRefuelAndRefuel As Double = 0.0
        ' Parallel work only costs the longer of the two tasks. For example, a drive-through of
        ' 20, a tyre and driver change of 15 and refuel of 10 give 35 in parallel or 45 in
        ' sequence, while the refuel-only delay is 30.
        If _canRefuelAndChangeTyresInParallel Then
          lDelayedTimeRefuelAndRefuel = _pitLaneDriveThroughTimeLoss + Math.Max(_timeForTyreAndDriverChange, lLocalRefuelRate)
        Else
          lDelayedTimeRefuelAndRefuel = _pitLaneDriveThroughTimeLoss + _timeForTyreAndDriverChange + lLocalRefuelRate
        End If

        ' Both delayed parameter sets are computed from the same car state before either ghost is
        ' moved.
        lCarParameters = car.CalculateDelayedCarFullTrackMapParameters(lDelayedTimeRefuelOnly, trackStatusForDelayCalculation, myTrackMapDefinitionContainer.MainTrackContourContainer.SectorsPP)
        Dim lCarParametersFuelAndTyres As FullTrackMapCarParameters = car.CalculateDelayedCarFullTrackMapParameters(lDelayedTimeRefuelAndRefuel, trackStatusForDelayCalculation, myTrackMapDefinitionContainer.MainTrackContourContainer.SectorsPP)

        ' Each ghost is handled on its own, so a null result for one does not stop the other from
        ' moving.
        If lCarParameters IsNot Nothing Then
          ' We have a valid Parameters.
          Dim lGhostCar As FullTrackMapCar2 = GetGhostCar(car.CarID & "-F", False)
          If lGhostCar IsNot Nothing Then
            lGhostCar.ApplyParameters(lCarParameters)
            lGhostCar.CalculatePointForEstimatedTrackPosition(myAutoScaleTranslationTransform,
             myTrackMapDefinitionContainer.MainTrackContourContainer.ContourDefinition.Points,
             localScalingValue,
             myTrackMapDefinitionContainer.RangeForTangent,
             ArrowSize,
             RadarLine)
          End If
        End If
        If lCarParametersFuelAndTyres IsNot Nothing Then
          ' We have a valid Parameters.
          Dim lGhostCar As FullTrackMapCar2 = GetGhostCar(car.CarID & "-F&T", False)
          If lGhostCar IsNot Nothing Then
            lGhostCar.ApplyParameters(lCarParametersFuelAndTyres)
            lGhostCar.CalculatePointForEstimatedTrackPosition(myAutoScaleTranslationTransform,
             myTrackMapDefinitionContainer.MainTrackContourContainer.ContourDefinition.Points,
             localScalingValue,
             myTrackMapDefinitionContainer.RangeForTangent,
             ArrowSize,
             RadarLine)
          End If
        End If

      End If
    Else
      ' Old style
      If myTimeLostEnabled AndAlso myTimeLostForFuelOnly > 0.0 Then
        ' Fixed delays: each ghost is updated only when its time-lost value is positive, so a zero
        ' setting leaves that ghost where it was.
        Dim lDelayedTime As Double = (myTimeLostForFuelOnly)
        lCarParameters = car.CalculateDelayedCarFullTrackMapParameters(lDelayedTime, trackStatusForDelayCalculation, myTrackMapDefinitionContainer.MainTrackContourContainer.SectorsPP)
        If lCarParameters IsNot Nothing Then
          ' We have a valid Parameters.
          Dim lGhostCar As FullTrackMapCar2 = GetGhostCar(car.CarID & "-F", False)
          If lGhostCar IsNot Nothing Then
            lGhostCar.ApplyParameters(lCarParameters)
            lGhostCar.CalculatePointForEstimatedTrackPosition(myAutoScaleTranslationTransform,
             myTrackMapDefinitionContainer.MainTrackContourContainer.ContourDefinition.Points,
             localScalingValue,
             myTrackMapDefinitionContainer.RangeForTangent,
             ArrowSize,
             RadarLine)
          End If
        End If
      End If
      ' Checked separately from the fuel-only ghost, so either ghost can be shown without the
      ' other.
      If myTimeLostEnabled AndAlso myTimeLostForFuelAndTyres > 0.0 Then
        Dim lDelayedTime As Double = (myTimeLostForFuelAndTyres)
        lCarParameters = car.CalculateDelayedCarFullTrackMapParameters(lDelayedTime, trackStatusForDelayCalculation, myTrackMapDefinitionContainer.MainTrackContourContainer.SectorsPP)
        If lCarParameters IsNot Nothing Then
          Dim lGhostCar As FullTrackMapCar2 = GetGhostCar(car.CarID & "-F&T", False)
          If lGhostCar IsNot Nothing Then
            lGhostCar.ApplyParameters(lCarParameters)
            lGhostCar.CalculatePointForEstimatedTrackPosition(myAutoScaleTranslationTransform,
             myTrackMapDefinitionContainer.MainTrackContourContainer.ContourDefinition.Points,
             localScalingValue,
             myTrackMapDefinitionContainer.RangeForTangent,
             ArrowSize,
             RadarLine)
          End If
        End If
      End If
    End If

  End Sub


End Class
