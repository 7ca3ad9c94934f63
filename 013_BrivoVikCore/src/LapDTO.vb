''' <summary>
''' Holds one lap's timing, race state, stint and tyre data as public read-write properties that the
''' constructor fills in one pass. The constructor copies each argument into its matching property
''' without checks, so callers must pass values in parameter order; many neighbouring parameters
''' share a type, so a swapped pair still compiles and goes unnoticed. The lap id is the only value
''' converted on the way in: it arrives as a Guid and is kept as text.
''' </summary>
Public Class LapDTO

  ''' <summary>
  ''' Holds the Guid's default ToString text, the hyphenated 36-character form. Matching it against
  ''' the Guid-typed LapID of LapSectorDTO or LapSpeedTrapDTO needs the same conversion on their
  ''' side.
  ''' </summary>
  Public Property LapID As String
  Public Property SessionID As String
  Public Property CarID As String
  Public Property DriverID As String
  Public Property LapTime As Double
  Public Property TrackStatus As Integer
  Public Property IsPitLap As Boolean
  Public Property Position As Integer
  Public Property PIC As Integer
  Public Property ElapsedTime As Double
  Public Property TimeOfDay As Double
  Public Property LapNumber As Integer
  Public Property NumberOfCarsPassed As Integer
  Public Property NumberOfCarsPassedBy As Integer
  Public Property IsInLap As Boolean
  Public Property IsOutLap As Boolean
  ''' <summary>
  ''' Unlike LapID, the stint id stays a Guid and is stored without conversion.
  ''' </summary>
  Public Property StintID As Guid
  Public Property EnabledForCalculations As Boolean
  Public Property StintIndex As Integer
  Public Property StintLapNumber As Integer
  Public Property OutLapPitStopTime As Double
  Public Property PowerMode As Integer
  Public Property IsJokerLap As Boolean
  Public Property TrackLimits As Boolean

  ''' <summary>
  ''' Each of the four tyre groups (FL, FR, RL, RR) holds an id, a type text and a new flag. They
  ''' are set independently, and nothing here keeps the four consistent.
  ''' </summary>
  Public Property FLTyreId As String
  Public Property FLTyreType As String
  Public Property FLIsNew As Boolean
  Public Property FRTyreId As String
  Public Property FRTyreType As String
  Public Property FRIsNew As Boolean
  Public Property RLTyreId As String
  Public Property RLTyreType As String
  Public Property RLIsNew As Boolean
  Public Property RRTyreId As String
  Public Property RRTyreType As String
  Public Property RRIsNew As Boolean

  Sub New(aLapID As Guid, aSessionID As String, aCarID As String, aDriverID As String, aLaptime As Double, aTrackStatus As Integer, aPit As Boolean, aPosition As Integer, aPIC As Integer, anElapsedTime As Double, timeOfDay As Double, aLapNumber As Integer, aNumberOfCarsPassed As Integer, aNumberOfCarsPassedBy As Integer,
           aIsInLap As Boolean, aIsOutLap As Boolean, aStintID As Guid, anEnabledForCalculations As Boolean, aStintIndex As Integer, aStintLapNumber As Integer, anOutLapPitStopTime As Double, aPowerMode As Integer, aIsJokerLap As Boolean, aTrackLimits As Boolean, aFLTyreId As String, aFLTyreType As String, aFLIsNew As Boolean, aFRTyreId As String, aFRTyreType As String, aFRIsNew As Boolean, aRLTyreId As String, aRLTyreType As String, aRLIsNew As Boolean, aRRTyreId As String, aRRTyreType As String, aRRIsNew As Boolean)
    ' The conversion happens only here. A later write to LapID accepts any string, so the Guid
    ' text form is guaranteed only for values set through this constructor.
    LapID = aLapID.ToString
    SessionID = aSessionID
    CarID = aCarID
    DriverID = aDriverID
    LapTime = aLaptime
    TrackStatus = aTrackStatus
    IsPitLap = aPit
    Position = aPosition
    PIC = aPIC
    ElapsedTime = anElapsedTime
    ' Me is required because the parameter timeOfDay differs from the property only in case, which
    ' VB ignores. Without it the parameter would be assigned to itself and the property would stay
    ' 0.
    Me.TimeOfDay = timeOfDay
    LapNumber = aLapNumber
    NumberOfCarsPassed = aNumberOfCarsPassed
    NumberOfCarsPassedBy = aNumberOfCarsPassedBy
    IsInLap = aIsInLap
    IsOutLap = aIsOutLap
    StintID = aStintID
    EnabledForCalculations = anEnabledForCalculations
    StintIndex = aStintIndex
    StintLapNumber = aStintLapNumber
    OutLapPitStopTime = anOutLapPitStopTime
    PowerMode = aPowerMode
    IsJokerLap = aIsJokerLap
    TrackLimits = aTrackLimits

    FLTyreId = aFLTyreId
    FLTyreType = aFLTyreType
    FLIsNew = aFLIsNew
    FRTyreId = aFRTyreId
    FRTyreType = aFRTyreType
    FRIsNew = aFRIsNew
    RLTyreId = aRLTyreId
    RLTyreType = aRLTyreType
    RLIsNew = aRLIsNew
    RRTyreId = aRRTyreId
    RRTyreType = aRRTyreType
    RRIsNew = aRRIsNew
  End Sub
End Class
