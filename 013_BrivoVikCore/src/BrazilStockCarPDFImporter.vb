' Imports Stock Car Brasil timing data from a semicolon-separated lap file and an optional
' top-speed file. StartDataImport calls ReadCsvFile, which walks the lap file line by line. Header
' lines pick the column layout, "No. n" lines select the current car through GetImportCar, and lap
' lines become ImportLap objects with three sectors and, when speed data exists, one "Speed1"
' trap. The cars in myListOfCars are then ordered into laps and passed to GetHHMessages together
' with the fixed track from CreateDefault3SectorTrack. The column-index fields are instance state
' set by the header and kept between imports on the same instance.
Imports System.IO
Imports System.Text.RegularExpressions
Imports BeldeVel.Core.NETStandard
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.DataImport.Implementation
Imports BrivoVik.Core.Definitions.DataImport.Interfaces
Imports BrivoVik.Core.Definitions.Enums
Imports GalveZa.Core.Definitions.Communication.Messages

<DataImporterAttribute("{638D635E-E47F-4D1C-BC96-57A51393A08D}", "Stock Car Brasil", "1.0.0")>
Partial Public Class BrazilStockCarPDFImporter
    Inherits AbstractCSVImporter
    Implements IDataImporter

    ''' <summary>
    ''' The lap time is in column 4 in both layouts; only the speed and elapsed-time columns move
    ''' when a Speed column exists.
    ''' </summary>
    Private Const LAP_TIME_COL_INDEX As Integer = 4
    ''' <summary>
    ''' -1 means the lap file has no Speed column, and a matching header sets it to 5. It is never
    ''' set back, so a later import on the same instance keeps the last layout seen.
    ''' </summary>
    Private mySpeedColIndex As Integer = -1
    ''' <summary>
    ''' Column 6 without a Speed column and 7 with one, because the speed column sits at 5 and
    ''' pushes elapsed time one place right.
    ''' </summary>
    Private myElapsedTimeColIndex As Integer = 6

    ''' <summary>
    ''' Two file slots, the timing file first and the top-speed file second; StartDataImport reads
    ''' the paths in this same order.
    ''' </summary>
    Public ReadOnly Property ProtocolImportDescriptionsTimedSession As Object() Implements IDataImporter.ProtocolImportDescriptionsTimedSession
        Get
            Return {
                New ProtocolFileDescription("T&&S Import File", "CSV|*.csv", True),
                New ProtocolFileDescription("Top Speed File", "CSV|*.csv", False)
                }
        End Get
    End Property

    ''' <summary>
    ''' Same two slots as for timed sessions, so both session types go through the same parsing.
    ''' </summary>
    Public ReadOnly Property ProtocolImportDescriptionsRaceSession As Object() Implements IDataImporter.ProtocolImportDescriptionsRaceSession
        Get
            Return {
                New ProtocolFileDescription("T&&S Import File", "CSV|*.csv", True),
                New ProtocolFileDescription("Top Speed File", "CSV|*.csv", False)
            }
        End Get
    End Property

    ''' <summary>
    ''' aFilePaths must hold at least two entries: index 0 is the lap file and index 1 the top-speed
    ''' file, which may be null or empty to skip speeds. aMergeSessions is not used here.
    ''' </summary>
    Public Function StartDataImport(aFilePaths() As String, aStartNewSession As Boolean, aSessionType As Enums.eSessionType, aMergeSessions As Boolean) As DataImport.Implementation.DataImportResult Implements DataImport.Interfaces.IDataImporter.StartDataImport
        ReadCsvFile(aFilePaths(0), aFilePaths(1))

        ' Works on the cars that ReadCsvFile just filled, so the read has to come first.
        Dim myListOfLaps As List(Of ImportLap) = GetOrderedListOfLaps(myListOfCars)
        Dim myImportResult As New DataImportResult()

        ' The lap file's name without extension goes to GetHHMessages together with the cars,
        ' ordered laps and the three-sector track.
        myImportResult.TimingMessages = GetHHMessages(System.IO.Path.GetFileNameWithoutExtension(aFilePaths(0)), myListOfCars, myListOfLaps, CreateDefault3SectorTrack(), aStartNewSession, aSessionType)

        Return myImportResult
    End Function

    Private Sub ReadCsvFile(aFilePath As String, aTopSpeedFile As String)
        Dim myCurrentCar As ImportCar = Nothing
        Dim myLines() As String = File.ReadAllLines(aFilePath)
        ' A one-element placeholder. It is only searched when a top-speed path was given and its
        ' lines were read.
        Dim myTopSpeedLines() As String = New String(0) {}
        Dim myContainsSpeedData As Boolean = False
        If Not String.IsNullOrEmpty(aTopSpeedFile) Then
            myTopSpeedLines = File.ReadAllLines(aTopSpeedFile)
            myContainsSpeedData = True
        End If

        For Each myOneLine As String In myLines
            ' This check does not exclude the ones below. A header containing "Speed" switches to
            ' the layout with speed in column 5 and elapsed time in column 7.
            If IsHeaderLine(myOneLine) Then
                If myOneLine.Contains("Speed") Then
                    mySpeedColIndex = 5
                    myElapsedTimeColIndex = 7
                End If
            End If
            ' Example: "No. 12,Driver Name" gives car ID "12", the second space-separated token of
            ' the first field, and driver "Driver Name". That car then receives the lap lines that
            ' follow.
            If IsCarDefinitionLine(myOneLine) Then
                Dim myParts() As String = myOneLine.Trim().Split(",")
                If myParts.Count >= 2 Then
                    Dim myCarIDData() As String = myParts(0).Split(" ")
                    If myCarIDData.Count >= 2 Then
                        Dim myCarID As String = myCarIDData(1).Trim()
                        Dim myDriverName As String = myParts(1).Trim()
                        myCurrentCar = GetImportCar(myCarID)
                        myCurrentCar.DriverName = myDriverName
                    End If
                End If
            ElseIf IsLapTimeLine(myOneLine) Then
                ' Lap lines that come before any car definition are dropped.
                If myCurrentCar IsNot Nothing Then
                    ' "Pit In" is joined to "PitIn" so the lap-time column can be compared as one
                    ' word. At least seven fields are required.
                    Dim myLapInfos As List(Of String) = myOneLine.Replace("Pit In", "PitIn").Split(";").ToList
                    If myLapInfos.Count >= 7 Then
                        Dim myListOfSectorTimes As New List(Of Double)
                        Dim myNumberOfMissingSectors As Integer = 0
                        ' Columns 1 to 3 are sectors, and "-" stores the placeholder 200. The
                        ' counter grows for each sector that was parsed, so a value of 2 means
                        ' exactly one sector is "-".
                        For i = 1 To 3
                            If myLapInfos(i) = "-" Then
                                myListOfSectorTimes.Add(200)
                            Else
                                myListOfSectorTimes.Add(Helpers.LapTimeStrings.ConvertTimeStringToDouble(myLapInfos(i)))
                                myNumberOfMissingSectors += 1
                            End If
                        Next
                        Dim myCarIsInPit As Boolean = False
                        Dim myLaptime As Double
                        ' A pit lap gets Double.MaxValue as its lap time and -1 for sector 3, and
                        ' is flagged as an in-lap that needs a pit exit after the line. A "-" lap
                        ' time also becomes Double.MaxValue but keeps its sectors.
                        If myLapInfos(LAP_TIME_COL_INDEX).ToLower = "pitin" OrElse myLapInfos(LAP_TIME_COL_INDEX).ToLower = "pit" Then
                            myLaptime = Double.MaxValue
                            myListOfSectorTimes(2) = -1
                            myCarIsInPit = True
                        ElseIf myLapInfos(LAP_TIME_COL_INDEX) = "-" Then
                            myLaptime = Double.MaxValue
                        Else
                            myLaptime = Helpers.LapTimeStrings.ConvertTimeStringToDouble(myLapInfos(LAP_TIME_COL_INDEX))
                            ' Fills one missing sector from the lap time. Example: lap 90.0, S1
                            ' 30.0, S2 "-", S3 31.5 gives S2 = 90.0 - 30.0 - 31.5 = 28.5. If two
                            ' or three sectors are missing, the 200 placeholders stay.
                            If myNumberOfMissingSectors = 2 Then
                                Dim myRemainingSectorTime As Double = myLaptime
                                For i = 0 To myListOfSectorTimes.Count - 1
                                    If myListOfSectorTimes(i) <> 200 Then
                                        myRemainingSectorTime -= myListOfSectorTimes(i)
                                    End If
                                Next
                                For i = 0 To myListOfSectorTimes.Count - 1
                                    If myListOfSectorTimes(i) = 200 Then
                                        myListOfSectorTimes(i) = myRemainingSectorTime
                                    End If
                                Next
                            End If
                        End If

                        ' The column used depends on the header seen earlier in the file.
                        Dim myElapsedTime As Double = Helpers.LapTimeStrings.ConvertTimeStringToDouble(myLapInfos(myElapsedTimeColIndex))

                        ' Column 0 is passed as the lap-number text.
                        Dim myNewLap As New ImportLap(myCurrentCar.CarID, myLaptime, myLapInfos(0))
                        myNewLap.ElapsedTime = myElapsedTime
                        myNewLap.IsInLap = myCarIsInPit
                        myNewLap.PitOutRequiredAfterSF = myCarIsInPit
                        For Each myOneSector As Double In myListOfSectorTimes
                            myNewLap.ListOfSectors.Add(New ImportSector(myOneSector))
                        Next
                        ' With a Speed column in the lap file, myContainsSpeedData is switched off
                        ' for the rest of the read, so the top-speed file is ignored. Each lap
                        ' then takes its single "Speed1" trap from column 5, and empty or
                        ' unparseable text becomes -1.
                        If mySpeedColIndex > 0 Then
                            myContainsSpeedData = False

                            Dim mySpeedString As String = myLapInfos(mySpeedColIndex)
                            Dim mySpeedValue As Double = -1

                            If Not String.IsNullOrEmpty(mySpeedString) Then
                                mySpeedValue = Helpers.StringFunctions.ParseStringAsDouble(mySpeedString)
                                If Double.IsNaN(mySpeedValue) Then
                                    mySpeedValue = -1
                                End If
                            End If

                            myNewLap.ListOfSpeedTraps.Add(New ImportSpeedTrap("Speed1", mySpeedValue))
                        End If
                        ' If the car already has a lap with this number, the new lap is rejected,
                        ' so the first occurrence wins.
                        Dim myLapIsValid As Boolean = True
                        For Each myImportLap As ImportLap In myCurrentCar.ListOfLaps
                            If myImportLap.LapNumber = myNewLap.LapNumber Then
                                myLapIsValid = False
                                Exit For
                            End If
                        Next
                        ' A lap 1 under 20 seconds is dropped. Pit and "-" laps carry
                        ' Double.MaxValue and so pass this check.
                        If myNewLap.LapNumber = 1 AndAlso myNewLap.LapTime < 20 Then
                            myLapIsValid = False
                        End If
                        If myLapIsValid Then
                            ' A block starts at a line beginning "No. <id>," or "N <id>," and runs
                            ' until the next line beginning "No." or "N". Inside it, a two-part
                            ' "lap;speed" line whose first part equals the lap number gives the
                            ' speed. Example: for car 7, lap 3, the lines after "No. 7," are
                            ' searched for "3;…".
                            If myContainsSpeedData Then
                                Dim mySpeedString As String = String.Empty
                                Dim myLapNoString As String = myNewLap.LapNumber.ToString()
                                Dim myNumberString As String = "No. " + myCurrentCar.CarID + ","
                                Dim myShortNumberString As String = "N " + myCurrentCar.CarID + ","
                                ' The outer loop keeps going after a match, so if the car's header
                                ' appears again, a later match replaces the earlier one.
                                For i = 0 To myTopSpeedLines.Length - 1
                                    If myTopSpeedLines(i).StartsWith(myNumberString) OrElse myTopSpeedLines(i).StartsWith(myShortNumberString) Then
                                        For j = i + 1 To myTopSpeedLines.Length - 1
                                            If myTopSpeedLines(j).StartsWith("No.") OrElse myTopSpeedLines(j).StartsWith("N") Then
                                                Exit For
                                            End If
                                            If Not String.IsNullOrEmpty(myTopSpeedLines(j)) Then
                                                Dim myParts() As String = myTopSpeedLines(j).Split(";")
                                                If myParts.Length = 2 Then
                                                    If myParts(0) = myLapNoString Then
                                                        mySpeedString = myParts(1)
                                                        Exit For
                                                    End If
                                                End If
                                            End If
                                        Next
                                    End If
                                Next
                                ' No match, empty text or unparseable text all give -1, so every
                                ' kept lap still gets one "Speed1" trap.
                                Dim mySpeed As Double = -1

                                If Not String.IsNullOrEmpty(mySpeedString) Then
                                    mySpeed = Helpers.StringFunctions.ParseStringAsDouble(mySpeedString)
                                    If Double.IsNaN(mySpeed) Then
                                        mySpeed = -1
                                    End If
                                End If

                                myNewLap.ListOfSpeedTraps.Add(New ImportSpeedTrap("Speed1", mySpeed))
                            End If
                            ' Only laps that pass the checks are stored; rejected laps never have
                            ' their speed looked up.
                            myCurrentCar.ListOfLaps.Add(myNewLap)
                        End If
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns True only when aValue occurs exactly four times, so three or five occurrences give
    ''' False.
    ''' </summary>
    Private Function ContainsFourEntries(aValue As String, aList As List(Of String)) As Boolean
        Dim myNumberOfEntries As Integer = 0

        For Each myValue In aList
            If myValue = aValue Then
                myNumberOfEntries += 1
            End If
        Next

        Return myNumberOfEntries = 4
    End Function

    Private Function IsCarDefinitionLine(aString As String) As Boolean
        ' Matches "No." followed by one whitespace and one to three digits at the start of the
        ' line, e.g. "No. 12,Name". "No.12" without the space does not match.
        Dim myRegexPattern As String = "^No\.\s\d{1,3}"

        Return Regex.IsMatch(aString, myRegexPattern)
    End Function

    Private Function IsHeaderLine(aString As String) As Boolean
        ' Any line containing "Lap;S1;" counts as a header, and ReadCsvFile's Speed check runs
        ' only on such lines.
        Return aString.Contains("Lap;S1;")
    End Function

    Private Function IsLapTimeLine(aString As String) As Boolean
        ' Requires a lap number and then three fields, each either "-" or a time with 1 to 3
        ' decimals and up to two optional leading "n:" parts, each ending in ";". Example:
        ' "5;32.100;-;1:05.200;…" matches, but "5;32;…" does not, because decimals are required.
        Dim myRegexPattern As String = "^\d+;(-;|((\d{1,2}:)?(\d{1,2}:)?\d{1,2}\.\d{1,3};)){3}"

        Return Regex.IsMatch(aString, myRegexPattern)
    End Function

    ''' <summary>
    ''' Builds a fixed track of sectors S1 to S3 with no pit or DRS sections and one "Speed1" trap,
    ''' whose name matches the traps added to laps. Every call creates a new GUID.
    ''' </summary>
    Protected Function CreateDefault3SectorTrack() As AdvTrackInformationMessage
        Dim mySector1 As New SectorInfo("S1", "3", "1", 1000, False, True)
        Dim mySector2 As New SectorInfo("S2", "1", "2", 1000, False, False)
        Dim mySector3 As New SectorInfo("S3", "2", "3", 1000, True, False)

        Dim myListOfSectorInfos As New List(Of SectorInfo) From {
                mySector1,
                mySector2,
                mySector3
            }

        Dim myListOfPitInfos As New List(Of SectorInfo)
        Dim myListOfDRSZoneInfos As New List(Of SectorInfo)
        Dim myListOfSpeedTrapInfos As New List(Of SpeedTrapInfo) From {
            New SpeedTrapInfo("Speed1", 0)
        }

        Return New AdvTrackInformationMessage(myListOfSectorInfos, myListOfPitInfos, myListOfDRSZoneInfos,
                                                  myListOfSpeedTrapInfos, New List(Of SectorInfo), Guid.NewGuid.ToString, 3000, 3, "3", False)
    End Function
End Class
