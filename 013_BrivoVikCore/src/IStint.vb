''' <summary>
''' A stint as the driving-time and race-finish calculations see it: when it ran, who drove it and
''' what it is made of.
''' </summary>
Public Interface IStint
    Property DriverID As String
    Property DriverOverridden As Boolean
    Property HasCrossedSectorAfterPitOut As Boolean
    ''' <summary>
    ''' The energy values are nullable, so code that reads them must handle a stint with no energy
    ''' figures.
    ''' </summary>
    Property EnergyAtStintStart As Double?
    Property EnergyConsumedInStint As Double?
    ReadOnly Property EnergyAveragePerGreenLap As Double?
    ReadOnly Property EnergyAveragePerYellowLap As Double?
    ReadOnly Property EnergyAveragePerLap As Double?
    Property AllLaps As Meta.Numerics.Statistics.MultivariateSample
    ReadOnly Property StintID As Guid
    ''' <summary>
    ''' StartingLap, StartTime and EndTime can only be read here; callers change them only through
    ''' the Update methods and EndStint below.
    ''' </summary>
    ReadOnly Property StartingLap As Integer
    ReadOnly Property StartTime As Double
    ReadOnly Property NumberOfGreenLaps As Integer
    ReadOnly Property TotalNumberOfLaps As Integer
    ReadOnly Property LastLap As Integer
    ReadOnly Property StintIndex As Integer
    ''' <summary>
    ''' StintIndex can only be read, so a stint's position in the sequence is set only through
    ''' SetStintIndex.
    ''' </summary>
    Sub SetStintIndex(aStintIndex As Integer)
    ReadOnly Property EndTime As Double
    Sub UpdateStintStartTime(aStartTime As Double)
    Sub UpdateStintStartLapNumber(aStartingLapNumber As Integer)
    Sub UpdateStintEndTime(anEndTime As Double)
    Sub EndStint(isEnd As Boolean, anEndTime As Double)
    ''' <summary>
    ''' Both lap counts come from the overall completed lap count that the caller passes in.
    ''' </summary>
    Function GetTotalNumberOfLaps(aNumberOfLapsCompletedOverall As Integer) As Integer
    Function GetTotalNumberOfGreenLaps(aNumberOfLapsCompletedOverall As Integer) As Integer
End Interface
