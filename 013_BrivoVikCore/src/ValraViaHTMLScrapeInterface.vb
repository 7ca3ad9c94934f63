' Turns successive HTML snapshots of a live-timing results page into timing messages by comparing
' each snapshot with the per-car state kept from the previous one. ProcessHTMLPage (live) and
' ProcessDatabaseStream (replay) both go through ProcessRawHTMLPage, which parses the markup and
' hands it to ProcessHTMLDoc. That method announces a session change, emits a heartbeat when the
' clock moves, sends a default sector track once per session and then walks the leaderboard rows.
' Two page layouts are handled: a classic one with a breadcrumb and div-class cells, and an
' alternate one with datatable cells, chosen when GetSessionName finds the session name only in a
' session-name element. Per-car last sector times, lap time, driver and pit state live in
' HTMLScrapeCar objects, so pages must arrive in capture order for the differences to come out
' right.
Imports BeldeVel.Core.NETStandard.Helpers
Imports BeldeVel.Core.NETStandard.Logging
Imports BrivoVik.Core.Definitions.Communication
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.Enums
Imports GalveZa.Core.Definitions.Communication.Messages
Imports HtmlAgilityPack
Imports NLog

''' <summary>
''' One instance carries state from page to page (current session, clock, car list, pit and outlap
''' flags), so every message it returns is a difference against the previous page.
''' </summary>
<TSMessageParser("{DEBD0F75-C940-4075-9445-BEFCBBDD7B2A}", "My Laps HTML Scraping", "1.0.0", False)>
Public Class ValraViaHTMLScrapeInterface
    Implements IHTMLScrapeTSMessageParser, IDatabaseReplayTSMessageParser

    ''' <summary>
    ''' Shared by all instances; errors are logged with a fixed identifier so they can be found in
    ''' the log.
    ''' </summary>
    Private Shared logger As ExtendedLogger = LogManager.GetCurrentClassLogger(GetType(ExtendedLogger))

    ''' <summary>
    ''' Starts empty, so the first page with a real session name is treated as a new session and
    ''' produces a SessionInfoMessage.
    ''' </summary>
    Private myCurrentSessionName As String = ""
    ''' <summary>
    ''' Matched against the whole last-lap cell after lowercasing, with exact equality, so "Pit In"
    ''' matches but "pit lane" does not; shared across instances.
    ''' </summary>
    Private Shared myPitInWords() As String = {"pit", "pit in", "in box", "in pit"}

    ''' <summary>
    ''' Starts at 0, so a first page whose clock also reads 0 sends no heartbeat. Besides driving
    ''' heartbeats, it is the timestamp for pit messages and the fallback total time of cars whose
    ''' total-time cell is empty.
    ''' </summary>
    Private myLastSessionTime As Double

    ''' <summary>
    ''' Cleared on each new session so the default sector track is sent again once the new session's
    ''' leaderboard appears.
    ''' </summary>
    Private myTrackIsDefined As Boolean = False

    ''' <summary>
    ''' Searched linearly by GetCarByID and cleared on every new session, so competitor messages are
    ''' re-sent for each session.
    ''' </summary>
    Protected myListOfCars As New List(Of HTMLScrapeCar)
    Private myKnownClasses As New HashSet(Of String)

    ''' <summary>
    ''' Sets both the number of cells read per row and the number of sectors in the default track;
    ''' the constructor may override it.
    ''' </summary>
    Private myNumberOfSectors As Integer = 3
    ''' <summary>
    ''' Switched on by GetSessionName when the page has no breadcrumb path but has a session-name
    ''' element; nothing here switches it back, so an instance stays in the alternate layout once it
    ''' has seen it.
    ''' </summary>
    Private myIsAlternateLiveTiming As Boolean = False
    Private myIsUsingRemainingTime As Boolean = False
    Private myUseOddSectorsNumber As Boolean = False
    Private myUseCompetitorNameInCarID As Boolean = False
    ''' <summary>
    ''' Set only in the constructor and left at 0 when the option is absent; read only in the
    ''' alternate layout when the clock counts down.
    ''' </summary>
    Private ReadOnly mySessionLength As Double

    Private myCarNumberColumn As Integer = -1
    Private myCarMakeColumn As Integer = -1
    Private myTeamColumn As Integer = -1
    Private myDriverNameColumn As Integer = -1
    Private myLastLapColumn As Integer = -1
    Private myBestLapColumn As Integer = -1
    Private myElapsedTimeColumn As Integer = -1
    Private myBestInColumn As Integer = -1
    Private myNumberOfLapsColumn As Integer = -1

    ''' <summary>
    ''' Reads optional settings from key/value pairs whose keys are compared in lowercase; unknown
    ''' keys are ignored. Example: {"Number of sectors": "4", "Skip 1 sector out of 2": "True"}
    ''' gives 4 sectors read from cells section-0, section-2, section-4 and section-6.
    ''' </summary>
    Public Sub New(aConnectionOptions As CommunicationInterfaceOptions)
        If aConnectionOptions IsNot Nothing Then
            For Each KVP As KeyValuePair(Of String, String) In aConnectionOptions.AdditionalConnectionInformation
                If KVP.Key IsNot Nothing Then
                    Select Case KVP.Key.ToLower
                        Case "number of sectors"
                            ' Integer.TryParse writes 0 when the text is not a number, so an
                            ' unparsable value leaves no sectors to read rather than keeping the
                            ' default of 3.
                            Integer.TryParse(KVP.Value, myNumberOfSectors)
                        Case "session length (hh:mm:ss)"
                            mySessionLength = LapTimeStrings.ConvertTimeStringToDouble((KVP.Value))
                        Case "skip 1 sector out of 2"
                            ' Only the text "true", in any case, turns these flags on; any other
                            ' value turns them off.
                            myUseOddSectorsNumber = KVP.Value.ToLower = "true"
                        Case "use competitor name in car id"
                            myUseCompetitorNameInCarID = KVP.Value.ToLower = "true"
                    End Select
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing when the car has not been seen this session, which is how the row loops
    ''' decide to create a car and announce it.
    ''' </summary>
    Protected Function GetCarByID(anID As String) As HTMLScrapeCar
        For Each Existingcar As HTMLScrapeCar In myListOfCars
            If Existingcar.ID = anID Then Return Existingcar
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Live entry point. When the page moved the session clock (a heartbeat is in the list) the raw
    ''' page is appended as a RawTextMessage, so only pages with a new time are kept as raw text;
    ''' rejected pages return Nothing.
    ''' </summary>
    Public Function ProcessHTMLPage(aPageHTMl As String) As BaseTimingMessage() Implements IHTMLScrapeTSMessageParser.ProcessHTMLPage
        Dim myNewMessageList As List(Of BaseTimingMessage) = ProcessRawHTMLPage(aPageHTMl)

        If myNewMessageList Is Nothing Then
            Return Nothing
        Else
            If myNewMessageList.Any(Function(x) TypeOf x Is HeartbeatMessage) Then
                myNewMessageList.Add(New RawTextMessage(Date.Now, aPageHTMl))
            End If
            Return myNewMessageList.ToArray
        End If
    End Function

    ''' <summary>
    ''' Returns Nothing for an empty page, a 404 page, a page without a session name, or a page
    ''' whose parsing throws; otherwise the list may still be empty when nothing changed.
    ''' </summary>
    Public Function ProcessRawHTMLPage(aPageHTMl As String) As List(Of BaseTimingMessage)
        If aPageHTMl <> "" Then
            Dim myHTMLDoc As New HtmlDocument
            myHTMLDoc.LoadHtml(aPageHTMl)
            ' Captured before parsing so the catch block can undo a session change made partway
            ' through a failed page.
            Dim myPreviousSessionName As String = myCurrentSessionName

            Try
                Return ProcessHTMLDoc(myHTMLDoc)
            Catch ex As Exception
                ' Any exception drops the whole page's messages. The session name is restored so
                ' a new session is detected, and announced, again on the next page.
                myCurrentSessionName = myPreviousSessionName
                logger.Error(ex, "{474F0167-69A5-4C74-81FF-F4C01437C059}", "Error parsing HTML document")
            End Try

        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Replay entry point: stored text is parsed like a live page, but no raw-text copy is
    ''' appended.
    ''' </summary>
    Public Function ProcessDatabaseStream(streamData As String, socketID As String) As BaseTimingMessage() Implements IDatabaseReplayTSMessageParser.ProcessDatabaseStream
        Dim returnList As List(Of BaseTimingMessage) = ProcessRawHTMLPage(streamData)
        If returnList Is Nothing Then
            Return Nothing
        Else
            Return returnList.ToArray
        End If
    End Function

    ''' <summary>
    ''' Replay always starts at the first stored message; nothing is skipped.
    ''' </summary>
    Public Function FastForwardToBeginningOfSession(aRawMessageList As List(Of BaseTimingMessage)) As Integer Implements IDatabaseReplayTSMessageParser.FastForwardToBeginningOfSession
        Return 0
    End Function

    ''' <summary>
    ''' Messages are added in a fixed order: session info, heartbeat, track definition, then per-car
    ''' competitor, driver, pit, sector, lap and result messages, so each car's competitor message
    ''' precedes its timing in the list.
    ''' </summary>
    Private Function ProcessHTMLDoc(aDoc As HtmlDocument) As List(Of BaseTimingMessage)
        Dim outputList As New List(Of BaseTimingMessage)

        ' A 404 page yields Nothing rather than an empty list, so no heartbeat or raw copy is
        ' produced for it.
        If IsTitleError(aDoc) = True Then
            Return Nothing
        End If

        Dim mySessionName As String = GetSessionName(aDoc)
        If mySessionName = "" Then Return Nothing


        ' "Live Session" never starts a new session, so a page showing it keeps the previous
        ' session's cars and state. Example: "Serie A Heat 1" contains "serie" and becomes a race;
        ' "Free Practice" becomes a qualification.
        If mySessionName <> myCurrentSessionName And mySessionName <> "Live Session" Then
            myCurrentSessionName = mySessionName
            myTrackIsDefined = False

            Dim myNewSessionType As eSessionType = eSessionType.Qualification
            If myCurrentSessionName.ToLower.Contains("final") = True Or myCurrentSessionName.ToLower.Contains("serie") = True Then myNewSessionType = eSessionType.Race

            ' Clearing cars and classes here makes every car on the new session's page new again,
            ' so competitor and driver messages follow the SessionInfoMessage.
            myListOfCars.Clear()
            myKnownClasses.Clear()
            outputList.Add(New SessionInfoMessage(myCurrentSessionName, myCurrentSessionName, myNewSessionType, Me, Date.Now))
        End If

        Dim myNewSessionStatus As eTrackStatus = GetSessionStatus(aDoc)

        Dim mySessionTime As Double = 0

        ' When the label reads "time to go", the page shows a countdown, so elapsed time is length
        ' minus remaining. Example: length 3600 and 900 to go give 2700; a remaining time above
        ' the length is clamped to 0.
        If myIsAlternateLiveTiming = True Then
            Dim sessionNode = aDoc.DocumentNode.SelectSingleNode("/body/div/div/div/div/div[2]/div/div[1]/div/div[2]/div[4]")
            If sessionNode?.SelectSingleNode("div[1]")?.InnerHtml.ToLower.Contains("time to go") = True Then
                myIsUsingRemainingTime = True
                Dim myTime As Double = GetAltTime(sessionNode)
                mySessionTime = mySessionLength - myTime
                If mySessionTime < 0 Then mySessionTime = 0
            Else
                mySessionTime = GetAltTime(sessionNode)
            End If

        Else
            mySessionTime = GetElapsedTime(aDoc)
        End If

        ' Heartbeats are sent only when the clock differs from the previous page, so a page with
        ' an unchanged clock produces no heartbeat and hence no raw copy in ProcessHTMLPage.
        If myLastSessionTime <> mySessionTime Then
            myLastSessionTime = mySessionTime
            outputList.Add(New HeartbeatMessage(myNewSessionStatus, -1, -1, mySessionTime, -1))
        End If

        ' The classic layout is matched by an exact class attribute, the alternate one by a class
        ' token; with neither, only session and heartbeat messages go out and the track stays
        ' unsent.
        Dim myLeaderBoard As HtmlNode = aDoc.DocumentNode.Descendants("div").FirstOrDefault(Function(x) x.GetAttributeValue("class", "") = "results-list")
        If myLeaderBoard Is Nothing Then
            myLeaderBoard = aDoc.DocumentNode.Descendants.FirstOrDefault(Function(n) n.HasClass("leaderboard-table"))
            If myLeaderBoard Is Nothing Then Return outputList
        End If

        ' Sent only once a leaderboard is found, so the track arrives just before the first car
        ' messages of the session.
        If myTrackIsDefined = False Then
            myTrackIsDefined = True
            outputList.Add(CreateDefaultSectorTrack())
        End If

        Dim myPosition As Integer = 1

        If myIsAlternateLiveTiming = True Then
            ' Each datatable row is one car; cells are found by class token and the inner HTML of
            ' their first child is read.
            For Each child In aDoc.DocumentNode.Descendants.Where(Function(n) n.HasClass("datatable-row"))


                Dim myNumber As String = child?.Descendants.FirstOrDefault(Function(n) n.HasClass("datatable-cell-display-number"))?.FirstChild?.InnerHtml
                Dim myTeam As String = child?.Descendants.FirstOrDefault(Function(n) n.HasClass("datatable-cell-competitor"))?.FirstChild?.InnerHtml

                ' Rows lacking either a number or a competitor name are skipped entirely. With the
                ' competitor-name option on, number "12" and competitor "Red Team" give car ID
                ' "12-Red Team".
                If myNumber <> "" And myTeam <> "" Then
                    If myUseCompetitorNameInCarID = True Then
                        myNumber &= "-" & myTeam
                    End If


                    Dim myCar As HTMLScrapeCar = GetCarByID(myNumber)
                    If myCar Is Nothing Then
                        myCar = New HTMLScrapeCar(myNumber, "", "")
                        myListOfCars.Add(myCar)
                        myCar.UpdateNumberOfSectors(myNumberOfSectors)

                        Dim myNewClass As String = ""

                        If myNewClass <> "" AndAlso myNewClass <> "Unknown" AndAlso myKnownClasses.Contains(myNewClass) = False Then
                            outputList.Add(New ClassInformationMessage(myNewClass, myNewClass))
                            myKnownClasses.Add(myNewClass)
                        End If
                        ' The competitor is announced once, when the car is first seen this
                        ' session; later changes to the team text are not re-sent.
                        outputList.Add(New CompetitorMessage(myCar.ID, myCar.ID, 0, 11, myNewClass, myTeam, ""))
                    End If

                    ' This layout gives no driver name, so each car is reported once as "Unknown"
                    ' and the check then keeps it from repeating.
                    Dim myNewDriverName As String = "Unknown"
                    If myCar.DriverName <> myNewDriverName Then
                        outputList.Add(New DriverMessage("", myNewDriverName, myCar.ID, True))
                        myCar.DriverName = myNewDriverName
                    End If
                    ' Falls back to the page clock when the row has no total time.
                    Dim myNewTotalTime As Double = myLastSessionTime
                    Dim myTotalTimeStr As String = child?.Descendants.FirstOrDefault(Function(n) n.HasClass("datatable-cell-total-time"))?.FirstChild?.InnerHtml
                    If myTotalTimeStr <> "" Then myNewTotalTime = LapTimeStrings.ConvertTimeStringToDouble(myTotalTimeStr)

                    ' A missing cell is read as "-", the same as an empty timing cell, so the pit
                    ' and lap checks below see no data instead of Nothing.
                    Dim myLastLapTimeStr As String = If(child?.Descendants.FirstOrDefault(Function(n) n.HasClass("datatable-cell-last-lap-time"))?.FirstChild?.InnerHtml, "-")

                    ' PitInMessage is sent while the car is still marked out of the pits; IsInPits
                    ' is only set after the sector loop, so this page's sector cells are still
                    ' processed and the pit-in is not repeated on later pages.
                    If myPitInWords.Contains(myLastLapTimeStr.ToLower) Then
                        If myCar.IsInPits = False Then
                            outputList.Add(New PitInMessage(myCar.ID, myLastSessionTime, -1))
                        End If
                    End If

                    For i As Integer = 0 To myNumberOfSectors - 1

                        ' With "skip 1 sector out of 2" the cell index doubles: sectors 0, 1, 2
                        ' read section-0, section-2 and section-4; otherwise section-0, section-1
                        ' and section-2.
                        Dim mySectorIndex As Integer = i + If(myUseOddSectorsNumber = True, i, 0)
                        Dim mySectorString As String

                        mySectorString = child?.Descendants.FirstOrDefault(Function(n) n.HasClass("datatable-cell-section-" & mySectorIndex.ToString))?.FirstChild?.InnerHtml

                        ' A "-" cell clears the stored time to -1 so that when the same value
                        ' shows again it still counts as a change and is reported as a new
                        ' crossing.
                        If mySectorString = "-" AndAlso myCar.LastSectorTimes(i) <> -1 Then
                            myCar.LastSectorTimes(i) = -1
                            ' No data so this is either in the pits or there has been a reset, if the car is in the pits just mark it as in the pit
                            If myCar.IsInPits = True Then
                                ' A car in the pits whose last-lap cell no longer shows a pit word
                                ' has left the pits; it is marked out and on an outlap.
                                If myPitInWords.Contains(myLastLapTimeStr.ToLower) = False Then
                                    myCar.IsInPits = False
                                    outputList.Add(New PitOutMessage(myCar.ID, myLastSessionTime, -1, -1))
                                    myCar.IsInOutlap = True
                                End If
                            End If

                        ElseIf mySectorString <> "-" Then
                            Dim mySectorAsDouble As Double = LapTimeStrings.ConvertTimeStringToDouble(mySectorString)

                            ' A result of -1 is treated as text that is not a time; only a parsed
                            ' value that differs from the stored one is a new crossing.
                            If mySectorAsDouble <> -1 AndAlso mySectorAsDouble <> myCar.LastSectorTimes(i) Then

                                If myCar.IsInPits = True Then
                                    If myPitInWords.Contains(myLastLapTimeStr.ToLower) = False Then
                                        myCar.IsInPits = False
                                        outputList.Add(New PitOutMessage(myCar.ID, myLastSessionTime, -1, -1))
                                        myCar.IsInOutlap = True
                                    End If
                                End If

                                ' While the pit word still shows, sector times are neither stored
                                ' nor reported, so they are reported on a later page once the car
                                ' is out, if they still differ.
                                If myCar.IsInPits = False Then
                                    myCar.LastSectorTimes(i) = mySectorAsDouble
                                    ' The flag is true only for the last sector index; the row's
                                    ' total time is the timestamp.
                                    outputList.Add(New AdvSectorTimeLineCrossing(myCar.ID, i, -1, mySectorAsDouble, i = myNumberOfSectors - 1, myNewTotalTime, False))
                                End If

                            End If

                        End If
                    Next


                    ' Stays -1 unless a new lap time is read, which the results update then
                    ' carries as no new lap.
                    Dim myNewLapTime As Double = -1
                    ' The pit-in announced earlier on this page becomes car state here.
                    If myPitInWords.Contains(myLastLapTimeStr.ToLower) Then
                        If myCar.IsInPits = False Then
                            myCar.IsInPits = True
                        End If
                    ElseIf myLastLapTimeStr <> "-" Then
                        myNewLapTime = LapTimeStrings.ConvertTimeStringToDouble(myLastLapTimeStr)

                        ' Only a change from the stored lap time counts as a new lap; a car in the
                        ' pits that shows a lap time is taken to have left them, with a pit-out
                        ' sent before the crossing.
                        If myNewLapTime <> -1 AndAlso myNewLapTime <> myCar.LastLapTime Then
                            myCar.LastLapTime = myNewLapTime
                            If myCar.IsInPits = True Then
                                myCar.IsInPits = False
                                outputList.Add(New PitOutMessage(myCar.ID, myLastSessionTime, -1, -1))
                                myCar.IsInOutlap = True
                            End If

                            outputList.Add(New BasicTimeCrossingMessage(myCar.ID, myNewLapTime, myNewTotalTime, False, False))
                        End If
                    End If


                    Dim myNumberOfLapsStr As String = child?.Descendants.FirstOrDefault(Function(n) n.HasClass("datatable-cell-laps"))?.FirstChild?.InnerHtml

                    Dim myNumberOfLaps As Integer = -1
                    ' Integer.TryParse writes 0 for a missing or non-numeric cell, so the -1 start
                    ' value is replaced by 0.
                    Integer.TryParse(myNumberOfLapsStr, myNumberOfLaps)

                    Dim myBestLapStr As String = child?.Descendants.FirstOrDefault(Function(n) n.HasClass("datatable-cell-best-lap-time"))?.FirstChild?.InnerHtml
                    ' Double.MaxValue marks "no best lap" when the cell shows "-".
                    Dim myBestLap As Double = Double.MaxValue
                    If myBestLapStr <> "-" Then
                        myBestLap = LapTimeStrings.ConvertTimeStringToDouble(myBestLapStr)
                    End If

                    ' The update is skipped only when all four values are empty: 0 laps, no new
                    ' lap, no best lap and a total time of 0. Otherwise it is sent on every page,
                    ' changed or not.
                    If myNumberOfLaps <> 0 OrElse myNewLapTime <> -1 OrElse myBestLap <> Double.MaxValue OrElse myNewTotalTime <> 0 Then
                        outputList.Add(New LaptimeResultsUpdateMessage(myCar.ID, myNumberOfLaps, myNewLapTime, myBestLap, -1, myNewTotalTime))
                    End If

                    myPosition += 1

                End If
            Next

        Else

            ' Every div under the leaderboard is tried as a row; only those containing a div with
            ' class exactly "number" and non-empty text are treated as cars.
            For Each Child In myLeaderBoard.Descendants("div")
                Dim myNumber As String = Child.Descendants("div").FirstOrDefault(Function(x) x.GetAttributeValue("class", "") = "number")?.InnerText.Trim

                If myNumber <> "" Then

                    Dim myCar As HTMLScrapeCar = GetCarByID(myNumber)
                    If myCar Is Nothing Then
                        myCar = New HTMLScrapeCar(myNumber, "", "")
                        myListOfCars.Add(myCar)
                        ' The classic layout reserves at least five sector slots, or the
                        ' configured sector count when that is larger.
                        myCar.UpdateNumberOfSectors(Math.Max(5, myNumberOfSectors))

                        Dim myNewClass As String = ""

                        If myNewClass <> "" AndAlso myNewClass <> "Unknown" AndAlso myKnownClasses.Contains(myNewClass) = False Then
                            outputList.Add(New ClassInformationMessage(myNewClass, myNewClass))
                            myKnownClasses.Add(myNewClass)
                        End If
                        outputList.Add(New CompetitorMessage(myCar.ID, myCar.ID, 0, 11, myNewClass, "", ""))
                    End If

                    Dim myNewDriverName As String = "Unknown"
                    ' The driver comes from the first div whose class starts with "competitor"; an
                    ' empty or missing one leaves "Unknown".
                    Dim myNewDriverNameStr As String = Child.Descendants("div").FirstOrDefault(Function(x) x.GetAttributeValue("class", "").StartsWith("competitor"))?.InnerText
                    If myNewDriverNameStr <> "" Then myNewDriverName = myNewDriverNameStr
                    If myCar.DriverName <> myNewDriverName Then
                        outputList.Add(New DriverMessage("", myNewDriverName, myCar.ID, True))
                        myCar.DriverName = myNewDriverName
                    End If
                    Dim myNewTotalTime As Double = myLastSessionTime
                    Dim myTotalTimeStr As String = Child.Descendants("div").FirstOrDefault(Function(x) x.GetAttributeValue("class", "").Trim = "total-time")?.InnerText
                    If myTotalTimeStr <> "" Then myNewTotalTime = LapTimeStrings.ConvertTimeStringToDouble(myTotalTimeStr)

                    Dim myLastLapTimeStr As String = Child.Descendants("div").FirstOrDefault(Function(x) x.GetAttributeValue("class", "").Trim = "last-time")?.InnerText

                    If myPitInWords.Contains(myLastLapTimeStr.ToLower) Then
                        If myCar.IsInPits = False Then
                            outputList.Add(New PitInMessage(myCar.ID, myLastSessionTime, -1))
                        End If
                    End If

                    For i As Integer = 0 To myNumberOfSectors - 1
                        Dim mySectorString As String
                        Dim mySectorStr As String = ""
                        ' Classic sector cells are numbered from 1: sector index 0 reads
                        ' "sector-time-1", and the skip-every-other option is not applied in this
                        ' layout.
                        mySectorStr = "sector-time-" & (i + 1).ToString
                        mySectorString = Child.Descendants("div").FirstOrDefault(Function(x) x.GetAttributeValue("class", "").Trim = mySectorStr)?.InnerText
                        If mySectorString = "-" AndAlso myCar.LastSectorTimes(i) <> -1 Then
                            myCar.LastSectorTimes(i) = -1
                            ' No data so this is either in the pits or there has been a reset, if the car is in the pits just mark it as in the pit
                            If myCar.IsInPits = True Then
                                If myPitInWords.Contains(myLastLapTimeStr.ToLower) = False Then
                                    myCar.IsInPits = False
                                    outputList.Add(New PitOutMessage(myCar.ID, myLastSessionTime, -1, -1))
                                    myCar.IsInOutlap = True
                                End If
                            End If

                        ElseIf mySectorString <> "-" Then
                            Dim mySectorAsDouble As Double = LapTimeStrings.ConvertTimeStringToDouble(mySectorString)

                            If mySectorAsDouble <> -1 AndAlso mySectorAsDouble <> myCar.LastSectorTimes(i) Then
                                If myCar.IsInPits = True Then
                                    If myPitInWords.Contains(myLastLapTimeStr.ToLower) = False Then
                                        myCar.IsInPits = False
                                        outputList.Add(New PitOutMessage(myCar.ID, myLastSessionTime, -1, -1))
                                        myCar.IsInOutlap = True
                                    End If
                                End If

                                If myCar.IsInPits = False Then
                                    myCar.LastSectorTimes(i) = mySectorAsDouble
                                    ' Classic crossings are stamped with the page clock rather
                                    ' than a per-car total time.
                                    outputList.Add(New AdvSectorTimeLineCrossing(myCar.ID, i, -1, mySectorAsDouble, i = myNumberOfSectors - 1, myLastSessionTime, False))
                                    ' Crossing the final sector after a pit exit closes the outlap
                                    ' with a lap crossing stamped at the page clock, then clears
                                    ' the flag so it is sent once. For 3 sectors this fires on
                                    ' index 2.
                                    If i = myNumberOfSectors - 1 And myCar.IsInOutlap = True Then
                                        outputList.Add(New BasicTimeCrossingMessage(myCar.ID, myLastSessionTime, myLastSessionTime, False, False))
                                        myCar.IsInOutlap = False
                                    End If
                                End If
                            End If

                        End If
                    Next

                    Dim myNewLapTime As Double = -1
                    If myPitInWords.Contains(myLastLapTimeStr.ToLower) Then
                        If myCar.IsInPits = False Then
                            myCar.IsInPits = True
                        End If
                    ElseIf myLastLapTimeStr <> "-" Then

                        myNewLapTime = LapTimeStrings.ConvertTimeStringToDouble(myLastLapTimeStr)

                        If myNewLapTime <> -1 AndAlso myNewLapTime <> myCar.LastLapTime Then
                            myCar.LastLapTime = myNewLapTime
                            If myCar.IsInPits = True Then
                                myCar.IsInPits = False
                                outputList.Add(New PitOutMessage(myCar.ID, myLastSessionTime, -1, -1))
                                myCar.IsInOutlap = True
                            End If

                            ' The lap crossing is stamped with the page clock, while the results
                            ' update below uses the row's total time.
                            outputList.Add(New BasicTimeCrossingMessage(myCar.ID, myNewLapTime, myLastSessionTime, False, False))
                        End If
                    End If


                    Dim myNumberOfLapsStr As String = Child.Descendants("div").FirstOrDefault(Function(x) x.GetAttributeValue("class", "").Trim = "laps")?.InnerText
                    Dim myNumberOfLaps As Integer = -1
                    Integer.TryParse(myNumberOfLapsStr, myNumberOfLaps)


                    ' Any class starting with "best-time" is accepted; the first such div wins.
                    Dim myBestLapStr As String = Child.Descendants("div").FirstOrDefault(Function(x) x.GetAttributeValue("class", "").StartsWith("best-time"))?.InnerText
                    Dim myBestLap As Double = Double.MaxValue
                    If myBestLapStr <> "-" Then
                        myBestLap = LapTimeStrings.ConvertTimeStringToDouble(myBestLapStr)
                    End If


                    If myNumberOfLaps <> 0 OrElse myNewLapTime <> -1 OrElse myBestLap <> Double.MaxValue OrElse myNewTotalTime <> 0 Then
                        outputList.Add(New LaptimeResultsUpdateMessage(myCar.ID, myNumberOfLaps, myNewLapTime, myBestLap, -1, myNewTotalTime))
                    End If
                    myPosition += 1
                End If
            Next
        End If


        Return outputList
    End Function

    ''' <summary>
    ''' Classic pages hold the name in child node index 14 of the first list item under the
    ''' breadcrumb element; when that path is missing, a session-name element is used instead and
    ''' the parser switches to the alternate layout.
    ''' </summary>
    Private Function GetSessionName(aDoc As HtmlDocument) As String

        Dim myNode As HtmlNode = aDoc.GetElementbyId("breadcrumb")

        Dim myCurrentSessionNode As HtmlNode = myNode?.SelectSingleNode("div/div/ul/li")?.ChildNodes(14)


        If myCurrentSessionNode Is Nothing Then
            Dim myName As String = aDoc.DocumentNode.Descendants.FirstOrDefault(Function(n) n.HasClass("session-name"))?.InnerHtml
            If myName IsNot Nothing Then
                myIsAlternateLiveTiming = True
                Return myName
            End If

            ' No name in either place: ProcessHTMLDoc then returns Nothing and the page is
            ' dropped.
            Return ""
        End If

        ' Line breaks and surrounding spaces are removed so the same name compares equal across
        ' pages.
        Return myCurrentSessionNode.InnerText.Replace(vbCrLf, "").Trim
    End Function

    ''' <summary>
    ''' Returns -1 when the page has no session-time element.
    ''' </summary>
    Private Function GetElapsedTime(aDoc As HtmlDocument) As Double
        Dim myNode As HtmlNode = aDoc.GetElementbyId("session-time")
        If myNode Is Nothing Then Return -1
        Return LapTimeStrings.ConvertTimeStringToDouble((myNode.InnerText))
    End Function


    ''' <summary>
    ''' Reads the first span of the second child div of the clock node; -1 when that span or the
    ''' node itself is missing.
    ''' </summary>
    Private Function GetAltTime(aNode As HtmlNode) As Double
        Dim aString As String = aNode?.SelectSingleNode("div[2]/span[1]")?.InnerHtml
        If aString Is Nothing Then Return -1
        Return LapTimeStrings.ConvertTimeStringToDouble(aString)
    End Function

    ''' <summary>
    ''' Detects a 404 error page by the text of the element with id "Title".
    ''' </summary>
    Private Function IsTitleError(aDoc As HtmlDocument) As Boolean
        Dim myTitle As HtmlNode = aDoc.GetElementbyId("Title")
        If myTitle IsNot Nothing AndAlso (myTitle.InnerText.Contains("404 - File or directory not found.")) Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Always reports eTrackStatus.None, so heartbeats carry no flag state.
    ''' </summary>
    Private Function GetSessionStatus(aDoc As HtmlDocument) As eTrackStatus
        Return eTrackStatus.None
    End Function

    ''' <summary>
    ''' Builds a closed loop of sectors of length 1000: the first runs from the last index to 0,
    ''' each later one from i-1 to i. For 3 sectors: S1 2 to 0, S2 0 to 1, S3 1 to 2, on a track of
    ''' length 1000.
    ''' </summary>
    Protected Overridable Function CreateDefaultSectorTrack() As AdvTrackInformationMessage
        Dim mySectorList As New List(Of SectorInfo)

        For i As Integer = 0 To myNumberOfSectors - 1
            If i = 0 Then
                Dim nextSectorInfo As New SectorInfo("S1", myNumberOfSectors - 1, 0, 1000, False, True)
                mySectorList.Add(nextSectorInfo)
            Else
                Dim nextSectorInfo As New SectorInfo("S" & (i + 1).ToString, (i - 1).ToString, i.ToString, 1000, False, True)
                mySectorList.Add(nextSectorInfo)
            End If
        Next

        Return New AdvTrackInformationMessage(mySectorList, New List(Of SectorInfo), New List(Of SectorInfo), New List(Of SpeedTrapInfo), New List(Of SectorInfo), "Default ValraVia Track", 1000, 1, "1", False)
    End Function

    ''' <summary>
    ''' Builds the loop from a named list: the first sector runs from the last index to 0, the rest
    ''' from i-1 to i, with the two flags False/True on the first, True/False on the last and
    ''' False/False between. For 4 sectors the track length is 4 × 1000 = 4000.
    ''' </summary>
    Protected Overridable Function CreateDefaultMultiSectorTrack(aList As List(Of HTMLScrapeSector)) As AdvTrackInformationMessage
        Dim mySectorList As New List(Of SectorInfo)

        For i As Integer = 0 To aList.Count - 1
            If i = 0 Then
                Dim nextSectorInfo As New SectorInfo(aList(i).SectorName, aList.Count - 1, i, 1000, False, True)
                mySectorList.Add(nextSectorInfo)
            ElseIf i = aList.Count - 1 Then
                Dim nextSectorInfo As New SectorInfo(aList(i).SectorName, i - 1, i, 1000, True, False)
                mySectorList.Add(nextSectorInfo)
            Else
                Dim nextSectorInfo As New SectorInfo(aList(i).SectorName, i - 1, i, 1000, False, False)
                mySectorList.Add(nextSectorInfo)
            End If
        Next

        Return New AdvTrackInformationMessage(mySectorList, New List(Of SectorInfo), New List(Of SectorInfo), New List(Of SpeedTrapInfo), New List(Of SectorInfo), "Multi Sector Brazil Track", mySectorList.Count * 1000, 10, mySectorList.Count, False)
    End Function

    ''' <summary>
    ''' No messages at start-up; session, track and cars are all announced from the first page.
    ''' </summary>
    Public Function GetInitializationMessages() As BaseTimingMessage() Implements IMessageParser.GetInitializationMessages
        Return Nothing
    End Function

    Private Function GetInitializationMessagesOBS() As BaseTimingMessage()
        Return Nothing
    End Function

End Class
