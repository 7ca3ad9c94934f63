' Imports lap data from a semicolon-separated sector-times CSV, optionally combined with a pit
' stop list in PDF or CSV form, and turns it into timing messages. StartDataImport reads the
' sector file through ReadSectorTimeCSV, which maps header names to column indices and then has
' ReadLine build one lap per row in the inherited car list myListOfCars. When a pit file is given,
' its stops are parsed and matched to laps by elapsed time to mark pit laps and spread driver
' names back over stints; otherwise in laps are inferred from speed-trap readings or driver
' changes. The column-index properties are state shared between header parsing and row parsing, so
' SetColumnIndices must run before any ReadLine.
#Region " Using "
#Region " System "
Imports System.Drawing
Imports System.IO
Imports System.Text.RegularExpressions
Imports iTextSharp.text.pdf
Imports iTextSharp.text.pdf.parser
Imports Microsoft.VisualBasic
#End Region  ' System
#Region " BeldeVel.Core "
Imports BeldeVel.Core.NETStandard.Helpers
Imports BeldeVel.Core.WinForms.Helpers
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.DataImport.Implementation
Imports BrivoVik.Core.Definitions.DataImport.Interfaces
Imports BrivoVik.Core.Definitions.Enums
Imports GalveZa.Core.Definitions.Communication.Messages
Imports LapTimeStrings = BeldeVel.Core.NETStandard.Helpers.LapTimeStrings
#End Region  ' BeldeVel.Core
#End Region  ' Using

<DataImporter("{2D23281B-089D-4D3E-AFBB-767CD8D8B379}", "SwissTiming CSV", "1.0.0")>
Partial Public Class SwissTimingCSVImporter
    Inherits AbstractCSVImporter
    Implements IDataImporter


#Region " Properties "

    ''' <summary>
    ''' Zero-based column positions into a row split on semicolons; the defaults apply until
    ''' SetColumnIndices finds a matching header. Because the values live on the instance and are
    ''' only overwritten for headers that are present, a second import on the same object keeps any
    ''' index the new file's header does not name. StartingRow is also the first row read from the
    ''' pit stop CSV.
    ''' </summary>
    Public Property StartingRow As Integer = 1
    Public Property CarNumberColumnIndex As Integer = 1
    Public Property CategoryColumnIndex As Integer = 2
    Public Property DriverColumnIndex As Integer = 3
    Public Property CarMakeColumnIndex As Integer = 7
    Public Property LapNumberColumnIndex As Integer = 8
    Public Property LaptimeColumnIndex As Integer = 9
    Public Property Sector1TimeColumnIndex As Integer = 10
    Public Property Sector1SpeedColumnIndex As Integer = 11
    Public Property Sector2TimeColumnIndex As Integer = 12
    Public Property Sector2SpeedColumnIndex As Integer = 13
    Public Property TopSpeedColumnIndex As Integer = 16
    ''' <summary>
    ''' A value of -1 marks the column as absent: ReadLine reads a driver column only when its index
    ''' is above 0, the driver-ID column only when it is 0 or more, and StartDataImport infers in
    ''' laps from driver changes only while PitInColumnIndex stays -1.
    ''' </summary>
    Public Property DriverIDColumnIndex As Integer = -1
    Public Property Driver1ColumnIndex As Integer = -1
    Public Property Driver2ColumnIndex As Integer = -1
    Public Property Driver3ColumnIndex As Integer = -1
    Public Property Driver4ColumnIndex As Integer = -1
    Public Property PitInColumnIndex As Integer = -1

#End Region ' Properties


