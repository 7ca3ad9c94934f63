' Imports lap-by-lap timing data from a single delimited text file, one row per lap, and turns it
' into timing messages for a session. StartDataImport calls ReadStandardGtOpenCSVfile, which
' splits the file into lines, picks the separator, builds the sector, speed-trap and
' non-track-sector column maps, and passes each row to ReadLine with flags derived from its
' neighbouring rows. ReadLine fills the base class's cars and laps; the laps are then ordered and
' converted into messages, using the three-sector track layout built by CreateDefault3SectorTrack.
' The column maps and separator are instance state, so they must be built by the file read before
' ReadLine or CreateDefault3SectorTrack runs.
Imports System.IO

Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.DataImport.Implementation
Imports BrivoVik.Core.Definitions.DataImport.Interfaces

Imports GalveZa.Core.Definitions.Communication.Messages

Imports BeldeVel.Core.NETStandard.Helpers
Imports BeldeVel.Core.NETStandard.Logging

''' <summary>
''' The attribute gives the importer a fixed identifier, a display name and a version string.
''' </summary>
<DataImporter("{006AD2DB-DCBB-4DEA-9E2C-1832FB68B4BD}", "GT Open", "1.0.0")>
Public Class GTOpenCSVImporter
    Inherits AbstractCSVImporter
    Implements IDataImporter

    ''' <summary>
    ''' One shared logger for all instances, used only for trace and debug output while lap times
    ''' are parsed.
    ''' </summary>
    Private Shared logger As ExtendedLogger = NLog.LogManager.GetCurrentClassLogger(GetType(ExtendedLogger))

    ''' <summary>
    ''' Default zero-based column positions for the expected file layout, plus the first data row;
    ''' these are public properties, so callers can remap columns before importing.
    ''' </summary>
    Public Sub New()
        ' Row 0 is the header, so data starts at row 1; the header is still read separately for
        ' the non-track sector names.
        StartingRow = 1
        CarNumberColumnIndex = 0
        CategoryColumnIndex = 23
        GroupColumnIndex = 24
        TeamNameColumnIndex = 22
        ManufacturerColumnIndex = 26
        DriverColumnIndex = 19
        LaptimeColumnIndex = 3
        SessionElapsedTimeColumnIndex = 13
        TimeOfDayColumnIndex = 14
        TrackStatusColumnIndex = -1
        LapNumberColumnIndex = 2
        TrackLocationColumnIndex = 5
        PitStopTimeIndex = 20
        ' Every column from this index to the end of the header row is treated as a named
        ' non-track sector.
        NonTrackSectorsStartingIndex = 29
    End Sub

    Public Property StartingRow() As Integer

    Public Property CarNumberColumnIndex As Integer

    Public Property CategoryColumnIndex As Integer

    Public Property GroupColumnIndex As Integer

    Public Property TeamNameColumnIndex As Integer

    Public Property ManufacturerColumnIndex As Integer

    Public Property DriverColumnIndex As Integer

    Public Property LaptimeColumnIndex As Integer

    Public Property SessionElapsedTimeColumnIndex As Integer

    Public Property TimeOfDayColumnIndex As Integer

    Public Property TrackStatusColumnIndex As Integer

    Public Property LapNumberColumnIndex As Integer

    Public Property TrackLocationColumnIndex As Integer

    Public Property PitStopTimeIndex As Integer

    Public Property NonTrackSectorsStartingIndex As Integer

    ''' <summary>
    ''' Filled by ReadStandardGtOpenCSVfile and read for every row by ReadLine; each
    ''' SectorCorrelation pairs a column index with a sector position and name.
    ''' </summary>
    Dim myListOfSectors As New List(Of SectorCorrelation)
    Dim myListOfSpeedTraps As New List(Of SectorCorrelation)

    ''' <summary>
    ''' Built from the header row, so its names also become the non-track sectors of the track
    ''' produced by CreateDefault3SectorTrack.
    ''' </summary>
    Dim myListOfNonTrackSectors As New List(Of SectorCorrelation)

    Dim myCategoryAlias As New CategoryAlias

    ''' <summary>
    ''' Comma by default; switched to a semicolon once per file read when the file contains more
    ''' semicolons than commas.
    ''' </summary>
    Dim mySeparationChar As String = ","

    Protected ReadOnly Property TimeOfDayOfImport As Date
        Get
            Return myTimeOfDayOfImport
        End Get
    End Property

    ''' <summary>
    ''' Captured when the instance is created; only its date part is used, as the calendar day that
    ''' every lap time of day is placed on.
    ''' </summary>
    Dim myTimeOfDayOfImport As Date = Date.Now

    Public ReadOnly Property ProtocolImportDescriptionsTimedSession As Object() Implements IDataImporter.ProtocolImportDescriptionsTimedSession
        Get
            Return {New ProtocolFileDescription("T&&S Import File", "CSV|*.csv", True)}
        End Get
    End Property

    Public ReadOnly Property ProtocolImportDescriptionsRaceSession As Object() Implements IDataImporter.ProtocolImportDescriptionsRaceSession
        Get
            Return {New ProtocolFileDescription("T&&S Import File", "CSV|*.csv", True)}
        End Get
    End Property

    ''' <summary>
    ''' Only the first file path is read. Passing Double.MaxValue as session start tells ReadLine to
    ''' take each lap's time of day from its own column rather than computing it from an offset.
    ''' </summary>
    Public Function StartDataImport(aFilePaths As String(), aStartNewSession As Boolean, aSessionType As Enums.eSessionType, aMergeSessions As Boolean) As DataImportResult Implements IDataImporter.StartDataImport
        ReadStandardGtOpenCSVfile(aFilePaths(0), aMergeSessions, Double.MaxValue)

        ' Laps are gathered from all cars into one ordered list before message generation.
        Dim aListOfLaps As List(Of ImportLap) = GetOrderedListOfLaps(myListOfCars)

        ' The file name without extension is passed to the message builder along with the cars,
        ' the ordered laps and a freshly built default track.
        Dim result As New DataImportResult With {
            .TimingMessages = GetHHMessages(System.IO.Path.GetFileNameWithoutExtension(aFilePaths(0)), myListOfCars, aListOfLaps, CreateDefault3SectorTrack, aStartNewSession, aSessionType)
            }

        Return result
    End Function

    ''' <summary>
    ''' aSessionStartTime is in seconds since midnight; Double.MaxValue means it is unknown.
    ''' </summary>
    Protected Sub ReadStandardGtOpenCSVfile(ByVal aFilePath As String, ByVal aMergeSessions As Boolean, ByVal aSessionStartTime As Double)
        Dim content As String

        ' The whole file is loaded into memory at once, because the loop below has to look at the
        ' previous and next lines around each row.
        Using stream As New StreamReader(aFilePath)
            content = stream.ReadToEnd()
        End Using

        ' Lines are split on carriage return first; if that yields a single piece, the file is
        ' assumed to use line feeds only and is split again on those.
        Dim aListOfLines() As String = content.Split(Chr(13))

        If aListOfLines.Count = 1 Then
            aListOfLines = content.Split(Chr(10))
        End If

        ' The separator is decided by counting over the whole content, e.g. 900 semicolons against
        ' 40 commas selects a semicolon.
        If content.Count(Function(x) x = ";") > content.Count(Function(x) x = ",") Then
            mySeparationChar = ";"
        End If

        If aListOfLines.Count > 0 Then
            ' Track sectors are fixed at columns 6, 8 and 10 and map to positions 0, 1 and 2.
            myListOfSectors.Add(New SectorCorrelation(6, 0, "S1", "1"))
            myListOfSectors.Add(New SectorCorrelation(8, 1, "S2", "2"))
            myListOfSectors.Add(New SectorCorrelation(10, 2, "S3", "3"))

            ' One speed trap, read from column 18.
            myListOfSpeedTraps.Add(New SectorCorrelation(18, 0, "Speed1"))

            ' The first line is the header; each column name from NonTrackSectorsStartingIndex
            ' onward becomes a non-track sector name, with -1 as its position.
            Dim aSplittedLines() As String = aListOfLines.First.Split(mySeparationChar)

            For i As Integer = NonTrackSectorsStartingIndex To aSplittedLines.Count - 1
                myListOfNonTrackSectors.Add(New SectorCorrelation(i, -1, aSplittedLines(i)))
            Next

            ' Rows for the same car are expected to be consecutive, because pit and last-lap
            ' detection compare a row only with its direct neighbours.
            For i As Integer = StartingRow To aListOfLines.Count - 1
                ' In merge mode a row is flagged as a car's last lap when the next row belongs to
                ' a different car, and the final row of the file is always flagged.
                If aMergeSessions Then
                    If i = aListOfLines.Count - 1 Then
                        'Last line
                        Dim myLastCar As String = aListOfLines(i - 1).Split(mySeparationChar)(CarNumberColumnIndex).Trim

                        Dim myCurrentCar As String = aListOfLines(i).Split(mySeparationChar)(CarNumberColumnIndex).Trim

                        Dim myIsInPits As Boolean = False

                        ' A car "is in pits" for this row when the previous row belongs to the
                        ' same car and its track location column reads "p", meaning the previous
                        ' lap ended in the pit lane.
                        If myCurrentCar = myLastCar Then
                            Dim myLastLine() As String = aListOfLines(i - 1).Split(mySeparationChar)

                            If myLastLine.Count > TrackLocationColumnIndex Then
                                'Get last part of last line
                                myIsInPits = IIf(myLastLine(TrackLocationColumnIndex).Trim.Trim(Chr(34)).Trim.ToLower = "p", True, False)
                            End If
                        End If

                        ' The final row is always passed as a car's last line, with the pit flag
                        ' taken from the row before it.
                        ReadLine(aListOfLines(i), True, myIsInPits, aSessionStartTime)
                    ElseIf i = 0 Then
                        'First line
                        Dim myCurrentCar As String = aListOfLines(i).Split(mySeparationChar)(CarNumberColumnIndex).Trim

                        ' For a first data row, the next row's car decides whether this row is
                        ' that car's last line.
                        Dim myNextCar As String = aListOfLines(i + 1).Split(mySeparationChar)(CarNumberColumnIndex).Trim

                        'If car number of multiple lines in a row is the same
                        ReadLine(aListOfLines(i), Not myCurrentCar = myNextCar, False, aSessionStartTime)
                    Else
                        'Line in the middle
                        Dim myLastCar As String = aListOfLines(i - 1).Split(mySeparationChar)(CarNumberColumnIndex).Trim
                        Dim myCurrentCar As String = aListOfLines(i).Split(mySeparationChar)(CarNumberColumnIndex).Trim
                        Dim myNextCar As String = aListOfLines(i + 1).Split(mySeparationChar)(CarNumberColumnIndex).Trim

                        Dim aIsInPits As Boolean = False

                        If myCurrentCar = myLastCar Then
                            Dim myLastLine() As String = aListOfLines(i - 1).Split(mySeparationChar)

                            If myLastLine.Count > TrackLocationColumnIndex Then
                                'Get last part of last line
                                aIsInPits = IIf(myLastLine(TrackLocationColumnIndex).Trim.Trim(Chr(34)).Trim.ToLower = "p", True, False)
                            End If
                        End If

                        ' A middle row is a car's last line when the following row has a different
                        ' car number, e.g. rows for cars 7, 7, 12 flag the second row of car 7.
                        ReadLine(aListOfLines(i), Not myCurrentCar = myNextCar, aIsInPits, aSessionStartTime)
                    End If
                Else
                    ' Without merging, no row is ever flagged as a car's last line; only the pit
                    ' flag from the previous row is computed.
                    If i = 0 Then
                        ReadLine(aListOfLines(i), False, False, aSessionStartTime)
                    Else
                        'Line in the middle
                        Dim myCurrentCar As String = aListOfLines(i).Split(mySeparationChar)(CarNumberColumnIndex).Trim
                        Dim myLastCar As String = aListOfLines(i - 1).Split(mySeparationChar)(CarNumberColumnIndex).Trim

                        Dim myIsInPits As Boolean = False

                        If myCurrentCar = myLastCar Then
                            Dim myLastLine() As String = aListOfLines(i - 1).Split(mySeparationChar)

                            If myLastLine.Count > TrackLocationColumnIndex Then
                                'Get last part of last line
                                myIsInPits = IIf(myLastLine(TrackLocationColumnIndex).Trim.Trim(Chr(34)).Trim.ToLower = "p", True, False)
                            End If
                        End If

                        ReadLine(aListOfLines(i), False, myIsInPits, aSessionStartTime)
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Parses one row into a new lap appended to the matching car, also updating the car's
    ''' category, team, make and driver. isLastLineForCar and anIsInPits come from the neighbour
    ''' comparison in ReadStandardGtOpenCSVfile.
    ''' </summary>
    Protected Sub ReadLine(ByVal aLine As String, ByVal isLastLineForCar As Boolean, ByVal anIsInPits As Boolean, aSessionStartTime As Double)
        Dim aSplittedLine() As String = aLine.Split(mySeparationChar)

        Dim myCarNumber As String

        ' A row without any separator, such as a blank trailing line, produces no lap.
        If Not aSplittedLine.Count = 1 Then
            myCarNumber = ""
            Dim mySessionElapsedTime As Double = 0

            Dim cTimeOfDayOfLap As Date

            Dim myLapTime As Double = 0


            If SessionElapsedTimeColumnIndex < aSplittedLine.Count Then
                Dim mySessionElapsedTimeString As String = aSplittedLine(SessionElapsedTimeColumnIndex).Trim.Trim(Chr(34)).Trim

                ' An empty elapsed-time cell is stored as -1, which also stops a time of day being
                ' computed from the session start.
                If mySessionElapsedTimeString.Length = 0 Then
                    mySessionElapsedTime = -1
                Else
                    mySessionElapsedTime = LapTimeStrings.ConvertTimeStringToDouble(mySessionElapsedTimeString)
                End If
            End If

            ' With a known session start, time of day is start plus elapsed, e.g. start 36000 s
            ' and elapsed 125.5 s gives 10:02:05.5 on the import date.
            If aSessionStartTime <> Double.MaxValue Then
                'Add session elapsed time and session starting time in seconds
                If mySessionElapsedTime >= 0 Then
                    cTimeOfDayOfLap = New Date(TimeOfDayOfImport.Year, TimeOfDayOfImport.Month, TimeOfDayOfImport.Day)
                    cTimeOfDayOfLap = cTimeOfDayOfLap.AddSeconds(aSessionStartTime + mySessionElapsedTime)
                End If
            Else
                ' Otherwise the time of day column is converted to seconds and added to midnight
                ' of the import date; if it is empty or negative, the lap keeps the default Date
                ' value.
                If TimeOfDayColumnIndex < aSplittedLine.Count Then
                    Dim myTimeOfDayString As String = aSplittedLine(TimeOfDayColumnIndex).Trim.Trim(Chr(34)).Trim

                    If myTimeOfDayString.Length > 0 Then
                        Dim aTime As Double = LapTimeStrings.ConvertTimeStringToDouble(myTimeOfDayString)

                        If aTime >= 0 Then
                            cTimeOfDayOfLap = New Date(TimeOfDayOfImport.Year, TimeOfDayOfImport.Month, TimeOfDayOfImport.Day)
                            cTimeOfDayOfLap = cTimeOfDayOfLap.AddSeconds(aTime)
                        End If
                    End If
                End If
            End If

            If CarNumberColumnIndex <= aSplittedLine.Count Then
                'Car Start 
                myCarNumber = aSplittedLine(CarNumberColumnIndex).Trim.Trim(Chr(34)).Trim

                ' The car is looked up by its trimmed, unquoted number through the base class, so
                ' repeated rows for one car add laps to the same car.
                Dim aCar As ImportCar = GetImportCar(myCarNumber)

                If CategoryColumnIndex < aSplittedLine.Count Then
                    If Not aSplittedLine(CategoryColumnIndex) Is Nothing AndAlso Not aSplittedLine(CategoryColumnIndex) = "" Then
                        ' The trimmed cell value is passed as both arguments to the alias lookup.
                        aCar.CarCategory = myCategoryAlias.GetCategoryDescription(aSplittedLine(CategoryColumnIndex).Trim, aSplittedLine(CategoryColumnIndex).Trim)
                    End If
                End If

                If GroupColumnIndex < aSplittedLine.Count Then
                    If Not aSplittedLine(GroupColumnIndex) Is Nothing AndAlso Not aSplittedLine(GroupColumnIndex) = "" Then
                        ' The group is appended to the category after a space, e.g. category "GT3"
                        ' and group "Pro" give "GT3 Pro" unless aliases replace them.
                        aCar.CarCategory = aCar.CarCategory & " " & myCategoryAlias.GetCategoryDescription(aSplittedLine(GroupColumnIndex).Trim, aSplittedLine(GroupColumnIndex).Trim)
                    End If
                End If

                If TeamNameColumnIndex < aSplittedLine.Count Then
                    If Not aSplittedLine(TeamNameColumnIndex) Is Nothing AndAlso Not aSplittedLine(TeamNameColumnIndex) = "" Then
                        ' Team and make are overwritten by each non-empty row, so the car keeps
                        ' the values from its last row that has them.
                        aCar.TeamName = aSplittedLine(TeamNameColumnIndex)
                    End If
                End If

                If ManufacturerColumnIndex < aSplittedLine.Count Then
                    If Not aSplittedLine(ManufacturerColumnIndex) Is Nothing AndAlso Not aSplittedLine(ManufacturerColumnIndex) = "" Then
                        aCar.CarMake = aSplittedLine(ManufacturerColumnIndex)
                    End If
                End If

                Dim aCurrentLap As New ImportLap(aCar.CarID)

                aCar.ListOfLaps.Add(aCurrentLap)

                'Read Lap Data!
                aCurrentLap.ElapsedTime = mySessionElapsedTime
                aCurrentLap.LapTimeOfDay = cTimeOfDayOfLap

                Dim myLapNumber As Integer = -1

                If LapNumberColumnIndex < aSplittedLine.Count Then
                    ' A missing or non-numeric lap number becomes -1, which also counts as "not
                    ' lap 1" for the pit checks below.
                    If Not Integer.TryParse(aSplittedLine(LapNumberColumnIndex), myLapNumber) Then
                        myLapNumber = -1
                    End If
                End If

                aCurrentLap.LapNumber = myLapNumber

                If DriverColumnIndex < aSplittedLine.Count Then
                    Dim myDriver As String = aSplittedLine(DriverColumnIndex).Trim.Trim(Chr(34)).Trim

                    aCurrentLap.Driver = myDriver

                    aCar.DriverName = myDriver
                End If

                ' On any lap other than lap 1, a positive pit stop time while the car did not
                ' start the lap in the pits marks the lap as having begun outside the pits and
                ' clears its driver.
                If myLapNumber <> 1 Then
                    'Set pit in time from last line (to keep last lap time)
                    If PitStopTimeIndex < aSplittedLine.Count AndAlso Not aSplittedLine(PitStopTimeIndex).Trim = "" AndAlso LapTimeStrings.ConvertTimeStringToDouble(aSplittedLine(PitStopTimeIndex).Trim.Trim(Chr(34)).Trim.ToLower) > 0 AndAlso anIsInPits = False Then
                        aCurrentLap.IsInLap_NotInPitsAtStartOfLap = True
                        aCurrentLap.Driver = ""
                    End If
                Else
                    ' On lap 1, a positive pit stop time only marks the lap as a pit-out lap.
                    If PitStopTimeIndex < aSplittedLine.Count AndAlso Not aSplittedLine(PitStopTimeIndex).Trim = "" AndAlso LapTimeStrings.ConvertTimeStringToDouble(aSplittedLine(PitStopTimeIndex).Trim.Trim(Chr(34)).Trim.ToLower) > 0 Then
                        'First lap is the out lap
                        aCurrentLap.IsPitOut = True
                    End If
                End If

                If myLapNumber <> 1 Then
                    Dim myPitOutTime As Double = -1

                    ' The same pit stop condition, without the pit flag check, also marks later
                    ' laps as pit-out and stores the converted pit stop time.
                    If PitStopTimeIndex < aSplittedLine.Count AndAlso Not aSplittedLine(PitStopTimeIndex).Trim = "" AndAlso LapTimeStrings.ConvertTimeStringToDouble(aSplittedLine(PitStopTimeIndex).Trim.Trim(Chr(34)).Trim.ToLower) > 0 Then
                        myPitOutTime = LapTimeStrings.ConvertTimeStringToDouble(aSplittedLine(PitStopTimeIndex).Trim.Trim(Chr(34)).Trim.ToLower)
                        aCurrentLap.IsPitOut = True
                        aCurrentLap.PitStopTimeIfPitOut = myPitOutTime
                    End If
                End If

                For i As Integer = 0 To myListOfSectors.Count - 1
                    If myListOfSectors(i).ColumnIndex < aSplittedLine.Count Then
                        Dim aSectorTime As Double = LapTimeStrings.ConvertTimeStringToDouble(aSplittedLine(myListOfSectors(i).ColumnIndex).Trim.Trim(Chr(34)).Trim)

                        ' Non-positive or unparsable sector times become a -1 placeholder so the
                        ' sector list keeps one entry per sector position.
                        If aSectorTime > 0 Then
                            aCurrentLap.ListOfSectors.Add(New ImportSector(aSectorTime))
                        Else
                            aCurrentLap.ListOfSectors.Add(New ImportSector(-1))
                        End If
                    End If
                Next

                For Each aNonTrackSector As SectorCorrelation In myListOfNonTrackSectors
                    If aNonTrackSector.ColumnIndex < aSplittedLine.Count Then
                        Dim aSectorTime As Double = LapTimeStrings.ConvertTimeStringToDouble(aSplittedLine(aNonTrackSector.ColumnIndex).Trim.Trim(Chr(34)).Trim)

                        ' Non-track sectors are added only when their time is positive, so each
                        ' lap holds only the ones it actually has.
                        If aSectorTime > 0 Then
                            aCurrentLap.ListOfNonTrackSectors.Add(New ImportNonTrackSector(aSectorTime, aNonTrackSector.SectorName))
                        End If
                    End If
                Next

                For i As Integer = 0 To myListOfSpeedTraps.Count - 1
                    If myListOfSpeedTraps(i).ColumnIndex < aSplittedLine.Count Then
                        ' Any parse failure for a speed value is swallowed, so a bad speed cell
                        ' drops only that trap reading and not the lap.
                        Try
                            If Not aSplittedLine(myListOfSpeedTraps(i).ColumnIndex).Trim.Trim(Chr(34)).Trim = "" Then
                                Dim aSpeedTimeSpeedTrap As Double = StringFunctions.ParseStringAsDouble(aSplittedLine(myListOfSpeedTraps(i).ColumnIndex).Trim.Trim(Chr(34)).Trim)

                                If Not Double.IsNaN(aSpeedTimeSpeedTrap) Then
                                    aCurrentLap.ListOfSpeedTraps.Add(New ImportSpeedTrap("Speed1", aSpeedTimeSpeedTrap))
                                End If
                            End If
                        Catch ex As Exception

                        End Try
                    End If
                Next

                ' A "p" in the track location column means this lap ended in the pit lane, so it
                ' becomes an in-lap with its pit entry at the lap's elapsed time.
                If TrackLocationColumnIndex < aSplittedLine.Count Then
                    If aSplittedLine(TrackLocationColumnIndex).Trim.Trim(Chr(34)).Trim.ToLower = "p" Then
                        aCurrentLap.IsInLap = True
                        aCurrentLap.PitInTime = mySessionElapsedTime
                    End If
                End If

                logger.Trace("Starting lap time read.")

                If LaptimeColumnIndex < aSplittedLine.Count Then
                    logger.Trace("Lap time column present.")

                    Dim myLapTimeString As String = aSplittedLine(LaptimeColumnIndex).Trim.Trim(Chr(34)).Trim

                    logger.Trace("Lap time string read: " + myLapTimeString)

                    myLapTime = LapTimeStrings.ConvertTimeStringToDouble(myLapTimeString)

                    ' Only a positive lap time is stored; other values are logged at debug level
                    ' and the lap keeps its default lap time.
                    If myLapTime > 0 Then
                        logger.Trace("Lap time string parsed successfully: " + CStr(myLapTime))
                        aCurrentLap.LapTime = myLapTime
                    Else
                        'Info shows an issue with the lap time in the csv file.

                        logger.Debug("Invalid lap time in csv import: " + myLapTimeString + " " + CStr(myLapTime))
                    End If
                End If

                ' A car's last line that did not start in the pits is closed as an in-lap at its
                ' elapsed time, with a pit-out required after the start/finish line.
                If isLastLineForCar AndAlso anIsInPits = False Then
                    aCurrentLap.IsInLap = True
                    aCurrentLap.PitInTime = mySessionElapsedTime
                    aCurrentLap.PitOutRequiredAfterSF = True
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds a three-sector track layout whose sector names and numbers match those in
    ''' myListOfSectors and whose speed trap name matches the one ReadLine uses. S1 is the only
    ''' sector with the last constructor flag set and S3 the only one with the flag before it.
    ''' Non-track sectors are taken from the header names collected during the file read, so this
    ''' must be called after that read to include them. A new GUID string is generated on every
    ''' call.
    ''' </summary>
    Protected Overridable Function CreateDefault3SectorTrack() As AdvTrackInformationMessage
        Dim aSector1 As New SectorInfo("S1", "3", "1", 1000, False, True)

        Dim aSector2 As New SectorInfo("S2", "1", "2", 1000, False, False)

        Dim aSector3 As New SectorInfo("S3", "2", "3", 1000, True, False)

        Dim aListOfSectors As New List(Of SectorInfo)

        aListOfSectors.Add(aSector1)

        aListOfSectors.Add(aSector2)

        aListOfSectors.Add(aSector3)

        Dim aListOfVirtualSectors As New List(Of SectorInfo)

        Dim aListOfPitStopSectors As New List(Of SectorInfo)

        Dim aSpeedTrap As New SpeedTrapInfo("Speed1", 0)

        Dim aListOfSpeedTraps As New List(Of SpeedTrapInfo)

        aListOfSpeedTraps.Add(aSpeedTrap)

        Dim aListOfNonTrackSectors As New List(Of SectorInfo)

        For Each aSector As SectorCorrelation In myListOfNonTrackSectors
            aListOfNonTrackSectors.Add(New SectorInfo(aSector.SectorName, aSector.SectorName, aSector.SectorName, 1, False, False))
        Next

        Dim aTrack As New AdvTrackInformationMessage(aListOfSectors, aListOfVirtualSectors, aListOfPitStopSectors, aListOfSpeedTraps, aListOfNonTrackSectors, Guid.NewGuid.ToString, 3000, 3, "3", False)

        Return aTrack
    End Function
End Class
