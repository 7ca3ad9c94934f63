' Turns each scraped live-timing HTML page into one batch of timing messages, keeping state
' between pages so repeated pages mostly produce only changes. ProcessHTMLPage parses the HTML and
' passes the document to ProcessHTMLDoc, which reads the session heading, emits a heartbeat and
' walks the results table row by row. Per-car state in myListOfCars and the session name in
' myCurrentSessionName decide when sector, lap and pit messages are emitted. Class, competitor,
' driver and results messages are emitted for every valid row on every page. A new session heading
' clears the car list and emits session info plus the nine-sector layout from
' CreateDefault1SectorTrack. All elapsed times are seconds since mySessionStartTime, which is set
' in the constructor and can be replaced through UpdateSessionStartTime.
Imports System.Net.NetworkInformation
Imports System.Text.RegularExpressions
Imports BeldeVel.Core.NETStandard.Logging
Imports BeldeVel.Core.NETStandard.Helpers
Imports BrivoVik.Core.Definitions.Communication
Imports BrivoVik.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.Enums
Imports HtmlAgilityPack

<TSMessageParser("{82BBBE55-8C58-48CD-96C9-C628D3B0059C}", "VLN HTML Scraping (9 Sectors)", "1.0.0", False)>
Public Class VLNHTMLScrapeInterface9Sectors
    Implements IHTMLScrapeTSMessageParser, ISetSessionStartTimeMessageParser

    Private Shared logger As ExtendedLogger = CType(NLog.LogManager.GetCurrentClassLogger(GetType(ExtendedLogger)), ExtendedLogger)

    ''' <summary>
    ''' Per-car state carried from page to page, matched by car number; it is emptied whenever a new
    ''' session heading appears, so every car starts again with fresh sector, lap and pit values.
    ''' </summary>
    Private myListOfCars As New List(Of HTMLScrapeCar)

    ''' <summary>
    ''' Origin for every elapsed time in the emitted messages; the MinValue default is replaced in
    ''' the constructor.
    ''' </summary>
    Private mySessionStartTime As DateTime = DateTime.MinValue

    Public Function GetSessionStartTime() As Date Implements ISetSessionStartTimeMessageParser.GetSessionStartTime
        Return mySessionStartTime
    End Function

    ''' <summary>
    ''' Only messages built after this call use the new origin; values already stored on cars and in
    ''' myLastElapsedTime are left as they are.
    ''' </summary>
    Public Sub UpdateSessionStartTime(aNewTime As Date) Implements ISetSessionStartTimeMessageParser.UpdateSessionStartTime
        mySessionStartTime = aNewTime
    End Sub

    ''' <summary>
    ''' Day-first, 24-hour pattern, e.g. 05/08/2023 14:30:00 is 5 August.
    ''' </summary>
    Public Function GetDateTimeFormatForUser() As String Implements ISetSessionStartTimeMessageParser.GetDateTimeFormatForUser
        Return "dd/MM/yyyy HH:mm:ss"
    End Function

    ''' <summary>
    ''' Starts empty, so the first page with a non-blank heading is always treated as a new session.
    ''' </summary>
    Private myCurrentSessionName As String = ""

    ''' <summary>
    ''' Zero-based positions of td cells within one results row.
    ''' </summary>
    Private myCarNumberColumn As Integer = 2
    Private myDriverNameColumn As Integer = 6
    Private myNumberOfLapsColumn As Integer = 7

    Private myBestLapColumn As Integer = 10
    Private myLastLapColumn As Integer = 9

    Private myCategoryColumn As Integer = 4
    Private myNumberOfPitStopsColumn As Integer = 11

    Private myCarMakeColumn As Integer = 12

    ''' <summary>
    ''' Sector time columns are two apart, from 14 to 30; S9 is the highest index read, which is why
    ''' row length is checked against it.
    ''' </summary>
    Private myS1TimeCOlumn As Integer = 14
    Private myS2TimeCOlumn As Integer = 16
    Private myS3TimeCOlumn As Integer = 18
    Private myS4TimeCOlumn As Integer = 20
    Private myS5TimeCOlumn As Integer = 22
    Private myS6TimeCOlumn As Integer = 24
    Private myS7TimeCOlumn As Integer = 26
    Private myS8TimeCOlumn As Integer = 28
    Private myS9TimeCOlumn As Integer = 30

    Public Sub New()
        mySessionStartTime = DateTime.Now
    End Sub

#Region "IHTMLScrapeTSMessageParser"

    'Performs initial processing of the HTML document for output in subsequent calls
    Public Function ProcessHTMLPage(aPageHTMl As String) As BaseTimingMessage() Implements IHTMLScrapeTSMessageParser.ProcessHTMLPage
        ' In Visual Basic a Nothing string compares equal to "", so a null page also skips parsing
        ' and returns Nothing.
        If aPageHTMl <> "" Then
            Dim aDoc As New HtmlDocument
            aDoc.LoadHtml(aPageHTMl)
            ' Saved before parsing because ProcessHTMLDoc changes the session name early, before
            ' the table rows are read.
            Dim aPreviousSessionName As String = myCurrentSessionName

            Try
                Return Me.ProcessHTMLDoc(aDoc)

            Catch ex As Exception
                ' Messages already built for this page are discarded when parsing fails. The
                ' session name is restored so a new session is detected again on the next page.
                myCurrentSessionName = aPreviousSessionName
                logger.Error(ex, "{44FE135A-D313-41A7-B6F2-FEEC34B3D9A9}", "Error parsing HTML document")
            End Try

        End If
        ' Nothing, not an empty array, is returned for empty input and for failed parsing.
        Return Nothing
    End Function

    ''' <summary>
    ''' Elapsed time of the last heartbeat, used to skip a second heartbeat with an identical time.
    ''' </summary>
    Private myLastElapsedTime As Double

    Private Function ProcessHTMLDoc(aDoc As HtmlDocument) As BaseTimingMessage()
        Dim aListOfMessages As New List(Of BaseTimingMessage)

        'Session name
        Dim sessionNameNodes = aDoc.DocumentNode.SelectNodes("//*[@id=""root""]/div/div/div/div[1]/div[1]/h1")

        ' Without a heading the session is left unchanged and the table is still processed against
        ' the current car list.
        If sessionNameNodes IsNot Nothing AndAlso sessionNameNodes.Count > 0 Then
            Dim newSessionName = sessionNameNodes(0).InnerText.Trim()

            If newSessionName <> myCurrentSessionName Then
                myCurrentSessionName = newSessionName
                Dim sessionType = eSessionType.Other
                ' Case-insensitive check: a heading such as "24h Rennen" becomes Race, anything
                ' else Other.
                If myCurrentSessionName.ToLower().Contains("rennen") Then
                    sessionType = eSessionType.Race
                End If
                myListOfCars.Clear()
                'New Session Info
                aListOfMessages.Add(New SessionInfoMessage(myCurrentSessionName, myCurrentSessionName, sessionType, Me, DateTime.Now))

                ' The track layout follows the session info in the same batch, before any sector
                ' crossings that refer to its lines.
                aListOfMessages.Add(CreateDefault1SectorTrack())
            End If
        End If

        ' Example: start 14:00:00 and now 14:02:30.5 gives 150.5 seconds.
        Dim elapsedTime = (DateTime.Now - mySessionStartTime).TotalSeconds

        If myLastElapsedTime <> elapsedTime Then
            myLastElapsedTime = elapsedTime
            aListOfMessages.Add(New HeartbeatMessage(eTrackStatus.Green, -1, -1, myLastElapsedTime, -1))
        End If

        'Results Table
        Dim resultsTableNodes = aDoc.DocumentNode.SelectNodes("//*[@id=""root""]/div/div/div/div[2]/div/div/table/tbody")
        ' If the results body is missing, the batch holds only session and heartbeat messages.
        If resultsTableNodes IsNot Nothing AndAlso resultsTableNodes.Count > 0 Then
            Dim bodyChildren = resultsTableNodes(0).ChildNodes

            'Find out how many cars there are
            If bodyChildren.Count > 1 Then
                ' Declared outside the loop, so a row without a readable lap number reuses the
                ' previous row's value; e.g. row A reads 12, row B has none, and B also reports
                ' 12. Before any match it is -1.
                Dim currentLapNum = -1
                For Each aNode In bodyChildren
                    ' SelectNodes gives Nothing when a node has no td children, which the next
                    ' test handles.
                    Dim tableCellNodesCollection = aNode.SelectNodes("td")

                    ' Requires at least 31 cells so every column index used below exists; shorter
                    ' rows are skipped silently.
                    If tableCellNodesCollection IsNot Nothing AndAlso tableCellNodesCollection.Count > myS9TimeCOlumn Then
                        Dim carNumber = tableCellNodesCollection(myCarNumberColumn).InnerText.Trim()
                        ' Rows without a car number are skipped entirely.
                        If carNumber <> "" Then
                            'Find the corresponding car in our list otherwise create it
                            Dim aCar = myListOfCars.FirstOrDefault(Function(x) x.ID = carNumber)

                            If aCar Is Nothing Then
                                aCar = New HTMLScrapeCar(carNumber, "", "")
                                ' Nine sectors are set before LastSectorTimes indexes 0 to 8 are
                                ' read below.
                                aCar.UpdateNumberOfSectors(9)

                                myListOfCars.Add(aCar)
                            End If

                            Dim category = tableCellNodesCollection(myCategoryColumn).InnerText.Trim()
                            If category = "" Then
                                category = "Unknown"
                            End If

                            ' The raw inner HTML of the cell, not its text, is passed on as the
                            ' car make.
                            Dim carMake = tableCellNodesCollection(myCarMakeColumn).InnerHtml.Trim()

                            'Class Info Message
                            aListOfMessages.Add(New ClassInformationMessage(category, category))

                            'Add Competitor
                            aListOfMessages.Add(New CompetitorMessage(aCar.ID, aCar.ID, 0, 11, category, "", carMake))

                            Dim driverName As String = "Unknown"

                            driverName = tableCellNodesCollection(myDriverNameColumn).InnerText.Trim()

                            'Add Driver (just one for now)
                            aListOfMessages.Add(New DriverMessage("", driverName, aCar.ID, True))

                            'Sector crossings
                            Dim s1Time = LapTimeStrings.ConvertTimeStringToDouble(tableCellNodesCollection(myS1TimeCOlumn).InnerText.Trim())
                            Dim s2Time = LapTimeStrings.ConvertTimeStringToDouble(tableCellNodesCollection(myS2TimeCOlumn).InnerText.Trim())
                            Dim s3Time = LapTimeStrings.ConvertTimeStringToDouble(tableCellNodesCollection(myS3TimeCOlumn).InnerText.Trim())
                            Dim s4Time = LapTimeStrings.ConvertTimeStringToDouble(tableCellNodesCollection(myS4TimeCOlumn).InnerText.Trim())
                            Dim s5Time = LapTimeStrings.ConvertTimeStringToDouble(tableCellNodesCollection(myS5TimeCOlumn).InnerText.Trim())
                            Dim s6Time = LapTimeStrings.ConvertTimeStringToDouble(tableCellNodesCollection(myS6TimeCOlumn).InnerText.Trim())
                            Dim s7Time = LapTimeStrings.ConvertTimeStringToDouble(tableCellNodesCollection(myS7TimeCOlumn).InnerText.Trim())
                            Dim s8Time = LapTimeStrings.ConvertTimeStringToDouble(tableCellNodesCollection(myS8TimeCOlumn).InnerText.Trim())
                            Dim s9Time = LapTimeStrings.ConvertTimeStringToDouble(tableCellNodesCollection(myS9TimeCOlumn).InnerText.Trim())

                            ' A sector is reported only when its time is positive and differs from
                            ' the stored one; e.g. S1 reading 32.456 on two pages in a row is sent
                            ' once. The fifth argument is False for sectors 1 to 4 and True for 5
                            ' to 9, like the fifth SectorInfo argument in
                            ' CreateDefault1SectorTrack; the last argument is False only for
                            ' sector 1.
                            If s1Time > 0 AndAlso s1Time <> aCar.LastSectorTimes(0) Then
                                aListOfMessages.Add(New AdvSectorTimeLineCrossing(carNumber, "1", elapsedTime, s1Time, False, elapsedTime, False))
                                aCar.LastSectorTimes(0) = s1Time
                            End If

                            If s2Time > 0 AndAlso s2Time <> aCar.LastSectorTimes(1) Then
                                aListOfMessages.Add(New AdvSectorTimeLineCrossing(carNumber, "2", elapsedTime, s2Time, False, elapsedTime, True))
                                aCar.LastSectorTimes(1) = s2Time
                            End If

                            If s3Time > 0 AndAlso s3Time <> aCar.LastSectorTimes(2) Then
                                aListOfMessages.Add(New AdvSectorTimeLineCrossing(carNumber, "3", elapsedTime, s3Time, False, elapsedTime, True))
                                aCar.LastSectorTimes(2) = s3Time
                            End If

                            If s4Time > 0 AndAlso s4Time <> aCar.LastSectorTimes(3) Then
                                aListOfMessages.Add(New AdvSectorTimeLineCrossing(carNumber, "4", elapsedTime, s4Time, False, elapsedTime, True))
                                aCar.LastSectorTimes(3) = s4Time
                            End If

                            If s5Time > 0 AndAlso s5Time <> aCar.LastSectorTimes(4) Then
                                aListOfMessages.Add(New AdvSectorTimeLineCrossing(carNumber, "5", elapsedTime, s5Time, True, elapsedTime, True))
                                aCar.LastSectorTimes(4) = s5Time
                            End If

                            If s6Time > 0 AndAlso s6Time <> aCar.LastSectorTimes(5) Then
                                aListOfMessages.Add(New AdvSectorTimeLineCrossing(carNumber, "6", elapsedTime, s6Time, True, elapsedTime, True))
                                aCar.LastSectorTimes(5) = s6Time
                            End If

                            If s7Time > 0 AndAlso s7Time <> aCar.LastSectorTimes(6) Then
                                aListOfMessages.Add(New AdvSectorTimeLineCrossing(carNumber, "7", elapsedTime, s7Time, True, elapsedTime, True))
                                aCar.LastSectorTimes(6) = s7Time
                            End If

                            If s8Time > 0 AndAlso s8Time <> aCar.LastSectorTimes(7) Then
                                aListOfMessages.Add(New AdvSectorTimeLineCrossing(carNumber, "8", elapsedTime, s8Time, True, elapsedTime, True))
                                aCar.LastSectorTimes(7) = s8Time
                            End If

                            If s9Time > 0 AndAlso s9Time <> aCar.LastSectorTimes(8) Then
                                aListOfMessages.Add(New AdvSectorTimeLineCrossing(carNumber, "9", elapsedTime, s9Time, True, elapsedTime, True))
                                aCar.LastSectorTimes(8) = s9Time
                            End If

                            Dim piString = tableCellNodesCollection(myNumberOfPitStopsColumn).InnerText.Trim()
                            Dim pitStops As Integer
                            Dim newPitCount As Boolean = False
                            ' An unreadable pit count leaves the stored count and pit state
                            ' untouched.
                            If Integer.TryParse(piString, pitStops) Then
                                If pitStops <> aCar.NumberOfPitStops Then
                                    newPitCount = True
                                    aCar.NumberOfPitStops = pitStops
                                End If
                            End If

                            ' A changed pit counter emits a PitIn here and a matching PitOut
                            ' further down, so a stop seen only through the counter still gives an
                            ' in/out pair within one batch, around any lap crossing.
                            If newPitCount Then
                                aListOfMessages.Add(New PitInMessage(aCar.ID, elapsedTime, -1))
                            End If

                            Dim lastLapString = tableCellNodesCollection(myLastLapColumn).InnerText.Trim
                            Dim lastLapDouble As Double = -1
                            ' "IN PIT" emits PitIn only when the car enters that state;
                            ' lastLapDouble stays -1 for the results message.
                            If lastLapString = "IN PIT" Then
                                If Not aCar.IsInPits Then
                                    aCar.IsInPits = True
                                    aListOfMessages.Add(New PitInMessage(aCar.ID, elapsedTime, -1))
                                End If
                            ElseIf lastLapString <> "-" Then
                                ' Any other value means the car has left the pits, so PitOut is
                                ' emitted once before the lap is read.
                                If aCar.IsInPits Then
                                    aListOfMessages.Add(New PitOutMessage(aCar.ID, elapsedTime, -1, -1))
                                    aCar.IsInPits = False
                                End If
                                lastLapDouble = LapTimeStrings.ConvertTimeStringToDouble(lastLapString)
                                ' A lap crossing is sent only for a readable time that differs
                                ' from the last one stored.
                                If lastLapDouble <> -1 AndAlso lastLapDouble <> aCar.LastLapTime Then
                                    aCar.LastLapTime = lastLapDouble
                                    aListOfMessages.Add(New BasicTimeCrossingMessage(aCar.ID, lastLapDouble, elapsedTime, False, False))
                                End If
                            End If

                            If newPitCount Then
                                aListOfMessages.Add(New PitOutMessage(aCar.ID, elapsedTime, -1, -1))
                            End If

                            'Get Lap Number from the lap number column
                            Dim lapNumberString = tableCellNodesCollection(myNumberOfLapsColumn).InnerText.Trim()
                            ' Example: "----LAP 23" gives 23; text without that prefix leaves
                            ' currentLapNum unchanged.
                            Dim matchLapNumber = Regex.Matches(lapNumberString, "----LAP (\d+)")
                            Dim lapNumber As Integer = 0
                            If matchLapNumber.Count > 0 AndAlso matchLapNumber(0).Groups.Count > 0 AndAlso Integer.TryParse(matchLapNumber(0).Groups(1).Value, lapNumber) Then
                                currentLapNum = lapNumber
                            End If

                            Dim bestLapString = tableCellNodesCollection(myBestLapColumn).InnerText.Trim()
                            ' Double.MaxValue stands for no best lap when the cell shows "-".
                            Dim bestLap As Double = Double.MaxValue
                            If bestLapString <> "-" Then
                                bestLap = LapTimeStrings.ConvertTimeStringToDouble(bestLapString)
                            End If

                            ' Emitted for every valid row on every page, whether or not anything
                            ' changed.
                            aListOfMessages.Add(New LaptimeResultsUpdateMessage(aCar.ID, currentLapNum, lastLapDouble, bestLap, -1, -1))

                        End If
                    End If

                Next
            End If
        End If

        Return aListOfMessages.ToArray
    End Function

    ''' <summary>
    ''' Returns Nothing; session and track setup are sent by ProcessHTMLDoc instead, whenever a new
    ''' session is detected.
    ''' </summary>
    Public Function GetInitializationMessages() As BaseTimingMessage() Implements IHTMLScrapeTSMessageParser.GetInitializationMessages
        Return Nothing
    End Function

