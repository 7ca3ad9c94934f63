''' <summary>
''' How the race finish estimation takes the length of the pit stops still to come.
''' </summary>
Public Enum ePitStopLengthMode
    AverageOfHistory
    Calculated
    FixedPitStopTime
    VLN
End Enum
