' Builds module-wide lookup tables for raising-average graphs, keyed by a graph-type id: display
' name to id and back, plus per id the database column, value type, table expression, extra filter
' column/value pairs, sort direction and in/out-lap exclusion flags. Lap Time is the only fixed
' entry, with id 0. AddSectorsToRaisingAverageGraphOptions clears everything, re-adds Lap Time,
' then appends ids for track sectors, top-speed sectors, speed traps and non-track sectors. Every
' table is filled with Dictionary.Add, so any duplicate id or name throws ArgumentException
' partway through a rebuild.
Imports System.ComponentModel

Public Module RaisingAverageGraphTypeModule
    ''' <summary>
    ''' Base offset for sector ids: the first track sector gets 13 + 0 + 1 = 14, the second 15, and
    ''' so on.
    ''' </summary>
    Public Const NUMBER_OF_RAISING_AVERAGE_GRAPH_TYPES As Integer = 13
    ''' <summary>
    ''' Declares only Laptime (value 0); all other ids are integers computed at run time and stored
    ''' under these enum-typed keys through implicit conversion.
    ''' </summary>
    Public Enum RaisingAverageGraphTypes
        Laptime
    End Enum

    Public RaisingAverageGraphDictionary As New Dictionary(Of String, RaisingAverageGraphTypes)
    Public RaisingAverageGraphDictionary_GraphType_To_String As New Dictionary(Of RaisingAverageGraphTypes, String)
    Public RaisingAverageGraphEnumerationToDatabaseColumn As New Dictionary(Of RaisingAverageGraphTypes, String)
    Public RaisingAverageGraphEnumerationToDatabaseColumnType As New Dictionary(Of RaisingAverageGraphTypes, Type)
    ''' <summary>
    ''' This table and the ones below are keyed by plain Integer, so Lap Time appears here under 0
    ''' rather than under the enum member.
    ''' </summary>
    Public RaisingAverageGraphEnumerationToDatabaseTable As New Dictionary(Of Integer, String)
    Public RaisingAverageGraphEnumerationToAdditionalSubjectID As New Dictionary(Of Integer, String())
    Public RaisingAverageGraphEnumerationToAdditionalSubjectIDColumn As New Dictionary(Of Integer, String())
    Public RaisingAverageGraphEnumerationToDirection As New Dictionary(Of Integer, ListSortDirection)
    Public RaisingAverageGraphEnumerationToExcludeInOutlap As New Dictionary(Of Integer, Boolean)
    Public RaisingAverageGraphEnumerationToExcludeInInlap As New Dictionary(Of Integer, Boolean)


    ''' <summary>
    ''' These start indices stay at -1 until a rebuild sees the matching kind of sector. Clearing
    ''' the dictionaries does not reset them, so a value from an earlier rebuild persists.
    ''' </summary>
    Public RAISING_AVERAGE_SPEED_SECTOR_ARRAY_START_INDEX As Integer = -1
    Public RAISING_AVERAGE_SPEED_TRAP_SECTOR_ARRAY_START_INDEX As Integer = -1
    Public RAISING_AVERAGE_NON_TRACK_SECTOR_ARRAY_START_INDEX As Integer = -1

    ''' <summary>
    ''' Only populates the tables, so calling it twice without clearing first throws on the
    ''' duplicate "Lap Time" key.
    ''' </summary>
    Public Sub InitialiseRaisingAverageGraphTypeModule()
        PopulateRaisingAverageGraphingDictionary()
    End Sub

    ''' <summary>
    ''' Registers Lap Time as a LapTable column sorted ascending. It adds no in-lap or out-lap
    ''' exclusion flags; only track sectors get those.
    ''' </summary>
    Public Sub PopulateRaisingAverageGraphingDictionary()
        RaisingAverageGraphDictionary.Add("Lap Time", RaisingAverageGraphTypes.Laptime)

        RaisingAverageGraphDictionary_GraphType_To_String.Add(RaisingAverageGraphTypes.Laptime, "Lap Time")

        RaisingAverageGraphEnumerationToDatabaseColumn.Add(RaisingAverageGraphTypes.Laptime, "Laptime")

        RaisingAverageGraphEnumerationToDatabaseColumnType.Add(RaisingAverageGraphTypes.Laptime, GetType(Double))

        RaisingAverageGraphEnumerationToDatabaseTable.Add(0, "LapTable")

        ' Empty arrays mean Lap Time needs no extra filter column beyond the lap itself.
        RaisingAverageGraphEnumerationToAdditionalSubjectID.Add(0, {})

        RaisingAverageGraphEnumerationToAdditionalSubjectIDColumn.Add(0, {})

        RaisingAverageGraphEnumerationToDirection.Add(0, ListSortDirection.Ascending)

    End Sub


    ''' <summary>
    ''' Empties all ten dictionaries, but leaves the three start-index fields untouched.
    ''' </summary>
    Public Sub ClearRaisingAverageGraphingDictionaries()
        RaisingAverageGraphDictionary.Clear()
        RaisingAverageGraphDictionary_GraphType_To_String.Clear()
        RaisingAverageGraphEnumerationToDatabaseColumn.Clear()
        RaisingAverageGraphEnumerationToExcludeInInlap.Clear()
        RaisingAverageGraphEnumerationToExcludeInOutlap.Clear()
        RaisingAverageGraphEnumerationToDatabaseColumnType.Clear()
        RaisingAverageGraphEnumerationToDatabaseTable.Clear()
        RaisingAverageGraphEnumerationToAdditionalSubjectID.Clear()
        RaisingAverageGraphEnumerationToAdditionalSubjectIDColumn.Clear()
        RaisingAverageGraphEnumerationToDirection.Clear()
    End Sub

    ''' <summary>
    ''' aSectorInfoList must not be Nothing, since its Count is read directly; the other two lists
    ''' may be Nothing or empty and are then skipped.
    ''' </summary>
    Public Sub AddSectorsToRaisingAverageGraphOptions(aSectorInfoList As List(Of SectorTimeInfo), aSpeedTrapList As List(Of SpeedTrapResultsInfo), aNonTrackSectorInfoList As List(Of SectorTimeInfo))
        ' Clearing must come before re-initialising; otherwise re-adding Lap Time or any sector id
        ' left over from a previous call would throw.
        ClearRaisingAverageGraphingDictionaries()
        InitialiseRaisingAverageGraphTypeModule()
        For i = 0 To aSectorInfoList.Count - 1
            ' Track sector i gets id 14 + i, and that id is used identically across every table
            ' below.
            RaisingAverageGraphDictionary.Add(aSectorInfoList(i).SectorName, NUMBER_OF_RAISING_AVERAGE_GRAPH_TYPES + i + 1)
            RaisingAverageGraphDictionary_GraphType_To_String.Add(NUMBER_OF_RAISING_AVERAGE_GRAPH_TYPES + i + 1, aSectorInfoList(i).SectorName)
            RaisingAverageGraphEnumerationToDatabaseColumn.Add(NUMBER_OF_RAISING_AVERAGE_GRAPH_TYPES + i + 1, "SectorTime")
            RaisingAverageGraphEnumerationToDatabaseColumnType.Add(NUMBER_OF_RAISING_AVERAGE_GRAPH_TYPES + i + 1, GetType(Double))
            ' Sector-level values live in LapSectorTable, so the source is a join on LapID rather
            ' than LapTable alone.
            RaisingAverageGraphEnumerationToDatabaseTable.Add(NUMBER_OF_RAISING_AVERAGE_GRAPH_TYPES + i + 1, "LapTable INNER JOIN LapSectorTable ON LapTable.LapID = LapSectorTable.LapID")
            ' The two filter arrays line up by position: this one holds the column name
            ' SectorName, and the next holds the value to match, here the sector's own name.
            RaisingAverageGraphEnumerationToAdditionalSubjectID.Add(NUMBER_OF_RAISING_AVERAGE_GRAPH_TYPES + i + 1, {"SectorName"})
            RaisingAverageGraphEnumerationToAdditionalSubjectIDColumn.Add(NUMBER_OF_RAISING_AVERAGE_GRAPH_TYPES + i + 1, {aSectorInfoList(i).SectorName})
            RaisingAverageGraphEnumerationToDirection.Add(NUMBER_OF_RAISING_AVERAGE_GRAPH_TYPES + i + 1, ListSortDirection.Ascending)
            ' Only track sectors record whether their best value is blocked on in-laps or
            ' out-laps; top-speed, speed-trap and non-track entries add nothing to these two
            ' tables.
            RaisingAverageGraphEnumerationToExcludeInInlap.Add(NUMBER_OF_RAISING_AVERAGE_GRAPH_TYPES + i + 1, aSectorInfoList(i).BlockBestOnInLap)
            RaisingAverageGraphEnumerationToExcludeInOutlap.Add(NUMBER_OF_RAISING_AVERAGE_GRAPH_TYPES + i + 1, aSectorInfoList(i).BlockBestOnOutLap)
        Next

        ' Ensures the shared speed-sector start index is fetched only once, when the first
        ' top-speed sector is met.
        Dim INT_SpeedSectorPassed As Boolean = False

        For i = 0 To aSectorInfoList.Count - 1
            If aSectorInfoList(i).TopSpeedSector Then
                If INT_SpeedSectorPassed = False Then
                    RAISING_AVERAGE_SPEED_SECTOR_ARRAY_START_INDEX = BasicGraphTypeModule.GetInstance().SPEED_SECTOR_ARRAY_START_INDEX
                    INT_SpeedSectorPassed = True
                End If
                ' The id is the shared start index plus the sector's position among top-speed
                ' sectors as returned by GetTopSpeedIndex. For example, a start index of 40 with
                ' position 2 gives id 42. The lookup is keyed by TopSpeedSectorName, which must
                ' differ from every name already added.
                RaisingAverageGraphDictionary.Add(aSectorInfoList(i).TopSpeedSectorName, RAISING_AVERAGE_SPEED_SECTOR_ARRAY_START_INDEX + SectorTimeInfo.GetTopSpeedIndex(aSectorInfoList, aSectorInfoList(i).SectorName))
                RaisingAverageGraphDictionary_GraphType_To_String.Add(RAISING_AVERAGE_SPEED_SECTOR_ARRAY_START_INDEX + SectorTimeInfo.GetTopSpeedIndex(aSectorInfoList, aSectorInfoList(i).SectorName), aSectorInfoList(i).TopSpeedSectorName)
                RaisingAverageGraphEnumerationToDatabaseColumn.Add(RAISING_AVERAGE_SPEED_SECTOR_ARRAY_START_INDEX + SectorTimeInfo.GetTopSpeedIndex(aSectorInfoList, aSectorInfoList(i).SectorName), "SectorSpeed")
                RaisingAverageGraphEnumerationToDatabaseColumnType.Add(RAISING_AVERAGE_SPEED_SECTOR_ARRAY_START_INDEX + SectorTimeInfo.GetTopSpeedIndex(aSectorInfoList, aSectorInfoList(i).SectorName), GetType(Double))
                RaisingAverageGraphEnumerationToDatabaseTable.Add(RAISING_AVERAGE_SPEED_SECTOR_ARRAY_START_INDEX + SectorTimeInfo.GetTopSpeedIndex(aSectorInfoList, aSectorInfoList(i).SectorName), "LapTable INNER JOIN LapSectorTable ON LapTable.LapID = LapSectorTable.LapID")
                RaisingAverageGraphEnumerationToAdditionalSubjectID.Add(RAISING_AVERAGE_SPEED_SECTOR_ARRAY_START_INDEX + SectorTimeInfo.GetTopSpeedIndex(aSectorInfoList, aSectorInfoList(i).SectorName), {"SectorName"})
                RaisingAverageGraphEnumerationToAdditionalSubjectIDColumn.Add(RAISING_AVERAGE_SPEED_SECTOR_ARRAY_START_INDEX + SectorTimeInfo.GetTopSpeedIndex(aSectorInfoList, aSectorInfoList(i).SectorName), {aSectorInfoList(i).SectorName})
                ' Speeds sort descending so the highest value ranks first, whereas times sort
                ' ascending.
                RaisingAverageGraphEnumerationToDirection.Add(RAISING_AVERAGE_SPEED_SECTOR_ARRAY_START_INDEX + SectorTimeInfo.GetTopSpeedIndex(aSectorInfoList, aSectorInfoList(i).SectorName), ListSortDirection.Descending)
            End If
        Next


        If aSpeedTrapList IsNot Nothing AndAlso aSpeedTrapList.Count > 0 Then
            ' Speed-trap ids run consecutively from the shared start index: a start of 60 gives
            ' 60, 61, 62 for three traps.
            RAISING_AVERAGE_SPEED_TRAP_SECTOR_ARRAY_START_INDEX = BasicGraphTypeModule.GetInstance.SPEED_TRAP_ARRAY_START_INDEX
            For i = 0 To aSpeedTrapList.Count - 1
                RaisingAverageGraphDictionary.Add(aSpeedTrapList(i).SpeedTrapName, RAISING_AVERAGE_SPEED_TRAP_SECTOR_ARRAY_START_INDEX + i)
                RaisingAverageGraphDictionary_GraphType_To_String.Add(RAISING_AVERAGE_SPEED_TRAP_SECTOR_ARRAY_START_INDEX + i, aSpeedTrapList(i).SpeedTrapName)
                RaisingAverageGraphEnumerationToDatabaseColumn.Add(RAISING_AVERAGE_SPEED_TRAP_SECTOR_ARRAY_START_INDEX + i, "SectorSpeed")
                RaisingAverageGraphEnumerationToDatabaseColumnType.Add(RAISING_AVERAGE_SPEED_TRAP_SECTOR_ARRAY_START_INDEX + i, GetType(Double))
                RaisingAverageGraphEnumerationToDatabaseTable.Add(RAISING_AVERAGE_SPEED_TRAP_SECTOR_ARRAY_START_INDEX + i, "LapTable INNER JOIN LapSectorTable ON LapTable.LapID = LapSectorTable.LapID")
                RaisingAverageGraphEnumerationToAdditionalSubjectID.Add(RAISING_AVERAGE_SPEED_TRAP_SECTOR_ARRAY_START_INDEX + i, {"SectorName"})
                ' The trap's own name is used as the SectorName value to filter LapSectorTable.
                RaisingAverageGraphEnumerationToAdditionalSubjectIDColumn.Add(RAISING_AVERAGE_SPEED_TRAP_SECTOR_ARRAY_START_INDEX + i, {aSpeedTrapList(i).SpeedTrapName})
                RaisingAverageGraphEnumerationToDirection.Add(RAISING_AVERAGE_SPEED_TRAP_SECTOR_ARRAY_START_INDEX + i, ListSortDirection.Descending)
            Next
        End If


        If aNonTrackSectorInfoList IsNot Nothing AndAlso aNonTrackSectorInfoList.Count > 0 Then
            ' Non-track sectors follow the same pattern, with ids counted from their own shared
            ' start index.
            RAISING_AVERAGE_NON_TRACK_SECTOR_ARRAY_START_INDEX = BasicGraphTypeModule.GetInstance.NON_TRACK_SECTOR_ARRAY_START_INDEX
            For i = 0 To aNonTrackSectorInfoList.Count - 1
                RaisingAverageGraphDictionary.Add(aNonTrackSectorInfoList(i).SectorName, RAISING_AVERAGE_NON_TRACK_SECTOR_ARRAY_START_INDEX + i)
                RaisingAverageGraphDictionary_GraphType_To_String.Add(RAISING_AVERAGE_NON_TRACK_SECTOR_ARRAY_START_INDEX + i, aNonTrackSectorInfoList(i).SectorName)
                RaisingAverageGraphEnumerationToDatabaseColumn.Add(RAISING_AVERAGE_NON_TRACK_SECTOR_ARRAY_START_INDEX + i, "SectorTime")
                RaisingAverageGraphEnumerationToDatabaseColumnType.Add(RAISING_AVERAGE_NON_TRACK_SECTOR_ARRAY_START_INDEX + i, GetType(Double))
                RaisingAverageGraphEnumerationToDatabaseTable.Add(RAISING_AVERAGE_NON_TRACK_SECTOR_ARRAY_START_INDEX + i, "LapTable INNER JOIN LapSectorTable ON LapTable.LapID = LapSectorTable.LapID")
                RaisingAverageGraphEnumerationToAdditionalSubjectID.Add(RAISING_AVERAGE_NON_TRACK_SECTOR_ARRAY_START_INDEX + i, {"SectorName"})
                RaisingAverageGraphEnumerationToAdditionalSubjectIDColumn.Add(RAISING_AVERAGE_NON_TRACK_SECTOR_ARRAY_START_INDEX + i, {aNonTrackSectorInfoList(i).SectorName})
                ' These are times, so the smallest value ranks first.
                RaisingAverageGraphEnumerationToDirection.Add(RAISING_AVERAGE_NON_TRACK_SECTOR_ARRAY_START_INDEX + i, ListSortDirection.Ascending)
            Next
        End If
    End Sub
End Module
