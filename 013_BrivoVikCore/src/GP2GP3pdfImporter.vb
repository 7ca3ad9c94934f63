' Parses timing PDFs through iTextSharp page text extraction and turns them into timing messages
' for the live timing frontend. StartDataImport picks the path. A race reads the sector analysis,
' then corrects each car's first lap from the race history and can attach pit stops. Any other
' session type reads only the sector analysis and uses a start time the user enters.
' ReadSectorList fills the inherited myListOfCars through GetImportCar and AddLap, and it must run
' first because the first-lap and pit-stop steps only look up cars it has already created.
Imports BrivoVik.Core.Definitions.DataContainers
Imports BeldeVel.Core.NETStandard.Helpers
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Core.Definitions.DataImport.Interfaces
Imports BrivoVik.Core.Definitions.DataImport.Implementation
Imports GalveZa.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions.Constants
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports iTextSharp.text.pdf
Imports iTextSharp.text.pdf.parser

''' <summary>
''' Imports protocols provided as PDF from F2/F3 sessions.
''' </summary>
<DataImporter("{96CF5333-2612-4894-B67D-CF43E56A4749}", "F2/F3", "1.0.0")>
Public Class GP2GP3pdfImporter
    Inherits AbstractCSVImporter
    Implements IDataImporter

#Region " Private Members "

    ''' <summary>
    ''' Holds the session start used to derive a missing first sector in timed sessions.
    ''' StartDataImport overwrites it with the numeric value of the entered time, stored as a
    ''' string, and CDbl reads that back in ReadSectorList; those reads sit behind
    ''' _isPracticeSession checks, which StartDataImport sets in the same step.
    ''' </summary>
    Private mySessionStartTimeString As String = "11:45:00.000"
    ''' <summary>
    ''' StartDataImport sets this to True for every non-race session, and nothing in this class sets
    ''' it back, so it stays True for later imports on the same instance. It turns off the first-lap
    ''' alignment in StartCSVRead and changes how first and out laps are completed in
    ''' ReadSectorList.
    ''' </summary>
    Private _isPracticeSession As Boolean = False

#End Region

    ''' <summary>
    ''' Allows to define the parameters which are needed to identify the session time since session start.
    ''' </summary>
    Public ReadOnly Property ProtocolImportDescriptionsTimedSession As Object() Implements IDataImporter.ProtocolImportDescriptionsTimedSession
        Get
            ' An upper bound of 1 gives two slots; StartDataImport reads slot 0 as the PDF path
            ' and slot 1 as the start time text, so this order must match.
            Dim temp(1) As Object
            temp(0) = New ProtocolFileDescription("Sector Analysis", "PDF|*.pdf", True)
            ' The validator accepts one or two hour digits, an optional fraction of one to three
            ' digits and surrounding blanks, e.g. " 9:05:30 " or "11:45:00.250"; anything else
            ' shows a message box and returns False, so the input is rejected.
            temp(1) = New ProtocolImportParameterDescription("Session start time (HH:MM:SS.DDD)", Function(aDescription As String, anInput As String) As Boolean
                                                                                                      If Regex.IsMatch(anInput, "^\s*\d{1,2}:\d{2}:\d{2}(\.\d{1,3})?\s*$") = False Then
                                                                                                          MessageBox.Show(String.Format("The {0} was not entered in the correct format.  The format should be HH:MM:SS.DDD.", aDescription))
                                                                                                          Return False
                                                                                                      End If
                                                                                                      Return True
                                                                                                  End Function)
            Return temp
        End Get
    End Property

    ''' <summary>
    ''' Allows to define the parameters which are needed by the session protocol import.
    ''' </summary>
    Public ReadOnly Property ProtocolImportDescriptionsRaceSession As Object() Implements IDataImporter.ProtocolImportDescriptionsRaceSession
        Get
            ' The order is binding: StartCSVRead_MultipleFiles reads index 0 as sector analysis, 1
            ' as race history and 2 as pit stop summary, and it skips index 2 when it is absent or
            ' empty.
            Return {
                    New ProtocolFileDescription("Sector Analysis", "PDF|*.pdf", True),
                    New ProtocolFileDescription("Race History", "PDF|*.pdf", True),
                    New ProtocolFileDescription("Pit Stop Summary", "PDF|*.pdf", False)
                }
        End Get
    End Property

    ''' <summary>
    ''' Is called if you press the "Start Import" button in the live timing frontend in the "Import tab" menu.
    ''' </summary>
    ''' <param name="aFilePaths">Defines the respective file paths needed to import the respective files. 
    ''' Make sure that you use the same order as in the ProtocolImportDescriptions.</param>
    ''' <param name="aStartNewSession">If you check the respective checkbox in the "Import tab" menu of the live timing frontend.</param>
    ''' <returns>A data imported object.</returns>
    Public Function StartDataImport(aFilePaths As String(), aStartNewSession As Boolean, aSessionType As eSessionType, aMergeSessions As Boolean) As DataImportResult Implements IDataImporter.StartDataImport
        ' Only Race takes the three-file path; every other session type is handled as a timed
        ' session, and aMergeSessions is not passed on for races.
        If aSessionType = eSessionType.Race Then
            Return StartCSVRead_MultipleFiles(aFilePaths.ToList, aStartNewSession, aSessionType)
        Else
            ' Here aFilePaths(1) carries the start time text rather than a path. The converted
            ' number is stored with CStr and read back with CDbl, both using the current culture,
            ' so the value survives the round trip.
            mySessionStartTimeString = CStr(LapTimeStrings.ConvertTimeStringToDouble(aFilePaths(1)))
            ' Must be set before StartCSVRead, because ReadSectorList checks it while parsing.
            _isPracticeSession = True

            Return StartCSVRead(aFilePaths(0), aStartNewSession, aSessionType, aMergeSessions)
        End If
    End Function

    ''' <summary>
    ''' Starts the protocol read process of 1 file.
    ''' </summary>
    ''' <param name="aFilePath">Needs to be the path of the protocol file.</param>
    ''' <returns>A data imported object.</returns>
    Public Function StartCSVRead(aFilePath As String, aCreateNewSession As Boolean, aSessionType As eSessionType, aMergeSessions As Boolean) As DataImportResult
        ' Fills myListOfCars; every later step works on that list.
        ReadSectorList(aFilePath)

        ' Sorting by StartTime makes index 0 the car with the smallest start value, which the
        ' block below uses as the reference.
        myListOfCars = myListOfCars.OrderBy(Function(x) x.StartTime).ToList

        ' Skipped for timed sessions and when the reference car has no laps. The loop also assumes
        ' every car with laps has at least one sector on its first lap.
        If myListOfCars.Count > 0 AndAlso myListOfCars(0).ListOfLaps.Count > 0 AndAlso _isPracticeSession = False Then
            'We have a case with a defined start of the session
            'In the PDFs we usually have the start time of each driver which is OK only if the session starts at a certain point
            'However, if the session starts with each car on track we have to do some slight modification to get the running session
            'And we consider that the session starts for all cars at the same time as the first car
            Dim defStartTime As Double = myListOfCars(0).StartTime
            Dim defLapTime = myListOfCars(0).ListOfLaps(0).LapTime

            ' Starts at 1 because car 0 is the reference and stays unchanged.
            For i As Integer = 1 To myListOfCars.Count - 1
                If myListOfCars(i).ListOfLaps.Count > 0 Then
                    Dim carLap = myListOfCars(i).ListOfLaps(0).LapTime
                    ' Example: the reference car has StartTime 100 and first lap 90; a car with
                    ' StartTime 103 and first lap 88 gets newLapTime 93 and diff 5, its first
                    ' sector grows by 5 and its lap becomes 93, so the sector sum moves with the
                    ' lap time.
                    Dim newLapTime = defLapTime + (myListOfCars(i).StartTime - defStartTime)

                    Dim diff = newLapTime - carLap

                    myListOfCars(i).ListOfLaps(0).ListOfSectors(0).SectorTime += diff
                    myListOfCars(i).ListOfLaps(0).LapTime = newLapTime
                End If
            Next
        End If

        ' Runs after the first-lap changes, so the cars it receives already carry them.
        SetElapsedTime(myListOfCars)

        Dim orderedLaps = GetOrderedListOfLaps(myListOfCars)

        Dim retVal = New DataImportResult With {.TimingMessages = _
            GetHHMessages( _
            Path.GetFileNameWithoutExtension(aFilePath), myListOfCars, orderedLaps, CreateDefault3SectorTrack, aCreateNewSession, aSessionType)}

        Return retVal
    End Function

    ''' <summary>
    ''' Race path with three files: the sector analysis gives the laps, the race history supplies
    ''' each car's first lap time, and the optional pit stop summary adds stops. Unlike StartCSVRead
    ''' there is no alignment to the first car; each car's StartTime is instead moved back by its
    ''' own first lap.
    ''' </summary>
    Public Function StartCSVRead_MultipleFiles(aListOfFilePaths As List(Of String), aStartNewSession As Boolean, aSessionType As eSessionType) As DataImportResult
        ReadSectorList(aListOfFilePaths(0))

        'First we add the lap times to the respective laps starting by driver lid displayed on the pit board
        Dim lapTimeImportCars = GetListOfFirstLapTimes(aListOfFilePaths(1))

        For Each car In myListOfCars
            For Each lap In lapTimeImportCars
                ' The part of CarID before the first "_" is the car number (ReadSectorList builds
                ' IDs as number_shortName), so "12_XYZ" matches a race history entry with ID "12".
                If car.CarID.Split({"_"}, StringSplitOptions.None).FirstOrDefault.Trim = lap.CarID Then
                    ' A car without laps leaves the inner loop unchanged.
                    If car.ListOfLaps.Count <= 0 Then
                        Exit For
                    End If
                    car.ListOfLaps(0).LapTime = lap.LapTime
                    If car.ListOfLaps(0).ListOfSectors.Count >= 3 Then
                        ' With three sectors, sector one is rebuilt so the sectors sum to the new
                        ' lap: a lap of 105.2 with S2 35.0 and S3 30.1 gives S1 40.1.
                        car.ListOfLaps(0).ListOfSectors(0).SectorTime = lap.LapTime - car.ListOfLaps(0).ListOfSectors(1).SectorTime - car.ListOfLaps(0).ListOfSectors(2).SectorTime
                    End If
                    ' Moves StartTime back by the corrected first lap; in the example above, 105.2
                    ' is subtracted.
                    car.StartTime -= car.ListOfLaps(0).LapTime
                    ' Only the first matching race history entry is used.
                    Exit For
                End If
            Next
        Next

        ' The pit stop file is optional; a missing third entry or an empty path skips it.
        If aListOfFilePaths.Count > 2 AndAlso aListOfFilePaths(2) <> "" Then
            'Handles the pit stops
            HandlePitStops(aListOfFilePaths(2))
        End If

        ' Runs after first laps and pit stops are set, so both are present in the cars it
        ' receives.
        SetElapsedTime(myListOfCars)

        Dim orderedLaps = GetOrderedListOfLaps(myListOfCars)

        Dim retVal = New DataImportResult With {.TimingMessages =
            GetHHMessages(Path.GetFileNameWithoutExtension(aListOfFilePaths(0)), myListOfCars, orderedLaps,
                          CreateDefault3SectorTrack, aStartNewSession, aSessionType)}

        Return retVal
    End Function

    ''' <summary>
    ''' Reads the pit stop summary page by page and attaches an ImportPitStop to the matching lap of
    ''' each listed car. A line that starts with a car number followed by two to four words is
    ''' treated as an entry. Fields are counted from the end of the line, so extra words in a name
    ''' do not shift them. Lookup is by car number only, so the cars must already exist from
    ''' ReadSectorList.
    ''' </summary>
    Private Sub HandlePitStops(aFilePath As String)
        Using reader As PdfReader = New PdfReader(aFilePath)
            For pageno As Integer = 1 To reader.NumberOfPages
                Dim strategy As ITextExtractionStrategy = New SimpleTextExtractionStrategy()
                Dim str As String = PdfTextExtractor.GetTextFromPage(reader, pageno, strategy)
                str = Encoding.UTF8.GetString(Encoding.Convert(Encoding.UTF8, Encoding.UTF8, Encoding.UTF8.GetBytes(str)))

                Dim lines = str.Split(vbLf)

                For i As Integer = 0 To lines.Count - 1
                    If IsNewCar(lines(i).Trim) Then
                        ' The car number is the text before the first space.
                        Dim carNumber = lines(i).Trim.Substring(0, lines(i).Trim.IndexOf(" "))
                        Dim importCar As ImportCar
                        ' The loop does not stop on a match, so if two cars share a number the
                        ' last one wins.
                        For Each item In myListOfCars
                            If item.CarID.Split({"_"}, StringSplitOptions.None).FirstOrDefault.Trim = carNumber Then
                                importCar = item
                            End If
                        Next

                        Dim fullStr As String = importCar.CarID

                        importCar = GetImportCar(fullStr)

                        Dim tokens = lines(i).Trim.Split(" ")
                        Dim lapNumberInt As Integer
                        Dim pitStopStartTime As Double
                        Dim pitStopEndTime As Double
                        ' Counting from the end, the fifth-last token is the lap number, the
                        ' fourth-last the pit entry time on the same scale as StartTime, and the
                        ' second-last the stop duration; the third-last and last tokens are not
                        ' read.
                        Dim lapNumberStr = tokens(tokens.Count - 5)
                        ' A failed parse leaves lapNumberInt at 0.
                        Integer.TryParse(lapNumberStr, lapNumberInt)
                        ' Subtracting the car's StartTime makes the entry time relative to that
                        ' car's start; for example, an entry of 1500 with StartTime 100 gives
                        ' 1400.
                        pitStopStartTime = LapTimeStrings.ConvertTimeStringToDouble(tokens(tokens.Count - 4)) - importCar.StartTime
                        pitStopEndTime = LapTimeStrings.ConvertTimeStringToDouble(tokens(tokens.Count - 2))
                        ' Lap numbers are 1-based, so the stop for lap n goes on ListOfLaps(n -
                        ' 1). The end is start plus duration, e.g. 1400 + 25.3 = 1425.3. The same
                        ' driver name fills both driver arguments.
                        importCar.ListOfLaps(lapNumberInt - 1).PitStop = New ImportPitStop(fullStr, pitStopStartTime, importCar.DriverName, pitStopStartTime + pitStopEndTime, importCar.DriverName)

                    End If
                Next
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Builds a fixed track that is not read from the PDFs: three sectors S1 to S3, each 1000 long,
    ''' summing to the 3000 passed to the message, three speed traps at indexes 0 to 2, no pit or
    ''' virtual boxes, and a new GUID on each call.
    ''' </summary>
    Protected Function CreateDefault3SectorTrack() As AdvTrackInformationMessage

        Dim listOfSectors As New List(Of SectorInfo)
        Dim sector1 As New SectorInfo("S1", "3", "1", 1000, False, True)
        Dim sector2 As New SectorInfo("S2", "1", "2", 1000, False, False)
        Dim sector3 As New SectorInfo("S3", "2", "3", 1000, True, False)
        listOfSectors.Add(sector1)
        listOfSectors.Add(sector2)
        listOfSectors.Add(sector3)

        Dim listOfPitBoxes As New List(Of SectorInfo)
        Dim listOfVirtualBoxes As New List(Of SectorInfo)
        Dim listOfSpeed = New List(Of SpeedTrapInfo)

        Dim speed1 As New SpeedTrapInfo("Speed1", 0)
        Dim speed2 As New SpeedTrapInfo("Speed2", 1)
        Dim speed3 As New SpeedTrapInfo("Speed3", 2)
        listOfSpeed.Add(speed1)
        listOfSpeed.Add(speed2)
        listOfSpeed.Add(speed3)

        Return New AdvTrackInformationMessage(listOfSectors, listOfPitBoxes, listOfVirtualBoxes,
                            listOfSpeed, New List(Of SectorInfo), Guid.NewGuid.ToString,
                           3000, 3, "3", False)
    End Function

    Private Function IsNormalLap(ByVal aString As String) As Boolean
        ' A regular lap: a one or two digit lap number, two spaces (empty pit column), six numeric
        ' values each followed by a space, then a lap time such as 1:45.123. The pattern is not
        ' anchored, so it can match anywhere in the line.
        Dim pattern As String = "\d{1,2}\s\s(\d{1,3}.\d{1,3}\s){6}\d{1,2}:\d{2}.\d{3}"
        Return Regex.IsMatch(aString, pattern)
    End Function

    Private Function IsFirstLapWithMissingSector(ByVal aString As String) As Boolean
        'Sometimes and in this case the Speed3 from the S1 is missing
        Dim pattern As String = "(\d{1,2}|\s\s)\sP?\s(\d{1,3}.\d{1,3}\s){0,4}\d{1,2}:\d{2}:\d{2,3}"
        ' Same shape as IsLapWithMissingSector, but the closing time has a second colon (h:mm:ss
        ' form), which ReadSectorList treats as a first-lap marker.
        Return Regex.IsMatch(aString, pattern)
    End Function

    Private Function IsLapWithMissingSector(ByVal aString As String) As Boolean
        'Sometimes and in this case the Speed3 from the S1 is missing
        Dim pattern As String = "(\d{1,2}|\s\s)\sP?\s(\d{1,3}.\d{1,3}\s){0,4}\d{1,2}:\d{2}.\d{2,3}"
        ' Zero to four values, then a time like 1:45.12 or 1:45.123, so a line holding only a lap
        ' number and a lap time also matches.
        Return Regex.IsMatch(aString, pattern)
    End Function

    Private Function IsFirstOrOutLapAndInLap(ByVal aString As String) As Boolean
        'Sometimes and in this case the Speed3 from the S1 is missing
        Dim pattern As String = "\d{1,2}\sP\s(\d{1,3}.\d{1,3}\s){4}\d{1,2}:\d{2}.?:?\d{2,3}"
        ' The pit flag P follows the lap number, then exactly four values and a time whose middle
        ' separator may be ".", ":" or absent, so both 1:45.123 and 11:45:00 match; ReadSectorList
        ' tries this form first.
        Return Regex.IsMatch(aString, pattern)
    End Function

    Private Function IsFirstOrOutLap(ByVal aString As String) As Boolean
        ' No pit flag, exactly five values, then the same flexible time as
        ' IsFirstOrOutLapAndInLap.
        Dim pattern As String = "\d{1,2}\s\s(\d{1,3}.\d{1,3}\s){5}\d{1,2}:\d{2}.?:?\d{2,3}"
        Return Regex.IsMatch(aString, pattern)
    End Function

    Private Function IsInLap(ByVal aString As String) As Boolean
        ' Pit flag P, five values, then a lap time such as 1:45.123.
        Dim pattern As String = "\d{1,2}\sP\s(\d{1,3}.\d{1,3}\s){5}\d{1,2}:\d{2}.\d{3}"
        Return Regex.IsMatch(aString, pattern)
    End Function

    Private Function IsLapTime(ByVal aString As String) As Boolean
        Dim pattern As String = "\d{1,2}:\d{2}\.\d{3}"
        Return Regex.IsMatch(aString, pattern)
    End Function

    Private Function IsNewCar(ByVal aString As String) As Boolean
        ' A line that starts with a one or two digit number followed by two to four words of
        ' letters, accented ones included, e.g. "12 Anna Maria Rossi". A header split over two
        ' lines is caught in ReadSectorList by joining it with the next line.
        Dim pattern As String = "^\d{1,2}(\s[A-zÀ-ÿ]+){2,4}"
        Return Regex.IsMatch(aString, pattern)
    End Function

    ''' <summary>
    ''' The loop treats a car's laps as appearing before its name header and works in two passes per
    ''' block. A first-lap or blank marker line records its position and clears currentCar. When the
    ''' next header appears, the loop jumps back to that position and re-reads the laps with the new
    ''' car as owner. On the return pass the header matches currentCar's ID, so no second jump
    ''' happens.
    ''' </summary>
    Private Sub ReadSectorList(ByVal aFilePath As String)
        Using reader As PdfReader = New PdfReader(aFilePath)
            For pageno As Integer = 1 To reader.NumberOfPages
                Dim strategy As ITextExtractionStrategy = New SimpleTextExtractionStrategy()
                Dim str As String = PdfTextExtractor.GetTextFromPage(reader, pageno, strategy)
                str = Encoding.UTF8.GetString(Encoding.Convert(Encoding.UTF8, Encoding.UTF8, Encoding.UTF8.GetBytes(str)))

                Dim lines = str.Split(vbLf)

                ' i and receivedLapNo have initializers and restart at 0 on each page, while
                ' currentCar and foundStart have none, so in Visual Basic they keep their values
                ' from the previous page.
                Dim i As Integer = 0
                Dim receivedLapNo As Integer = 0
                Dim currentCar As ImportCar
                Dim foundStart As Boolean
                While i < lines.Count
                    ' Only a line of exactly four spaces counts as a blank marker.
                    Dim blankLine = lines(i) = "    "
                    If IsNormalLap(lines(i)) OrElse
                            IsInLap(lines(i)) OrElse
                            IsFirstOrOutLap(lines(i)) OrElse
                            IsFirstOrOutLapAndInLap(lines(i)) OrElse
                            IsFirstLapWithMissingSector(lines(i)) OrElse
                            IsLapWithMissingSector(lines(i)) OrElse
                            blankLine Then
                        Dim tokens = lines(i).Trim.Split(" ")
                        ' AndAlso binds tighter than OrElse, so this reads (more than one token
                        ' and the first is "1") or a first lap with missing sector or a blank
                        ' line.
                        If tokens.Count > 1 AndAlso tokens(0) = "1" OrElse IsFirstLapWithMissingSector(lines(i)) OrElse blankLine Then
                            'If the first token is 1 it means we have a weird case of a car with a spin
                            'or first lap with missing sector
                            'Sometimes we have a car that left no time on the first line but after a while it appears on the list
                            'In this case, for example car with number 37 who leaves no time on the first half of the list
                            'you end up being in situation where the new car is from S08 - 11. So if we have 
                            'a car that where we already detected that foundStart is True and we already statred adding laps
                            'and we change the car we do not want to make the found start false before finding a new lap time not coming from a spin (starting with 1)
                            receivedLapNo = i
                            currentCar = Nothing
                            foundStart = True
                        End If
                    End If

                    If IsNewCar(lines(i).Trim) Then
                        Dim driverName As String = lines(i).Trim.Substring(lines(i).Trim.IndexOf(" ") + 1)
                        Dim shortDriverName = Globals.GetShortDriverName(driverName)
                        Dim carID = lines(i).Trim.Substring(0, lines(i).Trim.IndexOf(" ")) & "_" & shortDriverName
                        ' The ID check keeps the return pass from rewinding again at the same
                        ' header; without a pending marker, a new header is ignored.
                        If currentCar Is Nothing OrElse currentCar.CarID <> carID Then
                            If foundStart Then
                                currentCar = GetImportCar(carID)
                                currentCar.DriverName = driverName
                                ' Rewinds to the marker; the lap parsing below then runs on that
                                ' marker line before i is incremented.
                                i = receivedLapNo
                                foundStart = False
                            End If
                        End If
                    ElseIf i < lines.Count - 1 AndAlso IsNewCar(lines(i).Trim & " " & lines(i + 1).Trim) Then
                        Dim str2 = lines(i).Trim & " " & lines(i + 1).Trim
                        Dim driverName As String = str2.Substring(str2.IndexOf(" ") + 1)
                        Dim shortDriverName = Globals.GetShortDriverName(driverName)
                        Dim carID = str2.Substring(0, str2.IndexOf(" ")) & "_" & shortDriverName
                        If currentCar Is Nothing OrElse currentCar.CarID <> carID Then
                            ' This joined-header branch rewinds without checking or clearing
                            ' foundStart.
                            currentCar = GetImportCar(carID)
                            currentCar.DriverName = driverName
                            i = receivedLapNo
                        End If
                    End If

                    If Not currentCar Is Nothing Then
                        ' The forms are tried in this order and the first match wins; a line that
                        ' matches none leaves the car unchanged.
                        If IsFirstOrOutLapAndInLap(lines(i)) Then
                            ' Tokens are the lap number, "P", then values from index 2: even
                            ' indexes go to splitTimes and odd ones to sectorTimes, so four values
                            ' give two of each. A final token with two colons is kept as a clock
                            ' time for deriving the first sector.
                            Dim tokens = lines(i).Trim.Split(" ")
                            Dim sectorTimes As New List(Of Double)
                            Dim splitTimes As New List(Of Double)
                            Dim maybeStartTime As Double = 0
                            For j As Integer = 2 To tokens.Length - 1
                                Dim dreading = StringFunctions.ParseStringAsDouble(tokens(j))
                                If Not Double.IsNaN(dreading) Then
                                    If j Mod 2 = 0 Then
                                        splitTimes.Add(dreading)
                                    Else
                                        sectorTimes.Add(dreading)
                                    End If
                                End If
                                If j = tokens.Length - 1 Then
                                    If LapTimeStrings.ConvertTimeStringToDouble(tokens(j)) > 0 AndAlso tokens(j).Split(":").Length - 1 > 1 Then
                                        'this is probably the start time of the session (OR THE RESTART OF THE SESSION)
                                        maybeStartTime = LapTimeStrings.ConvertTimeStringToDouble(tokens(j))
                                    End If
                                End If
                            Next
                            ' With two of each, the missing third split becomes -1, and the
                            ' missing first sector is either derived from the clock time (timed
                            ' session) or set to -1.
                            If splitTimes.Count = 2 AndAlso sectorTimes.Count = 2 Then
                                splitTimes.Add(-1)
                                If maybeStartTime > 0 AndAlso _isPracticeSession Then
                                    ' Example: if maybeStartTime is 130 more than the session
                                    ' start and sectorTimes holds 40 and 35, the first sector
                                    ' becomes 130 - 40 - 35 = 55 and is inserted at index 0.
                                    Dim s3 = maybeStartTime - CDbl(mySessionStartTimeString) - sectorTimes(1) - sectorTimes(0)
                                    sectorTimes.Insert(0, s3)
                                Else
                                    sectorTimes.Insert(0, -1)
                                End If
                            End If
                            currentCar.AddLap(sectorTimes, splitTimes, _isPracticeSession AndAlso lines(i).Contains("P"))
                        ElseIf IsFirstOrOutLap(lines(i)) Then
                            ' The double space after the lap number leaves index 1 as an empty
                            ' token. Values then start at index 2, with even indexes going to
                            ' splitTimes and odd ones to sectorTimes, so five values give three
                            ' splits and two sectors.
                            Dim tokens = lines(i).Trim.Split(" ")
                            Dim sectorTimes As New List(Of Double)
                            Dim splitTimes As New List(Of Double)
                            Dim maybeStartTime As Double = 0
                            Dim maybeSessionRestartTime As Double = 0
                            For j As Integer = 1 To tokens.Length - 1
                                Dim dreading = StringFunctions.ParseStringAsDouble(tokens(j))
                                If Not Double.IsNaN(dreading) Then
                                    If j Mod 2 = 0 Then
                                        splitTimes.Add(dreading)
                                    Else
                                        sectorTimes.Add(dreading)
                                    End If
                                Else
                                    ' A final token that does not parse as a plain number but
                                    ' converts to a positive time is sorted by its colons: two
                                    ' colons mean a clock time used with the session start, one
                                    ' colon a time used as the whole lap for the restart case.
                                    If j = tokens.Length - 1 AndAlso LapTimeStrings.ConvertTimeStringToDouble(tokens(j)) > 0 Then
                                        If tokens(j).Split(":").Length - 1 > 1 Then
                                            'this is probably the start time of the session (OR THE RESTART OF THE SESSION)
                                            maybeStartTime = LapTimeStrings.ConvertTimeStringToDouble(tokens(j))
                                        Else
                                            maybeSessionRestartTime = LapTimeStrings.ConvertTimeStringToDouble(tokens(j))
                                        End If
                                    End If
                                End If
                            Next
                            ' Timed sessions derive the first sector only when one of the two
                            ' times was found; otherwise sectorTimes keeps two entries. Races use
                            ' only the restart time and fall back to -1.
                            If _isPracticeSession Then
                                If splitTimes.Count = 3 AndAlso sectorTimes.Count = 2 AndAlso maybeStartTime > 0 Then
                                    Dim s3 = maybeStartTime - CDbl(mySessionStartTimeString) - sectorTimes(1) - sectorTimes(0)
                                    sectorTimes.Insert(0, s3)
                                ElseIf splitTimes.Count = 3 AndAlso sectorTimes.Count = 2 AndAlso maybeSessionRestartTime > 0 Then
                                    ' Example: a time of 110 with sectors 40 and 35 gives 35 for
                                    ' the first sector.
                                    Dim s3 = maybeSessionRestartTime - sectorTimes(1) - sectorTimes(0)
                                    sectorTimes.Insert(0, s3)
                                End If
                            Else
                                If splitTimes.Count = 3 AndAlso sectorTimes.Count = 2 AndAlso maybeSessionRestartTime > 0 Then
                                    Dim s3 = maybeSessionRestartTime - sectorTimes(1) - sectorTimes(0)
                                    sectorTimes.Insert(0, s3)
                                Else
                                    sectorTimes.Insert(0, -1)
                                End If
                            End If
                            currentCar.AddLap(sectorTimes, splitTimes, _isPracticeSession AndAlso lines(i).Contains("P"))

                            ' In races, the first such lap sets StartTime from the last token if
                            ' none is set yet; StartCSVRead_MultipleFiles later moves it back by
                            ' the first lap.
                            If Not _isPracticeSession AndAlso currentCar.StartTime = 0 Then
                                currentCar.StartTime = LapTimeStrings.ConvertTimeStringToDouble(tokens.Last)
                            End If
                        ElseIf IsNormalLap(lines(i)) Then
                            ' The double space after the lap number leaves index 1 empty, so
                            ' values at odd indexes go to splitTimes and even ones to sectorTimes;
                            ' six values give three of each.
                            Dim tokens = lines(i).Trim.Split(" ")
                            Dim sectorTimes As New List(Of Double)
                            Dim splitTimes As New List(Of Double)
                            For j As Integer = 1 To tokens.Length - 1
                                Dim dreading = StringFunctions.ParseStringAsDouble(tokens(j))
                                If Not Double.IsNaN(dreading) Then
                                    If j Mod 2 = 1 Then
                                        splitTimes.Add(dreading)
                                    Else
                                        sectorTimes.Add(dreading)
                                    End If
                                End If
                            Next
                            currentCar.AddLap(sectorTimes, splitTimes)

                            ' StartTime comes from the lap's final token only if no earlier lap
                            ' set it, in races and timed sessions alike.
                            If currentCar.StartTime = 0 Then
                                currentCar.StartTime = LapTimeStrings.ConvertTimeStringToDouble(tokens.Last)
                            End If
                        ElseIf IsInLap(lines(i)) Then
                            ' Tokens start with the lap number and "P", so values begin at index
                            ' 2. Five values give three sectors at even indexes and two splits at
                            ' odd ones, and -1 fills the missing third split.
                            Dim tokens = lines(i).Trim.Split(" ")
                            Dim sectorTimes As New List(Of Double)
                            Dim splitTimes As New List(Of Double)
                            For j As Integer = 2 To tokens.Length - 1
                                Dim dreading = StringFunctions.ParseStringAsDouble(tokens(j))
                                If Not Double.IsNaN(dreading) Then
                                    If j Mod 2 = 1 Then
                                        splitTimes.Add(dreading)
                                    Else
                                        sectorTimes.Add(dreading)
                                    End If
                                End If
                            Next
                            splitTimes.Add(-1)
                            currentCar.AddLap(sectorTimes, splitTimes, _isPracticeSession)
                        ElseIf Not IsFirstLapWithMissingSector(lines(i)) AndAlso IsLapWithMissingSector(lines(i)) Then
                            Dim tokens = lines(i).Trim.Split(" ")
                            Dim lapTime = LapTimeStrings.ConvertTimeStringToDouble(tokens(tokens.Count - 1))
                            If Double.IsNaN(lapTime) Then lapTime = -1
                            currentCar.AddLap(lapTime)
                        End If
                    End If
                    i += 1
                End While
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Reads the race history and returns the block under the first line containing "LAP 1", ending
    ''' at a line exactly equal to "LAP 2" or at the end of that page. Each line yields an ImportLap
    ''' keyed by its first token, with the time taken from the second token on two-token lines, the
    ''' third token on three-token lines, and -1 otherwise. Only the first page containing "LAP 1"
    ''' is used.
    ''' </summary>
    Private Function GetListOfFirstLapTimes(aFilePath As String) As List(Of ImportLap)
        Dim retVal As New List(Of ImportLap)
        Using reader As PdfReader = New PdfReader(aFilePath)
            For pageno As Integer = 1 To reader.NumberOfPages
                Dim strategy As ITextExtractionStrategy = New SimpleTextExtractionStrategy()
                Dim str As String = PdfTextExtractor.GetTextFromPage(reader, pageno, strategy)
                str = Encoding.UTF8.GetString(Encoding.Convert(Encoding.UTF8, Encoding.UTF8, Encoding.UTF8.GetBytes(str)))

                Dim lines = str.Split(vbLf)

                For i As Integer = 0 To lines.Length - 1
                    If lines(i).Contains("LAP 1") Then
                        Dim index = i + 1
                        ' j counts lines after the heading, so j + index runs to the last line of
                        ' the page.
                        For j As Integer = 0 To lines.Length - index - 1
                            If lines(j + index) = "LAP 2" Then
                                Return retVal
                            Else
                                Dim tokens = lines(j + index).Split(" ")
                                Dim time As Double = -1

                                If Not tokens Is Nothing AndAlso tokens.Count > 0 Then
                                    Dim carId = tokens(0)
                                    If tokens.Count = 2 Then
                                        time = LapTimeStrings.ConvertTimeStringToDouble(tokens(1))
                                    ElseIf tokens.Count = 3 Then
                                        time = LapTimeStrings.ConvertTimeStringToDouble(tokens(2))
                                    End If
                                    retVal.Add(New ImportLap(carId, time))
                                End If
                            End If
                        Next
                        ' Reached when the page ends before "LAP 2", so the block does not
                        ' continue onto the next page.
                        Return retVal
                    End If
                Next
            Next
        End Using
    End Function

End Class
