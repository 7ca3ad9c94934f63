' Imports a TimeService session from two CSV files: a result file that supplies each car's class,
' and a sector-analysis file with one row per lap. For each file, the header row is matched
' against lower-case, space-free column names, and the matching indexes are stored in fields that
' then drive the reading of every data row into the inherited car list. During row reading, pit-in
' and pit-out clock times are converted to race time and collected per car. Only after all rows
' are read are they handed, in order, to the laps that were flagged as pit laps. The laps are then
' ordered and turned into timing messages against a fixed three-sector track.
Imports BeldeVel.Core.NETStandard.Logging

Imports System.IO

Imports LapTimeStrings = BeldeVel.Core.NETStandard.Helpers.LapTimeStrings
Imports StringFunctions = BeldeVel.Core.NETStandard.Helpers.StringFunctions

Imports BrivoVik.Core.Definitions.DataImport.Interfaces
Imports BrivoVik.Core.Definitions.DataImport.Implementation
Imports GalveZa.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Core.Definitions.DataContainers

<DataImporter("{B44EA1DD-92C3-4D10-8F86-4A1C712841A4}", "TimeService", "1.0.0")>
Public Class TimeServiceDataImporter
    Inherits AbstractCSVImporter
    Implements IDataImporter

    ''' <summary>
    ''' Holds per-car pit times in file order, already shifted from time of day to race time; the
    ''' nth entry is paired with that car's nth flagged pit lap.
    ''' </summary>
    Private Class PitTimeLists

        Property TimeOfPitIns As New List(Of Double)
        Property TimeOfPitOuts As New List(Of Double)

    End Class

    Const STARTING_ROW As Integer = 1

    Private Shared logger As ExtendedLogger = DirectCast(NLog.LogManager.GetCurrentClassLogger(GetType(ExtendedLogger)), ExtendedLogger)

    ''' <summary>
    ''' Result-file columns. An index of -1 means the header had no matching name, and rows then
    ''' cannot set a category.
    ''' </summary>
    Private RESULT_FILE_NR_COL_NAMES As String() = {"nr"}
    Private RESULT_FILE_NR_COL_INDEX As Integer = -1
    Private RESULT_FILE_CAT_COL_NAMES As String() = {"class", "category"}
    Private RESULT_FILE_CAT_COL_INDEX As Integer = -1


    ''' <summary>
    ''' Sector-analysis columns, using the same -1 convention. Each value is checked against the
    ''' row's column count before use, so short rows simply skip that field.
    ''' </summary>
    Private CAR_ID_COLUMN_NAMES As String() = {"nr"}
    Private CAR_ID_COL_INDEX As Integer = -1
    Private TEAM_NAME_COLUMN_NAMES As String() = {"name"}
    Private TEAM_NAME_COL_INDEX As Integer = -1
    Private CAR_MAKE_COLUMN_NAMES As String() = {"brand"}
    Private CAR_MAKE_COL_INDEX As Integer = -1
    Private DRIVER_NAME_COLUMN_NAMES As String() = {"drivername"}
    Private DRIVER_NAME_COL_INDEX As Integer = -1
    Private TIME_OF_PIT_IN_COLUMN_NAMES As String() = {"time_pit_in"}
    Private TIME_OF_PIT_IN_COL_INDEX As Integer = -1
    Private TIME_OF_PIT_OUT_COLUMN_NAMES As String() = {"time_pit_out"}
    Private TIME_OF_PIT_OUT_COL_INDEX As Integer = -1
    Private LAP_NUMBER_COLUMN_NAMES As String() = {"lapnumber"}
    Private LAP_NUMBER_COL_INDEX As Integer = -1
    Private TIME_OF_DAY_COLUMN_NAMES As String() = {"time_of_day"}
    Private TIME_OF_DAY_COL_INDEX As Integer = -1
    Private ELAPSED_TIME_COLUMN_NAMES As String() = {"racetime"}
    Private ELAPSED_TIME_COL_INDEX As Integer = -1
    Private LAP_TIME_COLUMN_NAMES As String() = {"laptime"}
    Private LAP_TIME_COL_INDEX As Integer = -1
    ''' <summary>
    ''' Only the first sector column is located by name; sectors 2 to NUMBER_OF_SECTORS are read
    ''' from the columns directly to its right.
    ''' </summary>
    Private S1_TIME_COLUMN_NAMES As String() = {"sector_1_time"}
    Private S1_TIME_COL_INDEX As Integer = -1
    Private NUMBER_OF_SECTORS As Integer = 3

    ''' <summary>
    ''' Any header matching one of these names counts as a speed trap. The matched indexes are kept
    ''' sorted, so traps are numbered SPD1, SPD2 and so on by column position, not by which name
    ''' matched.
    ''' </summary>
    Private SPD1_COLUMN_NAMES As String() = {"hs", "v-max", "vmax", "highspeed", "sector1", "sector2", "sector3", "sector4", "sector5", "sector6", "sector7", "sector8", "sector9", "sector10"}
    Private SPD1_COL_INDEX As Integer = -1
    Private NUMBER_OF_SPEED_TRAPS As Integer = 0
    Private ReadOnly SPD_COL_INDEXES As List(Of Integer) = New List(Of Integer)

    ''' <summary>
    ''' Keyed by CarID. It is filled row by row in ReadLine and read once all rows are done, in
    ''' StartDataImport.
    ''' </summary>
    Private myPitStopTimesDictionary As Dictionary(Of String, PitTimeLists) = New Dictionary(Of String, PitTimeLists)
    Private myCategoryAlias As CategoryAlias = New CategoryAlias()

    Public ReadOnly Property ProtocolImportDescriptionsTimedSession As Object() Implements IDataImporter.ProtocolImportDescriptionsTimedSession
        Get
            ' The result file is slot 0 and the sector analysis is slot 1 in aFilePaths.
            Return {
                New ProtocolFileDescription(
                    "Result",
                    "CSV|*.csv",
                    True),
                New ProtocolFileDescription(
                    "Sector Analysis",
                    "CSV|*.csv",
                    True)
                }
        End Get
    End Property

    Public ReadOnly Property ProtocolImportDescriptionsRaceSession As Object() Implements IDataImporter.ProtocolImportDescriptionsRaceSession
        Get
            Return {
                New ProtocolFileDescription(
                    "Result",
                    "CSV|*.csv",
                    True),
                New ProtocolFileDescription(
                    "Sector Analysis",
                    "CSV|*.csv",
                    True)
                }
        End Get
    End Property


    ' Load all lines from file and parse the contents
    Public Function StartDataImport(aFilePaths As String(), aStartNewSession As Boolean, aSessionType As eSessionType, aMergeSessions As Boolean) As DataImportResult Implements IDataImporter.StartDataImport

        Dim aContentResultFile As String

        Using sr As StreamReader = New StreamReader((aFilePaths(0)))
            aContentResultFile = sr.ReadToEnd()
        End Using

        ' Lines are split on CR, with a fallback to LF when no CR is present. For a CRLF file, the
        ' lines after the first keep a leading LF. For example, "1,GT" arrives as LF followed by
        ' "1,GT", and the Trim on each field removes it.
        Dim aLinesListResultFile As String() = aContentResultFile.Split(ControlChars.Cr)
        If aLinesListResultFile.Count = 1 Then
            aLinesListResultFile = aContentResultFile.Split(ControlChars.Lf)
        End If


        If aLinesListResultFile.Count > 0 Then
            ' Row 0 must be the header. Every later line is treated as data, including a trailing
            ' empty line, which the reader then skips because it has no comma.
            SetColumnIndexesResult(aLinesListResultFile(0))
            ' The result file is read completely before the sector file, so a category derived
            ' from the car make in ReadLine overrides the class given here.
            For i As Integer = 1 To aLinesListResultFile.Count - 1
                ReadLineResultFile(aLinesListResultFile(i))
            Next
        End If

        Dim aContent As String

        Using sr As StreamReader = New StreamReader((aFilePaths(1)))
            aContent = sr.ReadToEnd()
        End Using

        Dim aLinesList As String() = aContent.Split(ControlChars.Cr)
        If aLinesList.Count = 1 Then
            aLinesList = aContent.Split(ControlChars.Lf)
        End If

        If aLinesList.Count > 0 Then
            SetColumnIndexes(aLinesList(0))
            For i As Integer = 1 To aLinesList.Count - 1
                ReadLine(aLinesList(i))
            Next

            ' Assing timed pit laps
            For Each lCar As ImportCar In myListOfCars
                Dim lPitStopIndex As Integer = 0
                Dim lPitTimeLists As PitTimeLists = Nothing
                If myPitStopTimesDictionary.TryGetValue(lCar.CarID, lPitTimeLists) Then
                    For Each lLap As ImportLap In lCar.ListOfLaps
                        If lLap.PitStop IsNot Nothing Then

                            Dim lPitInTime As Double = -1
                            Dim lPitOutTime As Double = -1

                            If lPitTimeLists.TimeOfPitIns.Count > lPitStopIndex Then
                                lPitInTime = lPitTimeLists.TimeOfPitIns(lPitStopIndex)

                                If lPitTimeLists.TimeOfPitOuts.Count > lPitStopIndex Then
                                    lPitOutTime = lPitTimeLists.TimeOfPitOuts(lPitStopIndex)
                                Else
                                    lPitOutTime = lPitInTime + 60
                                End If

                                ' A pit time more than an hour past the car's final elapsed time
                                ' is taken to be a day ahead and moved back 86400 s. For example,
                                ' if the last lap is at 5000 and the pit-in is 90000, then 90000 >
                                ' 8600 and the pit-in becomes 3600.
                                If lPitInTime > lCar.ListOfLaps.Last.ElapsedTime + 3600 Then
                                    lPitInTime -= 86400
                                End If

                                If lPitOutTime > lCar.ListOfLaps.Last.ElapsedTime + 3600 Then
                                    lPitOutTime -= 86400
                                End If

                            End If

                            lLap.PitStop.PitInTime = lPitInTime
                            lLap.PitStop.PitOutTime = lPitOutTime
                            lPitStopIndex += 1

                        End If
                    Next
                End If

            Next


            ' Lap ordering and message building come from the base class. The result file's name,
            ' without its extension, is passed as the first argument to GetHHMessages.
            Dim lListOfLaps As List(Of ImportLap) = GetOrderedListOfLaps(myListOfCars)

            Return New DataImportResult() With {
            .TimingMessages = GetHHMessages(Path.GetFileNameWithoutExtension(aFilePaths(0)), myListOfCars, lListOfLaps, CreateDefault3SectorTrack(), aStartNewSession, aSessionType)
        }
        Else
            ' Reached only when splitting the sector file yields no lines.
            Return Nothing
        End If
    End Function


    ''' <summary>
    ''' Reads one result row. Both the number column and the class column must exist in this row,
    ''' otherwise the row is ignored. The car is looked up or obtained through GetImportCar by its
    ''' trimmed, unquoted number.
    ''' </summary>
    Private Sub ReadLineResultFile(aLine As String)
        Dim lColumnList As String() = aLine.Split(",")

        ' A line without a comma, such as an empty trailing line, is not a data row.
        If lColumnList.Count = 1 Then
            Return
        End If

        Dim aCarNumber As String = ""
        Dim aNewCarCategory As String = ""

        If (
        RESULT_FILE_NR_COL_INDEX >= 0 AndAlso RESULT_FILE_CAT_COL_INDEX >= 0 AndAlso
        RESULT_FILE_NR_COL_INDEX < lColumnList.Count AndAlso RESULT_FILE_CAT_COL_INDEX < lColumnList.Count
        ) Then
            aCarNumber = lColumnList(RESULT_FILE_NR_COL_INDEX).Trim().Trim(""""c).Trim()
            aNewCarCategory = lColumnList(RESULT_FILE_CAT_COL_INDEX).Trim().Trim(""""c).Trim()
            Dim lCar As ImportCar = GetImportCar(aCarNumber)
            lCar.CarCategory = aNewCarCategory
        End If
    End Sub

    ''' <summary>
    ''' Turns one sector-analysis row into one ImportLap on its car. Rows without a usable number
    ''' column are ignored entirely.
    ''' </summary>
    Private Sub ReadLine(aLine As String)

        Dim lColumnList As String() = aLine.Split(",")

        If lColumnList.Count = 1 Then
            Return
        End If

        Dim aCarNumber As String = ""
        Dim aElapsedTime As Double = 0
        Dim aTimeOfDay As Double = 0
        Dim aLapTime As Double = 0

        If CAR_ID_COL_INDEX >= 0 AndAlso CAR_ID_COL_INDEX < lColumnList.Count Then
            aCarNumber = lColumnList(CAR_ID_COL_INDEX).Trim().Trim(""""c).Trim()
            Dim lCar As ImportCar = GetImportCar(aCarNumber)

            If ELAPSED_TIME_COL_INDEX >= 0 AndAlso ELAPSED_TIME_COL_INDEX < lColumnList.Count Then
                Dim aElapsedTimeStr As String = lColumnList(ELAPSED_TIME_COL_INDEX).Trim().Trim(""""c).Trim()
                ' An empty race time is stored as -1, which also skips the midnight adjustment
                ' below.
                If aElapsedTimeStr.Length = 0 Then
                    aElapsedTime = -1
                Else
                    aElapsedTime = LapTimeStrings.ConvertTimeStringToDouble(aElapsedTimeStr)
                End If
            End If


            ' Handles the race clock wrapping past midnight. If this lap's time is less than the
            ' previous lap's already adjusted time, a day is added. For example, a previous lap at
            ' 86390 followed by a reading of 10 becomes 86410.
            If aElapsedTime >= 0 AndAlso lCar.ListOfLaps.Count > 0 AndAlso aElapsedTime < lCar.ListOfLaps.Last.ElapsedTime Then
                aElapsedTime += 60 * 60 * 24
            End If

            If TIME_OF_DAY_COL_INDEX >= 0 AndAlso TIME_OF_DAY_COL_INDEX < lColumnList.Count Then
                Dim aTimeOfDayStr As String = lColumnList(TIME_OF_DAY_COL_INDEX).Trim().Trim(""""c).Trim()
                ' An empty time of day is stored as -1.
                If aTimeOfDayStr.Length = 0 Then
                    aTimeOfDay = -1
                Else
                    aTimeOfDay = LapTimeStrings.ConvertTimeStringToDouble(aTimeOfDayStr)
                End If
            End If

            ' The gap between wall clock and race time, used to turn pit clock times into race
            ' time. For example, time of day 50400 with race time 1200 gives an offset of 49200,
            ' so a pit-in at 50500 becomes 1300.
            Dim aTimeOffset As Double = aTimeOfDay - aElapsedTime

            ' set identity information of team
            If TEAM_NAME_COL_INDEX >= 0 AndAlso TEAM_NAME_COL_INDEX < lColumnList.Count AndAlso lColumnList(TEAM_NAME_COL_INDEX) IsNot Nothing AndAlso lColumnList(TEAM_NAME_COL_INDEX) <> "" Then
                lCar.TeamName = lColumnList(TEAM_NAME_COL_INDEX)

            End If
            If CAR_MAKE_COL_INDEX >= 0 AndAlso CAR_MAKE_COL_INDEX < lColumnList.Count AndAlso lColumnList(CAR_MAKE_COL_INDEX) IsNot Nothing AndAlso lColumnList(CAR_MAKE_COL_INDEX) <> "" Then
                lCar.CarMake = lColumnList(CAR_MAKE_COL_INDEX)

                ' The category is derived from substrings of the make, and the first matching
                ' branch wins. It replaces any class from the result file, while makes not listed
                ' keep their earlier category. Each lookup goes through myCategoryAlias, passing
                ' the same code twice.
                If lCar.CarMake.Contains("ADESS") Then
                    lCar.CarCategory = myCategoryAlias.GetCategoryDescription("LMP3", "LMP3")
                ElseIf lCar.CarMake.Contains("Audi R8") Then
                    lCar.CarCategory = myCategoryAlias.GetCategoryDescription("GT", "GT")
                ElseIf lCar.CarMake.Contains("Aston Martin") Then
                    lCar.CarCategory = myCategoryAlias.GetCategoryDescription("GT", "GT")
                ElseIf lCar.CarMake.Contains("BMW Z4") Then
                    lCar.CarCategory = myCategoryAlias.GetCategoryDescription("GT", "GT")
                ElseIf lCar.CarMake.Contains("Ferrari 458") OrElse lCar.CarMake.Contains("Ferrari 488") Then
                    lCar.CarCategory = myCategoryAlias.GetCategoryDescription("GT", "GT")
                ElseIf lCar.CarMake.Contains("Ligier JSP2") OrElse lCar.CarMake.Contains("Ligier JS P2") Then
                    lCar.CarCategory = myCategoryAlias.GetCategoryDescription("LMP2", "LMP2")
                ElseIf lCar.CarMake.Contains("Ligier JSP3") OrElse lCar.CarMake.Contains("Ligier JS P3") Then
                    lCar.CarCategory = myCategoryAlias.GetCategoryDescription("LMP3", "LMP3")
                ElseIf lCar.CarMake.Contains("McLaren 650S GT3") Then
                    lCar.CarCategory = myCategoryAlias.GetCategoryDescription("GT", "GT")
                ElseIf lCar.CarMake.Contains("Mercedes-Benz SLS AMG GT3") Then
                    lCar.CarCategory = myCategoryAlias.GetCategoryDescription("GT", "GT")
                ElseIf lCar.CarMake.Contains("Oreca 03") Then
                    lCar.CarCategory = myCategoryAlias.GetCategoryDescription("LMP2", "LMP2")
                ElseIf lCar.CarMake.Contains("Porsche GT3 Cup") Then
                    lCar.CarCategory = myCategoryAlias.GetCategoryDescription("GTAm", "GTAm")
                ElseIf lCar.CarMake.Contains("Wolf Racing") Then
                    lCar.CarCategory = myCategoryAlias.GetCategoryDescription("CN", "CN")
                End If


            End If

            ' set lap information
            Dim lLap As ImportLap = New ImportLap(lCar.CarID)
            ' The lap is added and given its elapsed time before anything else, so the next row's
            ' midnight check compares against it.
            lCar.ListOfLaps.Add(lLap)
            lLap.ElapsedTime = aElapsedTime
            Dim aLapNumber As Integer = -1
            ' The lap number stays -1 when the column is missing or does not parse as an integer,
            ' for example a quoted value.
            If LAP_NUMBER_COL_INDEX >= 0 AndAlso LAP_NUMBER_COL_INDEX < lColumnList.Count AndAlso Not Integer.TryParse(lColumnList(LAP_NUMBER_COL_INDEX), aLapNumber) Then
                aLapNumber = -1
            End If
            lLap.LapNumber = aLapNumber

            ' set name
            If DRIVER_NAME_COL_INDEX >= 0 AndAlso DRIVER_NAME_COL_INDEX < lColumnList.Count AndAlso lColumnList(DRIVER_NAME_COL_INDEX).Trim().Trim(""""c).Trim() <> "" Then
                Dim lDriverName As String = lColumnList(DRIVER_NAME_COL_INDEX).Trim().Trim(""""c).Trim()
                lLap.Driver = lDriverName
                lCar.DriverName = lDriverName
            Else
                lLap.Driver = "Unknown"
                lCar.DriverName = "Unknown"
            End If


            ' set sector times

            For i As Integer = 0 To NUMBER_OF_SECTORS - 1
                ' A sector is added for each column that exists. A non-positive parsed time is
                ' stored as -1, so sector positions within the lap stay aligned.
                If S1_TIME_COL_INDEX >= 0 AndAlso S1_TIME_COL_INDEX + i < lColumnList.Count Then
                    Dim aSectorTime As Double = LapTimeStrings.ConvertTimeStringToDouble(lColumnList(S1_TIME_COL_INDEX + i).Trim().Trim(""""c).Trim())

                    If aSectorTime > 0 Then
                        lLap.ListOfSectors.Add(New ImportSector(aSectorTime))
                    Else
                        lLap.ListOfSectors.Add(New ImportSector(-1.0))
                    End If
                End If
            Next

            ' set speed trap values

            For i As Integer = 0 To NUMBER_OF_SPEED_TRAPS - 1
                ' Indexes come from SPD_COL_INDEXES in column order. The text is lower-cased and
                ' "kmh" is removed before parsing. An empty cell, a NaN result or an exception
                ' skips that trap without renumbering the others. For example, with traps in
                ' columns 7 and 9 and column 7 empty, only SPD2 is added.
                Dim aSPDIndex As Integer = SPD_COL_INDEXES(i)
                If aSPDIndex < lColumnList.Count Then
                    Dim aSpeed As Double
                    Try
                        If lColumnList(aSPDIndex).Trim().Trim(""""c).Trim() <> "" Then
                            aSpeed = StringFunctions.ParseStringAsDouble(lColumnList(aSPDIndex).ToLower().Trim().Trim(""""c).Replace("kmh", "").Trim())
                            If Not Double.IsNaN(aSpeed) Then
                                Dim aSPDName As String = String.Format("SPD{0}", i + 1)
                                lLap.ListOfSpeedTraps.Add(New ImportSpeedTrap(aSPDName, aSpeed))
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                End If
            Next

            ' set lap time (only just before the end?)
            If LAP_TIME_COL_INDEX >= 0 AndAlso LAP_TIME_COL_INDEX < lColumnList.Count Then
                ' A non-positive lap time is only logged, and the lap's LapTime is left as it was.
                Dim aLapTimeStr As String = lColumnList(LAP_TIME_COL_INDEX).Trim().Trim(""""c).Trim()
                aLapTime = LapTimeStrings.ConvertTimeStringToDouble(aLapTimeStr)

                If aLapTime > 0 Then
                    lLap.LapTime = aLapTime
                Else
                    logger.Debug("Invalid lap time in csv import: " & aLapTimeStr & " " & aLapTime)
                End If
            End If

            ' Every car that has at least one row gets a pit-list entry, which the assignment loop
            ' in StartDataImport looks up.
            Dim aPitStopTimes As PitTimeLists = Nothing
            If Not myPitStopTimesDictionary.TryGetValue(lCar.CarID, aPitStopTimes) Then
                aPitStopTimes = New PitTimeLists()
                myPitStopTimesDictionary.Add(lCar.CarID, aPitStopTimes)
            End If

            ' Store pitOut times to assign later
            If aLapNumber > 1 AndAlso TIME_OF_PIT_OUT_COL_INDEX >= 0 AndAlso TIME_OF_PIT_OUT_COL_INDEX < lColumnList.Count AndAlso
                lColumnList(TIME_OF_PIT_OUT_COL_INDEX) <> "" Then
                ' Pit-out times are stored only for laps numbered above 1, so lap 1 and unparsed
                ' lap numbers (-1) never contribute one. The clock time is converted to race time
                ' by subtracting the row's offset.
                Dim aPitTime As Double = LapTimeStrings.ConvertTimeStringToDouble(lColumnList(TIME_OF_PIT_OUT_COL_INDEX).Trim().Trim(""""c).Trim()) - aTimeOffset
                aPitStopTimes.TimeOfPitOuts.Add(aPitTime)
            End If

            ' Store pitInTimes to assign later
            If TIME_OF_PIT_IN_COL_INDEX >= 0 AndAlso TIME_OF_PIT_IN_COL_INDEX < lColumnList.Count AndAlso
                lColumnList(TIME_OF_PIT_IN_COL_INDEX) <> "" Then

                ' PitStop with dummy data
                lLap.PitStop = New ImportPitStop(lCar.CarID, -1, "")

                ' A non-empty pit-in cell marks this lap as a pit lap with a placeholder stop. Its
                ' real times are filled in after all rows are read, in StartDataImport.
                Dim aPitTime As Double = LapTimeStrings.ConvertTimeStringToDouble(lColumnList(TIME_OF_PIT_IN_COL_INDEX).Trim().Trim(""""c).Trim()) - aTimeOffset
                aPitStopTimes.TimeOfPitIns.Add(aPitTime)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the same three-sector layout and two speed-trap entries (SPD1, SPD2) on every call,
    ''' whatever columns the file had. Only the generated GUID differs between calls.
    ''' </summary>
    Protected Function CreateDefault3SectorTrack() As AdvTrackInformationMessage
        Dim S1 As New SectorInfo("S1", "3", "1", 1000, False, True)
        Dim S2 As New SectorInfo("S2", "1", "2", 1000, False, False)
        Dim S3 As New SectorInfo("S3", "2", "3", 1000, True, False)

        Dim aListOfActiveSectors As New List(Of SectorInfo)
        aListOfActiveSectors.Add(S1)
        aListOfActiveSectors.Add(S2)
        aListOfActiveSectors.Add(S3)

        Dim aListOfSectors As New List(Of SectorInfo)
        Dim aListOfSectorGroups As New List(Of SectorInfo)
        Dim aSPD1 As New SpeedTrapInfo("SPD1", 0)
        Dim aSPD2 As New SpeedTrapInfo("SPD2", 1)
        Dim aListOfSPDSectors As New List(Of SpeedTrapInfo)

        aListOfSPDSectors.Add(aSPD1)
        aListOfSPDSectors.Add(aSPD2)

        Dim pMsg = New AdvTrackInformationMessage(
               aListOfActiveSectors,
               aListOfSectors,
               aListOfSectorGroups,
               aListOfSPDSectors,
               New List(Of SectorInfo)(),
               Guid.NewGuid().ToString(),
               3000,
               3,
       "3",
            False
               )
        Return pMsg


    End Function

    ''' <summary>
    ''' Maps the sector-file header. The speed-trap state is cleared first because
    ''' SetSpeedTrapColumnInitialization accumulates into it. When a name matches in several
    ''' columns, the last column wins, because each match overwrites the index.
    ''' </summary>
    Private Sub SetColumnIndexes(aLine As String)
        Dim lColumnList As String() = aLine.Split(",")

        SPD_COL_INDEXES.Clear()
        NUMBER_OF_SPEED_TRAPS = 0
        SPD1_COL_INDEX = -1

        For i As Integer = 0 To lColumnList.Count - 1
            SetColumnInitialization(CAR_ID_COLUMN_NAMES, CAR_ID_COL_INDEX, lColumnList(i), i)
            SetColumnInitialization(TEAM_NAME_COLUMN_NAMES, TEAM_NAME_COL_INDEX, lColumnList(i), i)
            SetColumnInitialization(CAR_MAKE_COLUMN_NAMES, CAR_MAKE_COL_INDEX, lColumnList(i), i)
            SetColumnInitialization(DRIVER_NAME_COLUMN_NAMES, DRIVER_NAME_COL_INDEX, lColumnList(i), i)
            SetColumnInitialization(TIME_OF_PIT_IN_COLUMN_NAMES, TIME_OF_PIT_IN_COL_INDEX, lColumnList(i), i)
            SetColumnInitialization(TIME_OF_PIT_OUT_COLUMN_NAMES, TIME_OF_PIT_OUT_COL_INDEX, lColumnList(i), i)
            SetColumnInitialization(LAP_NUMBER_COLUMN_NAMES, LAP_NUMBER_COL_INDEX, lColumnList(i), i)
            SetColumnInitialization(TIME_OF_DAY_COLUMN_NAMES, TIME_OF_DAY_COL_INDEX, lColumnList(i), i)
            SetColumnInitialization(ELAPSED_TIME_COLUMN_NAMES, ELAPSED_TIME_COL_INDEX, lColumnList(i), i)
            SetColumnInitialization(LAP_TIME_COLUMN_NAMES, LAP_TIME_COL_INDEX, lColumnList(i), i)
            SetColumnInitialization(S1_TIME_COLUMN_NAMES, S1_TIME_COL_INDEX, lColumnList(i), i)

            SetSpeedTrapColumnInitialization(lColumnList(i), i)
        Next


    End Sub

    ''' <summary>
    ''' Maps the result-file header under the same rule, where the last matching column wins.
    ''' </summary>
    Private Sub SetColumnIndexesResult(aLine As String)
        Dim lColumnList As String() = aLine.Split(",")

        For i As Integer = 0 To lColumnList.Count - 1
            SetColumnInitialization(RESULT_FILE_NR_COL_NAMES, RESULT_FILE_NR_COL_INDEX, lColumnList(i), i)
            SetColumnInitialization(RESULT_FILE_CAT_COL_NAMES, RESULT_FILE_CAT_COL_INDEX, lColumnList(i), i)
        Next

    End Sub

    ''' <summary>
    ''' The index is passed ByRef so the matching field itself is updated. A non-matching column
    ''' leaves it unchanged.
    ''' </summary>
    Private Sub SetColumnInitialization(aColumnNames As String(), ByRef aColumnIndexVariable As Integer, aCurrentColumnName As String, aCurrentIndex As Integer)

        If aColumnNames.Contains(NormalizeColumnName(aCurrentColumnName)) Then
            aColumnIndexVariable = aCurrentIndex
        End If
    End Sub

    ''' <summary>
    ''' For example, "Time Of Day" becomes "timeofday". Underscores are kept, so it would not match
    ''' "time_of_day", while "Time_Of_Day" would.
    ''' </summary>
    Private Function NormalizeColumnName(colName As String) As String
        Return colName.ToLower().Replace(" ", "")
    End Function

    ''' <summary>
    ''' A column index is added only once. After each addition the list is re-sorted, and
    ''' SPD1_COL_INDEX and the trap count are recomputed. For example, "Sector 1" at column 12 and
    ''' "HS" at column 15 give indexes [12, 15] and two traps.
    ''' </summary>
    Private Sub SetSpeedTrapColumnInitialization(aCurrentColumnName As String, aCurrentIndex As Integer)
        Dim aCurrentNomralizedColumnName As String = NormalizeColumnName(aCurrentColumnName)
        If SPD1_COLUMN_NAMES.Contains(aCurrentNomralizedColumnName) Then
            If Not SPD_COL_INDEXES.Contains(aCurrentIndex) Then
                SPD_COL_INDEXES.Add(aCurrentIndex)
                SPD_COL_INDEXES.Sort()
                SPD1_COL_INDEX = SPD_COL_INDEXES.First()
                NUMBER_OF_SPEED_TRAPS = SPD_COL_INDEXES.Count
            End If
        End If
    End Sub
End Class
