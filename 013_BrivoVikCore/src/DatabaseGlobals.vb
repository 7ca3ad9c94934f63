''' <summary>
''' Holds SQL FROM-clause fragments that start at LapTable or PitStopTable and chain joins to
''' stints, sessions, tracks, sectors and speed traps, ready to be placed after FROM. Each fragment
''' ends with a space, so WHERE or ORDER BY text can be appended directly. The sector variants
''' left-join the sector tables so laps without sector rows survive, while the speed-trap variant
''' uses inner joins throughout.
''' </summary>
Public Module DatabaseGlobals
    Public Const LAP_JOIN_STINT As String = "LapTable JOIN Stint ON Stint.StintID = LapTable.StintID "
    Public Const LAP_JOIN_SECTOR As String = "LapTable JOIN SessionTable ON SessionTable.ID = LapTable.SessionID JOIN TrackTable ON SessionTable.TrackID = TrackTable.TrackID LEFT JOIN LapSectorTable ON LapTable.LapID = LapSectorTable.LapID LEFT JOIN TrackSectorTable ON (TrackTable.TrackID = TrackSectorTable.TrackID AND TrackSectorTable.SectorName = LapSectorTable.SectorName) "
    Public Const LAP_JOIN_STINT_JOIN_SECTOR As String = "LapTable JOIN Stint ON Stint.StintID = LapTable.StintID JOIN SessionTable ON SessionTable.ID = LapTable.SessionID JOIN TrackTable ON SessionTable.TrackID = TrackTable.TrackID LEFT JOIN LapSectorTable ON LapTable.LapID = LapSectorTable.LapID LEFT JOIN TrackSectorTable ON (TrackTable.TrackID = TrackSectorTable.TrackID AND TrackSectorTable.SectorName = LapSectorTable.SectorName) "
    Public Const LAP_JOIN_STINT_SPEED_TRAP As String = "LapTable JOIN SpeedTrapTable ON LapTable.LapID = SpeedTrapTable.LapID JOIN Stint ON Stint.StintID = LapTable.StintID JOIN SessionTable ON SessionTable.ID = LapTable.SessionID JOIN TrackTable ON SessionTable.TrackID = TrackTable.TrackID JOIN TrackSectorTable ON (TrackTable.TrackID = TrackSectorTable.TrackID AND TrackSectorTable.SectorName = SpeedTrapTable.SpeedTrapName) "
    Public ReadOnly Property PITSTOP_JOIN_INOUT_LAPS() As String
        Get
            ' LapTable and Stint are each joined twice, under the aliases LIn/LOut and SIn/SOut,
            ' so a stop's in-lap, out-lap and both stints can be selected in one row.
            Return "PitStopTable JOIN LapTable LIn ON PitStopTable.InLapID = LIn.LapID JOIN LapTable LOut ON PitStopTable.OutLapID = LOut.LapID JOIN Stint SIn ON PitStopTable.InStintID = SIn.StintID JOIN Stint SOut ON PitStopTable.OutStintID = SOut.StintID "
        End Get
    End Property
End Module
