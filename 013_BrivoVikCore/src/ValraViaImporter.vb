' Imports a comma-separated lap-timing export and turns it into timing messages for a new or
' existing session. StartDataImport takes the file path and a session start time, and StartCSVRead
' hands the file to ReadSectorTimeCSV. That method scans down to the header row containing "Time
' of Day", records which columns hold lap number, lap time, time of day, sectors and speeds, and
' remembers the last car identity line seen before the header. Each later row then goes through
' ReadLine, which either switches the current car, driver and category or adds a lap to that car.
' The collected cars and laps, plus a track built to match the number of sector and speed columns,
' become the returned messages. The column index fields and the current car fields are shared
' state, written during the header scan and read by every later ReadLine call.
Imports System.IO
Imports System.Windows.Forms
Imports BeldeVel.Core.NETStandard.Logging
Imports BeldeVel.Core.NETStandard.Helpers
Imports GalveZa.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Core.Definitions.DataImport.Interfaces
Imports BrivoVik.Core.Definitions.DataImport.Implementation
Imports BrivoVik.Core.Definitions.DataContainers
Imports System.Text.RegularExpressions

<DataImporter("{31FF32B0-B27E-47CC-ACC0-C5AE7F2EDC2C}", "ValraVia", "1.0.0")>
Public Class ValraViaImporter
    Inherits AbstractCSVImporter
    Implements IDataImporter

    Private Shared logger As ExtendedLogger = CType(NLog.LogManager.GetCurrentClassLogger(GetType(ExtendedLogger)), ExtendedLogger)
    ''' <summary>
    ''' Set in StartCSVRead; ReadLine marks pit-out and in-laps only when this is a timed session.
    ''' </summary>
    Private mySessionType As eSessionType
    ''' <summary>
    ''' Subtracted from each row's time of day so that lap elapsed times count from the entered
    ''' session start.
    ''' </summary>
    Private mySessionStartTime As Double = 0

    ''' <summary>
    ''' Defaults to column 1, which is kept when the header row has no exact "Lap" field.
    ''' </summary>
    Private LapNumberColumnIndex As Integer = 1
    ''' <summary>
    ''' A value of -1 means the column was not found; the header scan refuses the file unless both
    ''' this and the time of day column are found.
    ''' </summary>
    Private LapTimeColumnIndex As Integer = -1
    Private TimeOfDayColumnIndex As Integer = -1
    ''' <summary>
    ''' Positions of sector columns in header order; its count also sets the number of sectors in
    ''' the generated track.
    ''' </summary>
    Private SectorTimeIndexes As New List(Of Integer)
    ''' <summary>
    ''' Speed columns become traps named Speed1, Speed2, and so on, in the order they appear here.
    ''' </summary>
    Private SpeedTrapTimeIndexes As New List(Of Integer)
    Private DriverLastNames As Dictionary(Of String, List(Of String))
    ''' <summary>
    ''' Car context from the most recent identity line; it applies to every following lap row until
    ''' another identity line replaces it.
    ''' </summary>
    Private CurrentCarNumber As String
    Private CurrentCarCategory As String
    Private CurrentDriver As String

    ''' <summary>
    ''' Timed and race sessions ask for the same inputs: a CSV file and a session start time.
    ''' </summary>
    Public ReadOnly Property ProtocolImportDescriptionsTimedSession() As Object() Implements IDataImporter.ProtocolImportDescriptionsTimedSession
        Get
            Return SessionImportObjects()
        End Get
    End Property

    Public ReadOnly Property ProtocolImportDescriptionsRaceSession() As Object() Implements IDataImporter.ProtocolImportDescriptionsRaceSession
        Get
            Return SessionImportObjects()
        End Get
    End Property

    ''' <summary>
    ''' The order here matters: StartDataImport reads the file path from the first entry and the
    ''' start time text from the second.
    ''' </summary>
    Private Function SessionImportObjects() As Object()
        Return New Object() {New ProtocolFileDescription("T&&S Import File", "CSV|*.csv", True),
            New ProtocolImportParameterDescription("Session start time (HH:MM:SS.DDD)",
                New ProtocolImportParameterDescription.TestValidityOfInput(
                    Function(aDescription As String, anInput As String) As Boolean
                        Dim lIsValid As Boolean

                        ' Accepts one or two hour digits, and optional fraction digits, with
                        ' surrounding spaces allowed. For example, "9:05:30.5" passes but "09:05"
                        ' fails.
                        If Not Regex.IsMatch(anInput, "^\s*\d{1,2}:\d{2}:\d{2}(\.\d{1,3})?\s*$") Then
                            MessageBox.Show($"The {aDescription} was not entered in the correct format.  The format should be HH:MM:SS.DDD.")
                            lIsValid = False
                        Else
                            lIsValid = True
                        End If

                        Return lIsValid
                    End Function))}
    End Function

    Public Function StartDataImport(aFilePaths() As String,
            aStartNewSession As Boolean,
            aSessionType As eSessionType,
            aMergeSessions As Boolean) As DataImportResult Implements IDataImporter.StartDataImport
        ' aFilePaths(1) holds the start time text that the validator above accepted, not a path.
        Dim lTimeAndSectorFile As String = aFilePaths(0)

        mySessionStartTime = LapTimeStrings.ConvertTimeStringToDouble(aFilePaths(1))
        Return StartCSVRead(lTimeAndSectorFile, aStartNewSession, aSessionType, aMergeSessions)
    End Function

    Private Function StartCSVRead(aFilePath As String,
            aStartNewSession As Boolean,
            aSessionType As eSessionType,
            aMergeSessions As Boolean) As DataImportResult
        Dim lSessionName As String = Path.GetFileNameWithoutExtension(aFilePath)
        Dim lCleanedFilePath As String
        Dim lCarNumbers As List(Of ImportCar)
        Dim lOrderedLaps As List(Of ImportLap)
        ' Default length of 3000, which is passed on to the generated track definition.
        Dim lTrackLength As Double = 3000

        mySessionType = aSessionType

        lCleanedFilePath = aFilePath

        ReadSectorTimeCSV(lCleanedFilePath, lSessionName, lTrackLength)

        lCarNumbers = (From c In myListOfCars Select c).Distinct().ToList

        ' Laps from all cars are put into one ordered list for building the messages.
        lOrderedLaps = GetOrderedListOfLaps(myListOfCars)

        ' The sector and speed column counts found in the header decide how many sectors and traps
        ' the synthetic track has.
        Dim lResult As New DataImportResult With {.TimingMessages = GetHHMessages(lSessionName, myListOfCars, lOrderedLaps, CreateDefault3SectorTrack(SectorTimeIndexes.Count, SpeedTrapTimeIndexes.Count, lTrackLength), aStartNewSession, aSessionType)}

        Return lResult
    End Function

    ''' <summary>
    ''' Must run before any laps are built, since ReadLine relies on the column indexes and car
    ''' context set here.
    ''' </summary>
    Private Sub ReadSectorTimeCSV(aFilePath As String, ByRef aSessionName As String, ByRef aTrackLength As Double)
        If aFilePath <> "" Then
            Using lParser As New Microsoft.VisualBasic.FileIO.TextFieldParser(aFilePath)
                Dim lOldCarNumber As String = String.Empty
                Dim lOldCarDriver As String = String.Empty
                ' "Pro" is the category used when no identity line supplies one.
                Dim lOldCarCategory As String = "Pro"
                Dim lHasValidInputFile As Boolean = False

                lParser.SetDelimiters(",")
                ' Quoted fields are unwrapped, so commas inside quotes do not split a field.
                lParser.HasFieldsEnclosedInQuotes = True

                '  find the index of the line with the headers (look for one with "Time of Day")
                While (Not lHasValidInputFile AndAlso Not lParser.EndOfData)
                    Dim lCurrentLine As String() = lParser.ReadFields

                    ' The header row is the first row with at least 3 fields where one field is
                    ' exactly "Time of Day"; the loop stops after it.
                    If lCurrentLine IsNot Nothing AndAlso lCurrentLine.Count >= 3 AndAlso lCurrentLine.Contains("Time of Day") Then
                        '  we now have the current line in which we need to read our data
                        lHasValidInputFile = True
                        For lIndex = 0 To lCurrentLine.Count - 1
                            ' The checks run in order, so speed labels are matched before sector
                            ' labels. For example, "HS2" and "SPT" become speed columns, while
                            ' "S2Tm" becomes a sector because it starts with "S" and contains
                            ' "Tm".
                            If lCurrentLine(lIndex) = "Lap" Then
                                LapNumberColumnIndex = lIndex
                            ElseIf lCurrentLine(lIndex) = "Lap Tm" OrElse lCurrentLine(lIndex) = "LapTm" Then
                                LapTimeColumnIndex = lIndex
                            ElseIf lCurrentLine(lIndex) = "Time of Day" Then
                                TimeOfDayColumnIndex = lIndex
                            ElseIf lCurrentLine(lIndex).ToUpper.Contains("SPEED") OrElse
                                    lCurrentLine(lIndex).Contains("HS") OrElse
                                    lCurrentLine(lIndex) = "SPT" Then
                                SpeedTrapTimeIndexes.Add(lIndex)
                            ElseIf Not lCurrentLine(lIndex).Contains("SPT") AndAlso lCurrentLine(lIndex).StartsWith("S") AndAlso lCurrentLine(lIndex).Contains("Tm") Then
                                SectorTimeIndexes.Add(lIndex)
                            End If
                        Next

                        ' Fallback when no "S…Tm" labels exist: any header with s or S followed
                        ' directly by a digit, anywhere in the text, counts as a sector unless it
                        ' contains "HS". This pass rescans every column.
                        If SectorTimeIndexes.Count = 0 Then
                            Dim lSectorNameSearch As String = "[sS]\d{1}"

                            For lIndex = 0 To lCurrentLine.Count - 1
                                If Regex.IsMatch(lCurrentLine(lIndex), lSectorNameSearch) AndAlso Not lCurrentLine(lIndex).Contains("HS") Then
                                    SectorTimeIndexes.Add(lIndex)
                                End If
                            Next
                        End If
                    ElseIf lCurrentLine IsNot Nothing AndAlso lCurrentLine.Count >= 5 AndAlso lCurrentLine.All(Function(e As String) e.Contains(":")) Then
                        '  check some special cases
                        If IsNumeric(lCurrentLine(0).Split(":"c).Last.Trim()) Then
                            lOldCarNumber = lCurrentLine(0).Split(":"c).Last.Trim()
                            lOldCarDriver = lCurrentLine(3).Split(":"c).Last.Trim()
                            Dim lOldCarCategory2 As String = If(lCurrentLine.Count > 5, lCurrentLine(5).Split(":"c).Last.Trim(), "")
                            ' An empty or missing sixth field falls back to "Pro".
                            lOldCarCategory = If(lOldCarCategory2 = "", "Pro", lOldCarCategory2)
                        End If
                    End If
                End While

                ' Lap rows are read only if a header was found with lap time, time of day and at
                ' least one sector column; otherwise the user only sees a message box.
                If lHasValidInputFile AndAlso LapTimeColumnIndex <> -1 AndAlso TimeOfDayColumnIndex <> -1 AndAlso SectorTimeIndexes.Count > 0 Then
                    DriverLastNames = New Dictionary(Of String, List(Of String))

                    '  now read the rest of the file as car data
                    CurrentCarNumber = lOldCarNumber
                    CurrentDriver = lOldCarDriver
                    CurrentCarCategory = lOldCarCategory

                    While Not lParser.EndOfData
                        Dim lLine As String()

                        lLine = lParser.ReadFields()

                        ReadLine(lLine)
                    End While
                Else
                    MessageBox.Show("Failed to load csv file. Please contact support@timing-vendor.example")
                End If
            End Using
        Else
            MessageBox.Show("Failed to load csv file. Please contact support@timing-vendor.example")
        End If
    End Sub

    ''' <summary>
    ''' Takes the text after the first "(", removes "(" and " km)", and converts kilometres to
    ''' metres. For example, "Track (4.5 km)" gives 4500; text that cannot be parsed keeps 3000.
    ''' </summary>
    Private Sub ParseTrackLength(aNameAndLength As String, ByRef aTrackLength As Double)
        aTrackLength = 3000

        Dim lKmIndex As Integer = aNameAndLength.IndexOf("(")

        If lKmIndex <> -1 Then
            Dim lLengthWithKm = aNameAndLength.Substring(lKmIndex)

            lLengthWithKm = lLengthWithKm.Replace("(", String.Empty)
            lLengthWithKm = lLengthWithKm.Replace(" km)", String.Empty)
            aTrackLength = StringFunctions.ParseStringAsDouble(lLengthWithKm.Trim())

            If Double.IsNaN(aTrackLength) Then
                aTrackLength = 3000
            Else
                '  convert from km to meters
                aTrackLength = aTrackLength * 1000
            End If
        End If
    End Sub

    ''' <summary>
    ''' Handles three kinds of row in turn: a single-field "number - driver - category" line, a
    ''' colon-labelled identity row, or a lap row.
    ''' </summary>
    Private Sub ReadLine(lineElements() As String)
        ' The pattern is not anchored, so it only needs to appear somewhere in the field.
        If lineElements.Count = 1 AndAlso Regex.IsMatch(lineElements(0), "\d{1,3}\s*-\s*.{1,30}\s*-\s*.{0,30}") Then
            '  Handle lines like: <car number> - <driver> - <category>
            Dim lIdentifiers As String() = lineElements(0).Split("-")

            ' A fourth part is put back into the category with a hyphen. For example, "7 - A
            ' Driver - Pro-Am" splits into "7 ", " A Driver ", " Pro", "Am", giving category
            ' "Pro-Am"; any parts after the fourth are dropped.
            If lIdentifiers.Count >= 3 Then
                Dim lDriver As String

                CurrentCarNumber = lIdentifiers(0).Trim()
                lDriver = lIdentifiers(1).Trim()
                CurrentCarCategory = lIdentifiers(2).Trim()
                If lIdentifiers.Count > 3 Then
                    CurrentCarCategory &= "-" & lIdentifiers(3).Trim()
                End If
                If CurrentCarCategory.Trim() = "" Then
                    CurrentCarCategory = "Pro"
                End If
                CurrentDriver = lDriver
            End If
        ElseIf lineElements.Count >= 5 AndAlso lineElements.All(Function(e As String) e.Contains(":")) AndAlso IsNumeric(lineElements(0).Split(":"c).Last.Trim()) Then
            ' check some special cases
            CurrentCarNumber = lineElements(0).Split(":"c).Last.Trim()
            CurrentDriver = lineElements(3).Split(":"c).Last.Trim()
            Dim aCarCategory As String = If(lineElements.Count > 5, lineElements(5).Split(":"c).Last.Trim(), "")
            CurrentCarCategory = If(aCarCategory = "", "Pro", aCarCategory)
        Else
            ' Only the lap, lap time and time of day columns must exist on the row; sector and
            ' speed columns are bounds-checked one by one below.
            Dim lMaxIndex = Math.Max(LapNumberColumnIndex, Math.Max(LapTimeColumnIndex, TimeOfDayColumnIndex))
            ' Any row whose lap column is not numeric, once null characters are trimmed, is
            ' ignored.
            If lineElements IsNot Nothing AndAlso lineElements.Count > lMaxIndex AndAlso IsNumeric(lineElements(LapNumberColumnIndex).Trim(ControlChars.NullChar)) Then
                Dim lCurrentCar As ImportCar = GetImportCar(CurrentCarNumber)

                ' Category and current driver are overwritten on every lap, while DriverNames
                ' keeps each distinct driver once.
                lCurrentCar.CarCategory = CurrentCarCategory
                lCurrentCar.DriverName = CurrentDriver
                If Not lCurrentCar.DriverNames.Contains(CurrentDriver) Then
                    lCurrentCar.DriverNames.Add(CurrentDriver)
                End If

                Dim lCurrentLap As ImportLap = New ImportLap(lCurrentCar.CarID)

                lCurrentLap.LapNumber = lineElements(LapNumberColumnIndex).Trim(ControlChars.NullChar)

                ' Lap 0 and repeated lap numbers for the same car are skipped, so the first row
                ' for a lap number wins.
                If lCurrentLap.LapNumber <> 0 AndAlso Not lCurrentCar.ListOfLaps.Any(Function(x) x.LapNumber = lCurrentLap.LapNumber) Then
                    lCurrentLap.Driver = CurrentDriver
                    lCurrentCar.ListOfLaps.Add(lCurrentLap)

                    Dim lLapTime As String = lineElements(LapTimeColumnIndex).Trim(ControlChars.NullChar)
                    Dim lElapsedTime As String = lineElements(TimeOfDayColumnIndex).Trim(ControlChars.NullChar).TrimStart("'"c)

                    lCurrentLap.LapTime = LapTimeStrings.ConvertTimeStringToDouble(lLapTime)
                    ' For example, a time of day of 14:05:00 with a session start of 14:00:00
                    ' gives five minutes, in the converter's units.
                    lCurrentLap.ElapsedTime = LapTimeStrings.ConvertTimeStringToDouble(lElapsedTime) - mySessionStartTime

                    For lIndex As Integer = 0 To SectorTimeIndexes.Count - 1
                        Dim lSectorIndex As Integer = SectorTimeIndexes(lIndex)

                        If lSectorIndex < lineElements.Count Then
                            Dim lValue As Double = LapTimeStrings.ConvertTimeStringToDouble(lineElements(lSectorIndex).Trim(ControlChars.NullChar))

                            ' In a timed session, a first sector that converts to -1 flags this
                            ' lap as pit-out and the car's previous lap number as its in-lap.
                            If lIndex = 0 AndAlso mySessionType = eSessionType.TimedSession AndAlso lValue = -1 Then
                                lCurrentLap.IsPitOut = True

                                Dim lLastLap As ImportLap = lCurrentCar.ListOfLaps.Where(Function(x) x.LapNumber = lCurrentLap.LapNumber - 1).FirstOrDefault

                                If lLastLap IsNot Nothing Then
                                    lLastLap.IsInLap = True
                                End If
                            End If

                            ' The converted value is stored even when it is -1, so sector
                            ' positions stay in line with SectorTimeIndexes.
                            lCurrentLap.ListOfSectors.Add(New ImportSector(lValue))
                        Else
                            ' A row too short for this sector column still gets a Double.MaxValue
                            ' sector, so every lap keeps the same sector count.
                            lCurrentLap.ListOfSectors.Add(New ImportSector(Double.MaxValue))
                        End If
                    Next

                    For lIndex As Integer = 0 To SpeedTrapTimeIndexes.Count - 1
                        Dim lSpeedIndex As Integer = SpeedTrapTimeIndexes(lIndex)

                        If lSpeedIndex < lineElements.Count Then
                            ' Line breaks inside a quoted field are removed before parsing the
                            ' speed.
                            Dim lSpeed As Double = StringFunctions.ParseStringAsDouble(lineElements(lSpeedIndex).Replace(vbCr, "").Replace(vbLf, "").Trim(ControlChars.NullChar))

                            ' Speeds that cannot be parsed are left out, so a lap's trap list can
                            ' be shorter than the column list; traps are matched by name, not
                            ' position.
                            If Not Double.IsNaN(lSpeed) Then
                                lCurrentLap.ListOfSpeedTraps.Add(New ImportSpeedTrap("Speed" & lIndex + 1, lSpeed))
                            End If
                        End If
                    Next
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Builds a track with any number of sectors, chained in a loop by their point labels. For
    ''' example, with 3 sectors: S1 runs "3"→"1", S2 "1"→"2" and S3 "2"→"3". With 1 sector, only S1
    ''' "1"→"1" is created.
    ''' </summary>
    Private Function CreateDefault3SectorTrack(aNumberOfSectors As Integer,
                                               aNumberOfSpeedTraps As Integer,
                                               aTrackLength As Double) As AdvTrackInformationMessage
        Dim lListOfSectors As New List(Of SectorInfo) From {
             New SectorInfo("S1", CStr(aNumberOfSectors), "1", 1000, False, True)
            }
        Dim lListOfPitEntrySectors As List(Of SectorInfo)
        Dim lListOfPitExitSectors As List(Of SectorInfo)
        Dim lListOfSpeedTraps As List(Of SpeedTrapInfo)

        For lSectorIndex As Integer = 1 To aNumberOfSectors - 2
            lListOfSectors.Add(New SectorInfo("S" & lSectorIndex + 1, CStr(lSectorIndex), CStr(lSectorIndex + 1), 1000, False, False))
        Next

        ' Skipped for a single sector, so S1 is not followed by a second sector.
        If aNumberOfSectors > 1 Then
            lListOfSectors.Add(New SectorInfo("S" & aNumberOfSectors, CStr(aNumberOfSectors - 1), CStr(aNumberOfSectors), 1000, True, False))
        End If

        lListOfPitEntrySectors = New List(Of SectorInfo)
        lListOfPitExitSectors = New List(Of SectorInfo)
        lListOfSpeedTraps = New List(Of SpeedTrapInfo)

        ' Names match the "Speed" & n names that ReadLine gives each lap's traps.
        For lSpeedTrap As Integer = 0 To aNumberOfSpeedTraps - 1
            lListOfSpeedTraps.Add(New SpeedTrapInfo("Speed" & lSpeedTrap + 1, 0))
        Next

        ' Each call produces a new GUID, so repeated imports never share a track identifier.
        Return New AdvTrackInformationMessage(lListOfSectors, lListOfPitEntrySectors, lListOfPitExitSectors, lListOfSpeedTraps, New List(Of SectorInfo), Guid.NewGuid().ToString(), aTrackLength, 10, CStr(aNumberOfSectors), False)
    End Function

End Class
