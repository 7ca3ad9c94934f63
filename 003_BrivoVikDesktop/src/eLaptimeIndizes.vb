''' <summary>
''' Indexes into a best-sector message's NewTheoreticalBestLap array: slot 2 holds the driver's
''' theoretical best (read for a driver's own row), slot 3 the car's (read for the combined row).
''' </summary>
Public Enum eLaptimeIndizes
    LastLap = 2
    PredictedLaptime = 3
End Enum
