''' <summary>
''' Competitor status codes that the RMonitor parsers put in CompetitorMessage.Status: 11 for a
''' competitor still running or of unknown state, 7 retired, 8 excluded.
''' </summary>
Public Enum eOverallCompStatus
    Retired = 7
    Excluded = 8
    RaceUnknown = 11
End Enum