#Region " Methods "

    ''' <summary>
    ''' Describes the inputs for a timed session: a required sector-times CSV and an optional pit
    ''' stop list. With only two entries, StartDataImport receives no third value, so no time is
    ''' added to the first lap.
    ''' </summary>
    Public Overridable ReadOnly Property ProtocolImportDescriptionsTimedSession() As Object() Implements IDataImporter.ProtocolImportDescriptionsTimedSession
        Get
            Return New Object() {
                New ProtocolFileDescription("Sector Times", "CSV|*.csv", True),
                New ProtocolFileDescription("Pit stop list", "(PDF,CSV)|*.pdf;*.csv", False)
                }
        End Get
    End Property

    ''' <summary>
    ''' Race sessions add a third input after the two files; StartDataImport reads the third element
    ''' of its path array as this number, so the order of the entries matters.
    ''' </summary>
    Public Overridable ReadOnly Property ProtocolImportDescriptionsRaceSession() As Object() Implements IDataImporter.ProtocolImportDescriptionsRaceSession
        Get
            Return New Object() {
                New ProtocolFileDescription("Sector Times", "CSV|*.csv", True),
                New ProtocolFileDescription("Pit stop list", "(PDF,CSV)|*.pdf;*.csv", False),
                New ProtocolImportParameterDescription("Time to Add to First Lap",
                                                       "0",
                                                       Function(aDescription As String, anInput As String) As Boolean
                                                           ' The validator rejects any text that parses to NaN,
                                                           ' shows a message naming the parameter, and returns
                                                           ' False; negative numbers pass here but are reset to
                                                           ' 0 in StartDataImport.
                                                           If Double.IsNaN(StringFunctions.ParseStringAsDouble(anInput)) Then
                                                               MessageBox.Show($"The {aDescription} was not entered in the correct format.  The value should be numerical.")
                                                               Return False
                                                           Else
                                                               Return True
                                                           End If
                                                       End Function
                                                       )
                }
        End Get
    End Property

    ''' <summary>
    ''' Builds the import result in three stages: read all laps from the sector file, then either
    ''' apply a pit stop list or infer in laps from the lap data, then order the laps and turn them
    ''' into timing messages together with a default three-sector track. Index 0 of aFilePaths is
    ''' the sector file, index 1 the optional pit list and index 2 the optional first-lap time.
    ''' </summary>
    Public Function StartDataImport(aFilePaths() As String, aStartNewSession As Boolean, aSessionType As eSessionType, aMergeSessions As Boolean) As DataImportResult Implements IDataImporter.StartDataImport
        Dim tRet As DataImportResult
        Dim tTimeToAddToFirstLap As Double = 0
        ' An unparsable or negative value falls back to 0; for example "-5" gives 0 and "12.5"
        ' gives 12.5.
        If aFilePaths.Count >= 3 Then
            tTimeToAddToFirstLap = StringFunctions.ParseStringAsDouble(aFilePaths(2))
            If Double.IsNaN(tTimeToAddToFirstLap) OrElse tTimeToAddToFirstLap < 0 Then
                tTimeToAddToFirstLap = 0
            End If
        Else
            tTimeToAddToFirstLap = 0
        End If
        ' The sector file's own PitIn column is used only when no usable pit file is available:
        ' either only one path was passed, or the helper reports that the second path cannot be
        ' opened for write.
        Dim tTryToReadPitStopFromSectorTimesFile As Boolean = (
            aFilePaths.Count = 1 OrElse (
              aFilePaths.Count > 1 _
              AndAlso Not FileHelperFunctionsWinForms.FileCanBeOpenedForWrite(aFilePaths(1))))
        ' Laps are read before any pit handling, so myListOfCars holds every car and lap when the
        ' branches below run.
        ReadSectorTimeCSV(aFilePaths(0), tTimeToAddToFirstLap, tTryToReadPitStopFromSectorTimesFile)

        ' Driver names on the car records are cleared after reading; from here on, driver identity
        ' is held per lap.
        For Each tCar In myListOfCars
            tCar.DriverName = ""
        Next
        ' This branch runs exactly when tTryToReadPitStopFromSectorTimesFile is False, so PitIn
        ' values from the sector file and a pit list are never combined.
        If aFilePaths.Count > 1 AndAlso FileHelperFunctionsWinForms.FileCanBeOpenedForWrite(aFilePaths(1)) Then
            Dim tPitFilePath As String = aFilePaths(1)
            Dim tListOfPitstops As List(Of ImportPitStop)
            ' The parser is chosen only by the extension, compared case-insensitively; anything
            ' other than .pdf is read as CSV.
            If Path.GetExtension(tPitFilePath).ToLower = ".pdf" Then
                tListOfPitstops = ProcessPDFPitStops(tPitFilePath)
            Else
                tListOfPitstops = ProcessCSVPitStops(tPitFilePath)
            End If
            ' Elapsed times must be computed before matching, because GetPitInLapIndex locates a
            ' stop by comparing its time against each lap's ElapsedTime.
            SetElapsedTime(myListOfCars)
            OffsetElapsedTime(tTimeToAddToFirstLap)
            For Each tPit In tListOfPitstops
                ' The negated comparison also skips a NaN pit-in time, which a plain "< 0" test
                ' would let through.
                If Not (tPit.PitInTime >= 0) Then
                    Continue For
                End If
                Dim tCar As ImportCar = GetImportCar(tPit.CarID)
                ' The lap is located by the stop's pit-out time; a stop whose time falls outside
                ' every lap window is skipped.
                Dim tIndex As Integer = GetPitInLapIndex(tCar.ListOfLaps, tPit.PitOutTime)
                If tIndex < 0 Then
                    Continue For
                End If
                ' A stop is attached to the lap only when its pit-out time is known, but the
                ' driver back-fill below runs either way.
                If tPit.PitOutTime >= 0 Then
                    tCar.ListOfLaps(tIndex).PitStop = tPit
                End If
                ' Walks back from the pit lap and sets every lap to the in driver until it
                ' reaches a lap that already has that driver or an earlier pit lap, so laps of
                ' an earlier stint keep their driver.
                For tLapIdx As Integer = tIndex To 0 Step -1
                    ' The pit lap itself is exempt from this check, since it may have just
                    ' received the stop above.
                    If tLapIdx < tIndex AndAlso tCar.ListOfLaps(tLapIdx).PitStop IsNot Nothing Then
                        Exit For
                    End If
                    If tCar.ListOfLaps(tLapIdx).Driver = "Unknown" Or tCar.ListOfLaps(tLapIdx).Driver = "" Or tCar.ListOfLaps(tLapIdx).Driver <> tPit.InDriver Then
                        tCar.ListOfLaps(tLapIdx).Driver = tPit.InDriver
                    Else
                        Exit For
                    End If
                Next
            Next
            ' Laps after the last matched stop can still be unnamed. Each car whose final lap has
            ' no driver gets the out driver of its last listed stop, walking backwards until a
            ' named lap is found; for example drivers A, A, "", "" with a last stop whose out
            ' driver is B become A, A, B, B.
            For Each tCar In myListOfCars
                If tCar.ListOfLaps.Count > 0 AndAlso (tCar.ListOfLaps(tCar.ListOfLaps.Count - 1).Driver = "Unknown" OrElse tCar.ListOfLaps(tCar.ListOfLaps.Count - 1).Driver = "") Then
                    Dim tLastPit As ImportPitStop = GetLastPitStopForCar(tCar.CarID, tListOfPitstops)
                    If tLastPit IsNot Nothing Then
                        For tLapIdx As Integer = tCar.ListOfLaps.Count - 1 To 0 Step -1
                            If tCar.ListOfLaps(tLapIdx).Driver = "Unknown" Or tCar.ListOfLaps(tLapIdx).Driver = "" Then
                                tCar.ListOfLaps(tLapIdx).Driver = tLastPit.OutDriver
                            Else
                                Exit For
                            End If
                        Next
                    End If
                End If
            Next
        Else
            ' Without a pit list, in laps are inferred per car; tPreviousLap is reset for each
            ' car, so a driver change is never detected across two different cars.
            Dim tPreviousLap As ImportLap = Nothing
            For Each tCar In myListOfCars
                tPreviousLap = Nothing
                For tLapIdx As Integer = 0 To tCar.ListOfLaps.Count - 1
                    Dim tLap As ImportLap = tCar.ListOfLaps(tLapIdx)
                    'need to check for speed trap only at full laps to avoid treating half laps with lower speed trap speed as in laps
                    ' An empty speed cell is read as 0, so the in lap is the one with Sp1 and Sp2
                    ' measured and Sp3 not.
                    If tLap.ListOfSpeedTraps.Where(Function(x) (x.SpeedTrapName = "Sp1" OrElse x.SpeedTrapName = "Sp2") AndAlso x.Speed > 0).Count = 2 AndAlso
                       Not tLap.ListOfSpeedTraps.Exists(Function(x) x.SpeedTrapName = "Sp3" AndAlso x.Speed > 0) Then
                        tLap.IsInLap = True
                        tLap.PitOutRequiredAfterSF = True
                        ' An in lap takes the previous lap's driver, so the change of driver shows
                        ' on the lap after the stop.
                        If tLapIdx > 0 AndAlso tLap.Driver <> tCar.ListOfLaps(tLapIdx - 1).Driver Then
                            tLap.Driver = tCar.ListOfLaps(tLapIdx - 1).Driver
                        End If
                        ' The in lap becomes the previous lap for the next comparison, and the
                        ' driver-change check below is skipped for it.
                        tPreviousLap = tLap
                        Continue For
                    End If
                    ' When pit data may come from the sector file but that file has no PitIn
                    ' column, a change of driver between two consecutive laps marks the earlier
                    ' lap as the in lap; for example, laps driven by A, A, B make the second lap
                    ' the in lap.
                    If tTryToReadPitStopFromSectorTimesFile AndAlso PitInColumnIndex = -1 AndAlso tPreviousLap IsNot Nothing AndAlso tPreviousLap.Driver <> tLap.Driver Then
                        tPreviousLap.IsInLap = True
                        tPreviousLap.PitOutRequiredAfterSF = True
                    End If
                    tPreviousLap = tLap
                Next
            Next
            ' In this branch elapsed times are set after the in-lap flags, unlike the pit list
            ' branch, which needs them first for matching.
            SetElapsedTime(myListOfCars)
            OffsetElapsedTime(tTimeToAddToFirstLap)
        End If

        ' Laps of all cars are merged into one ordered list and passed with the car list to the
        ' inherited message builder, together with the sector file's name without its extension.
        Dim tOrderedList As List(Of ImportLap) = GetOrderedListOfLaps(myListOfCars)
        tRet = New DataImportResult With {
            .TimingMessages = GetHHMessages(Path.GetFileNameWithoutExtension(aFilePaths(0)), myListOfCars, tOrderedList, CreateDefault3SectorTrack(), aStartNewSession, aSessionType)
        }
        Return tRet

    End Function


    ''' <summary>
    ''' Moves every lap's elapsed time earlier by the given amount; a zero or negative offset leaves
    ''' the times as they are. For example, an elapsed time of 95 with an offset of 5 becomes 90.
    ''' </summary>
    Private Sub OffsetElapsedTime(anOffset As Double)
        If anOffset <= 0 Then
            Exit Sub
        End If
        For Each tCar In myListOfCars
            For Each tLap In tCar.ListOfLaps
                tLap.ElapsedTime -= anOffset
            Next
        Next
    End Sub

    ''' <summary>
    ''' Returns the stop that comes last in list order for the car, that is, the last one in the
    ''' file rather than the one with the greatest time, or Nothing when the car has none. Car IDs
    ''' are compared as exact strings.
    ''' </summary>
    Private Function GetLastPitStopForCar(anId As String, aList As List(Of ImportPitStop)) As ImportPitStop
        For i As Integer = aList.Count - 1 To 0 Step -1
            If aList(i).CarID = anId Then
                Return aList(i)
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the index of the lap during which anPitOutET falls, or -1. A lap i matches when its
    ''' ElapsedTime is below the time and the next lap's ElapsedTime is above it.
    ''' </summary>
    Private Function GetPitInLapIndex(aListOfLaps As List(Of ImportLap), anPitOutET As Double) As Integer
        ' With no laps nothing matches; a single lap is checked through the last-lap window.
        If aListOfLaps.Count < 1 Then
            Return -1
        End If

        For i As Integer = 0 To aListOfLaps.Count - 2
            If aListOfLaps(i).ElapsedTime < anPitOutET AndAlso aListOfLaps(i + 1).ElapsedTime > anPitOutET Then
                Return i
            End If
        Next
        If aListOfLaps.Count < 1 Then
            Return -1
        End If
        ' The last lap has no successor, so its own LapTime closes the window. Example: elapsed
        ' times 100, 190, 280 with a last LapTime of 90 give index 1 for 200, index 2 for 300 and
        ' -1 for 400. All bounds are exclusive, so a time of exactly 190 also gives -1.
        Dim tIdx As Integer = aListOfLaps.Count - 1
        If aListOfLaps(tIdx).ElapsedTime < anPitOutET AndAlso aListOfLaps(tIdx).ElapsedTime + aListOfLaps(tIdx).LapTime > anPitOutET Then
            Return tIdx
        End If
        Return -1
    End Function

    ''' <summary>
    ''' True when the text starts with a time that has exactly three decimal places, optionally
    ''' preceded by one or two "nn:" groups; "1:02.345" matches, "10:05" does not.
    ''' </summary>
    Private Function IsPitStopTime(aString As String) As Boolean
        Dim tPattern As String = "^(\d{1,2}:)?(\d{1,2}:)?\d{1,2}\.\d{3}"
        Return Regex.IsMatch(aString, tPattern)
    End Function

    ''' <summary>
    ''' Extracts the times with three decimal places from a PDF line. For a pit-in-only line it
    ''' returns the single match, or the second of two; for an in-and-out line it returns both of
    ''' two matches, or the second and fourth of four. Any other count gives an empty list, which
    ''' the caller treats as an unusable line. Example: "7 X Y 10:05 45.123" has one match,
    ''' "45.123", because "10:05" lacks the decimals.
    ''' </summary>
    Private Function GetPitStopTimeMatches(aString As String, anIsPitInOnly As Boolean) As List(Of String)
        Dim tPattern As String = "(\d{1,2}:)?(\d{1,2}:)?\d{1,2}\.\d{3}"
        Dim tRegExMatchCollection As MatchCollection = Regex.Matches(aString, tPattern)
        Dim tRet As New List(Of String)
        If anIsPitInOnly Then
            If tRegExMatchCollection.Count = 1 Then
                tRet.Add(tRegExMatchCollection(0).Value)
            ElseIf tRegExMatchCollection.Count = 2 Then
                tRet.Add(tRegExMatchCollection(1).Value)
            End If
        Else
            If tRegExMatchCollection.Count = 2 Then
                tRet.Add(tRegExMatchCollection(0).Value)
                tRet.Add(tRegExMatchCollection(1).Value)
            ElseIf tRegExMatchCollection.Count = 4 Then
                tRet.Add(tRegExMatchCollection(1).Value)
                tRet.Add(tRegExMatchCollection(3).Value)
            End If
        End If
        Return tRet
    End Function

    ''' <summary>
    ''' Collects runs of non-digit characters that end in whitespace and trims them. In "7 X Y 10:05
    ''' 45.123" the run " X Y " after the car number is the only match, giving "X Y". Because \P{N}
    ''' also matches spaces and punctuation, the result depends on the spacing of the line.
    ''' </summary>
    Private Function GetDriverNameMatches(aString As String) As List(Of String)
        Dim tPattern As String = "(\P{N}+\s)+"
        Dim tRegExMatchCollection As MatchCollection = Regex.Matches(aString, tPattern)
        Dim tRet As New List(Of String)
        For Each tMatch As Match In tRegExMatchCollection
            tRet.Add(tMatch.Value.Trim)
        Next
        Return tRet
    End Function

    ''' <summary>
    ''' Matches a whole line made of a car number of one to three digits, optional name words, a
    ''' clock time whose decimals are optional, and then a time with three decimals. This
    ''' name-and-times group appears exactly once and may be followed by a Penalty, Technical or
    ''' Joker suffix. The dot before the optional decimals matches any character.
    ''' </summary>
    Private Function IsPitInOnly(aString As String) As Boolean
        Dim tPattern As String = "^\d{1,3}\s((\P{N}*\s)*((\d{1,2}:)?\d{1,2}:\d{2}(.\d{3})?)\s((\d{1,2}:)?(\d{1,2}:)?\d{1,2}\.\d{3})){1}(\s|\sPenalty|\sTechnical|\sJoker)?$"
        Return Regex.IsMatch(aString, tPattern)
    End Function

    ''' <summary>
    ''' Same layout as IsPitInOnly, but the name-and-times group is required exactly twice;
    ''' ProcessPDFPitStops reads the first name and time as the in side and the second as the out
    ''' side.
    ''' </summary>
    Private Function IsPitInAndOut(aString As String) As Boolean
        Dim tPattern As String = "^\d{1,3}\s((\P{N}*\s)*((\d{1,2}:)?\d{1,2}:\d{2}(.\d{3})?)\s((\d{1,2}:)?(\d{1,2}:)?\d{1,2}\.\d{3})){2}(\s|\sPenalty|\sTechnical|\sJoker)?$"
        Return Regex.IsMatch(aString, tPattern)
    End Function

    ''' <summary>
    ''' Reads a semicolon-separated pit list where field 0 is the car number, 1 the in driver, 3 the
    ''' pit-in time, 4 the out driver and 6 the pit-out time. Rows before StartingRow, rows with
    ''' fewer than nine fields and rows with an empty pit-in field are skipped; an empty pit-out
    ''' field yields an in-only stop.
    ''' </summary>
    Private Function ProcessCSVPitStops(FileName As String) As List(Of ImportPitStop)
        Dim tListOfPitStops As New List(Of ImportPitStop)
        Dim tFileContent As String
        Using tStreamReader As New StreamReader(FileName)
            tFileContent = tStreamReader.ReadToEnd()
        End Using
        Dim tArrayOfLines() As String = tFileContent.Split(ControlChars.CrLf)
        For row As Integer = StartingRow To tArrayOfLines.Count - 1
            Dim tValues() As String = tArrayOfLines(row).Split(";")
            If tValues.Count >= 9 Then
                Dim tCarNumber As String = tValues(0).Trim()
                ' Converted before the empty check; the value is only used when field 3 is not
                ' empty.
                Dim tPitInTime As Double = LapTimeStrings.ConvertTimeStringToDouble(tValues(3))
                Dim tInDriverName As String = tValues(1)
                If String.IsNullOrEmpty(tInDriverName) Then
                    tInDriverName = "Unknown"
                End If
                If Not String.IsNullOrEmpty(tValues(3)) AndAlso String.IsNullOrEmpty(tValues(6)) Then
                    tListOfPitStops.Add(New ImportPitStop(tCarNumber, tPitInTime, tInDriverName))
                ElseIf Not String.IsNullOrEmpty(tValues(3)) AndAlso Not String.IsNullOrEmpty(tValues(6)) Then
                    Dim tPitOutTime As Double = LapTimeStrings.ConvertTimeStringToDouble(tValues(6))
                    Dim tOutDriverName As String = tValues(4)
                    If String.IsNullOrEmpty(tOutDriverName) Then
                        tOutDriverName = "Unknown"
                    End If
                    tListOfPitStops.Add(New ImportPitStop(tCarNumber, tPitInTime, tInDriverName, tPitOutTime, tOutDriverName))
                End If
            End If
        Next
        Return tListOfPitStops
    End Function

    ''' <summary>
    ''' Extracts the text of every page with the simple extraction strategy, splits it at line feeds
    ''' and keeps only lines that match one of the two pit line patterns. Missing names become
    ''' "Unknown"; the first name found is the in driver and the second the out driver.
    ''' </summary>
    Private Function ProcessPDFPitStops(FileName As String) As List(Of ImportPitStop)
        Dim tReader As PdfReader = New PdfReader(FileName)
        Dim tListOfPitStops As New List(Of ImportPitStop)
        For page As Integer = 1 To tReader.NumberOfPages
            Dim strategy As ITextExtractionStrategy = New SimpleTextExtractionStrategy()
            Dim tPageContent As String = PdfTextExtractor.GetTextFromPage(tReader, page, strategy)
            tPageContent = System.Text.Encoding.UTF8.GetString(System.Text.Encoding.Convert(System.Text.Encoding.UTF8, System.Text.Encoding.UTF8, System.Text.Encoding.UTF8.GetBytes(tPageContent)))
            Dim tArrayOfLines() As String = tPageContent.Split(vbLf)
            For Each tString As String In tArrayOfLines
                If IsPitInOnly(tString) Then
                    ' The car number is the first space-separated token of the trimmed line.
                    Dim tCarNumber As String = tString.Trim.Split(" ")(0).Trim
                    Dim tTimeList As List(Of String) = GetPitStopTimeMatches(tString, True)
                    If tTimeList.Count > 0 Then
                        Dim tPitInTime As Double = LapTimeStrings.ConvertTimeStringToDouble(tTimeList(0))
                        Dim tInDriverName As String = "Unknown"
                        Dim tNameList As List(Of String) = GetDriverNameMatches(tString)
                        If tNameList.Count > 0 Then
                            tInDriverName = tNameList(0)
                        End If
                        tListOfPitStops.Add(New ImportPitStop(tCarNumber, tPitInTime, tInDriverName))
                    End If
                ElseIf IsPitInAndOut(tString) Then
                    Dim tCarNumber As String = tString.Trim.Split(" ")(0).Trim
                    Dim tTimeList As List(Of String) = GetPitStopTimeMatches(tString, False)
                    ' Both times are needed, so a line with an unexpected number of decimal times
                    ' is dropped.
                    If tTimeList.Count > 1 Then
                        Dim tPitInTime As Double = LapTimeStrings.ConvertTimeStringToDouble(tTimeList(0))
                        Dim tPitOutTime As Double = LapTimeStrings.ConvertTimeStringToDouble(tTimeList(1))
                        Dim tInDriverName As String = "Unknown"
                        Dim tOutDriverName As String = "Unknown"
                        Dim tNameList As List(Of String) = GetDriverNameMatches(tString)
                        If tNameList.Count > 0 Then
                            tInDriverName = tNameList(0)
                            If tNameList.Count > 1 Then
                                tOutDriverName = tNameList(1)
                            End If
                        End If
                        tListOfPitStops.Add(New ImportPitStop(tCarNumber, tPitInTime, tInDriverName, tPitOutTime, tOutDriverName))
                    End If
                End If
            Next
        Next
        tReader.Close()
        tReader.Dispose()
        Return tListOfPitStops
    End Function

    Private Sub ReadSectorTimeCSV(aFilePath As String, aTimeToAddToFirstLap As Double, tryToReadPitStopFromSectorTimesFile As Boolean)
        Dim tFileContent As String
        Using tStreamReader As New StreamReader(aFilePath)
            tFileContent = tStreamReader.ReadToEnd()
        End Using
        Dim tArrayOfLines() As String = tFileContent.Split(ControlChars.CrLf)

        If tArrayOfLines.Count > 0 Then
            SetColumnIndices(tArrayOfLines(0))
            For i As Integer = StartingRow To tArrayOfLines.Count - 1
                ReadLine(tArrayOfLines(i), aTimeToAddToFirstLap, tryToReadPitStopFromSectorTimesFile)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Headers are compared exactly and case-sensitively, so a header with extra spaces keeps the
    ''' default index. Pairs of header names that set the same property, such as Nr and Bib or the
    ''' two driver-ID names, let the later column win when both appear.
    ''' </summary>
    Private Sub SetColumnIndices(aFirstLine As String)
        Dim tColumnHeaders() As String = aFirstLine.Split(";")
        For i As Integer = 0 To tColumnHeaders.Count - 1
            Dim tHeader As String = tColumnHeaders(i)
            Select Case tHeader
                Case "Nr", "Bib"
                    CarNumberColumnIndex = i
                Case "Class"
                    CategoryColumnIndex = i
                Case "Car"
                    CarMakeColumnIndex = i
                Case "Lap"
                    LapNumberColumnIndex = i
                Case "Time"
                    LaptimeColumnIndex = i
                Case "Sector1Time"
                    Sector1TimeColumnIndex = i
                Case "Sector2Time"
                    Sector2TimeColumnIndex = i
                Case "SpeedTrap1"
                    Sector1SpeedColumnIndex = i
                Case "SpeedTrap2"
                    Sector2SpeedColumnIndex = i
                Case "TopSpeed"
                    TopSpeedColumnIndex = i
                Case "LapDriverId"
                    DriverIDColumnIndex = i
                Case "DriverHwId"
                    DriverIDColumnIndex = i
                Case "Driver1"
                    Driver1ColumnIndex = i
                Case "Driver2"
                    Driver2ColumnIndex = i
                Case "Driver3"
                    Driver3ColumnIndex = i
                Case "Driver4"
                    Driver4ColumnIndex = i
                Case "PitIn"
                    PitInColumnIndex = i
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Builds one lap from a row and stores it on the car returned by GetImportCar for the row's
    ''' car number. A row without a semicolon, such as an empty trailing line, is ignored, as is a
    ''' row whose lap field is not an integer.
    ''' </summary>
    Private Sub ReadLine(aLine As String, aTimeToAddToFirstLap As Double, tryToReadPitStopFromSectorTimesFile As Boolean)
        Dim tCarNumber As String = ""
        Dim tCategory As String = ""

        Dim tCarMake As String = ""
        Dim tLaptime As Double = -1
        Dim tSectorTimeList As New List(Of Double)
        Dim tSpeedTrapList As New List(Of Double)

        Dim tArrayRowData() As String = aLine.Split(";")
        If tArrayRowData.Count <> 1 Then
            ' If the car number column is out of range, the car ID stays empty.
            If CarNumberColumnIndex < tArrayRowData.Count Then
                tCarNumber = tArrayRowData(CarNumberColumnIndex).Trim()
            End If
            Dim tCarID As String = tCarNumber
            Dim tCar As ImportCar = GetImportCar(tCarID)
            Dim tLapNumberString As String = tArrayRowData(LapNumberColumnIndex)
            Dim tCurrentLapNumber As Integer = -1
            If Not Integer.TryParse(tLapNumberString, tCurrentLapNumber) Then
                tCurrentLapNumber = -1
            End If
            If tCurrentLapNumber <> -1 Then 'ignore line if there is no laptime data

                ' Each accepted row overwrites the car's category, so the last row read for the
                ' car decides it; an empty cell gives "Unknown".
                If CategoryColumnIndex < tArrayRowData.Count Then
                    tCategory = tArrayRowData(CategoryColumnIndex).Trim()
                    If tCategory = "" Then
                        tCar.CarCategory = "Unknown"
                    Else
                        tCar.CarCategory = tCategory
                    End If
                End If

                Dim tDriver1Name As String = ""
                Dim tDriver2Name As String = ""
                Dim tDriver3Name As String = ""
                Dim tDriver4Name As String = ""
                ' A driver column at position 0 is never read, because the test is "> 0".
                If Driver1ColumnIndex > 0 AndAlso Driver1ColumnIndex < tArrayRowData.Count Then
                    tDriver1Name = tArrayRowData(Driver1ColumnIndex).Trim
                End If
                If Driver2ColumnIndex > 0 AndAlso Driver2ColumnIndex < tArrayRowData.Count Then
                    tDriver2Name = tArrayRowData(Driver2ColumnIndex).Trim
                End If
                If Driver3ColumnIndex > 0 AndAlso Driver3ColumnIndex < tArrayRowData.Count Then
                    tDriver3Name = tArrayRowData(Driver3ColumnIndex).Trim
                End If
                If Driver4ColumnIndex > 0 AndAlso Driver4ColumnIndex < tArrayRowData.Count Then
                    tDriver4Name = tArrayRowData(Driver4ColumnIndex).Trim
                End If
                Dim tDriverName1 As String = "Unknown"
                Dim tCurrentDriverNumber As Integer
                ' Driver number 1 to 4 picks the matching name column and any other number falls
                ' back to Driver1; a missing or non-numeric driver-ID cell, or an empty chosen
                ' name, leaves "Unknown". Example: ID "2" with Driver2 holding "X" gives "X".
                If DriverIDColumnIndex >= 0 AndAlso DriverIDColumnIndex < tArrayRowData.Count AndAlso
                   Integer.TryParse(tArrayRowData(DriverIDColumnIndex), tCurrentDriverNumber) Then
                    Select Case tCurrentDriverNumber
                        Case 1
                            tDriverName1 = tDriver1Name
                        Case 2
                            tDriverName1 = tDriver2Name
                        Case 3
                            tDriverName1 = tDriver3Name
                        Case 4
                            tDriverName1 = tDriver4Name
                        Case Else
                            tDriverName1 = tDriver1Name
                    End Select
                End If
                If String.IsNullOrEmpty(tDriverName1) Then
                    tDriverName1 = "Unknown"
                End If
                If CarMakeColumnIndex < tArrayRowData.Count Then
                    tCarMake = tArrayRowData(CarMakeColumnIndex).Trim()
                    tCar.CarMake = tCarMake
                End If
                Dim tCurrentLap As New ImportLap(tCar.CarID)

                tCurrentLap.Driver = tDriverName1
                If LaptimeColumnIndex < tArrayRowData.Count Then
                    tLaptime = LapTimeStrings.ConvertTimeStringToDouble(tArrayRowData(LaptimeColumnIndex))
                    tCurrentLap.LapTime = tLaptime
                    ' The count is checked before the new lap is added below, so the time is added
                    ' when exactly one lap is already stored for the car, which is the second
                    ' accepted row of that car when no lap number repeats.
                    If tCar.ListOfLaps.Count = 1 Then
                        tCurrentLap.LapTime += aTimeToAddToFirstLap
                    End If
                End If

                tCurrentLap.LapNumber = tCurrentLapNumber

                'remove the previous instance of the same lap number if it exists
                tCar.ListOfLaps.Remove(tCar.ListOfLaps.Where(Function(x) x.LapNumber = tCurrentLapNumber).FirstOrDefault)
                ' The lap is appended, so a repeated lap number ends up at the end of the car's
                ' list.
                tCar.ListOfLaps.Add(tCurrentLap)

                Dim tCurrentSectorColumnOffset As Integer = 2
                ' The stride between sector columns is the distance between the Sector1 and
                ' Sector2 time columns, and sector 3 is read one stride further; with the defaults
                ' 10 and 12 it comes from column 14. Only that furthest column is bounds-checked,
                ' so nothing is read unless all three columns fit.
                tCurrentSectorColumnOffset = Sector2TimeColumnIndex - Sector1TimeColumnIndex
                If Sector1TimeColumnIndex + tCurrentSectorColumnOffset * 2 < tArrayRowData.Count Then
                    ' The lap has already been added, so Count > 1 means it is not the car's first
                    ' stored lap; the first lap gets -1 for sector 1 instead of the file value.
                    If tCar.ListOfLaps.Count > 1 Then
                        tSectorTimeList.Add(LapTimeStrings.ConvertTimeStringToDouble(tArrayRowData(Sector1TimeColumnIndex)))
                    Else
                        tSectorTimeList.Add(-1)
                    End If
                    tSectorTimeList.Add(LapTimeStrings.ConvertTimeStringToDouble(tArrayRowData(Sector1TimeColumnIndex + tCurrentSectorColumnOffset)))
                    tSectorTimeList.Add(LapTimeStrings.ConvertTimeStringToDouble(tArrayRowData(Sector1TimeColumnIndex + tCurrentSectorColumnOffset * 2)))
                    ' A lap with no positive sector time is removed from the car again and the row
                    ' ends, so it also gets no speed traps or pit flag. The -1 placeholder counts
                    ' as not positive.
                    If Not tSectorTimeList.Any(Function(x) x > 0) Then
                        tCar.ListOfLaps.Remove(tCar.ListOfLaps.Where(Function(x) x.LapNumber = tCurrentLapNumber).FirstOrDefault)
                        Exit Sub
                    End If
                    tCurrentLap.ListOfSectors.Add(New ImportSector(tSectorTimeList(0)))
                    tCurrentLap.ListOfSectors.Add(New ImportSector(tSectorTimeList(1)))
                    tCurrentLap.ListOfSectors.Add(New ImportSector(tSectorTimeList(2)))
                End If
                tCurrentSectorColumnOffset = 2
                ' Speed traps use the same stride rule as sectors; with the defaults 11 and 13 the
                ' third trap is read from column 15.
                tCurrentSectorColumnOffset = Sector2SpeedColumnIndex - Sector1SpeedColumnIndex
                If Sector1SpeedColumnIndex + tCurrentSectorColumnOffset * 2 < tArrayRowData.Count Then
                    ' An unparsable speed is stored as 0, so each lap with the speed columns in
                    ' range carries Sp1, Sp2 and Sp3, which the in-lap test in StartDataImport
                    ' depends on.
                    Dim tSpeed As Double = StringFunctions.ParseStringAsDouble(tArrayRowData(Sector1SpeedColumnIndex))
                    If Not Double.IsNaN(tSpeed) Then
                        tCurrentLap.ListOfSpeedTraps.Add(New ImportSpeedTrap("Sp1", tSpeed))
                    Else
                        tCurrentLap.ListOfSpeedTraps.Add(New ImportSpeedTrap("Sp1", 0))
                    End If
                    tSpeed = StringFunctions.ParseStringAsDouble(tArrayRowData(Sector1SpeedColumnIndex + tCurrentSectorColumnOffset))
                    If Not Double.IsNaN(tSpeed) Then
                        tCurrentLap.ListOfSpeedTraps.Add(New ImportSpeedTrap("Sp2", tSpeed))
                    Else
                        tCurrentLap.ListOfSpeedTraps.Add(New ImportSpeedTrap("Sp2", 0))
                    End If
                    tSpeed = StringFunctions.ParseStringAsDouble(tArrayRowData(Sector1SpeedColumnIndex + tCurrentSectorColumnOffset * 2))
                    If Not Double.IsNaN(tSpeed) Then
                        tCurrentLap.ListOfSpeedTraps.Add(New ImportSpeedTrap("Sp3", tSpeed))
                    Else
                        tCurrentLap.ListOfSpeedTraps.Add(New ImportSpeedTrap("Sp3", 0))
                    End If
                End If
                ' Unlike the three traps, top speed is added only when it parses.
                If TopSpeedColumnIndex < tArrayRowData.Count Then
                    Dim tSpeed As Double = StringFunctions.ParseStringAsDouble(tArrayRowData(TopSpeedColumnIndex))
                    If Not Double.IsNaN(tSpeed) Then
                        tCurrentLap.ListOfSpeedTraps.Add(New ImportSpeedTrap("TopSpeed", tSpeed))
                    End If
                End If

                If tryToReadPitStopFromSectorTimesFile AndAlso PitInColumnIndex >= 0 AndAlso PitInColumnIndex < tArrayRowData.Count Then
                    ' Boolean.TryParse accepts only True or False, in any case. An empty or
                    ' numeric value counts as False.
                    Dim tIsPitIn As Boolean = False
                    Boolean.TryParse(tArrayRowData(PitInColumnIndex), tIsPitIn)
                    tCurrentLap.IsInLap = tIsPitIn
                    tCurrentLap.PitOutRequiredAfterSF = tIsPitIn
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the track description sent with the messages: three sectors S1 to S3 and four speed
    ''' traps named exactly as ReadLine names them, so lap readings line up with the track. A new
    ''' GUID string is generated on every call.
    ''' </summary>
    Protected Function CreateDefault3SectorTrack() As AdvTrackInformationMessage
        Dim tSector1 As New SectorInfo("S1", "3", "1", 1000, False, True)
        Dim tSector2 As New SectorInfo("S2", "1", "2", 1000, False, False)
        Dim tSector3 As New SectorInfo("S3", "2", "3", 1000, True, False)
        Dim tSectors As New List(Of SectorInfo)
        tSectors.Add(tSector1)
        tSectors.Add(tSector2)
        tSectors.Add(tSector3)
        Dim tMiniSectors As New List(Of SectorInfo)
        Dim tFinishStraightSectors As New List(Of SectorInfo)

        Dim tSpeedTrap1 As New SpeedTrapInfo("Sp1", 0)
        Dim tSpeedTrap2 As New SpeedTrapInfo("Sp2", 1)
        Dim tSpeedTrap3 As New SpeedTrapInfo("Sp3", 2)
        Dim tTopSpeed As New SpeedTrapInfo("TopSpeed", 3)
        Dim tSpeedTraps As New List(Of SpeedTrapInfo)
        tSpeedTraps.Add(tSpeedTrap1)
        tSpeedTraps.Add(tSpeedTrap2)
        tSpeedTraps.Add(tSpeedTrap3)
        tSpeedTraps.Add(tTopSpeed)
        Dim tRet As New AdvTrackInformationMessage(tSectors, tMiniSectors, tFinishStraightSectors, tSpeedTraps, New List(Of SectorInfo), Guid.NewGuid.ToString, 3000, 3, "3", False)
        Return tRet
    End Function

#End Region ' Methods

End Class
