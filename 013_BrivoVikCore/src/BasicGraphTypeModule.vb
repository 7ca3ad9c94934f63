''' <summary>
''' Builds and holds, as one shared instance, the lookup tables that turn a graph choice into
''' everything needed to query and show it: display name to enum value and back, database column and
''' its .NET type, FROM-clause text, extra WHERE conditions and a tooltip number format. The private
''' constructor fills the tables with the 14 fixed lap and stint choices.
''' AddSectorsToBasicGraphOptions wipes and refills them, then appends track-sector, top-speed,
''' speed-trap and non-track-sector entries, each with an unnamed BasicGraphTypes value above
''' ActualAverage. All seven dictionaries share the same keys, and the *_START_INDEX fields record
''' where each appended block begins. Dictionary.Add throws on a repeated key, so the tables must be
''' cleared before they are filled again.
''' </summary>
Public Class BasicGraphTypeModule
    ''' <summary>
    ''' Values run from Laptime = 0 to ActualAverage = 13 in declaration order, and 9 to 13 are the
    ''' stint choices. Sector-based choices reuse this type with values above 13 that have no member
    ''' name, since CType accepts any Integer.
    ''' </summary>
    Public Enum BasicGraphTypes
        Laptime
        LapNumber
        ElapsedTime
        GapToClassLeader
        GapToLeader
        NumberOfCarsPassed
        NumberOfCarsPassedBy
        Position
        ClassPosition
        StintNumber
        NumberOfLaps
        Degradation
        SanitizedAverage
        ActualAverage
    End Enum

    ''' <summary>
    ''' Equals the value of ActualAverage (13), not the member count of 14, so
    ''' NUMBER_OF_BASIC_GRAPH_TYPES + i + 1 gives the first sector the value 14, right after the
    ''' last member. If a member is added to the enum without raising this constant, sector values
    ''' collide with that member.
    ''' </summary>
    Public Const NUMBER_OF_BASIC_GRAPH_TYPES As Integer = 13

    ''' <summary>
    ''' Display name to graph type. Its Count also serves as the next free value when speed traps
    ''' and non-track sectors are appended. That holds only while the values used so far are 0 to
    ''' Count - 1 with no gaps.
    ''' </summary>
    Public BasicGraphDictionary As New Dictionary(Of String, BasicGraphTypes)
    ''' <summary>
    ''' Inverse of BasicGraphDictionary, so each pair of strings in the two dictionaries must match
    ''' exactly.
    ''' </summary>
    Public BasicGraphDictionary_GraphType_To_String As New Dictionary(Of BasicGraphTypes, String)
    ''' <summary>
    ''' Column name per graph type. Every sector time reads SectorTime and every speed reads
    ''' SectorSpeed, and the matching WHERE entry picks out which sector's row.
    ''' </summary>
    Public BasicGraphEnumerationToDatabaseColumn As New Dictionary(Of BasicGraphTypes, String)
    ''' <summary>
    ''' .NET type of the column's values: Double for times, averages, degradation and speeds, and
    ''' Integer for lap, stint, car counts and positions.
    ''' </summary>
    Public BasicGraphEnumerationToDatabaseColumnType As New Dictionary(Of BasicGraphTypes, Type)
    ''' <summary>
    ''' FROM-clause text per graph type. It is keyed by Integer rather than BasicGraphTypes, so enum
    ''' values widen into the key on Add, and callers must look it up with the numeric value.
    ''' </summary>
    Public BasicGraphEnumerationToDatabaseTable As New Dictionary(Of Integer, String)
    ''' <summary>
    ''' Extra WHERE conditions per graph type, also keyed by Integer. Built-in choices hold an empty
    ''' array, and each sector-based choice holds one condition that names its sector.
    ''' </summary>
    Public BasicGraphEnumerationToAdditionalWhereStatement As New Dictionary(Of Integer, String())
    ''' <summary>
    ''' Format strings for report tooltips. The three-section form is positive;negative;zero, so 1.5
    ''' shows as +1.500, -0.25 as -0.250 and 0 as 0.000.
    ''' </summary>
    Public BasicGraphDictionary_GraphType_To_ReportTooltipNumberFormat As New Dictionary(Of BasicGraphTypes, String)

    ''' <summary>
    ''' First enum value of each appended block, or -1 until AddSectorsToBasicGraphOptions sets it.
    ''' A block that is empty on a later call leaves its field at the value from the earlier call.
    ''' </summary>
    Public SPEED_SECTOR_ARRAY_START_INDEX As Integer = -1
    Public SPEED_TRAP_ARRAY_START_INDEX As Integer = -1
    Public NON_TRACK_SECTOR_ARRAY_START_INDEX As Integer = -1

    ''' <summary>
    ''' Inclusive range 9 to 13 (StintNumber through ActualAverage) of the stint choices. The end
    ''' follows NUMBER_OF_BASIC_GRAPH_TYPES, so the range stays right only while the stint members
    ''' come last in the enum.
    ''' </summary>
    Public START_INDEX_STINT_VARIABLES As Integer = 9
    Public END_INDEX_STINT_VARIABLES As Integer = NUMBER_OF_BASIC_GRAPH_TYPES


    ''' <summary>
    ''' The one shared instance, created on first use by GetInstance.
    ''' </summary>
    Private Shared myInstance As BasicGraphTypeModule


    ''' <summary>
    ''' Private, so instances come only from GetInstance. It fills the fixed tables, so the instance
    ''' is usable as soon as it is returned.
    ''' </summary>
    Private Sub New()
        InitialiseBasicGraphTypeModule()
    End Sub

    ''' <summary>
    ''' Creates the instance on the first call and returns that same object afterwards. Entries
    ''' appended by AddSectorsToBasicGraphOptions are therefore seen by every caller.
    ''' </summary>
    Public Shared Function GetInstance() As BasicGraphTypeModule
        If myInstance Is Nothing Then
            myInstance = New BasicGraphTypeModule
        End If
        Return myInstance
    End Function

    ''' <summary>
    ''' Only fills the tables. Running it on tables that already hold the fixed entries makes
    ''' Dictionary.Add throw ArgumentException for a duplicate key, so
    ''' ClearBasicGraphingDictionaries must run first.
    ''' </summary>
    Public Sub InitialiseBasicGraphTypeModule()
        PopulateBasicGraphingDictionary()
    End Sub

    ''' <summary>
    ''' Adds the 14 fixed choices to each table, one table after another.
    ''' </summary>
    Public Sub PopulateBasicGraphingDictionary()

        'main items
        BasicGraphDictionary.Add("Lap Time", BasicGraphTypeModule.BasicGraphTypes.Laptime)
        BasicGraphDictionary.Add("Lap Number", BasicGraphTypeModule.BasicGraphTypes.LapNumber)
        BasicGraphDictionary.Add("Elapsed Time", BasicGraphTypeModule.BasicGraphTypes.ElapsedTime)
        BasicGraphDictionary.Add("Number Of Cars Passed", BasicGraphTypeModule.BasicGraphTypes.NumberOfCarsPassed)
        BasicGraphDictionary.Add("Number Of Cars Passed By", BasicGraphTypeModule.BasicGraphTypes.NumberOfCarsPassedBy)
        BasicGraphDictionary.Add("Gap To Class Leader", BasicGraphTypeModule.BasicGraphTypes.GapToClassLeader)
        BasicGraphDictionary.Add("Gap To Leader", BasicGraphTypeModule.BasicGraphTypes.GapToLeader)
        BasicGraphDictionary.Add("Position", BasicGraphTypeModule.BasicGraphTypes.Position)
        BasicGraphDictionary.Add("Class Position", BasicGraphTypeModule.BasicGraphTypes.ClassPosition)


        'stint specific items
        BasicGraphDictionary.Add("Stint Number", BasicGraphTypeModule.BasicGraphTypes.StintNumber)
        BasicGraphDictionary.Add("Number of Laps in Stint", BasicGraphTypeModule.BasicGraphTypes.NumberOfLaps)
        BasicGraphDictionary.Add("Laptime Degradation", BasicGraphTypeModule.BasicGraphTypes.Degradation)
        BasicGraphDictionary.Add("Sanitized Average Laptime", BasicGraphTypeModule.BasicGraphTypes.SanitizedAverage)
        BasicGraphDictionary.Add("Average Laptime", BasicGraphTypeModule.BasicGraphTypes.ActualAverage)

        'once you have added the graph selection to the basicGraphingDictionary, add it here
        BasicGraphDictionary_GraphType_To_String.Add(BasicGraphTypeModule.BasicGraphTypes.Laptime, "Lap Time")
        BasicGraphDictionary_GraphType_To_String.Add(BasicGraphTypeModule.BasicGraphTypes.LapNumber, "Lap Number")
        BasicGraphDictionary_GraphType_To_String.Add(BasicGraphTypeModule.BasicGraphTypes.ElapsedTime, "Elapsed Time")
        BasicGraphDictionary_GraphType_To_String.Add(BasicGraphTypeModule.BasicGraphTypes.NumberOfCarsPassed, "Number Of Cars Passed")
        BasicGraphDictionary_GraphType_To_String.Add(BasicGraphTypeModule.BasicGraphTypes.NumberOfCarsPassedBy, "Number Of Cars Passed By")
        BasicGraphDictionary_GraphType_To_String.Add(BasicGraphTypeModule.BasicGraphTypes.GapToClassLeader, "Gap To Class Leader")
        BasicGraphDictionary_GraphType_To_String.Add(BasicGraphTypeModule.BasicGraphTypes.GapToLeader, "Gap To Leader")
        BasicGraphDictionary_GraphType_To_String.Add(BasicGraphTypeModule.BasicGraphTypes.Position, "Position")
        BasicGraphDictionary_GraphType_To_String.Add(BasicGraphTypeModule.BasicGraphTypes.ClassPosition, "Class Position")

        'stint specific
        BasicGraphDictionary_GraphType_To_String.Add(BasicGraphTypeModule.BasicGraphTypes.StintNumber, "Stint Number")
        BasicGraphDictionary_GraphType_To_String.Add(BasicGraphTypeModule.BasicGraphTypes.NumberOfLaps, "Number of Laps in Stint")
        BasicGraphDictionary_GraphType_To_String.Add(BasicGraphTypeModule.BasicGraphTypes.Degradation, "Laptime Degradation")
        BasicGraphDictionary_GraphType_To_String.Add(BasicGraphTypeModule.BasicGraphTypes.SanitizedAverage, "Sanitized Average Laptime")
        BasicGraphDictionary_GraphType_To_String.Add(BasicGraphTypeModule.BasicGraphTypes.ActualAverage, "Average Laptime")


        'once you have added the graph selection to the basicGraphingDictionary_GraphType_To_String, add it here
        BasicGraphEnumerationToDatabaseColumn.Add(BasicGraphTypeModule.BasicGraphTypes.Laptime, "Laptime")
        BasicGraphEnumerationToDatabaseColumn.Add(BasicGraphTypeModule.BasicGraphTypes.LapNumber, "LapNumber")
        BasicGraphEnumerationToDatabaseColumn.Add(BasicGraphTypeModule.BasicGraphTypes.ElapsedTime, "ElapsedTime")
        BasicGraphEnumerationToDatabaseColumn.Add(BasicGraphTypeModule.BasicGraphTypes.NumberOfCarsPassed, "NumberOfCarsPassed")
        BasicGraphEnumerationToDatabaseColumn.Add(BasicGraphTypeModule.BasicGraphTypes.NumberOfCarsPassedBy, "NumberOfCarsPassedBy")
        BasicGraphEnumerationToDatabaseColumn.Add(BasicGraphTypeModule.BasicGraphTypes.Position, "Position")
        ' The column for ClassPosition is PositionInClass, not the enum name.
        BasicGraphEnumerationToDatabaseColumn.Add(BasicGraphTypeModule.BasicGraphTypes.ClassPosition, "PositionInClass")


        'stint specific
        BasicGraphEnumerationToDatabaseColumn.Add(BasicGraphTypeModule.BasicGraphTypes.StintNumber, "StintNumber")
        BasicGraphEnumerationToDatabaseColumn.Add(BasicGraphTypeModule.BasicGraphTypes.NumberOfLaps, "TotalNumberOfLaps")
        BasicGraphEnumerationToDatabaseColumn.Add(BasicGraphTypeModule.BasicGraphTypes.Degradation, "LaptimeDegradation")
        BasicGraphEnumerationToDatabaseColumn.Add(BasicGraphTypeModule.BasicGraphTypes.SanitizedAverage, "SanitizedAverageLaptime")
        BasicGraphEnumerationToDatabaseColumn.Add(BasicGraphTypeModule.BasicGraphTypes.ActualAverage, "AverageLaptime")


        BasicGraphEnumerationToDatabaseColumnType.Add(BasicGraphTypeModule.BasicGraphTypes.Laptime, GetType(Double))
        BasicGraphEnumerationToDatabaseColumnType.Add(BasicGraphTypeModule.BasicGraphTypes.LapNumber, GetType(Integer))
        BasicGraphEnumerationToDatabaseColumnType.Add(BasicGraphTypeModule.BasicGraphTypes.ElapsedTime, GetType(Double))
        BasicGraphEnumerationToDatabaseColumnType.Add(BasicGraphTypeModule.BasicGraphTypes.NumberOfCarsPassed, GetType(Integer))
        BasicGraphEnumerationToDatabaseColumnType.Add(BasicGraphTypeModule.BasicGraphTypes.NumberOfCarsPassedBy, GetType(Integer))
        BasicGraphEnumerationToDatabaseColumnType.Add(BasicGraphTypeModule.BasicGraphTypes.Position, GetType(Integer))
        BasicGraphEnumerationToDatabaseColumnType.Add(BasicGraphTypeModule.BasicGraphTypes.ClassPosition, GetType(Integer))


        'stint specific
        BasicGraphEnumerationToDatabaseColumnType.Add(BasicGraphTypeModule.BasicGraphTypes.StintNumber, GetType(Integer))
        BasicGraphEnumerationToDatabaseColumnType.Add(BasicGraphTypeModule.BasicGraphTypes.NumberOfLaps, GetType(Integer))
        BasicGraphEnumerationToDatabaseColumnType.Add(BasicGraphTypeModule.BasicGraphTypes.Degradation, GetType(Double))
        BasicGraphEnumerationToDatabaseColumnType.Add(BasicGraphTypeModule.BasicGraphTypes.SanitizedAverage, GetType(Double))
        BasicGraphEnumerationToDatabaseColumnType.Add(BasicGraphTypeModule.BasicGraphTypes.ActualAverage, GetType(Double))

        'once you have added the graph selection to the basicGraphingDictionary_GraphType_To_String, add it here
        BasicGraphEnumerationToDatabaseTable.Add(BasicGraphTypeModule.BasicGraphTypes.Laptime, "LapTable")
        BasicGraphEnumerationToDatabaseTable.Add(BasicGraphTypeModule.BasicGraphTypes.LapNumber, "LapTable")
        BasicGraphEnumerationToDatabaseTable.Add(BasicGraphTypeModule.BasicGraphTypes.ElapsedTime, "LapTable")
        BasicGraphEnumerationToDatabaseTable.Add(BasicGraphTypeModule.BasicGraphTypes.NumberOfCarsPassed, "LapTable")
        BasicGraphEnumerationToDatabaseTable.Add(BasicGraphTypeModule.BasicGraphTypes.NumberOfCarsPassedBy, "LapTable")
        BasicGraphEnumerationToDatabaseTable.Add(BasicGraphTypeModule.BasicGraphTypes.Position, "LapTable")
        BasicGraphEnumerationToDatabaseTable.Add(BasicGraphTypeModule.BasicGraphTypes.ClassPosition, "LapTable")

        'stint specific
        BasicGraphEnumerationToDatabaseTable.Add(BasicGraphTypeModule.BasicGraphTypes.StintNumber, "Stint JOIN LapTable ON Stint.StintID=LapTable.StintID")
        BasicGraphEnumerationToDatabaseTable.Add(BasicGraphTypeModule.BasicGraphTypes.NumberOfLaps, "Stint JOIN LapTable ON Stint.StintID=LapTable.StintID")
        BasicGraphEnumerationToDatabaseTable.Add(BasicGraphTypeModule.BasicGraphTypes.Degradation, "Stint JOIN LapTable ON Stint.StintID=LapTable.StintID")
        BasicGraphEnumerationToDatabaseTable.Add(BasicGraphTypeModule.BasicGraphTypes.SanitizedAverage, "Stint JOIN LapTable ON Stint.StintID=LapTable.StintID")
        BasicGraphEnumerationToDatabaseTable.Add(BasicGraphTypeModule.BasicGraphTypes.ActualAverage, "Stint JOIN LapTable ON Stint.StintID=LapTable.StintID")

        'once you have added the graph selection to the basicGraphingDictionary, add it here
        BasicGraphEnumerationToAdditionalWhereStatement.Add(BasicGraphTypeModule.BasicGraphTypes.Laptime, {})
        BasicGraphEnumerationToAdditionalWhereStatement.Add(BasicGraphTypeModule.BasicGraphTypes.LapNumber, {})
        BasicGraphEnumerationToAdditionalWhereStatement.Add(BasicGraphTypeModule.BasicGraphTypes.ElapsedTime, {})
        BasicGraphEnumerationToAdditionalWhereStatement.Add(BasicGraphTypeModule.BasicGraphTypes.NumberOfCarsPassed, {})
        BasicGraphEnumerationToAdditionalWhereStatement.Add(BasicGraphTypeModule.BasicGraphTypes.NumberOfCarsPassedBy, {})
        BasicGraphEnumerationToAdditionalWhereStatement.Add(BasicGraphTypeModule.BasicGraphTypes.Position, {})
        BasicGraphEnumerationToAdditionalWhereStatement.Add(BasicGraphTypeModule.BasicGraphTypes.ClassPosition, {})


        'stint specific
        BasicGraphEnumerationToAdditionalWhereStatement.Add(BasicGraphTypeModule.BasicGraphTypes.StintNumber, {})
        BasicGraphEnumerationToAdditionalWhereStatement.Add(BasicGraphTypeModule.BasicGraphTypes.NumberOfLaps, {})
        BasicGraphEnumerationToAdditionalWhereStatement.Add(BasicGraphTypeModule.BasicGraphTypes.Degradation, {})
        BasicGraphEnumerationToAdditionalWhereStatement.Add(BasicGraphTypeModule.BasicGraphTypes.SanitizedAverage, {})
        BasicGraphEnumerationToAdditionalWhereStatement.Add(BasicGraphTypeModule.BasicGraphTypes.ActualAverage, {})

        BasicGraphDictionary_GraphType_To_ReportTooltipNumberFormat.Add(BasicGraphTypeModule.BasicGraphTypes.Laptime, "0.000")
        BasicGraphDictionary_GraphType_To_ReportTooltipNumberFormat.Add(BasicGraphTypeModule.BasicGraphTypes.LapNumber, "0")
        BasicGraphDictionary_GraphType_To_ReportTooltipNumberFormat.Add(BasicGraphTypeModule.BasicGraphTypes.ElapsedTime, "time")
        BasicGraphDictionary_GraphType_To_ReportTooltipNumberFormat.Add(BasicGraphTypeModule.BasicGraphTypes.NumberOfCarsPassed, "0")
        BasicGraphDictionary_GraphType_To_ReportTooltipNumberFormat.Add(BasicGraphTypeModule.BasicGraphTypes.NumberOfCarsPassedBy, "0")
        BasicGraphDictionary_GraphType_To_ReportTooltipNumberFormat.Add(BasicGraphTypeModule.BasicGraphTypes.GapToClassLeader, "+0.000;-0.000;0.000")
        BasicGraphDictionary_GraphType_To_ReportTooltipNumberFormat.Add(BasicGraphTypeModule.BasicGraphTypes.GapToLeader, "+0.000;-0.000;0.000")
        BasicGraphDictionary_GraphType_To_ReportTooltipNumberFormat.Add(BasicGraphTypeModule.BasicGraphTypes.Position, "0")
        BasicGraphDictionary_GraphType_To_ReportTooltipNumberFormat.Add(BasicGraphTypeModule.BasicGraphTypes.ClassPosition, "0")

        'stint specific
        BasicGraphDictionary_GraphType_To_ReportTooltipNumberFormat.Add(BasicGraphTypeModule.BasicGraphTypes.StintNumber, "0")
        BasicGraphDictionary_GraphType_To_ReportTooltipNumberFormat.Add(BasicGraphTypeModule.BasicGraphTypes.NumberOfLaps, "0")
        ' Degradation uses the signed form like the gaps, so a change always shows an explicit +
        ' or - unless it is zero.
        BasicGraphDictionary_GraphType_To_ReportTooltipNumberFormat.Add(BasicGraphTypeModule.BasicGraphTypes.Degradation, "+0.000;-0.000;0.000")
        BasicGraphDictionary_GraphType_To_ReportTooltipNumberFormat.Add(BasicGraphTypeModule.BasicGraphTypes.SanitizedAverage, "0.000")
        BasicGraphDictionary_GraphType_To_ReportTooltipNumberFormat.Add(BasicGraphTypeModule.BasicGraphTypes.ActualAverage, "0.000")

    End Sub


    ''' <summary>
    ''' Empties all seven tables but leaves the *_START_INDEX fields untouched. Lookups find nothing
    ''' until the tables are filled again.
    ''' </summary>
    Public Sub ClearBasicGraphingDictionaries()
        BasicGraphDictionary.Clear()
        BasicGraphDictionary_GraphType_To_String.Clear()
        BasicGraphEnumerationToDatabaseColumn.Clear()
        BasicGraphEnumerationToDatabaseColumnType.Clear()
        BasicGraphEnumerationToDatabaseTable.Clear()
        BasicGraphEnumerationToAdditionalWhereStatement.Clear()
        BasicGraphDictionary_GraphType_To_ReportTooltipNumberFormat.Clear()
    End Sub

    ''' <summary>
    ''' Rebuilds the tables from scratch, then appends four blocks in order: sector times, top-speed
    ''' sectors, speed traps and non-track sectors. aSectorInfoList must not be Nothing, while the
    ''' other two lists may be Nothing or empty, in which case they add nothing. A display name
    ''' already present, such as a sector named Lap whose entry Lap Time clashes with the built-in
    ''' one, makes Add throw ArgumentException part way through and leaves the tables partly filled.
    ''' </summary>
    Public Sub AddSectorsToBasicGraphOptions(aSectorInfoList As List(Of SectorTimeInfo), aSpeedTrapList As List(Of SpeedTrapResultsInfo), aNonTrackSectorInfoList As List(Of SectorTimeInfo))

        ' Clearing before refilling lets this method run again for another set of sectors without
        ' duplicate-key errors from the fixed entries.
        ClearBasicGraphingDictionaries()
        InitialiseBasicGraphTypeModule()

        For i As Integer = 0 To aSectorInfoList.Count - 1

            ' Sector i gets the value 14 + i. For example, three sectors S1, S2 and S3 give S1
            ' Time = 14, S2 Time = 15 and S3 Time = 16.
            BasicGraphDictionary.Add(aSectorInfoList(i).SectorName & " Time", CType(NUMBER_OF_BASIC_GRAPH_TYPES + i + 1, BasicGraphTypes))
            BasicGraphDictionary_GraphType_To_String.Add(CType(NUMBER_OF_BASIC_GRAPH_TYPES + i + 1, BasicGraphTypes), aSectorInfoList(i).SectorName & " Time")
            BasicGraphEnumerationToDatabaseColumn.Add(CType(NUMBER_OF_BASIC_GRAPH_TYPES + i + 1, BasicGraphTypes), "SectorTime")
            BasicGraphEnumerationToDatabaseColumnType.Add(CType(NUMBER_OF_BASIC_GRAPH_TYPES + i + 1, BasicGraphTypes), GetType(Double))
            BasicGraphEnumerationToDatabaseTable.Add(NUMBER_OF_BASIC_GRAPH_TYPES + i + 1, "LapTable INNER JOIN LapSectorTable ON LapTable.LapID = LapSectorTable.LapID")
            ' Single quotes in the name are doubled so the name stays inside the SQL string
            ' literal. A sector called Pit's End yields SectorName = 'Pit''s End'.
            BasicGraphEnumerationToAdditionalWhereStatement.Add(NUMBER_OF_BASIC_GRAPH_TYPES + i + 1, {"SectorName = '" & Replace(aSectorInfoList(i).SectorName, "'", "''") & "'"})
            BasicGraphDictionary_GraphType_To_ReportTooltipNumberFormat.Add(CType(NUMBER_OF_BASIC_GRAPH_TYPES + i + 1, BasicGraphTypes), "0.000")
        Next

        ' A second pass over the same list, so the speed block starts only after every sector time
        ' has its value.
        Dim aHasAddedSpeedSector = False
        For i As Integer = 0 To aSectorInfoList.Count - 1
            If aSectorInfoList(i).TopSpeedSector Then
                If aHasAddedSpeedSector = False Then
                    ' Set once, on the first flagged sector, to 14 + sector count, which is the
                    ' value after the last sector time. With three sectors it is 17.
                    SPEED_SECTOR_ARRAY_START_INDEX = NUMBER_OF_BASIC_GRAPH_TYPES + aSectorInfoList.Count + 1
                    aHasAddedSpeedSector = True
                End If
                ' The offset within the block comes from SectorTimeInfo.GetTopSpeedIndex for this
                ' sector's name, so two flagged sectors with the same offset make Add throw. The
                ' display name uses TopSpeedSectorName, while the WHERE condition filters on
                ' SectorName.
                BasicGraphDictionary.Add(aSectorInfoList(i).TopSpeedSectorName & " Top Speed", CType(SPEED_SECTOR_ARRAY_START_INDEX + SectorTimeInfo.GetTopSpeedIndex(aSectorInfoList, aSectorInfoList(i).SectorName), BasicGraphTypes))
                BasicGraphDictionary_GraphType_To_String.Add(CType(SPEED_SECTOR_ARRAY_START_INDEX + SectorTimeInfo.GetTopSpeedIndex(aSectorInfoList, aSectorInfoList(i).SectorName), BasicGraphTypes), aSectorInfoList(i).TopSpeedSectorName & " Top Speed")
                BasicGraphEnumerationToDatabaseColumn.Add(CType(SPEED_SECTOR_ARRAY_START_INDEX + SectorTimeInfo.GetTopSpeedIndex(aSectorInfoList, aSectorInfoList(i).SectorName), BasicGraphTypes), "SectorSpeed")
                BasicGraphEnumerationToDatabaseColumnType.Add(CType(SPEED_SECTOR_ARRAY_START_INDEX + SectorTimeInfo.GetTopSpeedIndex(aSectorInfoList, aSectorInfoList(i).SectorName), BasicGraphTypes), GetType(Double))
                BasicGraphEnumerationToDatabaseTable.Add(SPEED_SECTOR_ARRAY_START_INDEX + SectorTimeInfo.GetTopSpeedIndex(aSectorInfoList, aSectorInfoList(i).SectorName), "LapTable INNER JOIN LapSectorTable ON LapTable.LapID = LapSectorTable.LapID")
                BasicGraphEnumerationToAdditionalWhereStatement.Add(SPEED_SECTOR_ARRAY_START_INDEX + SectorTimeInfo.GetTopSpeedIndex(aSectorInfoList, aSectorInfoList(i).SectorName), {"SectorName = '" & Replace(aSectorInfoList(i).SectorName, "'", "''") & "'"})
                BasicGraphDictionary_GraphType_To_ReportTooltipNumberFormat.Add(CType(SPEED_SECTOR_ARRAY_START_INDEX + SectorTimeInfo.GetTopSpeedIndex(aSectorInfoList, aSectorInfoList(i).SectorName), BasicGraphTypes), "0.000")
            End If
        Next

        ' Speed traps are read as LapSectorTable rows too, matched by a SectorName equal to the
        ' trap name and read from SectorSpeed.
        If aSpeedTrapList IsNot Nothing AndAlso aSpeedTrapList.Count > 0 Then
            ' Takes the next value from the dictionary Count. With three sectors and one top-speed
            ' sector at offset 0, values 0 to 17 are in use, so Count is 18 and the first trap
            ' gets 18.
            SPEED_TRAP_ARRAY_START_INDEX = BasicGraphDictionary.Count
            For i As Integer = 0 To aSpeedTrapList.Count - 1
                ' Trap names are added with no suffix, so a trap that shares any earlier display
                ' name throws on Add.
                BasicGraphDictionary.Add(aSpeedTrapList(i).SpeedTrapName, CType(SPEED_TRAP_ARRAY_START_INDEX + i, BasicGraphTypes))
                BasicGraphDictionary_GraphType_To_String.Add(CType(SPEED_TRAP_ARRAY_START_INDEX + i, BasicGraphTypes), aSpeedTrapList(i).SpeedTrapName)
                BasicGraphEnumerationToDatabaseColumn.Add(CType(SPEED_TRAP_ARRAY_START_INDEX + i, BasicGraphTypes), "SectorSpeed")
                BasicGraphEnumerationToDatabaseColumnType.Add(CType(SPEED_TRAP_ARRAY_START_INDEX + i, BasicGraphTypes), GetType(Double))
                BasicGraphEnumerationToDatabaseTable.Add(SPEED_TRAP_ARRAY_START_INDEX + i, "LapTable INNER JOIN LapSectorTable ON LapTable.LapID = LapSectorTable.LapID")
                BasicGraphEnumerationToAdditionalWhereStatement.Add(SPEED_TRAP_ARRAY_START_INDEX + i, {"SectorName = '" & Replace(aSpeedTrapList(i).SpeedTrapName, "'", "''") & "'"})
                BasicGraphDictionary_GraphType_To_ReportTooltipNumberFormat.Add(CType(SPEED_TRAP_ARRAY_START_INDEX + i, BasicGraphTypes), "0.000")
            Next
        End If

        If aNonTrackSectorInfoList IsNot Nothing AndAlso aNonTrackSectorInfoList.Count > 0 Then
            ' Starts after the speed traps in the same way. Continuing the example with two traps,
            ' Count is 20 and the first non-track sector gets 20.
            NON_TRACK_SECTOR_ARRAY_START_INDEX = BasicGraphDictionary.Count
            For i As Integer = 0 To aNonTrackSectorInfoList.Count - 1

                ' Same shape as the track sector times but numbered from its own start, so a
                ' non-track sector that shares a track sector's name clashes on its Time display
                ' name.
                BasicGraphDictionary.Add(aNonTrackSectorInfoList(i).SectorName & " Time", CType(NON_TRACK_SECTOR_ARRAY_START_INDEX + i, BasicGraphTypes))
                BasicGraphDictionary_GraphType_To_String.Add(CType(NON_TRACK_SECTOR_ARRAY_START_INDEX + i, BasicGraphTypes), aNonTrackSectorInfoList(i).SectorName & " Time")
                BasicGraphEnumerationToDatabaseColumn.Add(CType(NON_TRACK_SECTOR_ARRAY_START_INDEX + i, BasicGraphTypes), "SectorTime")
                BasicGraphEnumerationToDatabaseColumnType.Add(CType(NON_TRACK_SECTOR_ARRAY_START_INDEX + i, BasicGraphTypes), GetType(Double))
                BasicGraphEnumerationToDatabaseTable.Add(NON_TRACK_SECTOR_ARRAY_START_INDEX + i, "LapTable INNER JOIN LapSectorTable ON LapTable.LapID = LapSectorTable.LapID")
                BasicGraphEnumerationToAdditionalWhereStatement.Add(NON_TRACK_SECTOR_ARRAY_START_INDEX + i, {"SectorName = '" & Replace(aNonTrackSectorInfoList(i).SectorName, "'", "''") & "'"})
                BasicGraphDictionary_GraphType_To_ReportTooltipNumberFormat.Add(CType(NON_TRACK_SECTOR_ARRAY_START_INDEX + i, BasicGraphTypes), "0.000")
            Next
        End If
    End Sub

End Class
