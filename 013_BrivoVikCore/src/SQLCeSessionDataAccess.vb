' Reads one session's lap, sector, speed-trap, numeric-tag and TLW rows from the database and
' turns them into in-memory collections. Each Shared reader opens its own connection from the
' given connection string and runs one SELECT filtered by the session GUID. It then walks the
' DbDataReader row by row, converts the columns, and closes everything through Using blocks before
' returning. Lap, sector and speed-trap results are grouped into per-car lists keyed by CarID,
' numeric tags into a per-lap dictionary of tag values, and TLW rows into one flat list of TLWDTO.
' The readers share no state, so they can be called in any order.
Imports System.Data.Common

Public Class SQLCeSessionDataAccess
    ''' <summary>
    ''' Returns every lap of the session grouped by CarID, with each car's list in ascending
    ''' LapNumber order because the query sorts all rows before they are split by car; a session
    ''' with no laps gives an empty dictionary.
    ''' </summary>
    Public Shared Function ReadLapTable(aConnectionString As String, aSessionID As Guid) As Dictionary(Of String, List(Of LapDTO))
        Dim result As New Dictionary(Of String, List(Of LapDTO))

        Using con As New IxbeRenConnection(aConnectionString)
            con.Open()

            ' Stint is inner-joined, so a lap whose StintID has no Stint row is dropped. StintTyre
            ' and PitStopTable are left-joined: ifnull fills missing tyre columns with '' or 0,
            ' and the CASE yields 0 when no stop names this lap as its out-lap. A stint with
            ' several StintTyre rows, or a lap named by several stops, yields one row, and so one
            ' LapDTO, per match.
            Dim sqlLaptable As String = "SELECT LapTable.CarID AS CarID, LapTable.DriverID AS DriverID, LapTable.Laptime AS Laptime, LapTable.LapNumber AS LapNumber, " _
            & "LapTable.ElapsedTime AS ElapsedTime, LapTable.TimeOfDay AS TimeOfDay, LapTable.TrackStatus AS TrackStatus, LapTable.InLap AS InLap, " _
            & "LapTable.OutLap AS OutLap, LapTable.Pit AS Pit, LapTable.TrackLimits AS TrackLimits, LapTable.LapID AS LapID, LapTable.StintID AS StintID, " _
            & "Stint.StartingLap AS StartingLap, Stint.StintNumber AS StintNumber, " _
            & "ifnull(StintTyre.FLTyreId,'') AS FLTyreId, " _
            & "ifnull(StintTyre.FLTyreType,'') AS FLTyreType, " _
            & "ifnull(StintTyre.FLIsNew,0) AS FLIsNew, " _
            & "ifnull(StintTyre.FRTyreId,'') AS FRTyreId, " _
            & "ifnull(StintTyre.FRTyreType,'') AS FRTyreType, " _
            & "ifnull(StintTyre.FRIsNew,0) AS FRIsNew, " _
            & "ifnull(StintTyre.RLTyreId,'') AS RLTyreId, " _
            & "ifnull(StintTyre.RLTyreType,'') AS RLTyreType, " _
            & "ifnull(StintTyre.RLIsNew,0) AS RLIsNew, " _
            & "ifnull(StintTyre.RRTyreId,'') AS RRTyreId, " _
            & "ifnull(StintTyre.RRTyreType,'') AS RRTyreType, " _
            & "ifnull(StintTyre.RRIsNew,0) AS RRIsNew, " _
            & "LapTable.EnabledForCalculations AS EnabledForCalculations, " _
            & "LapTable.PowerMode AS PowerMode, " _
            & "LapTable.JokerLap AS JokerLap, " _
            & "case when PitStopTable.StopTime is null then 0 else PitStopTable.StopTime end OutLapPitStopTime " _
            & "FROM LapTable JOIN Stint ON Stint.StintID = LapTable.StintID LEFT JOIN StintTyre ON Stint.StintID = StintTyre.StintID LEFT JOIN PitStopTable ON PitStopTable.OutLapID = LapTable.LapID WHERE LapTable.SessionID='" & aSessionID.ToString & "' " _
            & "ORDER BY LapNumber ASC"
            Using LapCommand As New IxbeRenCommand(sqlLaptable, con)
                Using LapReader As DbDataReader = LapCommand.ExecuteReader
                    While LapReader.Read
                        Dim carID As String = CStr(LapReader.GetValue(LapReader.GetOrdinal("CarID")))
                        Dim driverID As String = CStr(LapReader.GetValue(LapReader.GetOrdinal("DriverID")))
                        Dim laptime As Double = LapReader.GetValue(LapReader.GetOrdinal("Laptime"))
                        Dim lapNumber As Integer = CInt(LapReader.GetValue(LapReader.GetOrdinal("LapNumber")))
                        Dim elapsedTime As Double = CDbl(LapReader.GetValue(LapReader.GetOrdinal("ElapsedTime")))
                        Dim timeOfDay As Double = CDbl(LapReader.GetValue(LapReader.GetOrdinal("TimeOfDay")))
                        Dim trackStatus As Integer = CInt(LapReader.GetValue(LapReader.GetOrdinal("TrackStatus")))
                        Dim inLap As Boolean = CBool(LapReader.GetValue(LapReader.GetOrdinal("InLap")))
                        Dim outLap As Boolean = CBool(LapReader.GetValue(LapReader.GetOrdinal("OutLap")))
                        Dim pit As Boolean = CBool(LapReader.GetValue(LapReader.GetOrdinal("Pit")))
                        Dim failsTracklimitsSoftlock As Boolean = False
                        ' A NULL TrackLimits column leaves the flag False; only a non-null value
                        ' is converted to Boolean.
                        If Not IsDBNull(LapReader.GetValue(LapReader.GetOrdinal("TrackLimits"))) Then
                            failsTracklimitsSoftlock = CBool(If(LapReader.GetValue(LapReader.GetOrdinal("TrackLimits")) Is Nothing, False, LapReader.GetValue(LapReader.GetOrdinal("TrackLimits"))))
                        End If
                        Dim lapIDStrNoGuid As String = CStr(LapReader.GetValue(LapReader.GetOrdinal("LapID")))
                        Dim lapID As Guid = Guid.Empty
                        ' If the LapID text is not a valid GUID, TryParse leaves lapID as
                        ' Guid.Empty and the lap is still added.
                        Guid.TryParse(lapIDStrNoGuid, lapID)
                        ' StintID goes through Guid.Parse instead, which throws FormatException on
                        ' non-GUID text and ends the whole read.
                        Dim stintID As Guid = Guid.Parse(LapReader.GetValue(LapReader.GetOrdinal("StintID")))
                        Dim stintNumber As Integer = CInt(LapReader.GetValue(LapReader.GetOrdinal("StintNumber")))
                        Dim startingLap As Integer = CInt(LapReader.GetValue(LapReader.GetOrdinal("StartingLap")))
                        Dim outLapPitStopTime As Double = CDbl(LapReader.GetValue(LapReader.GetOrdinal("OutLapPitStopTime")))
                        Dim enableCalcs As Boolean = CBool(LapReader.GetValue(LapReader.GetOrdinal("EnabledForCalculations")))
                        Dim powerMode As Integer = CInt(LapReader.GetValue(LapReader.GetOrdinal("PowerMode")))
                        Dim jokerLap As Boolean = CBool(LapReader.GetValue(LapReader.GetOrdinal("JokerLap")))

                        ' The tyre columns are never NULL at this point because the query wraps
                        ' each one in ifnull, so stints without a StintTyre row give '' and False
                        ' here.
                        Dim FLTyreID As String = CStr(LapReader.GetValue(LapReader.GetOrdinal("FLTyreId")))
                        Dim FLTyreType As String = CStr(LapReader.GetValue(LapReader.GetOrdinal("FLTyreType")))
                        Dim FLIsNew As Boolean = CBool(LapReader.GetValue(LapReader.GetOrdinal("FLIsNew")))
                        Dim FRTyreID As String = CStr(LapReader.GetValue(LapReader.GetOrdinal("FRTyreId")))
                        Dim FRTyreType As String = CStr(LapReader.GetValue(LapReader.GetOrdinal("FRTyreType")))
                        Dim FRIsNew As Boolean = CBool(LapReader.GetValue(LapReader.GetOrdinal("FRIsNew")))
                        Dim RLTyreID As String = CStr(LapReader.GetValue(LapReader.GetOrdinal("RLTyreId")))
                        Dim RLTyreType As String = CStr(LapReader.GetValue(LapReader.GetOrdinal("RLTyreType")))
                        Dim RLIsNew As Boolean = CBool(LapReader.GetValue(LapReader.GetOrdinal("RLIsNew")))
                        Dim RRTyreID As String = CStr(LapReader.GetValue(LapReader.GetOrdinal("RRTyreId")))
                        Dim RRTyreType As String = CStr(LapReader.GetValue(LapReader.GetOrdinal("RRTyreType")))
                        Dim RRIsNew As Boolean = CBool(LapReader.GetValue(LapReader.GetOrdinal("RRIsNew")))

                        Dim carList As List(Of LapDTO) = Nothing

                        ' The first row for a car creates and registers its list, and later rows
                        ' append to that same list, so each CarID key appears once.
                        If Not result.ContainsKey(carID) Then
                            carList = New List(Of LapDTO)
                            result.Add(carID, carList)
                        Else
                            carList = result(carID)
                        End If

                        ' Lap-in-stint is derived as lapNumber - startingLap + 1: lap 12 in a
                        ' stint whose StartingLap is 10 gives 3, and the stint's first lap gives
                        ' 1. The four -1 arguments are fixed values from this reader, not columns
                        ' of the query.
                        carList.Add(New LapDTO(lapID, aSessionID.ToString, carID, driverID, laptime, trackStatus, pit, -1, -1, elapsedTime, timeOfDay, lapNumber, -1, -1, inLap, outLap, stintID, enableCalcs, stintNumber, (lapNumber - startingLap + 1), outLapPitStopTime, powerMode, jokerLap, failsTracklimitsSoftlock, FLTyreID, FLTyreType, FLIsNew, FRTyreID, FRTyreType, FRIsNew, RLTyreID, RLTyreType, RLIsNew, RRTyreID, RRTyreType, RRIsNew))
                    End While
                End Using
            End Using

        End Using

        Return result
    End Function

    ''' <summary>
    ''' Returns sector times grouped by CarID, ordered within each car by lap ElapsedTime and then
    ''' SectorIndex, so a car's entries run lap by lap in sector order. Rows lacking a sector time
    ''' or any track-sector detail are skipped, so a car with no usable sectors gets no key at all.
    ''' </summary>
    Public Shared Function ReadSectorTable(aConnectionString As String, aSessionID As Guid) As Dictionary(Of String, List(Of LapSectorDTO))
        Dim result As New Dictionary(Of String, List(Of LapSectorDTO))

        Using con As New IxbeRenConnection(aConnectionString)
            con.Open()

            ' Both sector joins are LEFT JOINs, so laps with no LapSectorTable rows, or with a
            ' sector name the track's TrackSectorTable does not list, still come back, with NULL
            ' columns, and are filtered in the loop below.
            Dim sqlLaptable As String = "SELECT LapTable.CarID AS CarID, LapTable.DriverID AS DriverID, " _
                & "LapTable.LapNumber AS LapNumber, LapSectorTable.SectorExitTime AS SectorExitTime, " _
                & "LapSectorTable.SectorType AS SectorType, LapSectorTable.SectorTime AS SectorTime, " _
                & "TrackSectorTable.SectorName AS SectorName, TrackSectorTable.SectorIndex AS SectorIndex, " _
                & "LapTable.StintID AS StintID, TrackSectorTable.BlockBestOnInLap AS BlockBestOnInLap, " _
                & "TrackSectorTable.BlockBestOnOutLap AS BlockBestOnOutLap, LapTable.InLap AS InLap, " _
                & "LapTable.OutLap AS OutLap, LapTable.LapID AS LapID FROM LapTable " _
                & "JOIN SessionTable ON SessionTable.ID = LapTable.SessionID " _
                & "JOIN TrackTable ON SessionTable.TrackID = TrackTable.TrackID " _
                & "LEFT JOIN LapSectorTable ON LapTable.LapID = LapSectorTable.LapID " _
                & "LEFT JOIN TrackSectorTable ON (TrackTable.TrackID = TrackSectorTable.TrackID AND TrackSectorTable.SectorName = LapSectorTable.SectorName) " _
                & "WHERE LapTable.SessionID='" & aSessionID.ToString & "' " _
                & "ORDER BY LapTable.ElapsedTime, SectorIndex ASC"
            Using LapCommand As New IxbeRenCommand(sqlLaptable, con)
                Using LapReader As DbDataReader = LapCommand.ExecuteReader
                    While LapReader.Read
                        ' LapID is parsed strictly here, so a non-GUID LapID throws, unlike the
                        ' TryParse path in ReadLapTable.
                        Dim lapID As Guid = Guid.Parse(LapReader.GetValue(LapReader.GetOrdinal("LapID")))
                        Dim carID As String = CStr(LapReader.GetValue(LapReader.GetOrdinal("CarID")))
                        Dim driverID As String = CStr(LapReader.GetValue(LapReader.GetOrdinal("DriverID")))
                        Dim lapNumber As Integer = CInt(LapReader.GetValue(LapReader.GetOrdinal("LapNumber")))
                        ' Double.MaxValue is never used as a result: TryParse overwrites it, and a
                        ' row whose SectorTime is NULL or not numeric is skipped.
                        Dim sectorTime As Double = Double.MaxValue
                        Dim sectorTimeVal As Object = LapReader.GetValue(LapReader.GetOrdinal("SectorTime"))
                        If (Not IsDBNull(sectorTimeVal)) AndAlso Double.TryParse(sectorTimeVal.ToString, sectorTime) Then
                            Dim sectorName As Object = LapReader.GetValue(LapReader.GetOrdinal("SectorName"))
                            Dim sectorIndexStr As Object = LapReader.GetValue(LapReader.GetOrdinal("SectorIndex"))
                            Dim sectorType As Object = LapReader.GetValue(LapReader.GetOrdinal("SectorType"))
                            Dim stintIDStr As Object = LapReader.GetValue(LapReader.GetOrdinal("StintID"))
                            Dim inLap As Object = LapReader.GetValue(LapReader.GetOrdinal("InLap"))
                            Dim outLap As Object = LapReader.GetValue(LapReader.GetOrdinal("OutLap"))
                            Dim blockBestInLap As Object = LapReader.GetValue(LapReader.GetOrdinal("BlockBestOnInLap"))
                            Dim blockBestOutLap As Object = LapReader.GetValue(LapReader.GetOrdinal("BlockBestOnOutLap"))

                            ' Every remaining field must be non-NULL; a NULL in any of them, such
                            ' as the TrackSectorTable columns when the sector name found no match,
                            ' drops the row without error.
                            If (Not IsDBNull(sectorName)) AndAlso (Not IsDBNull(sectorIndexStr)) AndAlso (Not IsDBNull(sectorType)) _
                                    AndAlso (Not IsDBNull(stintIDStr)) AndAlso (Not IsDBNull(inLap)) AndAlso (Not IsDBNull(outLap)) _
                                    AndAlso (Not IsDBNull(blockBestInLap)) AndAlso (Not IsDBNull(blockBestOutLap)) Then
                                Dim variableSectorName As String = CStr(sectorName)
                                ' SectorIndex is passed on in its string form; numeric ordering
                                ' has already been applied by the query's ORDER BY.
                                Dim variableSectorIndexStr As String = CStr(sectorIndexStr)

                                Dim variableSectorType As Integer = CInt(sectorType)
                                Dim stintID As Guid = Guid.Parse(stintIDStr)
                                Dim variableInLap As Boolean = CBool(inLap)
                                Dim variableOutLap As Boolean = CBool(outLap)
                                Dim variableBlockBestOnInLap As Boolean = CBool(blockBestInLap)
                                Dim variableBlockBestOnOutLap As Boolean = CBool(blockBestOutLap)
                                Dim lapSectorList As List(Of LapSectorDTO) = Nothing

                                ' This uses the same per-car grouping as ReadLapTable: one list
                                ' per CarID, created the first time that car appears.
                                If Not result.ContainsKey(carID) Then
                                    lapSectorList = New List(Of LapSectorDTO)
                                    result.Add(carID, lapSectorList)
                                Else
                                    lapSectorList = result(carID)
                                End If

                                lapSectorList.Add(New LapSectorDTO(lapID, lapNumber, sectorTime, carID, driverID, variableSectorIndexStr, variableSectorName, variableSectorType, stintID, variableInLap, variableOutLap, variableBlockBestOnInLap, variableBlockBestOnOutLap))
                            End If
                        End If
                    End While
                End Using
            End Using
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Returns speed-trap readings grouped by CarID, with each car's list ordered by LapNumber and
    ''' then SectorIndex.
    ''' </summary>
    Public Shared Function ReadSpeedTrapTable(aConnectionString As String, aSessionID As Guid) As Dictionary(Of String, List(Of LapSpeedTrapDTO))
        Dim result As New Dictionary(Of String, List(Of LapSpeedTrapDTO))

        Using con As New IxbeRenConnection(aConnectionString)
            con.Open()

            ' All joins are inner joins, so the only rows returned are laps that have a Stint row
            ' and a SpeedTrapTable row whose SpeedTrapName matches a sector name of the session's
            ' track.
            Dim sqlLaptable As String = "SELECT LapTable.CarID AS CarID, LapTable.DriverID AS DriverID, " _
                & "LapTable.LapNumber AS LapNumber, SpeedTrapTable.Speed AS Speed, " _
                & "TrackSectorTable.SectorName AS SectorName, TrackSectorTable.SectorIndex AS SectorIndex, " _
                & "LapTable.LapID AS LapID FROM LapTable JOIN SpeedTrapTable ON LapTable.LapID = SpeedTrapTable.LapID " _
                & "JOIN Stint ON Stint.StintID = LapTable.StintID " _
                & "JOIN SessionTable ON SessionTable.ID = LapTable.SessionID " _
                & "JOIN TrackTable ON SessionTable.TrackID = TrackTable.TrackID " _
                & "JOIN TrackSectorTable ON (TrackTable.TrackID = TrackSectorTable.TrackID AND TrackSectorTable.SectorName = SpeedTrapTable.SpeedTrapName) " _
                & "WHERE LapTable.SessionID='" & aSessionID.ToString & "' " _
                & "ORDER BY LapTable.LapNumber ASC, TrackSectorTable.SectorIndex ASC"
            Using LapCommand As New IxbeRenCommand(sqlLaptable, con)
                Using LapReader As DbDataReader = LapCommand.ExecuteReader
                    While LapReader.Read
                        Dim lapID As Guid = Guid.Parse(LapReader.GetValue(LapReader.GetOrdinal("LapID")))
                        Dim carID As String = CStr(LapReader.GetValue(LapReader.GetOrdinal("CarID")))
                        Dim driverID As String = CStr(LapReader.GetValue(LapReader.GetOrdinal("DriverID")))
                        Dim lapNumber As Integer = CInt(LapReader.GetValue(LapReader.GetOrdinal("LapNumber")))
                        Dim speed As Double = CDbl(LapReader.GetValue(LapReader.GetOrdinal("Speed")))
                        Dim sectorName As String = CStr(LapReader.GetValue(LapReader.GetOrdinal("SectorName")))
                        Dim sectorIndexStr As String = CStr(LapReader.GetValue(LapReader.GetOrdinal("SectorIndex")))

                        Dim lapSpeedTrapList As List(Of LapSpeedTrapDTO) = Nothing

                        If Not result.ContainsKey(carID) Then
                            lapSpeedTrapList = New List(Of LapSpeedTrapDTO)
                            result.Add(carID, lapSpeedTrapList)
                        Else
                            lapSpeedTrapList = result(carID)
                        End If

                        lapSpeedTrapList.Add(New LapSpeedTrapDTO(lapID, lapNumber, speed, carID, driverID, sectorIndexStr, sectorName))
                    End While
                End Using
            End Using
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Returns tag values as LapID mapped to (TagTypeID mapped to Value). Because of the inner
    ''' join, laps without tags get no entry, and no ORDER BY is used because the result is keyed
    ''' rather than listed.
    ''' </summary>
    Public Shared Function ReadLapNumericTagTable(aConnectionString As String, aSessionID As Guid) As Dictionary(Of Guid, Dictionary(Of Guid, Double))
        Dim result As New Dictionary(Of Guid, Dictionary(Of Guid, Double))

        Using con As New IxbeRenConnection(aConnectionString)
            con.Open()

            Dim sqlLaptable As String = "SELECT LapTable.LapID AS LapID, LapNumericTags.TagTypeID AS TagTypeID, " _
                & "LapNumericTags.Value AS Value FROM LapTable " _
                & "INNER JOIN LapNumericTags ON LapTable.LapID = LapNumericTags.LapID " _
                & "WHERE LapTable.SessionID='" & aSessionID.ToString & "'"
            Using LapCommand As New IxbeRenCommand(sqlLaptable, con)
                Using LapReader As DbDataReader = LapCommand.ExecuteReader
                    While LapReader.Read
                        Dim lapID As Guid = Guid.Parse(LapReader.GetValue(LapReader.GetOrdinal("LapID")))
                        Dim tagID As Guid = Guid.Parse(LapReader.GetValue(LapReader.GetOrdinal("TagTypeID")))
                        Dim tagValue As Double = CDbl(LapReader.GetValue(LapReader.GetOrdinal("Value")))

                        Dim lapTagList As Dictionary(Of Guid, Double) = Nothing

                        If Not result.ContainsKey(lapID) Then
                            lapTagList = New Dictionary(Of Guid, Double)
                            result.Add(lapID, lapTagList)
                        Else
                            lapTagList = result(lapID)
                        End If

                        ' Assigning through the indexer instead of calling Add means a repeated
                        ' TagTypeID for one lap overwrites the earlier value rather than throwing:
                        ' rows of 1.5 and then 2.0 for the same tag keep 2.0.
                        lapTagList(tagID) = tagValue
                    End While
                End Using
            End Using
        End Using

        Return result
    End Function

    ''' <summary>
    ''' Returns the session's TLWsTable rows as one flat list in ascending SessionTime order, not
    ''' grouped by car; NULL columns are replaced by the helper defaults below.
    ''' </summary>
    Public Shared Function ReadTLWTable(aConnectionString As String, aSessionID As Guid) As List(Of TLWDTO)
        Dim result As New List(Of TLWDTO)

        Using con As New IxbeRenConnection(aConnectionString)
            con.Open()

            Dim sqlTLWTable As String = "SELECT CarID, LapNumber, SessionTime, DayTime, WarningType, Location " _
                                        & "FROM TLWsTable " _
                                        & "WHERE SessionID='" & aSessionID.ToString & "' " _
                                        & "ORDER BY SessionTime ASC"
            Using LapCommand As New IxbeRenCommand(sqlTLWTable, con)
                Using LapReader As DbDataReader = LapCommand.ExecuteReader
                    While LapReader.Read
                        Dim carID As String = ReadString(LapReader, "CarID")
                        ' LapNumber is read through ReadDouble with a default of 0 and narrowed to
                        ' Integer by implicit conversion, which rounds to the nearest integer with
                        ' ties to even, so 4.5 becomes 4.
                        Dim lapNumber As Integer = ReadDouble(LapReader, "LapNumber", 0)
                        ' A NULL SessionTime or DayTime becomes -1, which keeps it distinct from a
                        ' stored 0.
                        Dim sessionTime As Double = ReadDouble(LapReader, "SessionTime", -1)
                        Dim dayTime As Double = ReadDouble(LapReader, "DayTime", -1)
                        Dim warningType As String = ReadString(LapReader, "WarningType")
                        Dim location As String = ReadString(LapReader, "Location")
                        result.Add(New TLWDTO(carID, lapNumber, sessionTime, dayTime, warningType, location))
                    End While
                End Using
            End Using
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Returns the column as a String, or '' when the value is DBNull or Nothing; the
    ''' Object-to-String conversion happens implicitly on return.
    ''' </summary>
    Private Shared Function ReadString(ByVal aReader As DbDataReader, ByVal aColumnName As String) As String
        Dim tempVal = aReader.GetValue(aReader.GetOrdinal(aColumnName))
        If (Not IsDBNull(tempVal)) AndAlso (Not tempVal Is Nothing) Then
            Return tempVal
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Returns the column converted to Double, or aDefault when the value is DBNull or Nothing; a
    ''' non-numeric value makes the implicit conversion on return throw InvalidCastException.
    ''' </summary>
    Private Shared Function ReadDouble(ByVal aReader As DbDataReader, ByVal aColumnName As String, ByVal aDefault As Double) As Double
        Dim tempVal = aReader.GetValue(aReader.GetOrdinal(aColumnName))
        If (Not IsDBNull(tempVal)) AndAlso (Not tempVal Is Nothing) Then
            Return tempVal
        End If
        Return aDefault
    End Function

End Class



''' <summary>
''' Plain holder for one TLWsTable row as built by ReadTLWTable, with every field readable and
''' settable after construction.
''' </summary>
Public Class TLWDTO

    Private _CarID As String

    Public Property CarID As String
        Get
            Return _CarID
        End Get
        Set(value As String)
            _CarID = value
        End Set
    End Property

    Private _LapNumber As Integer

    Public Property LapNumber As Integer
        Get
            Return _LapNumber
        End Get
        Set(value As Integer)
            _LapNumber = value
        End Set
    End Property

    Private _SessionTime As Double

    Public Property SessionTime As Double
        Get
            Return _SessionTime
        End Get
        Set(value As Double)
            _SessionTime = value
        End Set
    End Property

    Private _DayTime As Double

    Public Property DayTime As Double
        Get
            Return _DayTime
        End Get
        Set(value As Double)
            _DayTime = value
        End Set
    End Property

    Private _WarningType As String

    Public Property WarningType As String
        Get
            Return _WarningType
        End Get
        Set(value As String)
            _WarningType = value
        End Set
    End Property

    Private _Location As String

    Public Property Location As String
        Get
            Return _Location
        End Get
        Set(value As String)
            _Location = value
        End Set
    End Property

    ''' <summary>
    ''' Sets every property in one call without validation, so the defaults ReadTLWTable supplies
    ''' ('' for text, 0 for lap, -1 for times) arrive unchanged.
    ''' </summary>
    Public Sub New(ByVal aCarID As String, ByVal aLapNumber As Integer, ByVal aSessionTime As Double, ByVal aDayTime As Double, ByVal aWarningType As String, ByVal aLocation As String)
        CarID = aCarID
        LapNumber = aLapNumber
        SessionTime = aSessionTime
        DayTime = aDayTime
        WarningType = aWarningType
        Location = aLocation
    End Sub

End Class
