' Imports timing rows from a semicolon-separated CSV export into the import model and turns them
' into timing messages. StartDataImport unpacks the file path, the sector count and an optional
' session start time, then StartCSVRead stores the session settings in fields before
' ReadSectorTimeCSV and ReadLine run, because ReadLine reads those fields for every row.
' ReadSectorTimeCSV picks the column layout from the header line. ReadLine turns each data row
' into one lap with sectors, speed values and an optional pit stop. StartCSVRead then rebases
' times, drops sector columns that are never filled and hands the laps and a generated track to
' GetHHMessages.
Imports System.IO
Imports BeldeVel.Core.NETStandard.Helpers
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Core.Definitions.DataImport.Interfaces
Imports BrivoVik.Core.Definitions.DataImport.Implementation

''' <summary>
''' Implements a data import for the Wige race track data logger csv data.
''' <para>
''' Not that only the sector times are considered to be correct.
''' All other timing data does not seem trustworthy.
''' </para>
''' </summary>
<DataImporter("{75D1A2C2-EE9D-4335-AB4A-A100154F1325}", "Wige CSV Import", "1.0.0")>
Public Class WigeCsvImport
    Inherits AbstractCSVImporter
    Implements IDataImporter

    ''' <summary>
    ''' Set by StartCSVRead; ReadLine uses it to decide whether lap 1 is marked as a pit-out lap.
    ''' </summary>
    Private mySessionType As eSessionType

    ''' <summary>
    ''' Default column positions for the layout without the alternative header; in the alternative
    ''' layout, ReadSectorTimeCSV overwrites every index whose header name it finds.
    ''' </summary>
    Private myCanNumberColumnIndex As Integer = 0

    'Drivers
    Private myDriverNumberColumnIndex As Integer = 2
    Private myDriver1LastNameColumnIndex As Integer = 3
    Private myDriver1FIrstNameColumnIndex As Integer = 4
    Private myDriver2LastNameColumnIndex As Integer = 5
    Private myDriver2FIrstNameColumnIndex As Integer = 6
    Private myDriver3LastNameColumnIndex As Integer = 7
    Private myDriver3FIrstNameColumnIndex As Integer = 8
    Private myDriver4LastNameColumnIndex As Integer = 9
    Private myDriver4FIrstNameColumnIndex As Integer = 10

    Private myTeamColumnIndex As Integer = 12
    Private myCarMakeColumnIndex As Integer = 14

    Private myLapNumberColumnIndex As Integer = 15
    Private myTimeOfDayColumnIndex As Integer = 16

    Private myLapTimeColumnIndex As Integer = 19

    Private myCarCategoryColumnIndex As Integer = 21

    'Sector times
    Private mySectorStartColumnIndex As Integer = 23
    ''' <summary>
    ''' Each sector takes this many columns, with the sector time first and the speed value two
    ''' columns to its right.
    ''' </summary>
    Private mySectorRegionLength As Integer = 4

    ''' <summary>
    ''' Used with the other offsets to find the pit duration column from the last sector's region in
    ''' the default layout.
    ''' </summary>
    Private Const OFFSET_LAST_SECTOR_TO_PIT_DURATION As Int32 = 10

    ''' <summary>
    ''' -1 means the header gave no such column; ReadLine uses these two only when both are found in
    ''' the alternative layout.
    ''' </summary>
    Private myPitTimeColumnIndex As Integer = -1
    Private myTimeOfPitInColumnIndex As Integer = -1

    Private Const OFFSET_PIT_9_SECTORS As Int32 = 4
    Private Const OFFSET_TO_PIT_IN_TIME As Int32 = 2

    ''' <summary>
    ''' Set to 1 when the header contains the matching text, which shifts every sector and pit
    ''' column one place to the right.
    ''' </summary>
    Private myOffsetUnterklasseColumn As Integer = 0

    Private myOffsetKlassesortColumn As Integer = 0

    ''' <summary>
    ''' True when the header contains "SPONSORLIZENZ"; this switches to header-based column lookup
    ''' and an 8-column stride between drivers.
    ''' </summary>
    Private myIsAlternativeCSV As Boolean = False

    ''' <summary>
    ''' A negative value means no start time was given and times stay as time of day until
    ''' StartCSVRead rebases them.
    ''' </summary>
    Private mySessionStartTime As Double = -1

    ''' <summary>
    '''     Gets description of the required/optional inputs for timed sessions
    '''     <i>Practice</i>,<i>Qualifying</i>,<i>Warm Up</i>
    ''' </summary>
    Public ReadOnly Property ProtocolImportDescriptionsTimedSession As Object() _
        Implements IDataImporter.ProtocolImportDescriptionsTimedSession
        Get
            ' The order of these entries matches the aFilePaths indices in StartDataImport: file,
            ' sector count, then the start time. An empty start time is accepted, and a non-empty
            ' one must convert to a non-negative number.
            Return New Object() {
                New ProtocolFileDescription("T&&S Import File", "CSV|*.csv", True),
                New ProtocolImportParameterDescription("Number Of Sectors",
                                                             Function(aDescription, anInput)
                                                                 Dim nrOfSectors As Int32
                                                                 Return Int32.TryParse(anInput, nrOfSectors)
                                                             End Function),
                New ProtocolImportParameterDescription("Session Start Time (HH:mm:ss)",
                                                             Function(aDescription, anInput)
                                                                 If String.IsNullOrWhiteSpace(anInput) = True Then Return True

                                                                 Dim sessionStartTime As Double = LapTimeStrings.ConvertTimeStringToDouble(anInput)
                                                                 Return Not Double.IsNaN(sessionStartTime) AndAlso sessionStartTime >= 0
                                                             End Function)}
        End Get
    End Property

    ''' <summary>
    '''     Gets description of the required/optional inputs for the race session
    '''     <i>Race</i>
    ''' </summary>
    Public ReadOnly Property ProtocolImportDescriptionsRaceSession As Object() _
        Implements IDataImporter.ProtocolImportDescriptionsRaceSession
        Get
            ' Same inputs and validation as for timed sessions.
            Return New Object() {
                New ProtocolFileDescription("T&&S Import File", "CSV|*.csv", True),
                New ProtocolImportParameterDescription("Number Of Sectors",
                                                             Function(aDescription, anInput)
                                                                 Dim nrOfSectors As Int32
                                                                 Return Int32.TryParse(anInput, nrOfSectors)
                                                             End Function),
                New ProtocolImportParameterDescription("Session Start Time (HH:mm:ss)",
                                                             Function(aDescription, anInput)
                                                                 If String.IsNullOrWhiteSpace(anInput) = True Then Return True

                                                                 Dim sessionStartTime As Double = LapTimeStrings.ConvertTimeStringToDouble(anInput)
                                                                 Return Not Double.IsNaN(sessionStartTime) AndAlso sessionStartTime >= 0
                                                             End Function)}
        End Get
    End Property


    ''' <summary>
    '''     Assign this parameter array to a
    '''     <see cref="DataImportAgent">DataImportAgent</see>
    '''     to specify a set of data files to be imported.
    '''     <para>
    '''         Specifies a list of files for data to be imported.
    '''         The precise meaning of the files and the order in which
    '''         they need to be provided is
    '''         can be derived from <see cref="ProtocolImportDescriptionsTimedSession"></see> or
    '''         <see cref="ProtocolImportDescriptionsTimedSession"></see>
    '''         respectively.
    '''     </para>
    '''     <para>
    '''         Note that the "array" variant of this parameter
    '''         does not need to be used most of the time.
    '''         In particular, it is not necessary for std setups
    '''         where only one file needs to be imported
    ''' followed by one or more parameter values.
    '''     </para>
    ''' </summary>
    ''' <param name="aFilePaths"></param>
    ''' <param name="aStartNewSession"></param>
    ''' <param name="aSessionType"></param>
    ''' <param name="aMergeSessions"></param>
    ''' <returns></returns>
    ''' <seealso cref="IDataImporter"></seealso>
    Public Function StartDataImport(aFilePaths() As String, aStartNewSession As Boolean,
                                    aSessionType As eSessionType,
                                    aMergeSessions As Boolean) As DataImportResult Implements IDataImporter.StartDataImport

        ' Index 0 is the CSV path and index 1 the sector count; Int32.Parse throws if that entry
        ' is not a whole number.
        Dim filePath As String = aFilePaths(0)
        Dim numberOfSectors As Int32 = Int32.Parse(aFilePaths(1))

        'session start time is not relevant in combination with timing and scoring data
        Dim sessionStartTime As Double = -1

        ' A third entry is optional; when it is missing or blank, sessionStartTime stays -1 and
        ' times are rebased to the first lap later.
        If aFilePaths.Length > 2 AndAlso String.IsNullOrWhiteSpace(aFilePaths(2)) = False Then
            'time has been passed when the session is going to start
            sessionStartTime = LapTimeStrings.ConvertTimeStringToDouble(aFilePaths(2))
        End If

        Return StartCSVRead(filePath, aStartNewSession, aSessionType, aMergeSessions, numberOfSectors, sessionStartTime)
    End Function

    Private Function StartCSVRead(aFilePath As String, aStartNewSession As Boolean, aSessionType As eSessionType, aMergeSessions As Boolean, aNumberOfSectors As Int32, aSessionStartTime As Double) As DataImportResult

        ' These fields must be set before reading, because ReadLine uses them to mark pit-out laps
        ' and to make time stamps relative to the start.
        mySessionType = aSessionType
        mySessionStartTime = aSessionStartTime

        ReadSectorTimeCSV(aFilePath, aNumberOfSectors)

        ' With a start time, ReadLine has already made each time stamp relative and wrapped
        ' negatives by one day. This loop walks each car's laps in file order and adds another day
        ' whenever a lap's time would fall before the previous lap's. For example, elapsed times
        ' 86380 then 15 give 15 < 86380, so the shift becomes 86400 and the second lap becomes
        ' 86415.
        If mySessionStartTime >= 0.00 Then
            ' shift elapsed times and pit in times by the time offset to the first lap
            For Each car In myListOfCars

                Dim totalElapsedTimeShift = 0.0
                For i = 1 To car.ListOfLaps.Count - 1

                    Dim lastLap As ImportLap = car.ListOfLaps(i - 1)
                    Dim currentLap As ImportLap = car.ListOfLaps(i)

                    Dim newElapsedTime As Double = currentLap.ElapsedTime + totalElapsedTimeShift
                    If newElapsedTime < lastLap.ElapsedTime Then
                        totalElapsedTimeShift += 86400
                        newElapsedTime = currentLap.ElapsedTime + totalElapsedTimeShift
                    End If
                    currentLap.ElapsedTime = newElapsedTime

                    ' Pit times get the same day shift so they stay on the lap's time basis.
                    If Not currentLap.PitStop Is Nothing Then
                        currentLap.PitStop.PitInTime += totalElapsedTimeShift
                        currentLap.PitStop.PitOutTime += totalElapsedTimeShift
                    End If

                Next

            Next
        End If


        ' Element 0 of this list is used below as the reference lap for rebasing and for sizing
        ' the sector check.
        Dim listOfOrderedLaps = GetOrderedListOfLaps(myListOfCars)

        ' Without a start time, elapsed times are still time of day. Every time is shifted so that
        ' the first lap ends at its own lap time. For example, a first lap stamped 36000 with a
        ' lap time of 120 becomes 120, and a lap stamped 36125 becomes 245.
        If mySessionStartTime < 0.00 AndAlso listOfOrderedLaps.Count > 0 Then
            'shift all times by the time of the first lap

            Dim firstTimeStamp As Double = listOfOrderedLaps(0).ElapsedTime
            Dim firstLapTime As Double = listOfOrderedLaps(0).LapTime

            For Each lap In listOfOrderedLaps
                lap.ElapsedTime = lap.ElapsedTime - firstTimeStamp + firstLapTime

                If Not lap.PitStop Is Nothing Then
                    lap.PitStop.PitInTime = lap.PitStop.PitInTime - firstTimeStamp + firstLapTime
                    lap.PitStop.PitOutTime = lap.PitStop.PitOutTime - firstTimeStamp + firstLapTime
                End If

            Next
        End If


        ' ReadLine gives every lap exactly aNumberOfSectors entries, padding with -1, so indexing
        ' all laps by the first lap's count stays in range.
        If listOfOrderedLaps.Count > 0 Then
            'assume that an entire column is not filled if no sector time is recorded in this column
            Dim hasSectorTime As Boolean() = New Boolean(listOfOrderedLaps(0).ListOfSectors.Count - 1) {}

            For Each lap In listOfOrderedLaps

                For i = 0 To lap.ListOfSectors.Count - 1
                    If lap.ListOfSectors(i).SectorTime > 0.00 Then hasSectorTime(i) = True
                Next

            Next

            ' Finds the first sector column that no lap ever filled. For example, with 5 requested
            ' sectors of which only the first 3 ever hold a time, the flags are T,T,T,F,F and the
            ' count becomes 3. If every column is filled or the first is empty, it stays 0 and
            ' nothing is trimmed.
            Dim numberOfActualSectors As Int32 = 0
            For i = 0 To hasSectorTime.Count - 1
                If hasSectorTime(i) = False Then
                    numberOfActualSectors = i
                    Exit For
                End If
            Next

            ' When trimming applies, the sector count passed to the track below is reduced too, so
            ' the track and the laps agree; in the example above, 2 entries are removed from each
            ' lap.
            If numberOfActualSectors > 0 AndAlso numberOfActualSectors < hasSectorTime.Count - 1 Then
                aNumberOfSectors = numberOfActualSectors

                For Each lap In listOfOrderedLaps
                    lap.ListOfSectors.RemoveRange(numberOfActualSectors, hasSectorTime.Count - numberOfActualSectors)
                Next
            End If

        End If

        ' The file name without extension, the cars, the rebased laps and a generated track with
        ' one entry per remaining sector go into the timing messages.
        Dim result As New DataImportResult With {
            .TimingMessages = GetHHMessages(Path.GetFileNameWithoutExtension(aFilePath), myListOfCars,
                                            listOfOrderedLaps, CreateDefault3SectorTrack(aNumberOfSectors),
                                            aStartNewSession, aSessionType)
        }
        Return result
    End Function

    Private Sub ReadSectorTimeCSV(aFilePath As String, aNumberOfSectors As Int32)

        Dim filecontent As String
        ' Reads the whole file at once with ISO-8859-15 decoding.
        Using sr As New StreamReader(aFilePath, System.Text.Encoding.GetEncoding("iso-8859-15"))
            filecontent = sr.ReadToEnd
        End Using
        ' If splitting yields a single piece, the text is split again on LF alone.
        Dim linesSplitted As String() = filecontent.Split(vbCrLf)
        If linesSplitted.Count = 1 Then
            linesSplitted = filecontent.Split(vbLf)
        End If
        ' Only the header line is inspected; each match adds one column of shift to the sector and
        ' pit positions in the default layout.
        If linesSplitted.Count > 0 AndAlso
             linesSplitted(0).ToUpper.Contains("UNTERKLASSE") Then
            myOffsetUnterklasseColumn = 1
        End If

        If linesSplitted.Count > 0 AndAlso
             linesSplitted(0).ToUpper.Contains("KLASSESORT") Then
            myOffsetKlassesortColumn = 1
        End If

        myIsAlternativeCSV = linesSplitted.Count > 0 AndAlso
             linesSplitted(0).ToUpper.Contains("SPONSORLIZENZ")

        ' The alternative layout ignores the shift offsets and maps columns by exact,
        ' case-insensitive header names. Unknown headers are skipped, and columns whose header is
        ' missing keep their default index.
        If myIsAlternativeCSV Then
            myOffsetUnterklasseColumn = 0
            myOffsetKlassesortColumn = 0
            Dim columns As String() = linesSplitted(0).Split(";")
            ' A header with no semicolon ends the import here, so no data rows are read.
            If columns.Count = 1 Then Exit Sub
            Dim i As Int32 = 0
            For Each column In columns
                If column.ToUpper = "STNR" Then
                    myCanNumberColumnIndex = i
                ElseIf column.ToUpper = "FAHRER_NR" Then
                    myDriverNumberColumnIndex = i
                ElseIf column.ToUpper = "FAHRER1_NAME" Then
                    myDriver1LastNameColumnIndex = i
                ElseIf column.ToUpper = "FAHRER1_VORNAME" Then
                    myDriver1FIrstNameColumnIndex = i
                ElseIf column.ToUpper = "FAHRER2_NAME" Then
                    myDriver2LastNameColumnIndex = i
                ElseIf column.ToUpper = "FAHRER2_VORNAME" Then
                    myDriver2FIrstNameColumnIndex = i
                ElseIf column.ToUpper = "FAHRER3_NAME" Then
                    myDriver3LastNameColumnIndex = i
                ElseIf column.ToUpper = "FAHRER3_VORNAME" Then
                    myDriver3FIrstNameColumnIndex = i
                ElseIf column.ToUpper = "FAHRER4_NAME" Then
                    myDriver4LastNameColumnIndex = i
                ElseIf column.ToUpper = "FAHRER4_VORNAME" Then
                    myDriver4FIrstNameColumnIndex = i
                ElseIf column.ToUpper = "BEWERBER" Then
                    myTeamColumnIndex = i
                ElseIf column.ToUpper = "FAHRZEUG" Then
                    myCarMakeColumnIndex = i
                ElseIf column.ToUpper = "RUNDE_NR" Then
                    myLapNumberColumnIndex = i
                ElseIf column.ToUpper = "TAGESZEIT" Then
                    myTimeOfDayColumnIndex = i
                ElseIf column.ToUpper = "RUNDENZEIT" Then
                    myLapTimeColumnIndex = i
                ElseIf column.ToUpper = "PITSTOPDURATION" Then
                    myPitTimeColumnIndex = i
                ElseIf column.ToUpper = "PITIN_TIME" Then
                    myTimeOfPitInColumnIndex = i
                ElseIf column.ToUpper = "KLASSE" Then
                    myCarCategoryColumnIndex = i
                ElseIf column.ToUpper = "SEKTOR1_ZEIT" Then
                    mySectorStartColumnIndex = i
                End If
                i += 1
            Next
        End If

        ' Row 0 is always treated as the header and skipped.
        For lineIndex = 1 To linesSplitted.Count - 1
            ReadLine(linesSplitted(lineIndex), aNumberOfSectors)
        Next

    End Sub

    ''' <summary>
    ''' Turns one data row into a lap for the car identified by the number column and updates that
    ''' car's details from the same row.
    ''' </summary>
    Private Sub ReadLine(aLine As String, aNumberOfSectors As Int32)
        '4 columns for each twice sectors, first column being the sector time..
        ' 4 columns for each alternative sector, first doesn't have offset to the sector time

        Dim canNumberString As String = ""
        Dim driverName As String = ""
        Dim lapTime As Double = -1.00

        ' Rows without a semicolon, such as a trailing empty line, produce no lap.
        Dim columns As String() = aLine.Split(";")
        If columns.Count = 1 Then Exit Sub
        If myCanNumberColumnIndex < columns.Count Then
            canNumberString = columns(myCanNumberColumnIndex).Trim
        End If
        ' An absent number column leaves an empty string, which is still passed on for the car
        ' lookup.
        Dim car As ImportCar = GetImportCar(canNumberString)
        ' The category is reset for every row, so the value of the car's last row wins.
        car.CarCategory = "Unknown"

        If myCarCategoryColumnIndex < columns.Count AndAlso Not String.IsNullOrEmpty(columns(myCarCategoryColumnIndex).Trim) Then
            car.CarCategory = columns(myCarCategoryColumnIndex).Trim
        End If

        ' The driver number selects the name columns of the driver for this lap: the stride is 8
        ' columns in the alternative layout and 2 otherwise. For example, in the default layout
        ' driver 3 gives a first-name index of 4 + 2*2 = 8, which is the driver 3 first-name
        ' column. A number that does not parse falls back to driver 1.
        If myDriverNumberColumnIndex < columns.Count Then
            Dim driverNumberString As String = columns(myDriverNumberColumnIndex)
            Dim driverNumber As Int32

            If myIsAlternativeCSV Then
                If Int32.TryParse(driverNumberString, driverNumber) Then
                    Dim driverFirstNameIndex As Int32 = myDriver1FIrstNameColumnIndex + (driverNumber - 1) * 8
                    Dim driverLastNameIndex As Int32 = myDriver1LastNameColumnIndex + (driverNumber - 1) * 8

                    If driverFirstNameIndex < columns.Count AndAlso driverLastNameIndex < columns.Count Then
                        driverName = columns(driverFirstNameIndex).Trim & " " & columns(driverLastNameIndex).Trim
                        car.DriverName = driverName
                    End If
                ElseIf myDriver1FIrstNameColumnIndex < columns.Count Then
                    driverName = columns(myDriver1FIrstNameColumnIndex).Trim & " " & columns(myDriver1LastNameColumnIndex).Trim
                    car.DriverName = driverName
                End If
            Else
                If Int32.TryParse(driverNumberString, driverNumber) Then
                    Dim driverFirstNameIndex As Int32 = myDriver1FIrstNameColumnIndex + (driverNumber - 1) * 2
                    Dim driverLastNameIndex As Int32 = myDriver1LastNameColumnIndex + (driverNumber - 1) * 2

                    If driverFirstNameIndex < columns.Count AndAlso driverLastNameIndex < columns.Count Then
                        driverName = columns(driverFirstNameIndex).Trim & " " & columns(driverLastNameIndex).Trim
                        car.DriverName = driverName
                    End If
                ElseIf myDriver1FIrstNameColumnIndex < columns.Count Then
                    driverName = columns(myDriver1FIrstNameColumnIndex).Trim & " " & columns(myDriver1LastNameColumnIndex).Trim
                    car.DriverName = driverName
                End If
            End If
        End If


        ' Collects up to four driver names for the car; names that are blank after trimming, and
        ' duplicates, are skipped.
        If myDriver1FIrstNameColumnIndex < columns.Count Then
            Dim driver1Name As String = columns(myDriver1FIrstNameColumnIndex).Trim & " " & columns(myDriver1LastNameColumnIndex).Trim
            driver1Name = driver1Name.Trim

            If Not String.IsNullOrEmpty(driver1Name) _
                 AndAlso car.DriverNames.Contains(driver1Name) = False Then
                car.DriverNames.Add(driver1Name)
            End If
        End If

        If myDriver2FIrstNameColumnIndex < columns.Count Then
            Dim driver2Name As String = columns(myDriver2FIrstNameColumnIndex).Trim & " " & columns(myDriver2LastNameColumnIndex).Trim
            driver2Name = driver2Name.Trim

            If Not String.IsNullOrEmpty(driver2Name) _
                 AndAlso car.DriverNames.Contains(driver2Name) = False Then
                car.DriverNames.Add(driver2Name)
            End If
        End If

        If myDriver3FIrstNameColumnIndex < columns.Count Then
            Dim driver3Name As String = columns(myDriver3FIrstNameColumnIndex).Trim & " " & columns(myDriver3LastNameColumnIndex).Trim
            driver3Name = driver3Name.Trim

            If Not String.IsNullOrEmpty(driver3Name) _
                 AndAlso car.DriverNames.Contains(driver3Name) = False Then
                car.DriverNames.Add(driver3Name)
            End If
        End If

        If myDriver4FIrstNameColumnIndex < columns.Count Then
            Dim driver4Name As String = columns(myDriver4FIrstNameColumnIndex).Trim & " " & columns(myDriver4LastNameColumnIndex).Trim
            driver4Name = driver4Name.Trim

            If Not String.IsNullOrEmpty(driver4Name) _
                 AndAlso car.DriverNames.Contains(driver4Name) = False Then
                car.DriverNames.Add(driver4Name)
            End If
        End If

        If myTeamColumnIndex < columns.Count Then
            car.TeamName = columns(myTeamColumnIndex).Trim
        End If

        If myCarMakeColumnIndex < columns.Count Then
            car.CarMake = columns(myCarMakeColumnIndex).Trim
        End If

        ' Stays -1 only when the column is absent; TryParse sets 0 when the text does not parse.
        Dim lapNumber As Int32 = -1
        If myLapNumberColumnIndex < columns.Count Then
            Int32.TryParse(columns(myLapNumberColumnIndex), lapNumber)
        End If

        ' Each data row becomes one lap, appended in file order, which the day-wrap loop in
        ' StartCSVRead relies on.
        Dim lap As New ImportLap(car.CarID)
        car.ListOfLaps.Add(lap)

        lap.Driver = driverName

        If myLapTimeColumnIndex < columns.Count Then
            lapTime = LapTimeStrings.ConvertTimeStringToDouble(columns(myLapTimeColumnIndex))
            lap.LapTime = lapTime
        End If

        ' With a start time, the time of day becomes time since the start, wrapped by one day. For
        ' example, a start of 85800 and a stamp of 600 give -85200, and 86400 is added to make
        ' 1200.
        If myTimeOfDayColumnIndex < columns.Count Then
            Dim timestamp = LapTimeStrings.ConvertTimeStringToDouble(columns(myTimeOfDayColumnIndex))
            If mySessionStartTime >= 0.00 Then
                Dim relabletimestamp As Double = timestamp - mySessionStartTime
                If relabletimestamp < 0.00 Then
                    relabletimestamp += 86400
                End If
                lap.ElapsedTime = relabletimestamp
            Else
                lap.ElapsedTime = timestamp
            End If
        End If

        ' A sector's time column is the first sector column plus the header shifts plus 4 per
        ' sector. For example, sector index 1 with a start column of 23 and one shift gives 23 + 1
        ' + 4 = 28.
        For sectorIndex = 0 To aNumberOfSectors - 1
            Dim sectorTimeColumn As Int32 = mySectorStartColumnIndex + myOffsetUnterklasseColumn + myOffsetKlassesortColumn + mySectorRegionLength * sectorIndex
            If sectorTimeColumn < columns.Count Then
                lap.ListOfSectors.Add(New ImportSector(LapTimeStrings.ConvertTimeStringToDouble(columns(sectorTimeColumn))))

                ' The value two columns right of the sector time becomes a speed value named after
                ' the sector; a NaN result adds no entry.
                Dim speedTrapValue As Double = If(sectorTimeColumn + 2 < columns.Count, StringFunctions.ParseStringAsDouble(columns(sectorTimeColumn + 2)), Double.NaN)
                If Double.IsNaN(speedTrapValue) = False Then
                    lap.ListOfSpeedTraps.Add(New ImportSpeedTrap("Speed" & (sectorIndex + 1), speedTrapValue))

                End If

            Else
                ' Sectors beyond the row's width get -1 so that every lap keeps the same sector
                ' count.
                lap.ListOfSectors.Add(New ImportSector(-1))
            End If
        Next

        ' Lap 1 is marked as a pit-out lap unless the session type is Undefined.
        If mySessionType <> eSessionType.Undefined AndAlso lapNumber = 1 Then
            lap.IsPitOut = True
        End If

        ' In the default layout, the pit duration follows the last sector region. With 3 sectors
        ' and no shifts it is 23 + 8 + 10 = 41 and the pit-in column is 43. With 9 sectors it is
        ' 23 + 32 + 10 + 4 = 69 and the pit-in column is 71.
        Dim pitTimeColumn As Int32 = mySectorStartColumnIndex +
                      myOffsetUnterklasseColumn +
                      myOffsetKlassesortColumn +
                      mySectorRegionLength * (aNumberOfSectors - 1) +
                                          OFFSET_LAST_SECTOR_TO_PIT_DURATION
        If aNumberOfSectors = 9 Then
            pitTimeColumn += OFFSET_PIT_9_SECTORS
        End If
        Dim pitInTimeColumn As Int32 = pitTimeColumn + OFFSET_TO_PIT_IN_TIME

        ' In the alternative layout, the header positions replace the computed ones only when both
        ' were found.
        If myIsAlternativeCSV AndAlso myPitTimeColumnIndex <> -1 AndAlso myTimeOfPitInColumnIndex <> -1 Then
            pitTimeColumn = myPitTimeColumnIndex
            pitInTimeColumn = myTimeOfPitInColumnIndex
        End If

        If pitInTimeColumn < columns.Count Then
            Dim pitTimeString As String = columns(pitTimeColumn)
            ' An empty duration or a negative converted value means this lap has no pit stop.
            If pitTimeString <> "" Then
                Dim pitTime As Double = LapTimeStrings.ConvertTimeStringToDouble(pitTimeString)
                If pitTime >= 0 Then
                    Dim pitInTime As Double = LapTimeStrings.ConvertTimeStringToDouble(columns(pitInTimeColumn))
                    ' A pit-in value of 0 is replaced by the lap's elapsed time. Any other value
                    ' is moved to the same relative basis as the lap time stamps.
                    If pitInTime = 0 Then
                        pitInTime = lap.ElapsedTime
                    Else
                        'convert pit in time to fit the new time basis
                        If mySessionStartTime >= 0.00 Then
                            Dim relabletimestamp As Double = pitInTime - mySessionStartTime
                            If relabletimestamp < 0.00 Then
                                relabletimestamp += 86400
                            End If
                            pitInTime = relabletimestamp
                        End If
                    End If
                    ' Pit out is pit in plus the duration, and the same driver is recorded for
                    ' both.
                    lap.PitStop = New ImportPitStop(car.CarID, pitInTime, driverName,
                                           pitInTime + pitTime, driverName)
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Builds a track with one sector of 1000 per requested sector, chained in order. For n = 3 the
    ''' entries are S1 (3, "1"), S2 (1, 2) and S3 (2, 3). With n = 1 only S1 is created.
    ''' </summary>
    Protected Function CreateDefault3SectorTrack(aNumberOfSectors As Int32) As GalveZa.Core.Definitions.Communication.Messages.AdvTrackInformationMessage
        Dim listOfSectors As New List(Of Definitions.DataContainers.SectorInfo)
        listOfSectors.Add(New Definitions.DataContainers.SectorInfo("S1", aNumberOfSectors, "1", 1000, False, True))
        For i = 1 To aNumberOfSectors - 2
            listOfSectors.Add(New Definitions.DataContainers.SectorInfo("S" & i + 1, i, i + 1, 1000, False, False))
        Next
        If aNumberOfSectors > 1 Then
            listOfSectors.Add(New Definitions.DataContainers.SectorInfo("S" & aNumberOfSectors, aNumberOfSectors - 1, aNumberOfSectors, 1000, True, False))
        End If

        Dim listOfStartSectors As New List(Of BrivoVik.Core.Definitions.DataContainers.SectorInfo)
        Dim listOfFinishSectors As New List(Of BrivoVik.Core.Definitions.DataContainers.SectorInfo)
        Dim listOfValidationSectors As New List(Of BrivoVik.Core.Definitions.DataContainers.SpeedTrapInfo)
        ' One speed entry per sector, named "Speed1" and onward to match the names ReadLine gives
        ' to speed values.
        For valInfo = 0 To aNumberOfSectors - 1
            listOfValidationSectors.Add(New Definitions.DataContainers.SpeedTrapInfo("Speed" & (valInfo + 1), 0))
        Next
        ' The track length passed is 1000 per sector, which matches the per-sector value above,
        ' and a new GUID is generated for each call.
        Return New GalveZa.Core.Definitions.Communication.Messages.AdvTrackInformationMessage(listOfSectors, listOfStartSectors, listOfFinishSectors, listOfValidationSectors, New List(Of BrivoVik.Core.Definitions.DataContainers.SectorInfo), Guid.NewGuid().ToString(), aNumberOfSectors * 1000, 10, aNumberOfSectors, False)
    End Function

End Class