#End Region

    ''' <summary>
    ''' Despite the name, builds nine sectors in a closed loop: S1 runs from line "9" to "1" and
    ''' each later sector starts at the previous one's end line, e.g. S5 from "4" to "5". Each is
    ''' 1000 long, giving the 9000 total passed below. Only S1 has the last flag True, and only S5
    ''' to S9 have the fifth flag True.
    ''' </summary>
    Protected Function CreateDefault1SectorTrack() As AdvTrackInformationMessage
        Dim aSSector1 As New SectorInfo("S1", "9", "1", 1000, False, True)
        Dim aSSector2 As New SectorInfo("S2", "1", "2", 1000, False, False)
        Dim aSSector3 As New SectorInfo("S3", "2", "3", 1000, False, False)
        Dim aSSector4 As New SectorInfo("S4", "3", "4", 1000, False, False)
        Dim aSSector5 As New SectorInfo("S5", "4", "5", 1000, True, False)
        Dim aSSector6 As New SectorInfo("S6", "5", "6", 1000, True, False)
        Dim aSSector7 As New SectorInfo("S7", "6", "7", 1000, True, False)
        Dim aSSector8 As New SectorInfo("S8", "7", "8", 1000, True, False)
        Dim aSSector9 As New SectorInfo("S9", "8", "9", 1000, True, False)

        Dim aListOfSectors As New List(Of SectorInfo) From {aSSector1, aSSector2, aSSector3, aSSector4, aSSector5, aSSector6, aSSector7, aSSector8, aSSector9}
        Dim aListOfPitlanes As New List(Of SectorInfo) From {}
        Dim aListOfDisplayline As New List(Of SectorInfo) From {}
        Dim aDisplayLinesSpeedTraps As New SpeedTrapInfo("Speed1", 0)
        Dim aListOfSpeerLines As New List(Of SpeedTrapInfo) From {}
        Dim aListOfMILinfo As New List(Of SectorInfo) From {}

        ' Pit lanes, display lines, speed lines and the last list are all passed empty.
        Return New AdvTrackInformationMessage(aListOfSectors, aListOfDisplayline, aListOfPitlanes, aListOfSpeerLines, aListOfMILinfo, "Default VLN HTML Scrape Track", 9000, 9, "9", False)
    End Function

End Class
