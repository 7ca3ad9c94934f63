' Holds the settings that drive a race projection: stint lengths, lap times, refuel and pit
' timing, race length and finish rules, and pit-stop limits. Per-parameter values live in
' StrategyParameterContainer instances, while scalar settings sit in plain properties with
' declared defaults. The parameterless constructor leaves every property at its declared default
' for JSON deserialisation, and the full constructor sets all of them at once. Clone builds its
' copy through that full constructor, so a property added here must also be added to both the
' constructor and Clone.
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages

Public Class RaceProjectionSettingsContainer

#Region " Properties "

  ''' <summary>
  ''' Each StrategyParameterContainer is built with the largest value of its element type as its
  ''' constructor argument: Integer.MaxValue here, and Double.MaxValue for the Double containers
  ''' below.
  ''' </summary>
  Public Property UserEnteredStintLengths As New StrategyParameterContainer(Of Integer)(Integer.MaxValue)
  ''' <summary>
  ''' MaxStintLengthTime, ManuallyEnteredPitStopTime and MinimumNumberOfPitStops start at their
  ''' type's largest value instead of zero, the same value the containers receive.
  ''' </summary>
  Public Property MaxStintLengthTime As Double = Double.MaxValue
  Public Property StintLengthLimit As eStintLengthLimit = eStintLengthLimit.Off
  Public Property UserEnteredAverageLapTimes As New StrategyParameterContainer(Of Double)(Double.MaxValue)
  Public Property DefaultRefuelRate As Double
  Public Property UserEnteredRefuelRate As New StrategyParameterContainer(Of Double)(Double.MaxValue)
  Public Property PitLaneTime As Double
  Public Property TimeForTyreChange As Double
  Public Property FuelTyresInParallel As Boolean
  Public Property NumberOfLapsInSession As Integer = 100
  Public Property RaceLengthMode As eRaceLengthMode = eRaceLengthMode.Laps
  Public Property SessionLength As Double = 6
  Public Property ExtraTime As Double = 0
  Public Property RaceFinishTimeOfDay As String
  Public Property UseTimeOfDayForTimedSession As Boolean
  Public Property ExtraLapAfterTimeCertain As Boolean = True
  Public Property RaceFinishMode As eRaceFinishMode = eRaceFinishMode.Default
  Public Property ManuallyEnteredPitStopTime As Double = Double.MaxValue
  Public Property PitStopLengthMode As ePitStopLengthMode = ePitStopLengthMode.AverageOfHistory
  Public Property YellowFlagFuelConsumptionScalingFactor As Double = 1
  Public Property LapTimeDegradation As New StrategyParameterContainer(Of Double)(Double.MaxValue)
  Public Property MinimumNumberOfPitStops As Integer = Integer.MaxValue
  Public Property MinimumNumberOfPitStopsEnforced As Boolean = False
  Public Property DisableCalculations As Boolean = False
  Public Property InLapRatio As Double = 1
  Public Property OutLapRatio As Double = 1


#End Region

  Public Sub New()
    'Needed for json serialisation 
  End Sub

  ''' <summary>
  ''' Parameters arrive in a different order from the property declarations, and each one is
  ''' assigned, so no property keeps its initializer default. The container arguments are stored as
  ''' given, and Clone passes clones of them to keep the copy separate.
  ''' </summary>
  Public Sub New(aUserEnteredStintLengths As StrategyParameterContainer(Of Integer),
                 aMaxStintLengthTime As Double, aStintLengthLimit As eStintLengthLimit,
                 aUserEnteredAverageLapTimes As StrategyParameterContainer(Of Double),
                 aNumberOfLapsInSession As Integer, aRaceLengthMode As eRaceLengthMode,
                 aSessionLength As Double, anExtraTime As Double, aManuallyEnteredPitStopTime As Double,
                 aPitStopLengthMode As ePitStopLengthMode, aYellowFlagFuelConsumptionScalingFactor As Double,
                 aMinimumNumberOfPitStops As Integer, aMinimumNumberOfPitStopsEnforced As Boolean,
                 aDisableCalculation As Boolean, aRaceFinishMode As eRaceFinishMode,
                 aLapTimeDegradation As StrategyParameterContainer(Of Double),
                 anInLapRatio As Double, anOutLapRatio As Double,
                 aDefaultRefuelRate As Double, aUserEnteredRefuelRate As StrategyParameterContainer(Of Double),
                 aStopGoTime As Double, aTimeForTyreChange As Double, aFuelTyresInParallel As Boolean, aRaceFinishTimeOfDay As String, aUseTimeOfDayForTimedSession As Boolean, anExtraLapAfterTimeCertain As Boolean)
    UserEnteredStintLengths = aUserEnteredStintLengths
    MaxStintLengthTime = aMaxStintLengthTime
    StintLengthLimit = aStintLengthLimit
    UserEnteredAverageLapTimes = aUserEnteredAverageLapTimes
    NumberOfLapsInSession = aNumberOfLapsInSession
    RaceLengthMode = aRaceLengthMode
    SessionLength = aSessionLength
    ExtraTime = anExtraTime
    ManuallyEnteredPitStopTime = aManuallyEnteredPitStopTime
    PitStopLengthMode = aPitStopLengthMode
    YellowFlagFuelConsumptionScalingFactor = aYellowFlagFuelConsumptionScalingFactor
    MinimumNumberOfPitStops = aMinimumNumberOfPitStops
    MinimumNumberOfPitStopsEnforced = aMinimumNumberOfPitStopsEnforced
    DisableCalculations = aDisableCalculation
    RaceFinishMode = aRaceFinishMode
    LapTimeDegradation = aLapTimeDegradation
    InLapRatio = anInLapRatio
    OutLapRatio = anOutLapRatio
    DefaultRefuelRate = aDefaultRefuelRate
    UserEnteredRefuelRate = aUserEnteredRefuelRate
    ' The aStopGoTime argument is stored in PitLaneTime, and Clone passes PitLaneTime back in that
    ' position, so the value carries over into the copy.
    PitLaneTime = aStopGoTime
    TimeForTyreChange = aTimeForTyreChange
    FuelTyresInParallel = aFuelTyresInParallel
    RaceFinishTimeOfDay = aRaceFinishTimeOfDay
    UseTimeOfDayForTimedSession = aUseTimeOfDayForTimedSession
    ExtraLapAfterTimeCertain = anExtraLapAfterTimeCertain
  End Sub

  ''' <summary>
  ''' Arguments follow the constructor's positional order, not the property order. Swapping two
  ''' Double slots or two Boolean slots would still compile but would exchange their values. A
  ''' container that is Nothing stays Nothing in the copy because of the ?. operator, and every
  ''' other value is passed over as it is.
  ''' </summary>
  Public Function Clone() As RaceProjectionSettingsContainer
    ' The StrategyParameterContainer properties are cloned too, so an edit on the copy leaves
    ' this instance as it is.
    Return New RaceProjectionSettingsContainer(UserEnteredStintLengths?.Clone(), MaxStintLengthTime, StintLengthLimit,
                                               UserEnteredAverageLapTimes?.Clone(), NumberOfLapsInSession, RaceLengthMode,
                                               SessionLength, ExtraTime, ManuallyEnteredPitStopTime,
                                               PitStopLengthMode, YellowFlagFuelConsumptionScalingFactor,
                                               MinimumNumberOfPitStops, MinimumNumberOfPitStopsEnforced,
                                               DisableCalculations, RaceFinishMode, LapTimeDegradation?.Clone(),
                                               InLapRatio, OutLapRatio,
                                               DefaultRefuelRate, UserEnteredRefuelRate?.Clone(),
                                               PitLaneTime, TimeForTyreChange, FuelTyresInParallel, RaceFinishTimeOfDay, UseTimeOfDayForTimedSession, ExtraLapAfterTimeCertain)
  End Function

End Class
