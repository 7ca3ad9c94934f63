''' <summary>
''' Data for each car in a simulation
''' </summary>
Public Class SimulationState
    ''' <summary>
    ''' Models one car's race state lap by lap. At the end of each lap it burns fuel and ages the
    ''' tyres, then computes the next lap time from base pace, pace index and tyre age. That time is
    ''' held behind the car in front unless a randomly decided pass succeeds. A pit stop takes two
    ''' calls: SetPitIn works out the stop duration and resets tyre ages, and SetPitOut folds that
    ''' duration into the next lap time.
    ''' </summary>
    Public Property FuelLevel As Double
    Public Property AgeOfFrontTyres As Integer = 0
    Public Property AgeOfRearTyres As Integer = 0

    Private myBaseLapTime As Double
    Private myPaceIndex As Integer
    Private myPaceIndexCoefficient As Double
    Private myTyreDegradationCoefficient As Double
    Private myFuelFlowRate As Double = 0.372    'Guess at kg/sec of F1 conventional cars
    Private myPitLaneTime As Double = 30        'Guess at F1 conventional total duration of pit-entry and pit-exit ramps

    Private myRandom As Random

    Public Sub New(aFuelLevel As Double, aBaseLapTime As Double, aPaceIndex As Integer, aPaceIndexCoefficient As Double, aTyreDegradationCoefficient As Double, aRand As Random)
        FuelLevel = aFuelLevel
        myBaseLapTime = aBaseLapTime
        myPaceIndex = aPaceIndex
        myPaceIndexCoefficient = aPaceIndexCoefficient
        myTyreDegradationCoefficient = aTyreDegradationCoefficient
        myRandom = aRand
    End Sub

    Public Property FuelConsumption As Double = 2.5
    Public Sub UpdateEndOfLap(aLapTimeOfCarInFront As Double, anIntervalToCarInFront As Double)
        ' Burns fuel for the lap just finished, so it must run before SetNewLapTime replaces
        ' CurrentLapTime. A 90 s lap at 2.5 per minute burns 1.5 × 2.5 = 3.75.
        FuelLevel -= CurrentLapTime / 60 * FuelConsumption
        AgeOfFrontTyres += 1
        AgeOfRearTyres += 1

        SetNewLapTime(aLapTimeOfCarInFront, anIntervalToCarInFront)
    End Sub

    Public Property CurrentLapTime As Double = 0
    Public Sub SetNewLapTime(aLapTimeOfCarInFront As Double, anIntervalToCarInFront As Double)
        ' Example: base 90, pace index 2 × 0.1, tyre ages 4 and 6 × 0.05 gives 90 + 0.2 + 5 × 0.05
        ' = 90.45.
        CurrentLapTime = myBaseLapTime + myPaceIndex * myPaceIndexCoefficient + (AgeOfFrontTyres + AgeOfRearTyres) / 2 * myTyreDegradationCoefficient
        ' Double.MaxValue signals that there is no car in front, so traffic is ignored; SetPitOut
        ' relies on this.
        If aLapTimeOfCarInFront <> Double.MaxValue Then
            Dim INT_TimeDiff As Double = aLapTimeOfCarInFront - CurrentLapTime
            If INT_TimeDiff > 0 Then
                ' Setting the lap to front lap time - (interval - A) leaves the car exactly A
                ' seconds behind. This applies after a failed pass, or when it would close to
                ' within A without catching up. With interval 2, front 92 and own 90.5, the
                ' difference 1.5 exceeds 2 - 1, so the lap becomes 91.
                If INT_TimeDiff > anIntervalToCarInFront Then
                    If IsPassOccur(INT_TimeDiff) = False Then
                        CurrentLapTime = aLapTimeOfCarInFront - (anIntervalToCarInFront - A)
                    End If
                ElseIf INT_TimeDiff > anIntervalToCarInFront - A Then
                    CurrentLapTime = aLapTimeOfCarInFront - (anIntervalToCarInFront - A)
                End If
            End If
        End If
    End Sub

    Private A As Double = 1
    Private B As Double = 3
    ''' <summary>
    ''' A gain below A never passes and a gain of B or more always passes. In between, the chance
    ''' rises linearly: a gain of 2 gives 50, and the draw of 1 to 100 must be below it, so 49 of
    ''' 100 outcomes pass.
    ''' </summary>
    Private Function IsPassOccur(aLapTimeDiff As Double) As Boolean
        If aLapTimeDiff < A Then
            Return (False)
        End If
        If aLapTimeDiff >= B Then
            Return (True)
        End If

        Dim DOU_PassChance As Double = (1 / (B - A)) * (aLapTimeDiff - A) * 100

        If myRandom.Next(1, 101) < DOU_PassChance Then
            Return (True)
        Else
            Return (False)
        End If
    End Function

    Public Property CurrentPitStopTime As Double = 0

    ''' <summary>
    ''' Tyres take 10 s per axle, and refuelling takes flow rate × amount. The two overlap, so only
    ''' the longer one counts, plus 30 s of pit lane. Both axles and 50 of fuel give max(20, 18.6) +
    ''' 30 = 50.
    ''' </summary>
    Public Sub SetPitIn(changeFrontTyres As Boolean, changeRearTyres As Boolean, aFuelToAdd As Double)
        Dim DOU_TyreTime As Double = 0
        If changeFrontTyres Then
            DOU_TyreTime += 10 '10sec for two front tyre
            AgeOfFrontTyres = 0
        End If
        If changeRearTyres Then
            DOU_TyreTime += 10 '10sec for two rear tyre
            AgeOfRearTyres = 0
        End If
        Dim DOU_FuelTime As Double = myFuelFlowRate * aFuelToAdd
        CurrentPitStopTime = Math.Max(DOU_TyreTime, DOU_FuelTime) + myPitLaneTime
    End Sub

    ''' <summary>
    ''' Recomputes the lap with traffic ignored, adds the stored stop time, then zeroes that time so
    ''' it is counted only once.
    ''' </summary>
    Public Function SetPitOut()
        SetNewLapTime(Double.MaxValue, 1)
        CurrentLapTime += CurrentPitStopTime
        CurrentPitStopTime = 0
    End Function
End Class
