' Reads a semicolon-separated lap timing CSV into cars and laps and turns them into timing
' messages plus a matching track layout. StartDataImport calls ReadStandardAlKamelCSVfile, which
' maps header names to column indexes and then passes each data row to ReadLine together with
' flags worked out from the neighbouring rows (whether it is the car's last row, whether the car
' was in the pit lane on the previous row). ReadLine adds one ImportLap per row to the car
' returned by GetImportCar and fills in times, pit information, sectors, non-track sectors and
' speed traps. CreateDefault3SectorTrack builds the sector layout from the sector columns found in
' the header. The shared s_SessionTimeOffset carries an elapsed-time shift from one merged import
' to the next.
Option Strict On
Option Explicit On

Imports System.IO
Imports System.Text.RegularExpressions
Imports BeldeVel.Core.NETStandard.Helpers
Imports BeldeVel.Core.NETStandard.Logging
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.DataImport.Implementation
Imports BrivoVik.Core.Definitions.DataImport.Interfaces
Imports BrivoVik.Core.Definitions.Enums
Imports GalveZa.Core.Definitions.Communication.Messages

''' <summary>
''' Registers the importer with an identifier, a display name and a version string.
''' </summary>
<BrivoVik.Core.Definitions.DataImport.Implementation.DataImporterAttribute("{335AF1CC-835F-477F-8D1A-321478172E7B}", "WEC/ELMS Al Kamel", "1.0.0")> _
Public Class AlKamelCSVImporter
    Inherits AbstractCSVImporter
    Implements IDataImporter

    ''' <summary>
    ''' Used only in ReadLine, to trace and report how each lap time cell is parsed.
    ''' </summary>
    Private Shared logger As ExtendedLogger = CType(NLog.LogManager.GetCurrentClassLogger(GetType(ExtendedLogger)), ExtendedLogger)

    ''' <summary>
    ''' Row 0 is the header, so data rows start at 1. These defaults apply whenever the header has
    ''' no matching name. Category, team, manufacturer, driver, elapsed, time of day, pit time and
    ''' the non-track start index can be replaced by header matches. Car number, lap time, lap
    ''' number and track location always use the values below.
    ''' </summary>
    Public Property StartingRow As Integer = 1
    Public Property CarNumberColumnIndex As Integer = 0
    Public Property CategoryColumnIndex As Integer = 21
    Public Property TeamNameColumnIndex As Integer = 23
    Public Property ManufacturerColumnIndex As Integer = 24
    Public Property DriverColumnIndex As Integer = 19
    Public Property LaptimeColumnIndex As Integer = 3
    Public Property SessionElapsedTimeColumnIndex As Integer = 13
    Public Property TimeOfDayColumnIndex As Integer = 14
    Public Property TrackStatusColumnIndex As Integer = -1
    Public Property LapNumberColumnIndex As Integer = 2
    Public Property TrackLocationColumnIndex As Integer = 5
    Public Property PitStopTimeIndex As Integer = 20
    Public Property NonTrackSectorsStartingIndex As Integer = 25
    ''' <summary>
    ''' Stays -1 unless the header has a "flag_at_fl" column. While it is -1, ReadLine sets no track
    ''' status.
    ''' </summary>
    Private myTrackStatusIndex As Integer = -1
    ''' <summary>
    ''' Shared by all instances and added to every non-negative elapsed time. StartDataImport resets
    ''' it to 0 for a new session and raises it after a merged import, so the next file's times
    ''' follow on from this one.
    ''' </summary>
    Private Shared s_SessionTimeOffset As Double = 0
    Public Property IsNorthAmerica As Boolean = False
    ''' <summary>
    ''' Copied from the import argument so ReadLine can leave file lap numbers off merged laps.
    ''' </summary>
    Private myMergeSessions As Boolean = False
    ''' <summary>
    ''' Filled from the header row. ReadLine reads these lists for every row, and
    ''' CreateDefault3SectorTrack reads them to describe the layout.
    ''' </summary>
    Private myListOfSectors As New List(Of SectorCorrelation)
    Private myListOfSpeedTraps As New List(Of SectorCorrelation)
    Private myListOfNonTrackSectors As New List(Of SectorCorrelation)

    Private myCategoryAlias As New CategoryAlias

    ''' <summary>
    ''' Set when the instance is created. Only its date part is used, as the midnight that lap times
    ''' of day are counted from.
    ''' </summary>
    Private myTimeOfDayOfImport As Date = Date.Now
    Protected ReadOnly Property TimeOfDayOfImport() As Date
        Get
            Return myTimeOfDayOfImport
        End Get
    End Property

    ReadOnly Property ProtocolImportDescriptionsTimedSession As Object() Implements IDataImporter.ProtocolImportDescriptionsTimedSession
        Get
            Return {New ProtocolFileDescription("T&&S Import File", "CSV|*.csv", True)}
        End Get
    End Property

    ReadOnly Property ProtocolImportDescriptionsRaceSession As Object() Implements IDataImporter.ProtocolImportDescriptionsRaceSession
        Get
            Return {New ProtocolFileDescription("T&&S Import File", "CSV|*.csv", True)}
        End Get
    End Property

    ''' <summary>
    ''' Only the first path is read. The car list is passed to GetOrderedListOfLaps, and the result
    ''' feeds both the merge offset and the timing messages.
    ''' </summary>
    Function StartDataImport(aFilePaths() As String, aStartNewSession As Boolean, aSessionType As eSessionType, aMergeSessions As Boolean) As DataImportResult Implements IDataImporter.StartDataImport
        If aStartNewSession Then
            s_SessionTimeOffset = 0
        End If
        ' Double.MaxValue tells ReadLine that there is no session start time, so it takes the time
        ' of day from the CSV column.
        ReadStandardAlKamelCSVfile(aFilePaths(0), aMergeSessions, Double.MaxValue)
        Dim myOrderedListOfLaps As List(Of ImportLap) = GetOrderedListOfLaps(myListOfCars)

        If aMergeSessions = True Then
            ' Rounds the latest elapsed time up to the next 600-second boundary. For example, a
            ' maximum of 3725 s gives 3725 / 600 = 6.21, ceiling 7, so the offset is 4200 s.
            ' DefaultIfEmpty makes an empty lap list give 0.
            s_SessionTimeOffset = Math.Ceiling(myOrderedListOfLaps.Select(Function(l) l.ElapsedTime).DefaultIfEmpty(0.0).Max / 600.0) * 600.0
        End If
        ' The file name without its extension, the cars, the ordered laps and the layout from
        ' CreateDefault3SectorTrack are all passed to GetHHMessages.
        Return New DataImportResult With {.TimingMessages = GetHHMessages(Path.GetFileNameWithoutExtension(aFilePaths(0)), myListOfCars, myOrderedListOfLaps, CreateDefault3SectorTrack, aStartNewSession, aSessionType)}
    End Function

    Protected Sub ReadStandardAlKamelCSVfile(aFilePath As String, aMergeSessions As Boolean, aSessionStartTime As Double)
        myMergeSessions = aMergeSessions
        Dim myFileContent As String
        Using r As New StreamReader(aFilePath)
            myFileContent = r.ReadToEnd
        End Using
        ' Splits on carriage return and falls back to line feed only when there is no carriage
        ' return at all. With CRLF endings each line after the first starts with a line feed,
        ' which the later field Trim calls remove.
        Dim myArrOfLines As String() = myFileContent.Split(CChar(vbCr))
        If myArrOfLines.Count = 1 Then
            myArrOfLines = myFileContent.Split(CChar(vbLf))
        End If
        ' The header name must also be 2 or 3 characters long. For example, "S2" becomes sector
        ' number 2, stored with index 1 and the name "2".
        Dim mySectorRegex As New Regex("S\d{1,2}")
        ' Matches "SP" followed by any word character anywhere in the name. Each match becomes a
        ' speed trap column.
        Dim mySpeedTrapRegex As New Regex("SP\w{1}")
        If myArrOfLines.Count > 0 Then
            ' Header cells are matched after surrounding spaces and double quotes are removed.
            Dim myArrOfFields As String() = myArrOfLines(0).Split(";"c)
            Dim mySectorCounter As Integer = 0
            For i = 0 To myArrOfFields.Count - 1
                Dim myFieldName As String = myArrOfFields(i).Trim.Trim(CChar("""")).Trim
                If mySectorRegex.IsMatch(myFieldName) Then
                    If myFieldName.Length = 2 OrElse myFieldName.Length = 3 Then
                        Dim mySectorNumber As Integer = Integer.Parse(myFieldName.Substring(1))
                        myListOfSectors.Add(New SectorCorrelation(i, mySectorNumber - 1, myFieldName, mySectorNumber.ToString))
                        mySectorCounter += 1
                        ' Skips the other name checks, so a sector column cannot also be taken as
                        ' a category, team or other column.
                        Continue For
                    End If
                End If
                If mySpeedTrapRegex.IsMatch(myFieldName) Then
                    myListOfSpeedTraps.Add((New SectorCorrelation(i, i, myFieldName)))
                ElseIf myFieldName.ToLower.Contains("flag_at_fl") Then
                    myTrackStatusIndex = i
                    ' Every column after the flag column is a candidate non-track sector.
                    NonTrackSectorsStartingIndex = i + 1
                ElseIf myFieldName.ToLower.Contains("category") Then
                    CategoryColumnIndex = i
                ElseIf myFieldName.ToLower.Contains("team") Then
                    TeamNameColumnIndex = i
                ElseIf myFieldName.ToLower.Contains("manufacturer") Then
                    ManufacturerColumnIndex = i
                ElseIf myFieldName.ToLower.Contains("driver_name") Then
                    DriverColumnIndex = i
                ElseIf myFieldName.ToLower = "elapsed" Then
                    SessionElapsedTimeColumnIndex = i
                    ' The time-of-day column is taken to be the column right after the one named
                    ' exactly "elapsed".
                    TimeOfDayColumnIndex = i + 1
                ElseIf myFieldName.ToLower.Contains("pit_time") Then
                    PitStopTimeIndex = i
                End If
            Next
            ' Every non-empty header cell from the start index onwards becomes a non-track sector,
            ' unless it contains "_seconds", "_time" or "_elapsed". These cells are not
            ' quote-trimmed, and their sector index is -1.
            For i = NonTrackSectorsStartingIndex To myArrOfFields.Count - 1
                If String.IsNullOrEmpty(myArrOfFields(i)) = False AndAlso myArrOfFields(i).ToLower.Contains("_seconds") = False AndAlso myArrOfFields(i).ToLower.Contains("_time") = False AndAlso myArrOfFields(i).ToLower.Contains("_elapsed") = False Then
                    myListOfNonTrackSectors.Add(New SectorCorrelation(i, -1, myArrOfFields(i)))
                End If
            Next
            ' The i = 0 branches below run only when StartingRow is set to 0.
            For i = StartingRow To myArrOfLines.Count - 1
                ' In merge mode, a row is the car's last row when the next row has a different car
                ' number. The car counts as in the pits when the previous row for the same car has
                ' track location "B".
                If aMergeSessions Then
                    ' The final row always counts as its car's last row. A trailing empty line
                    ' after the last CR also produces a different car number, so the last data row
                    ' is marked too.
                    If i = myArrOfLines.Count - 1 Then
                        Dim previousCarNumber = myArrOfLines(i - 1).Split(";"c)(CarNumberColumnIndex).Trim

                        Dim currentLineCarNumber = myArrOfLines(i).Split(";"c)(CarNumberColumnIndex).Trim

                        Dim myIsInPit As Boolean = False
                        If currentLineCarNumber = previousCarNumber Then
                            Dim myFields As String() = myArrOfLines(i - 1).Split(";"c)
                            If myFields.Count > TrackLocationColumnIndex Then

                                myIsInPit = CBool(IIf(myFields(TrackLocationColumnIndex).Trim.Trim(CChar("""")).Trim.ToLower = "b", True, False))
                            End If

                        End If

                        ReadLine(myArrOfLines(i), True, myIsInPit, aSessionStartTime)
                    ElseIf i = 0 Then
                        Dim currentLineCarNumber = myArrOfLines(i).Split(";"c)(CarNumberColumnIndex).Trim
                        Dim nextLineCarNumber = myArrOfLines(i + 1).Split(";"c)(CarNumberColumnIndex).Trim
                        ReadLine(myArrOfLines(i), currentLineCarNumber <> nextLineCarNumber, False, aSessionStartTime)
                    Else
                        Dim previousCarNumber = myArrOfLines(i - 1).Split(";"c)(CarNumberColumnIndex).Trim
                        Dim currentLineCarNumber = myArrOfLines(i).Split(";"c)(CarNumberColumnIndex).Trim
                        Dim nextLineCarNumber = myArrOfLines(i + 1).Split(";"c)(CarNumberColumnIndex).Trim
                        Dim myIsInPit As Boolean = False
                        If currentLineCarNumber = previousCarNumber Then
                            Dim myFields As String() = myArrOfLines(i - 1).Split(";"c)
                            If myFields.Count > TrackLocationColumnIndex Then

                                myIsInPit = CBool(IIf(myFields(TrackLocationColumnIndex).Trim.Trim(CChar("""")).Trim.ToLower = "b", True, False))
                            End If
                        End If
                        ReadLine(myArrOfLines(i), currentLineCarNumber <> nextLineCarNumber, myIsInPit, aSessionStartTime)
                    End If

                Else
                    ' Without merging, isLastLineForCar is always False, so ReadLine never forces
                    ' a closing in-lap.
                    If i = 0 Then
                        ReadLine(myArrOfLines(i), False, False, aSessionStartTime)
                    Else
                        Dim currentCarNumber = myArrOfLines(i).Split(";"c)(CarNumberColumnIndex).Trim
                        Dim previousCarNumber = myArrOfLines(i - 1).Split(";"c)(CarNumberColumnIndex).Trim
                        Dim myIsInPit As Boolean = False
                        If currentCarNumber = previousCarNumber Then
                            Dim myFields As String() = myArrOfLines(i - 1).Split(";"c)
                            If myFields.Count > TrackLocationColumnIndex Then
                                myIsInPit = myFields(TrackLocationColumnIndex).Trim.Trim(CChar("""")).Trim.ToLower = "b"
                            End If

                        End If
                        ReadLine(myArrOfLines(i), False, myIsInPit, aSessionStartTime)
                    End If
                End If
            Next
        End If
    End Sub

    Protected Sub ReadLine(aLine As String, isLastLineForCar As Boolean, anIsInPits As Boolean, aSessionStartTime As Double)
        Dim myFields As String() = aLine.Split(";"c)
        ' Blank lines and lines without a semicolon give a single field and are skipped.
        If myFields.Count <> 1 Then
            Dim myRowCarID As String = ""
            Dim myRowSessionElapsedTime As Double = 0
            Dim myRowlapTime As Double = 0
            Dim myLapTimeOfDay As Date

            If SessionElapsedTimeColumnIndex < myFields.Count Then
                Dim myStrTime As String = myFields(SessionElapsedTimeColumnIndex).Trim.Trim(CChar("""")).Trim
                ' An empty elapsed cell gives -1, and the check below then skips the offset.
                If myStrTime.Length = 0 Then
                    myRowSessionElapsedTime = -1
                Else
                    myRowSessionElapsedTime = LapTimeStrings.ConvertTimeStringToDouble(myStrTime)
                End If

            End If
            If myRowSessionElapsedTime >= 0 Then
                myRowSessionElapsedTime += s_SessionTimeOffset
            End If
            ' With a given session start, the time of day is the import date's midnight plus start
            ' plus elapsed. For example, 36000 + 125.4 gives 10:02:05.4. If neither branch assigns
            ' a value, the lap keeps the default Date.
            If aSessionStartTime <> Double.MaxValue Then
                If myRowSessionElapsedTime >= 0 Then
                    myLapTimeOfDay = New DateTime(TimeOfDayOfImport.Year, TimeOfDayOfImport.Month, TimeOfDayOfImport.Day)
                    myLapTimeOfDay = myLapTimeOfDay.AddSeconds(aSessionStartTime + myRowSessionElapsedTime)
                End If
            Else
                If TimeOfDayColumnIndex < myFields.Count Then
                    Dim myStrTime As String = myFields(TimeOfDayColumnIndex).Trim.Trim(CChar("""")).Trim
                    If myStrTime.Length > 0 Then
                        Dim myNumTime As Double = LapTimeStrings.ConvertTimeStringToDouble(myStrTime)
                        If myNumTime >= 0 Then
                            myLapTimeOfDay = New DateTime(TimeOfDayOfImport.Year, TimeOfDayOfImport.Month, TimeOfDayOfImport.Day)
                            myLapTimeOfDay = myLapTimeOfDay.AddSeconds(myNumTime)
                        End If
                    End If
                End If
            End If

            ' The car id is the car-number cell without spaces or quotes. Each row adds a lap to
            ' the car that GetImportCar returns for that id.
            If CarNumberColumnIndex <= myFields.Count Then
                myRowCarID = myFields(CarNumberColumnIndex).Trim.Trim(CChar("""")).Trim
                Dim myImportCar As ImportCar = GetImportCar(myRowCarID)
                If CategoryColumnIndex < myFields.Count Then
                    If myFields(CategoryColumnIndex) IsNot Nothing Then
                        If myFields(CategoryColumnIndex).Trim.Trim(CChar("""")).Trim <> "" Then
                            ' The emptiness check ignores quotes, but the value given to the alias
                            ' lookup is only space-trimmed.
                            myImportCar.CarCategory = myCategoryAlias.GetCategoryDescription(myFields(CategoryColumnIndex).Trim, myFields(CategoryColumnIndex).Trim)
                        End If
                    End If
                End If
                If TeamNameColumnIndex < myFields.Count Then
                    If myFields(TeamNameColumnIndex) IsNot Nothing Then
                        ' Team and manufacturer are stored exactly as read. A later row's
                        ' non-empty value replaces an earlier one.
                        If myFields(TeamNameColumnIndex) <> "" Then
                            myImportCar.TeamName = myFields(TeamNameColumnIndex)
                        End If
                    End If
                End If
                If ManufacturerColumnIndex < myFields.Count Then
                    If myFields(ManufacturerColumnIndex) IsNot Nothing Then
                        If myFields(ManufacturerColumnIndex) <> "" Then
                            myImportCar.CarMake = myFields(ManufacturerColumnIndex)
                        End If
                    End If
                End If
                Dim myLap As New ImportLap(myImportCar.CarID)
                myImportCar.ListOfLaps.Add(myLap)
                myLap.ElapsedTime = myRowSessionElapsedTime
                myLap.LapTimeOfDay = myLapTimeOfDay
                ' "FCY" becomes Caution in North America mode and FullCourseYellow otherwise. "SF"
                ' always becomes Caution. Any other text leaves the lap's default status.
                If myTrackStatusIndex <> -1 AndAlso myTrackStatusIndex < myFields.Count Then
                    Dim myTrackStatusStr As String = myFields(myTrackStatusIndex).Trim.Trim(CChar("""")).Trim
                    If myTrackStatusStr = "FCY" Then
                        If IsNorthAmerica Then
                            myLap.TrackStatus = eTrackStatus.Caution
                        Else
                            myLap.TrackStatus = eTrackStatus.FullCourseYellow
                        End If
                    ElseIf myTrackStatusStr = "SF" Then
                        myLap.TrackStatus = eTrackStatus.Caution
                    End If
                End If

                ' Stays -1 when the column is missing or is not an integer.
                Dim myRowLaptNumber As Integer = -1
                If LapNumberColumnIndex < myFields.Count Then
                    If Integer.TryParse(myFields(LapNumberColumnIndex).Trim.Trim(CChar("""")).Trim, myRowLaptNumber) = False Then
                        myRowLaptNumber = -1
                    End If
                End If
                ' When merging, the file's lap number is not stored on the lap, but it is still
                ' used for the pit checks below.
                If myMergeSessions = False Then
                    myLap.LapNumber = myRowLaptNumber
                End If

                If DriverColumnIndex < myFields.Count Then
                    Dim myDriverName As String = myFields(DriverColumnIndex).Trim.Trim(CChar("""")).Trim
                    myLap.Driver = myDriverName
                    myImportCar.DriverName = myDriverName
                End If
                ' On any lap except lap 1, a pit time marks the lap as an in-lap that did not
                ' start in the pits, as long as the car was not in the pit lane on its previous
                ' row. The driver is then cleared. On lap 1, a pit time only marks a pit-out.
                If myRowLaptNumber <> 1 Then
                    If PitStopTimeIndex < myFields.Count Then
                        If myFields(PitStopTimeIndex).Trim.Trim(CChar("""")).Trim <> "" Then

                            If anIsInPits = False Then
                                myLap.IsInLap_NotInPitsAtStartOfLap = True
                                myLap.Driver = ""
                            End If
                        End If
                    End If

                Else
                    If PitStopTimeIndex < myFields.Count Then
                        If myFields(PitStopTimeIndex).Trim.Trim(CChar("""")).Trim <> "" Then
                            myLap.IsPitOut = True
                        End If
                    End If
                End If

                ' The same pit-time test runs again and also sets the pit-out data. For example,
                ' lap 15 with a pit time and a previous row not at "B" ends up with
                ' IsInLap_NotInPitsAtStartOfLap, an empty driver, IsPitOut and PitStopTimeIfPitOut
                ' all set.
                If myRowLaptNumber <> 1 Then
                    Dim myPitTime As Double = -1
                    If PitStopTimeIndex < myFields.Count Then
                        If myFields(PitStopTimeIndex).Trim.Trim(CChar("""")).Trim <> "" Then
                            myPitTime = LapTimeStrings.ConvertTimeStringToDouble(myFields(PitStopTimeIndex).Trim.Trim(CChar("""")).Trim.ToLower)
                            myLap.IsPitOut = True
                            myLap.PitStopTimeIfPitOut = myPitTime
                        End If
                    End If

                End If
                ' Adds one entry per sector column present and uses -1 when the time is not
                ' positive. Sector positions therefore keep the header order.
                For i = 0 To myListOfSectors.Count - 1
                    If myListOfSectors(i).ColumnIndex < myFields.Count Then
                        Dim mySectorTime As Double = LapTimeStrings.ConvertTimeStringToDouble(myFields(myListOfSectors(i).ColumnIndex).Trim.Trim(CChar("""")).Trim)
                        If mySectorTime > 0 Then
                            myLap.ListOfSectors.Add(New ImportSector(mySectorTime))
                        Else
                            myLap.ListOfSectors.Add(New ImportSector(-1))
                        End If
                    End If

                Next
                ' Non-track sectors are added only when their time is positive, together with the
                ' header name.
                For Each curNonTrackSector In myListOfNonTrackSectors
                    If curNonTrackSector.ColumnIndex < myFields.Count Then
                        Dim myTime As Double = LapTimeStrings.ConvertTimeStringToDouble(myFields(curNonTrackSector.ColumnIndex).Trim.Trim(CChar("""")).Trim)
                        If myTime > 0 Then
                            myLap.ListOfNonTrackSectors.Add(New ImportNonTrackSector(myTime, curNonTrackSector.SectorName))
                        End If
                    End If
                Next
                ' Every speed trap column is recorded under the name "Speed1", which matches the
                ' single speed trap defined in CreateDefault3SectorTrack. NaN values are skipped,
                ' and any parse exception is ignored.
                For i = 0 To myListOfSpeedTraps.Count - 1
                    If myListOfSpeedTraps(i).ColumnIndex < myFields.Count Then
                        Try
                            If myFields(myListOfSpeedTraps(i).ColumnIndex).Trim.Trim(CChar("""")).Trim <> "" Then
                                Dim mySpeedTrapValue As Double = StringFunctions.ParseStringAsDouble(myFields(myListOfSpeedTraps(i).ColumnIndex).Trim.Trim(CChar("""")).Trim)
                                If Double.IsNaN(mySpeedTrapValue) = False Then
                                    myLap.ListOfSpeedTraps.Add(New ImportSpeedTrap("Speed1", mySpeedTrapValue))
                                End If
                            End If
                        Catch ex As Exception

                        End Try
                    End If
                Next

                ' Track location "B" marks an in-lap. Its pit-in time is the row's elapsed time,
                ' with the offset, or -1.
                If TrackLocationColumnIndex < myFields.Count Then
                    If myFields(TrackLocationColumnIndex).Trim.Trim(CChar("""")).Trim.ToLower = "b" Then
                        myLap.IsInLap = True
                        myLap.PitInTime = myRowSessionElapsedTime
                    End If
                End If

                logger.Trace("Starting lap time read.")
                ' A lap time is stored only when it parses to a positive value. Otherwise it is
                ' written to the debug log and LapTime keeps its default.
                If LaptimeColumnIndex < myFields.Count Then
                    logger.Trace("Lap time column present.")
                    Dim myLapTimeString As String = myFields(LaptimeColumnIndex).Trim.Trim(CChar("""")).Trim
                    logger.Trace("Lap time string read: " & myLapTimeString)
                    myRowlapTime = LapTimeStrings.ConvertTimeStringToDouble(myLapTimeString)
                    If myRowlapTime > 0 Then
                        logger.Trace("Lap time string parsed successfully: " & myRowlapTime)
                        myLap.LapTime = myRowlapTime
                    Else
                        logger.Debug("Invalid lap time in csv import: " & myLapTimeString & " " & myRowlapTime)
                    End If

                End If
                ' Reached only in merge mode. If a car's last row is not already in the pits, it
                ' is closed as an in-lap that needs a pit-out after the start/finish line.
                If isLastLineForCar AndAlso anIsInPits = False Then
                    myLap.IsInLap = True
                    myLap.PitInTime = myRowSessionElapsedTime
                    myLap.PitOutRequiredAfterSF = True
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Chains the sectors in header order: each sector starts at the finish line of the one before.
    ''' The first sector's start is then replaced by the last sector's end line, which closes the
    ''' lap. With no sector columns, First throws InvalidOperationException.
    ''' </summary>
    Protected Overridable Function CreateDefault3SectorTrack() As AdvTrackInformationMessage
        Dim myAdvancedTrackSectorInfoList As New List(Of SectorInfo)
        Dim mySectorStartTimeLine As String = ""
        For Each mySec In myListOfSectors
            myAdvancedTrackSectorInfoList.Add(New SectorInfo(mySec.SectorName, mySectorStartTimeLine, mySec.SectorFinishLine, 1000, False, False))
            mySectorStartTimeLine = mySec.SectorFinishLine
        Next
        ' The first sector ignores out-lap bests and the last sector ignores in-lap bests.
        myAdvancedTrackSectorInfoList.First.BlockBestOnOutLap = True
        myAdvancedTrackSectorInfoList.First.StartTimeLine = myAdvancedTrackSectorInfoList.Last.EndTimeLine
        myAdvancedTrackSectorInfoList.Last.BlockBestOnInLap = True
        ' The pit and speed-trap sector lists stay empty. There is one speed trap, "Speed1", which
        ' matches the name ReadLine gives every speed trap value.
        Dim myListOfPitSectors As New List(Of SectorInfo)
        Dim myListOfSpeedTrapSectors As New List(Of SectorInfo)
        Dim myListOfSpeedTrapInfo As New SpeedTrapInfo("Speed1", 0)
        Dim myListOfSpeedTraps As New List(Of SpeedTrapInfo)
        myListOfSpeedTraps.Add(myListOfSpeedTrapInfo)
        Dim myListOfNonTrackSectorsLocal As New List(Of SectorInfo)
        ' Each non-track sector uses its header name as its name and as both of its lines.
        For Each curNonTrackSector In myListOfNonTrackSectors
            myListOfNonTrackSectorsLocal.Add(New SectorInfo(curNonTrackSector.SectorName, curNonTrackSector.SectorName, curNonTrackSector.SectorName, 1, False, False))
        Next
        ' A new GUID string is generated on each call. The timing line is the first sector's start
        ' line, which at this point is the last sector's end line.
        Return New AdvTrackInformationMessage(myAdvancedTrackSectorInfoList, myListOfPitSectors, myListOfSpeedTrapSectors, myListOfSpeedTraps, myListOfNonTrackSectorsLocal, Guid.NewGuid.ToString, 3000, 3, myAdvancedTrackSectorInfoList.First.StartTimeLine, False)
    End Function
End Class
