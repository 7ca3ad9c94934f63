' Turns polled HTML pages of a live timing results table into timing messages, remembering each
' car's previous values so that only changed sector times, lap times and pit states become
' crossing and pit messages. ProcessHTMLPage parses the text and hands the document to
' ProcessHTMLDoc, which checks the session name first, then emits a heartbeat, then walks the rows
' of the Result table. A change of session name clears the remembered cars and puts session and
' default three-sector track messages ahead of that page's row messages. Times in every message
' are seconds since mySessionStartTime, which the constructor sets to the current time and
' UpdateSessionStartTime can move.
Imports BrivoVik.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions.Communication
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.Enums
Imports BeldeVel.Core.NETStandard.Logging
Imports NLog
Imports HtmlAgilityPack
Imports BeldeVel.Core.NETStandard.Helpers
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.TrackDefinitions.KnownTrackLayouts

<TSMessageParserAttribute("{DD91EFE8-344B-4C88-94D8-DD29E20F5179}", "PCCA HTML Scraping", "1.0.0", False)>
Public Class PCCAHTMLScrapeInterface
    Implements IHTMLScrapeTSMessageParser, ISetSessionStartTimeMessageParser
    Private Shared logger As ExtendedLogger = LogManager.GetCurrentClassLogger(GetType(ExtendedLogger))
    Public Function GetSessionStartTime() As DateTime Implements ISetSessionStartTimeMessageParser.GetSessionStartTime
        Return mySessionStartTime
    End Function

    Public Sub UpdateSessionStartTime(aNewTime As DateTime) Implements ISetSessionStartTimeMessageParser.UpdateSessionStartTime
        mySessionStartTime = aNewTime
    End Sub

    ''' <summary>
    ''' Day comes before month, with a 24-hour clock.
    ''' </summary>
    Public Function GetDateTimeFormatForUser() As String Implements ISetSessionStartTimeMessageParser.GetDateTimeFormatForUser
        Return "dd/MM/yyyy HH:mm:ss"
    End Function

    ''' <summary>
    ''' Cars are keyed by the trimmed car number text. Each car keeps its last sector times, last
    ''' lap time and pit state between polls, and the whole list is dropped when the session name
    ''' changes.
    ''' </summary>
    Private myListOfCars As New List(Of HTMLScrapeCar)
    Private mySessionStartTime As Date = DateTime.MinValue
    Private myCurrentSessionName As String = ""
    ''' <summary>
    ''' Zero-based td index of the cell whose markup is searched for the pit marker, not a status
    ''' value. The other column fields are zero-based td indexes in the same way.
    ''' </summary>
    Private myCarStatus As Integer = 0
    Private myCarNumberColumn As Integer = 2
    Private myDriverNameColumn As Integer = 3
    Private myTeamColumn As Integer = 4
    ''' <summary>
    ''' This is the highest index read, which is why a row needs at least 14 cells.
    ''' </summary>
    Private myNumberOfLapsColumn As Integer=13
    Private myBestLapColumn As Integer = 9
    Private myLastLapColumn As Integer = 5
    Private myS1TimeCOlumn As Integer = 6
    Private myS2TimeCOlumn As Integer = 7
    Private myS3TimeCOlumn As Integer = 8

    Public Sub New()
        mySessionStartTime = DateTime.Now
    End Sub

    ''' <summary>
    ''' Holds the elapsed value last sent in a heartbeat, so that two pages processed at the same
    ''' instant give only one heartbeat.
    ''' </summary>
    Private myLastElapsedTime As Double
    Public Function ProcessHTMLPage(aPageHTMl As String) As BaseTimingMessage() Implements IHTMLScrapeTSMessageParser.ProcessHTMLPage
        ' In VB a Nothing string compares equal to "", so a null page also skips parsing and
        ' returns Nothing.
        If Not aPageHTMl = "" Then
            Dim pageDoc = New HtmlDocument()
            pageDoc.LoadHtml(aPageHTMl)
            ' Errors raised while walking the document are logged, and the caller then gets
            ' Nothing rather than a partial array.
            Try
                Return ProcessHTMLDoc(pageDoc)
            Catch ex As Exception
                logger.Error(ex, "{44FE135A-D313-41A7-B6F2-FEEC34B3D9A9}", "Error parsing HTML document")
            End Try
        End If
        Return Nothing
    End Function
    Private Function ProcessHTMLDoc(aDoc As HtmlDocument) As BaseTimingMessage()
        Dim outList As New List(Of BaseTimingMessage)
        Dim sessionNameNodes = aDoc.DocumentNode.SelectNodes("//*[@id=""runName""]")
        If (sessionNameNodes IsNot Nothing) AndAlso (sessionNameNodes.Count > 0) Then
            Dim sessionName As String = sessionNameNodes(0).InnerText.Trim()
            ' Keeps the text after the full-width colon, so "Round 3：Race 1" becomes "Race 1".
            ' With no colon the whole trimmed text is kept.
            Dim name = sessionName.Split("：")
            If name.Count > 1 Then
                sessionName = name(1).Trim
            End If
            If Not sessionName = myCurrentSessionName Then
                myCurrentSessionName = sessionName
                Dim sessionType = eSessionType.Practice
                ' Any name containing "race" in any letter case counts as a race. Every other name
                ' is reported as practice.
                If myCurrentSessionName.ToLower.Contains("race") Then
                    sessionType = eSessionType.Race
                End If
                ' Clearing the cars means stored times from the previous session cannot suppress
                ' the first values of the new one.
                myListOfCars.Clear()
                outList.Add(New SessionInfoMessage(myCurrentSessionName, myCurrentSessionName, sessionType, Me, DateTime.Now))
                outList.Add(CreateDefault3SectorTrack())
            End If
        End If
        ' With the start at 10:00:00 and the page processed at 10:01:30.5, this gives 90.5. The
        ' same value stamps every message built from this page.
        Dim timeSinceDataStart = (DateTime.Now - mySessionStartTime).TotalSeconds
        If Not myLastElapsedTime = timeSinceDataStart Then
            myLastElapsedTime = timeSinceDataStart
            outList.Add(New HeartbeatMessage(eTrackStatus.Green, -1, -1, myLastElapsedTime, -1))
        End If
        Dim timingTable = aDoc.DocumentNode.SelectNodes("//*[@id=""Result""]/tbody")
        If (timingTable IsNot Nothing) AndAlso (timingTable.Count > 0) Then
            Dim rows = timingTable(0).ChildNodes
            ' ChildNodes can include whitespace text nodes as well as tr elements. For those
            ' nodes, SelectNodes("td") gives Nothing, and the null check below skips them.
            If rows.Count > 1 Then
                Dim numberOfLaps = -1
                For Each row In rows
                    Dim columns = row.SelectNodes("td")
                    If (columns IsNot Nothing) AndAlso (columns.Count >= 14) Then
                        Dim carNumber = columns(myCarNumberColumn).InnerText.Trim()
                        If Not carNumber = "" Then
                            Dim teamName As String = columns(myTeamColumn).InnerText.Trim()
                            Dim thisCar = myListOfCars.FirstOrDefault(Function(x) x.ID = carNumber)
                            If thisCar Is Nothing Then
                                thisCar = New HTMLScrapeCar(carNumber, "", "")
                                ' Three sector slots let LastSectorTimes be indexed 0 to 2 below.
                                thisCar.UpdateNumberOfSectors(3)
                                myListOfCars.Add(thisCar)
                            End If
                            Dim classID = "Unknown"
                            If classID = "" Then
                                classID = "Unknown"
                            End If
                            Dim teamID = "Unknown"
                            ' Class, competitor and driver messages are sent again for every row
                            ' on every poll, with class and team ID fixed to "Unknown".
                            outList.Add(New ClassInformationMessage(classID, classID))
                            outList.Add(New CompetitorMessage(thisCar.ID, thisCar.ID, 0, eEntryStatus.Active, classID, teamName, teamID))
                            Dim driverName As String = "Unknown"
                            driverName = columns(myDriverNameColumn).InnerText.Trim()
                            outList.Add(New DriverMessage("", driverName, thisCar.ID, True))

                            Dim s1Time = LapTimeStrings.ConvertTimeStringToDouble(columns(myS1TimeCOlumn).InnerText.Trim())
                            Dim s2Time = LapTimeStrings.ConvertTimeStringToDouble(columns(myS2TimeCOlumn).InnerText.Trim())
                            Dim s3Time = LapTimeStrings.ConvertTimeStringToDouble(columns(myS3TimeCOlumn).InnerText.Trim())
                            ' A sector time is reported only when it is positive and differs from
                            ' the stored one. A value that stays the same across polls therefore
                            ' gives a single crossing.
                            If (s1Time > 0) AndAlso (Not s1Time = thisCar.LastSectorTimes(0)) Then
                                outList.Add(New AdvSectorTimeLineCrossing(carNumber, "1", timeSinceDataStart, s1Time, False, timeSinceDataStart, False))
                                thisCar.LastSectorTimes(0) = s1Time
                            End If
                            If (s2Time > 0) AndAlso (Not s2Time = thisCar.LastSectorTimes(1)) Then
                                outList.Add(New AdvSectorTimeLineCrossing(carNumber, "2", timeSinceDataStart, s2Time, False, timeSinceDataStart, True))
                                thisCar.LastSectorTimes(1) = s2Time
                            End If
                            If (s3Time > 0) AndAlso (Not s3Time = thisCar.LastSectorTimes(2)) Then
                                outList.Add(New AdvSectorTimeLineCrossing(carNumber, "3", timeSinceDataStart, s3Time, False, timeSinceDataStart, True))
                                thisCar.LastSectorTimes(2) = s3Time
                            End If



                            Dim IsInPits As Boolean = False
                            ' InnerHtml is searched rather than the visible text, so "pitin"
                            ' anywhere in the cell's markup counts. PitOut is sent only for a car
                            ' that was previously marked in the pits.
                            If columns(myCarStatus).InnerHtml.Trim().ToLower.Contains("pitin") Then
                                IsInPits = True
                            Else
                                IsInPits = False
                                If thisCar.IsInPits Then
                                    outList.Add(New PitOutMessage(thisCar.ID, timeSinceDataStart))
                                    thisCar.IsInPits = False
                                End If
                            End If
                            If IsInPits AndAlso Not thisCar.IsInPits Then
                                thisCar.IsInPits = True
                                outList.Add(New PitInMessage(thisCar.ID, timeSinceDataStart))
                            End If

                            ' Besides a time, this cell can hold "Pit In", which also marks the
                            ' car in the pits, or "-", which leaves lastLapTime at -1 and changes
                            ' no state.
                            Dim lastLapTimeString = columns(myLastLapColumn).InnerText.Trim()
                            Dim lastLapTime As Double = -1
                            If lastLapTimeString = "Pit In" Then
                                If Not thisCar.IsInPits Then
                                    thisCar.IsInPits = True
                                    outList.Add(New PitInMessage(thisCar.ID, timeSinceDataStart))
                                End If
                            ElseIf lastLapTimeString = "-" Then
                            Else
                                If thisCar.IsInPits Then
                                    outList.Add(New PitOutMessage(thisCar.ID, timeSinceDataStart))
                                    thisCar.IsInPits = False
                                End If
                                lastLapTime = LapTimeStrings.ConvertTimeStringToDouble(lastLapTimeString)
                                ' A lap crossing is sent only when the converted time is not -1
                                ' and differs from the car's stored last lap.
                                If (lastLapTime <> -1) AndAlso (Not lastLapTime = thisCar.LastLapTime) Then
                                    thisCar.LastLapTime = lastLapTime
                                    outList.Add(New BasicTimeCrossingMessage(thisCar.ID, lastLapTime, timeSinceDataStart, False, False))
                                End If
                            End If

                            ' If the cell is not numeric, TryParse sets numberOfLaps to 0. It does
                            ' not keep -1 or the previous row's count.
                            Integer.TryParse(columns(myNumberOfLapsColumn).InnerText.Trim(), numberOfLaps)
                            ' Double.MaxValue stands for no best lap when the cell shows "-".
                            Dim bestLap As Double = Double.MaxValue
                            Dim bestLapString = columns(myBestLapColumn).InnerText.Trim()
                            If Not bestLapString = "-" Then
                                bestLap = LapTimeStrings.ConvertTimeStringToDouble(bestLapString)
                            End If
                            ' This message is sent for each valid row on every poll, whether or
                            ' not anything changed. When no new lap time was read, it carries -1
                            ' as the last lap.
                            outList.Add(New LaptimeResultsUpdateMessage(thisCar.ID, numberOfLaps, lastLapTime, bestLap, -1, -1))
                        End If
                    End If
                Next
            End If
        End If
        Return outList.ToArray
    End Function

    ''' <summary>
    ''' Returns Nothing, so nothing is sent before the first page. Session and track messages come
    ''' from ProcessHTMLDoc instead.
    ''' </summary>
    Public Function GetInitializationMessages() As BaseTimingMessage() Implements IHTMLScrapeTSMessageParser.GetInitializationMessages
        Return Nothing
    End Function
    ''' <summary>
    ''' Builds three sectors of 1000 each, to go with the 3000 and the count of 3 passed to the
    ''' message. S1 takes "3" and "1", S2 takes "1" and "2", and S3 takes "2" and "3", so each
    ''' sector's first ID repeats the previous sector's second and S1 wraps back to S3. Only S1 gets
    ''' True as its last flag.
    ''' </summary>
    Protected Function CreateDefault3SectorTrack() As AdvTrackInformationMessage
        Dim s1 As New SectorInfo("S1", "3", "1", 1000, False, True)
        Dim s2 As New SectorInfo("S2", "1", "2", 1000, False, False)
        Dim s3 As New SectorInfo("S3", "2", "3", 1000, False, False)
        Dim sectors As New List(Of SectorInfo)
        sectors.Add(s1)
        sectors.Add(s2)
        sectors.Add(s3)

        Dim Loops = New List(Of SectorInfo)
        Dim Gates = New List(Of SectorInfo)
        Dim SpeedTraps = New List(Of SpeedTrapInfo)
        Return New AdvTrackInformationMessage(sectors, Loops, Gates, SpeedTraps, New List(Of SectorInfo), "Default CTCC HTML Scrape Track", 3000, 3, "3")
    End Function

End Class
