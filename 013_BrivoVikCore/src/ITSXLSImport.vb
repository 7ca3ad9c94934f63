' Imports a lap-timing export from an Excel workbook: the user picks an .xls file and types a
' worksheet name, and the result is returned as timing messages. ReadSectorTimeCSV has Excel save
' that worksheet as a temporary CSV, finds the header row and records which columns hold lap,
' elapsed, sector, speed-trap and pit-stop values in the instance fields. ReadLine then walks the
' remaining rows; driver header rows set the current car and driver, and numeric rows become laps
' of that car. StartCSVRead fills in missing lap or elapsed times per car, then builds the message
' list together with a track description sized to the sector and speed-trap columns found.
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.DataImport.Implementation
Imports BrivoVik.Core.Definitions.DataImport.Interfaces

Imports System.IO
Imports System.Text

Imports Microsoft.Office.Interop

Imports BeldeVel.Core.NETStandard.Logging

<DataImporter("{16502562-6CAD-4CEC-8097-607B73452493}", "ITS XLS Import", "1.0.0")>
Public Class ITSXLSImport
    Inherits AbstractCSVImporter
    Implements IDataImporter

    Private Shared logger As ExtendedLogger = NLog.LogManager.GetCurrentClassLogger(GetType(ExtendedLogger))

    Private mySessionType As Enums.eSessionType


    Private Const LapNumberColumnIndex As Integer = 0

    ''' <summary>
    ''' Column positions found in the header row, with -1 meaning the column was not present.
    ''' ReadLine reads them for every lap row, and StartCSVRead checks ElapsedTimeColumnIndex to
    ''' decide how to complete the laps.
    ''' </summary>
    Private LapTimeColumnIndex As Integer = -1
    Private ElapsedTimeColumnIndex As Integer = -1
    Private MandatoryPitStopColumnIndex As Integer = -1
    ''' <summary>
    ''' One entry per sector or speed-trap column, in header order, so their counts also size the
    ''' track built by CreateDefault3SectorTrack.
    ''' </summary>
    Private SectorTimeIndexes As New List(Of Integer)
    Private SpeedTrapTimeIndexes As New List(Of Integer)

    ''' <summary>
    ''' Keyed by car number; holds the driver text from the first header row seen for that car, used
    ''' later to reorder name parts.
    ''' </summary>
    Private DriverLastNames As Dictionary(Of String, List(Of String))

    ''' <summary>
    ''' Set by each driver header row and applied to every lap row below it until the next header
    ''' row.
    ''' </summary>
    Private CurrentCarNumber As String
    Private CurrentDriver As String

    ''' <summary>
    ''' Both session kinds offer the same two inputs: the workbook file and the worksheet name.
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

    Private Function SessionImportObjects() As Object()
        ' Upper bound 1, so two elements: the file descriptor first, then the worksheet-name
        ' parameter.
        Dim result(1) As Object

        result(0) = New ProtocolFileDescription("T&&S Import File", "XLS|*.xls", True)
        ' The validator refuses an empty worksheet name and tells the user with a message box.
        result(1) = New ProtocolImportParameterDescription("Worksheet name", Function(aDescription, anInput)
                                                                                 If anInput = "" Then
                                                                                     MessageBox.Show("Please enter a worksheet name")
                                                                                     Return False
                                                                                 Else
                                                                                     Return True
                                                                                 End If
                                                                             End Function)

        Return result
    End Function

    Public Function StartDataImport(aFilePaths() As String, aStartNewSession As Boolean, aSessionType As Enums.eSessionType, aMergeSessions As Boolean) As DataImportResult Implements IDataImporter.StartDataImport
        ' Index 0 is read as the workbook path and index 1 as the worksheet name, in the same
        ' order as the two descriptors above.
        Dim aFilePath = aFilePaths(0)
        Dim aWorksheetName = aFilePaths(1)

        Return StartCSVRead(aFilePath, aStartNewSession, aSessionType, aMergeSessions, aWorksheetName)
    End Function

    Private Function StartCSVRead(aFilePath As String, aStartNewSession As Boolean, aSessionType As Enums.eSessionType, aMergeSessions As Boolean, aWorksheetName As String) As DataImportResult
        Dim SessionName As String = Path.GetFileNameWithoutExtension(aFilePath)
        ' Default length, replaced through ByRef by ReadSectorTimeCSV when the file name carries a
        ' length.
        Dim TrackLength As Double = 3000

        mySessionType = aSessionType

        ReadSectorTimeCSV(aFilePath, SessionName, TrackLength, aWorksheetName)

        Dim distinctCars As List(Of ImportCar) = (From s In myListOfCars Select s).Distinct.ToList

        ' Per car, with laps in lap-number order, either derives elapsed time or fills in missing
        ' lap times, depending on whether an elapsed-time column was found.
        For Each car In distinctCars
            Dim carLaps As List(Of ImportLap) = (From l In car.ListOfLaps Select l Order By l.LapNumber).ToList

            Dim currentTime As Double = 0
            For i = 0 To carLaps.Count - 1
                ' No elapsed column: elapsed time is the running sum of positive lap times, so
                ' laps of 90, 0 and 92 seconds get 90, 90 and 182.
                If ElapsedTimeColumnIndex = -1 Then
                    If carLaps(i).LapTime > 0 Then
                        currentTime += carLaps(i).LapTime
                    End If

                    carLaps(i).ElapsedTime = currentTime
                ElseIf carLaps(i).LapTime <= 0 AndAlso i > 0 AndAlso carLaps(i) IsNot Nothing AndAlso carLaps(i).ElapsedTime > 0 AndAlso carLaps(i - 1).ElapsedTime > 0 Then
                    carLaps(i).LapTime = carLaps(i).ElapsedTime - carLaps(i - 1).ElapsedTime
                End If
            Next
        Next

        Dim completeListOfLaps As List(Of ImportLap) = GetOrderedListOfLaps(myListOfCars)

        Dim result As New DataImportResult() With {
            .TimingMessages = GetHHMessages(SessionName, myListOfCars, completeListOfLaps, CreateDefault3SectorTrack(SectorTimeIndexes.Count, SpeedTrapTimeIndexes.Count, TrackLength), aStartNewSession, aSessionType)
        }

        Return result
    End Function

    Private Sub ReadSectorTimeCSV(aFilePath As String, ByRef aSessionName As String, ByRef aTrackLength As Double, aWorksheetName As String)
        Dim TmpContent As String
        Dim tmpFileName As String = ""

        ' Excel itself opens the workbook and saves the chosen sheet as CSV, so the rest of the
        ' import only has to read plain comma-separated text.
        Dim appl As New Excel.Application
        Dim book = appl.Workbooks.Open(aFilePath)

        Try

            ' A missing worksheet name throws here and lands in the Catch, which clears the temp
            ' path so the user sees the failure message.
            Dim sheet As Excel.Worksheet = book.Worksheets(aWorksheetName)

            ' A GUID file name in the temp folder keeps parallel or repeated imports from
            ' overwriting each other; the file is deleted right after it is read.
            tmpFileName = Path.GetTempPath() & Guid.NewGuid.ToString() & ".csv"
            sheet.SaveAs(tmpFileName, Excel.XlFileFormat.xlCSV)
            book.Close()

        Catch ex As Exception
            tmpFileName = ""
            logger.Error(ex, "{AC47C876-68A9-4145-B908-BA092F6C6BDE}", "Error converting the xls to csv")
        End Try

        If tmpFileName <> "" Then
            ' Registering the code-pages provider is needed before GetEncoding can return this
            ' single-byte code page.
            Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
            Using reader As New StreamReader(tmpFileName, Encoding.GetEncoding(28591))
                TmpContent = reader.ReadToEnd()
            End Using
            File.Delete(tmpFileName)

            ' CRLF pairs become separators, so each entry of lines is one CSV row.
            Dim lines() = TmpContent.Replace(vbCrLf, "|").Split("|")

            If lines.Count > 0 Then
                Dim headerFound As Boolean = False

                Dim savedFirstLapLineIndex As Integer = 0

                aSessionName = System.IO.Path.GetFileNameWithoutExtension(aFilePath)
                ' Derives the track length from the file name, e.g. a name ending in "(5.793 km)"
                ' gives 5793.
                ParseTrackLength(aSessionName, aTrackLength)

                ' Only locates the header row; the loop stops on the pass after one is found, and
                ' data rows are handled further down.
                For i = 0 To lines.Count - 1
                    If headerFound Then
                        Exit For
                    End If

                    Dim line = lines(i)

                    Dim trimmedLine = line.Trim()
                    ' A header row starts with Lap, Laps or NT, excludes a "Lap by" title line and
                    ' must have at least three comma fields.
                    If trimmedLine.StartsWith("Lap", StringComparison.OrdinalIgnoreCase) OrElse trimmedLine.StartsWith("Laps", StringComparison.OrdinalIgnoreCase) OrElse trimmedLine.StartsWith("NT", StringComparison.OrdinalIgnoreCase) Then
                        If Not trimmedLine.StartsWith("Lap by", StringComparison.OrdinalIgnoreCase) Then
                            Dim vars() = line.Split(",")

                            If vars.Count >= 3 Then
                                headerFound = True
                                savedFirstLapLineIndex = i + 1

                                ' Columns 0 and 1 are skipped; column 0 is always treated as the
                                ' lap number. For "Lap,X,S1,S2,SP1,Last Lap" sectors become 2 and
                                ' 3, the speed trap 4 and the lap time 5.
                                For col = 2 To vars.Count - 1
                                    If vars(col) = "Last Lap" OrElse vars(col) = "L. Lap" OrElse vars(col) = "Tps. tour" OrElse vars(col) = "Lap Time" Then
                                        LapTimeColumnIndex = col
                                    ElseIf vars(col) = "Total time" OrElse vars(col) = "Race Time" Then
                                        ElapsedTimeColumnIndex = col
                                    ElseIf vars(col).StartsWith("SP") Then
                                        SpeedTrapTimeIndexes.Add(col)
                                    ElseIf vars(col).StartsWith("S") Then
                                        SectorTimeIndexes.Add(col)
                                    ElseIf vars(col) = "Mandatory Pit Stop" Then
                                        MandatoryPitStopColumnIndex = col
                                    End If
                                Next
                            End If
                        End If
                    End If
                Next

                ' Rows are parsed only when a lap-time column and at least one sector column
                ' exist; otherwise no laps are added and no message is shown.
                If headerFound AndAlso LapTimeColumnIndex <> -1 AndAlso SectorTimeIndexes.Count > 0 Then

                    ' Driver state is reset before the rows below the header are parsed, so names
                    ' start fresh for this file.
                    DriverLastNames = New Dictionary(Of String, List(Of String))
                    CurrentCarNumber = String.Empty
                    CurrentDriver = String.Empty

                    For i = savedFirstLapLineIndex To lines.Count - 1
                        ReadLine(lines(i))
                    Next

                    Return
                End If
            End If

        Else
            MessageBox.Show("Failed to load xls file. Please contact support@vendor.example")
        End If

    End Sub

    Private Sub ParseTrackLength(aNameAndLength As String, ByRef aTrackLength As Double)
        ' Starts at 3000 and keeps it when there is no "(" or the text inside cannot be parsed.
        aTrackLength = 3000
        Dim indexStartOfLength As Integer = aNameAndLength.IndexOf("(")
        If indexStartOfLength <> -1 Then
            ' Everything from "(" onward is kept, then "(" and " km)" are removed so only the
            ' number is parsed.
            Dim length = aNameAndLength.Substring(indexStartOfLength)
            length = length.Replace("(", String.Empty)
            length = length.Replace(" km)", String.Empty)
            aTrackLength = BeldeVel.Core.NETStandard.Helpers.StringFunctions.ParseStringAsDouble(length.Trim())

            If Double.IsNaN(aTrackLength) Then
                aTrackLength = 3000
            Else
                ' The parsed value is in kilometres and is stored in metres.
                aTrackLength = aTrackLength * 1000
            End If
        End If
    End Sub

    Private Sub ReadLine(aLine As String)
        Dim values() = aLine.Split(",")

        ' A row starting with a quoted "No. " or "Num " marks a new car and driver; the number
        ' follows the prefix in the first field, and the driver text is the second field.
        If aLine.StartsWith("""No. ") OrElse aLine.StartsWith("""Num ") Then

            If aLine.StartsWith("""No. ") Then
                CurrentCarNumber = values(0).Replace("""No. ", String.Empty).Trim()
            Else
                CurrentCarNumber = values(0).Replace("""Num ", String.Empty).Trim()
            End If
            Dim driverName = values(1).Trim()

            Dim listOfLastNames As List(Of String)

            ' The first name seen for a car number is stored as that car's known last name and
            ' used unchanged.
            If Not DriverLastNames.ContainsKey(CurrentCarNumber) Then
                listOfLastNames = New List(Of String)
                listOfLastNames.Add(driverName)
                CurrentDriver = driverName

                For i = 0 To listOfLastNames.Count - 1
                    listOfLastNames(i) = listOfLastNames(i).Trim()
                Next

                DriverLastNames.Add(CurrentCarNumber, listOfLastNames)
            Else
                Dim found As Boolean = False
                listOfLastNames = DriverLastNames(CurrentCarNumber)
                For Each lastName In listOfLastNames
                    ' A later name starting with a stored last name is reordered so the last name
                    ' comes last, e.g. "SMITH John" becomes "John SMITH".
                    If driverName.StartsWith(lastName) Then
                        CurrentDriver = (driverName.Replace(lastName, String.Empty).Trim() & " " & lastName).Trim()
                        found = True
                        Exit For
                    End If
                Next

                If found = False Then
                    CurrentDriver = driverName
                End If
            End If

        ElseIf values.Count >= 1 AndAlso IsNumeric(values(0)) Then
            ' GetImportCar is looked up by number, so laps of a car that appears under several
            ' driver blocks collect on one car while its driver list grows.
            Dim currentCar As ImportCar = GetImportCar(CurrentCarNumber)
            currentCar.CarCategory = "Unknown"
            currentCar.DriverName = CurrentDriver

            If Not currentCar.DriverNames.Contains(CurrentDriver) Then
                currentCar.DriverNames.Add(CurrentDriver)
            End If

            Dim lap As New ImportLap(currentCar.CarID)

            If values(0) <> "" AndAlso values(0) <> "-" Then
                lap.LapNumber = values(0)

                ' Lap 0 is ignored, and a lap number already held by this car is skipped, so the
                ' first row with that number wins.
                If lap.LapNumber <> 0 Then

                    If Not currentCar.ListOfLaps.Any(Function(x) x.LapNumber = lap.LapNumber) Then
                        lap.Driver = CurrentDriver

                        currentCar.ListOfLaps.Add(lap)

                        If ElapsedTimeColumnIndex <> -1 AndAlso ElapsedTimeColumnIndex < values.Length Then
                            Dim lapString = values(ElapsedTimeColumnIndex)
                            ' "-" or a missing column stores -1, which later steps treat as
                            ' unknown because they only use positive elapsed times.
                            If lapString = "-" Then
                                lap.ElapsedTime = -1
                            Else
                                lap.ElapsedTime = BeldeVel.Core.NETStandard.Helpers.LapTimeStrings.ConvertTimeStringToDouble(lapString)
                            End If
                        Else
                            lap.ElapsedTime = -1
                        End If

                        Dim lapTimeString As String = String.Empty

                        If LapTimeColumnIndex <> -1 AndAlso LapTimeColumnIndex < values.Length Then
                            lapTimeString = values(LapTimeColumnIndex)
                        End If

                        ' For an in-lap the lap-time cell reads "Pit In"; the pit-in time is the
                        ' elapsed time and the lap time is rebuilt from the sectors below.
                        If lapTimeString = "Pit In" Then
                            lap.IsInLap = True
                            lap.PitInTime = lap.ElapsedTime
                            lap.LapTime = 0
                        Else
                            lap.LapTime = BeldeVel.Core.NETStandard.Helpers.LapTimeStrings.ConvertTimeStringToDouble(lapTimeString)
                        End If

                        For index As Integer = 0 To SectorTimeIndexes.Count - 1

                            Dim readIndex As Integer = SectorTimeIndexes(index)

                            ' A row shorter than a sector column still gets a -1 sector, so every
                            ' lap carries one entry per sector column.
                            If readIndex < values.Count Then
                                Dim sectorValue As Double = BeldeVel.Core.NETStandard.Helpers.LapTimeStrings.ConvertTimeStringToDouble(values(readIndex))
                                lap.ListOfSectors.Add(New ImportSector(sectorValue))

                                If lapTimeString = "Pit In" Then
                                    ' Positive sectors are summed into the in-lap time; a
                                    ' non-positive one sets it to -1 to mark the total as unknown.
                                    If sectorValue > 0 Then
                                        lap.LapTime += sectorValue
                                    Else
                                        lap.LapTime = -1
                                    End If
                                End If
                            Else
                                lap.ListOfSectors.Add(New ImportSector(-1))
                            End If

                        Next

                        ' The current lap was just appended, so Count - 2 is this car's previous
                        ' lap; elapsed 182.5 after 90.2 gives a lap time of 92.3.
                        If lap.LapTime <= 0 AndAlso lap.ElapsedTime > 0 AndAlso currentCar.ListOfLaps.Count >= 2 AndAlso currentCar.ListOfLaps(currentCar.ListOfLaps.Count - 2) IsNot Nothing AndAlso currentCar.ListOfLaps(currentCar.ListOfLaps.Count - 2).ElapsedTime > 0 Then
                            lap.LapTime = lap.ElapsedTime - currentCar.ListOfLaps(currentCar.ListOfLaps.Count - 2).ElapsedTime
                        End If

                        For index As Integer = 0 To SpeedTrapTimeIndexes.Count - 1

                            Dim readIndex As Integer = SpeedTrapTimeIndexes(index)

                            If readIndex < values.Count Then
                                ' Speed traps are named Speed1, Speed2 and so on to match the
                                ' names in the track description; unparsable values are skipped,
                                ' so a lap can hold fewer traps than columns.
                                Dim speedTrapValue As Double = BeldeVel.Core.NETStandard.Helpers.StringFunctions.ParseStringAsDouble(values(readIndex))

                                If Not Double.IsNaN(speedTrapValue) Then
                                    lap.ListOfSpeedTraps.Add(New ImportSpeedTrap("Speed" & (index + 1), speedTrapValue))
                                End If
                            End If
                        Next

                        ' Any non-empty value in the mandatory pit-stop column marks the lap as a
                        ' pit-out and parses that value as the stop time.
                        If MandatoryPitStopColumnIndex <> -1 AndAlso MandatoryPitStopColumnIndex < values.Length Then
                            Dim pitStopString As String = values(MandatoryPitStopColumnIndex).Trim()

                            If Not String.IsNullOrEmpty(pitStopString) Then
                                lap.IsPitOut = True
                                lap.PitStopTimeIfPitOut = BeldeVel.Core.NETStandard.Helpers.LapTimeStrings.ConvertTimeStringToDouble(pitStopString)
                            End If
                        End If

                    End If
                End If
            End If
        End If
    End Sub

    Private Function CreateDefault3SectorTrack(aNumberOfSectors As Integer, aNumberOfSpeedTraps As Integer, aTrackLength As Double) As Global.GalveZa.Core.Definitions.Communication.Messages.AdvTrackInformationMessage
        ' Builds one sector per sector column, not always three. The first sector pairs
        ' aNumberOfSectors with 1, middle ones i with i + 1 and the last n - 1 with n, so three
        ' sectors give S1 (3, 1), S2 (1, 2), S3 (2, 3). Only the first and last take a set flag.
        Dim sectors As New List(Of DataContainers.SectorInfo) From {
            New DataContainers.SectorInfo("S1", aNumberOfSectors, "1", 1000, False, True)
        }

        For i = 1 To aNumberOfSectors - 2
            sectors.Add(New DataContainers.SectorInfo("S" & (i + 1), i, i + 1, 1000, False, False))
        Next

        ' With a single sector column only S1 exists; the last-sector entry is added only when
        ' there are two or more.
        If aNumberOfSectors > 1 Then
            sectors.Add(New DataContainers.SectorInfo("S" & aNumberOfSectors, aNumberOfSectors - 1, aNumberOfSectors, 1000, True, False))
        End If

        Dim sprintSectors As New List(Of DataContainers.SectorInfo)
        Dim expertSectors As New List(Of DataContainers.SectorInfo)

        Dim speedTraps As New List(Of DataContainers.SpeedTrapInfo)
        For i = 0 To aNumberOfSpeedTraps - 1
            speedTraps.Add(New DataContainers.SpeedTrapInfo("Speed" & (i + 1), 0))
        Next

        ' Each call gets a new GUID, and the track length is the one taken from the file name or
        ' the 3000 default.
        Return New Global.GalveZa.Core.Definitions.Communication.Messages.AdvTrackInformationMessage(sectors, sprintSectors, expertSectors, speedTraps, New List(Of DataContainers.SectorInfo), Guid.NewGuid.ToString, aTrackLength, 10, aNumberOfSectors, False)
    End Function
End Class
