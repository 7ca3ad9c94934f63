' Turns one scraped HTML timing page at a time into the timing messages this program consumes, and
' keeps enough state between pages to send only what changed. ProcessHTMLPage parses the raw text
' and hands the document to ProcessHTMLDoc. That method reads the session name, the session clock
' and the flag, then walks the standings table row by row. The session name, the known cars and
' classes, and the track-message flags live in fields and are reset when a new session name
' appears. An externally supplied session start time, set through UpdateSessionStartTime, changes
' the heartbeat time from the page's clock to seconds elapsed since that start.
Imports BeldeVel.Core.NETStandard
Imports BeldeVel.Core.NETStandard.Helpers
Imports BeldeVel.Core.NETStandard.Logging
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.Communication
Imports BrivoVik.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.Enums
Imports HtmlAgilityPack

''' <summary>
''' Registers this class as a message parser under a fixed identifier, display name and version, so
''' it can be picked by that identifier.
''' </summary>
<TSMessageParser("{10606616-35EB-42AA-90B8-7F3EE58E5B33}",
                 "ELMS HTML Scraping",
                 "1.0.0", True)>
Public Class ELMSHTMLScrapeInterface
    Implements IMessageParser, IHTMLScrapeTSMessageParser, ISetSessionStartTimeMessageParser

    Private Shared logger As ExtendedLogger = NLog.LogManager.GetCurrentClassLogger(GetType(ExtendedLogger))

    ''' <summary>
    ''' DateTime.MinValue means no start time has been supplied. Any other value makes every
    ''' heartbeat carry seconds elapsed since this time instead of the clock read from the page.
    ''' </summary>
    Private mySessionStartTime As DateTime = DateTime.MinValue

    ''' <summary>
    ''' Cars seen in the current session, matched by the car-number cell text. Their stored fields
    ''' are compared with each new page so that only changes produce messages. Cleared when a new
    ''' session name is detected.
    ''' </summary>
    Private myListOfCars As New List(Of HTMLScrapeCar)

    ''' <summary>
    ''' Starts empty, so the first non-empty session name read from a page always counts as a new
    ''' session.
    ''' </summary>
    Private myCurrentSessionName As String = ""

    Private Enum ScoreboardMode
        Timed
        Race
    End Enum

    ''' <summary>
    ''' Becomes True after the first page that yields a session name. While it is False, the track
    ''' description is sent even if the session is not new.
    ''' </summary>
    Private myTableInitialized As Boolean = False

    'Columns to track
    Private carNumberIndex As Integer = 1

    ''' <summary>
    ''' Zero-based positions in each table row's ChildNodes. Every read checks that the index is
    ''' non-negative and below the row's child count, so a missing column leaves that value at its
    ''' default.
    ''' </summary>
    Private statusIndex As Integer = 2
    Private carClassIndex As Integer = 3
    Private teamIndex As Integer = 4
    Private driverIndex As Integer = 5
    Private carMakeIndex As Integer = 6

    Private bestLapIndex As Integer = 11
    Private lastLapIndex As Integer = 10
    Private lapNumberIndex As Integer = 8
    ''' <summary>
    ''' While any of the three sector indexes is negative, the one-sector track is announced. All
    ''' three are set back to -1 on every new session.
    ''' </summary>
    Private s1Index As Integer = -1 'Not available
    Private s2Index As Integer = -1 'Not available
    Private s3Index As Integer = -1 'Not available

    ''' <summary>
    ''' Classes already announced in this session, so each ClassInformationMessage goes out once per
    ''' class per session.
    ''' </summary>
    Private myKnownClasses As New HashSet(Of String)

    Private myTrackMessageSent As Boolean = False

    ''' <summary>
    ''' Emptied together with the other per-session state whenever a new session name is seen.
    ''' </summary>
    Private mySentRaceControlMessages As New System.Collections.Generic.HashSet(Of String)

    Public Function GetInitializationMessages() As BaseTimingMessage() Implements IMessageParser.GetInitializationMessages
        'No messages are emitted by this class
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns DateTime.MinValue until a start time has been set.
    ''' </summary>
    Public Function GetSessionStartTime() As Date Implements ISetSessionStartTimeMessageParser.GetSessionStartTime
        Return mySessionStartTime
    End Function

    Public Sub UpdateSessionStartTime(aNewTime As Date) Implements ISetSessionStartTimeMessageParser.UpdateSessionStartTime
        mySessionStartTime = aNewTime
    End Sub

    ''' <summary>
    ''' Day-first format, with milliseconds, for entering the session start time.
    ''' </summary>
    Public Function GetDateTimeFormatForUser() As String Implements ISetSessionStartTimeMessageParser.GetDateTimeFormatForUser
        Return "dd/MM/yyyy HH:mm:ss.fff"
    End Function

    ''' <summary>
    ''' An empty input, or Nothing (VB compares Nothing equal to ""), returns Nothing without
    ''' parsing. Errors raised while processing the document are logged, and Nothing is returned
    ''' instead of a partial array.
    ''' </summary>
    Public Function ProcessHTMLPage(aPageHTMl As String) As BaseTimingMessage() Implements IHTMLScrapeTSMessageParser.ProcessHTMLPage
        If aPageHTMl <> "" Then
            Dim doc As New HtmlDocument()
            doc.LoadHtml(aPageHTMl)
            Dim msgList As List(Of BaseTimingMessage)

            Try
                msgList = ProcessHTMLDoc(doc)
            Catch ex As Exception
                logger.Error(ex, "{DAB7FCFF-BB72-49CC-8B36-C9A687E2707C}", "Error parsing HTML document")
                Return Nothing
            End Try

            Return msgList.ToArray()
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Message order in the result matters. It is any session change first, then the track layout,
    ''' then one heartbeat, then per-car class, competitor, driver, pit, lap and result messages. A
    ''' page without a readable session name returns an empty list, with no heartbeat and no car
    ''' data.
    ''' </summary>
    Protected Function ProcessHTMLDoc(aDoc As HtmlAgilityPack.HtmlDocument) As List(Of BaseTimingMessage)

        'RECOMMENDATIONS OR CHECKS FOR DEBUGGING:
        'Make sure Team is never the same as Class or Number: this causes competitor updates on every table update, which causes very bad performance issues.
        'Check verbose logging to see if the same updates are being sent every half a second or so. This could indicate the handling of the scoreboard mode.


        Dim returnList As New List(Of BaseTimingMessage)

        ' A value of -1 means not read from the page. It is passed unchanged into the heartbeat
        ' and into the pit messages' time.
        Dim sessionRemainingOrElapsedTime As Double = -1
        Dim sessionRemainingLapsOrDistance As Double = -1

        Dim sessionStatus As eTrackStatus = eTrackStatus.NotAvailable

        Dim newSessionName As String = Nothing
        Dim myScoreboardMode As eSessionType

        Try
            ' The heading text is split on "/": the part before it carries "Live on ..." and the
            ' part after it is the session name. For example, "Live on Circuit / Qualifying" gives
            ' "Qualifying". A heading without "/" throws on nameParts(1), which is caught and
            ' logged, so the name stays Nothing and the page is skipped.
            Dim statusNode As HtmlNodeCollection = aDoc.DocumentNode.SelectNodes("/body/div[1]/div[3]/div[1]/h1[1]")

            'Get the session name
            If statusNode IsNot Nothing AndAlso statusNode.Count > 0 Then

                'Get the text parts:
                Dim nameParts() As String = statusNode(0).InnerText.Split("/")

                'Get the live on part
                Dim liveOnPart As String = nameParts(0).Trim().Replace("Live on", "").Trim()

                'Get the name part
                newSessionName = nameParts(1).Trim()
            End If

        Catch ex As Exception
            logger.Error(ex, "{BC7248B8-47D2-48B2-B590-657026DC0A64}", "Error processing Session Name in ELMS HTML scrape")
        End Try

        Dim newSessionDetected As Boolean = False

        'Assume the session starts in timed mode
        myScoreboardMode = eSessionType.Timed

        ' A new session starts only on a non-empty name that differs from the stored one.
        ' Re-reading the same name on later pages changes nothing here.
        If newSessionName IsNot Nothing AndAlso newSessionName <> "" AndAlso
               newSessionName <> myCurrentSessionName Then

            ' Resets all per-session state before announcing the session, so cars and classes from
            ' the previous session are announced again from scratch.
            Me.myTrackMessageSent = False
            mySentRaceControlMessages.Clear()

            s1Index = -1
            s2Index = -1
            s3Index = -1

            myCurrentSessionName = newSessionName
            ' The mode is Race only when the new name contains "race" in any letter case. On every
            ' other call it stays at the Timed default set above.
            If myCurrentSessionName.ToLower().Contains("race") Then
                myScoreboardMode = eSessionType.Race
            End If

            myListOfCars.Clear()
            myKnownClasses.Clear()

            returnList.Add(New SessionInfoMessage(myCurrentSessionName, myCurrentSessionName, myScoreboardMode, Me, Date.Now))

            newSessionDetected = True
        End If

        Dim scoreboardStatus As HtmlNodeCollection

        ' Without a session name the page is treated as unusable and nothing else is read.
        If newSessionName IsNot Nothing Then

            Try
                'Get the session status
                scoreboardStatus = aDoc.DocumentNode.SelectNodes("/body/div[1]/div[3]/div[1]/div[2]/div[2]/div[1]/div[1]")
                If scoreboardStatus IsNot Nothing Then
                    ' A supplied start time takes priority over the page clock. In that case the
                    ' page's time node is never parsed, although laps remaining and the flag still
                    ' are.
                    If mySessionStartTime <> DateTime.MinValue Then
                        'This is a race format, use the start time to calculate an elapsed time instead
                        sessionRemainingOrElapsedTime = (Date.Now - mySessionStartTime).TotalSeconds

                    ElseIf scoreboardStatus.Nodes().Count() > 1 Then
                        Dim timeNode As HtmlNode = scoreboardStatus.Nodes().ElementAtOrDefault(1)
                        If timeNode.ChildNodes.Count > 3 Then
                            Dim timeStr = timeNode.ChildNodes(3).InnerText.Trim()
                            timeStr = timeStr.Replace(" ", "").Trim()
                            ' A "-" in the cell means no value is shown, so the -1 default is
                            ' kept.
                            If timeStr <> "-" Then
                                sessionRemainingOrElapsedTime = LapTimeStrings.ConvertTimeStringToDouble(timeStr)
                            End If
                        End If
                    End If

                    ' The laps or distance cell uses the same time-string converter as the clock.
                    If scoreboardStatus.Nodes().Count() > 3 Then
                        Dim timeNode As HtmlNode = scoreboardStatus.Nodes().ElementAtOrDefault(3)
                        If timeNode.ChildNodes.Count > 3 Then
                            Dim timeStr = timeNode.ChildNodes(3).InnerText.Trim()
                            timeStr = timeStr.Replace(" ", "").Trim()
                            If timeStr <> "-" Then
                                sessionRemainingLapsOrDistance = LapTimeStrings.ConvertTimeStringToDouble(timeStr)
                            End If
                        End If
                    End If


                    If scoreboardStatus.Nodes().Count() > 5 Then
                        Dim statusNode As HtmlNode = scoreboardStatus.Nodes().ElementAtOrDefault(5)
                        If statusNode.ChildNodes.Count > 0 Then
                            Dim statusStr = statusNode.ChildNodes(0).InnerText.ToLower()

                            ' Only text containing "green" or "yellow" sets a flag, and "green" is
                            ' checked first. Any other text leaves NotAvailable.
                            If statusStr.Contains("green") Then
                                sessionStatus = eTrackStatus.GreenFlag
                            ElseIf statusStr.Contains("yellow") Then
                                sessionStatus = eTrackStatus.YellowFlag
                            End If
                        End If
                    End If

                End If
            Catch ex As Exception
                logger.Error(ex, "{D2CD80D8-2D52-4DA7-90E8-845483AE6D3C}", "Error processing Session Status in ELMS HTML scrape")
            End Try

        Else
            Return returnList
        End If

        ' The track layout is sent on a new session and on the very first page. Both branches set
        ' myTrackMessageSent.
        If newSessionDetected OrElse (Not myTableInitialized) Then

            ' When re-initializing an already announced session, a session with a random name is
            ' announced first and then the real one. This makes downstream consumers see a session
            ' change and reset before the track layout arrives.
            If Not newSessionDetected AndAlso myTrackMessageSent Then
                'This session isn't new... make everything reinitialize
                returnList.Add(New SessionInfoMessage(Guid.NewGuid().ToString(), Guid.NewGuid().ToString(), myScoreboardMode, Me, Date.Now))
                returnList.Add(New SessionInfoMessage(myCurrentSessionName, myCurrentSessionName, myScoreboardMode, Me, Date.Now))
            End If

            'Determine sectors
            If (s1Index >= 0 AndAlso s2Index >= 0 AndAlso s3Index >= 0) Then
                returnList.Add(CreateDefault3SectorTrack())
                myTrackMessageSent = True
            Else
                returnList.Add(CreateDefault1SectorTrack())
                myTrackMessageSent = True
            End If

        End If

        myTableInitialized = True

        ' One heartbeat per usable page carries the flag, laps or distance remaining, and the
        ' remaining or elapsed time.
        returnList.Add(New HeartbeatMessage(sessionStatus, -1, sessionRemainingLapsOrDistance, sessionRemainingOrElapsedTime, -1))

        'Get the current standing
        Dim currentStanding As HtmlNodeCollection = aDoc.DocumentNode.SelectNodes("/body/div[1]/div[3]/div[1]/div[3]/div[1]/div[4]/div[1]/table[1]/tbody[1]")

        If currentStanding IsNot Nothing AndAlso currentStanding.Nodes().Count() > 0 Then

            For Each participantNode As HtmlNode In currentStanding.Nodes()
                Try
                    Dim carNumber As String

                    Dim carMatch As HTMLScrapeCar = Nothing

                    carNumber = ""
                    If carNumberIndex >= 0 AndAlso carNumberIndex < participantNode.ChildNodes.Count Then
                        carNumber = participantNode.ChildNodes(carNumberIndex).InnerText
                    End If

                    If carNumber <> "" Then

                        ' Cars are matched on the exact car-number text, untrimmed.
                        carMatch = myListOfCars.FirstOrDefault(Function(x) x.ID = carNumber)

                        ' A missing or blank class becomes "Unknown", and no class message is ever
                        ' sent for "Unknown".
                        Dim carClass As String = "Unknown"
                        If carClassIndex >= 0 AndAlso carClassIndex < participantNode.ChildNodes.Count Then
                            carClass = participantNode.ChildNodes(carClassIndex).InnerText.Trim()
                            If carClass = "" Then
                                carClass = "Unknown"
                            End If
                        End If

                        Dim teamName As String = ""
                        If teamIndex >= 0 AndAlso teamIndex < participantNode.ChildNodes.Count Then

                            Dim teamNode As HtmlNode = participantNode.ChildNodes(teamIndex)
                            If teamNode.ChildNodes.Count > 0 Then
                                teamName = teamNode.InnerText.Trim()
                            End If
                        End If

                        Dim driverName As String = ""
                        If driverIndex >= 0 AndAlso driverIndex < participantNode.ChildNodes.Count Then

                            Dim teamNode As HtmlNode = participantNode.ChildNodes(driverIndex)
                            If teamNode.ChildNodes.Count > 0 Then
                                driverName = teamNode.InnerText.Trim()
                            End If
                        End If

                        Dim carMake As String = "%^&*&^%"
                        If carMakeIndex >= 0 AndAlso carMakeIndex < participantNode.ChildNodes.Count Then

                            Dim teamNode As HtmlNode = participantNode.ChildNodes(carMakeIndex)
                            If teamNode.ChildNodes.Count > 0 Then
                                carMake = teamNode.InnerText.Trim()
                            End If
                        End If

                        Dim lastLapTime As Double = -1
                        If lastLapIndex >= 0 AndAlso lastLapIndex < participantNode.ChildNodes.Count Then

                            Dim tmpStr As String = participantNode.ChildNodes(lastLapIndex).InnerText
                            If tmpStr <> "" Then
                                lastLapTime = LapTimeStrings.ConvertTimeStringToDouble(tmpStr)
                            End If
                        End If

                        Dim lastLapNumber As Integer = -1
                        ' The lap count is read only for cars already known. On a car's first row
                        ' it stays -1, so no lap-count result is sent for that row.
                        If lapNumberIndex >= 0 AndAlso lapNumberIndex < participantNode.ChildNodes.Count AndAlso carMatch IsNot Nothing Then

                            Dim tmpStr As String = participantNode.ChildNodes(lapNumberIndex).InnerText
                            If tmpStr <> "" Then
                                Integer.TryParse(tmpStr, lastLapNumber)
                            End If
                        End If

                        Dim bestLapTime As Double = -1
                        Dim bestLapNumber As Integer = -1
                        If bestLapIndex >= 0 AndAlso bestLapIndex < participantNode.ChildNodes.Count Then

                            Dim tmpStr As String = participantNode.ChildNodes(bestLapIndex).InnerText
                            If tmpStr <> "" Then
                                bestLapTime = LapTimeStrings.ConvertTimeStringToDouble(tmpStr)
                            End If
                        End If

                        If s1Index >= 0 AndAlso s2Index >= 0 AndAlso s3Index >= 0 Then
                            Dim sectorTimeStr As String = ""
                            If s1Index < participantNode.ChildNodes.Count Then
                                sectorTimeStr = participantNode.ChildNodes(s1Index).InnerText
                                Dim tmpVal As Double = -1
                                If sectorTimeStr <> "" Then
                                    tmpVal = LapTimeStrings.ConvertTimeStringToDouble(sectorTimeStr)
                                End If
                            End If
                            If s2Index < participantNode.ChildNodes.Count Then
                                sectorTimeStr = participantNode.ChildNodes(s2Index).InnerText
                                Dim tmpVal As Double = -1
                                If sectorTimeStr <> "" Then
                                    tmpVal = LapTimeStrings.ConvertTimeStringToDouble(sectorTimeStr)
                                End If
                            End If
                            If s3Index < participantNode.ChildNodes.Count Then
                                sectorTimeStr = participantNode.ChildNodes(s3Index).InnerText
                                Dim tmpVal As Double = -1
                                If sectorTimeStr <> "" Then
                                    tmpVal = LapTimeStrings.ConvertTimeStringToDouble(sectorTimeStr)
                                End If
                            End If
                        End If

                        ' A status cell reading exactly "stand", in any letter case, marks the car
                        ' as in the pits. Any other text, or a missing cell, means on track.
                        Dim newDetectedStatus As Boolean = False
                        If statusIndex >= 0 AndAlso statusIndex < participantNode.ChildNodes.Count AndAlso
                                    participantNode.ChildNodes(statusIndex).InnerText.ToLower() = "stand" Then
                            newDetectedStatus = True
                        End If

                        ' The class is announced before the competitor message that refers to it.
                        If carClass <> "" AndAlso carClass <> "Unknown" AndAlso Not myKnownClasses.Contains(carClass) Then
                            returnList.Add(New ClassInformationMessage(carClass, carClass))
                            myKnownClasses.Add(carClass)
                        End If

                        Dim competitorMessageSent As Boolean = False
                        ' A new car is announced once. A known car is re-announced only when its
                        ' make or team text changes, so cells that change on every refresh would
                        ' produce a competitor message each time.
                        If carMatch Is Nothing Then
                            carMatch = New HTMLScrapeCar(carNumber, carMake, teamName)
                            myListOfCars.Add(carMatch)
                            returnList.Add(New CompetitorMessage(carMatch.ID, carMatch.ID, 0, 11, carClass, teamName, carMake))
                            competitorMessageSent = True
                        ElseIf carMake <> carMatch.CarMake OrElse teamName <> carMatch.Team Then
                            carMatch.CarMake = carMake
                            carMatch.Team = teamName
                            returnList.Add(New CompetitorMessage(carMatch.ID, carMatch.ID, 0, 11, carClass, teamName, carMake))
                        End If

                        ' Reorders the name so that mixed-case parts come before all-uppercase
                        ' parts, then sends a driver message only if the result differs from the
                        ' stored name.
                        driverName = GetFlippedDriverName(driverName)
                        If driverName <> "" AndAlso driverName <> carMatch.DriverName Then

                            carMatch.DriverName = driverName
                            returnList.Add(New DriverMessage("", driverName, carMatch.ID, True))
                        End If

                        ' Pit entry and exit are sent only on a transition of the stored IsInPits
                        ' flag. A car staying in the pits produces one PitInMessage, not one per
                        ' page.
                        If newDetectedStatus AndAlso Not carMatch.IsInPits Then
                            returnList.Add(New PitInMessage(carMatch.ID, sessionRemainingOrElapsedTime, -1))
                            carMatch.IsInPits = True
                        End If

                        If Not newDetectedStatus AndAlso carMatch.IsInPits Then
                            returnList.Add(New PitOutMessage(carMatch.ID, sessionRemainingOrElapsedTime, -1, -1))
                            carMatch.IsInPits = False
                        End If

                        Dim lapMessageSent As Boolean = False

                        ' A new lap is recognized only when a positive last-lap time differs from
                        ' the stored one. Each recognized lap produces both a sector-style
                        ' crossing on sector "1" and a basic crossing.
                        If lastLapTime > 0 AndAlso carMatch.LastLapTime <> lastLapTime Then
                            carMatch.LastLapTime = lastLapTime

                            'Send the lap message
                            returnList.Add(New AdvSectorTimeLineCrossing(carMatch.ID, "1", -1, lastLapTime, True, sessionRemainingOrElapsedTime, False))
                            returnList.Add(New BasicTimeCrossingMessage(carMatch.ID, lastLapTime, sessionRemainingOrElapsedTime, False, False))

                            lapMessageSent = True
                        End If

                        'Send a result update if required
                        If Not lapMessageSent Then
                            If competitorMessageSent OrElse (Date.Now - carMatch.LastResultsUpdate).TotalMinutes > 1 OrElse
                                                Not carMatch.ResultUpdated Then
                                carMatch.LastResultsUpdate = Date.Now
                                carMatch.ResultUpdated = True

                                ' Only a positive lap count is sent.
                                If lastLapNumber <> -1 AndAlso lastLapNumber > 0 Then
                                    returnList.Add(New LaptimeResultsUpdateMessage(carMatch.ID, lastLapNumber, -1, -1, -1, -1))
                                End If

                                ' No column gives the best lap's number, so the time is sent with -1 (not known).
                                If bestLapTime <> -1 Then
                                    returnList.Add(New LaptimeResultsUpdateMessage(carMatch.ID, -1, -1, bestLapTime, bestLapNumber, -1))
                                End If

                            End If
                        End If

                    End If
                Catch ex As Exception
                    logger.Error(ex, "{18061218-3F4A-4E2A-ABAC-9658B272A21F}", "Error processing car in ELMS HTML scrape")
                End Try

            Next

        End If

        Return returnList

    End Function

    ''' <summary>
    ''' Splits on single spaces and moves every part whose upper-case form equals itself to the end.
    ''' For example, "SMITH John" becomes "John SMITH". Parts without letters, such as digits, count
    ''' as upper-case, and empty input returns "".
    ''' </summary>
    Private Function GetFlippedDriverName(aName As String) As String
        Dim splitName As String() = aName.Trim().Split(" ")
        Dim uppercaseNameParts As New List(Of String)
        Dim mixedcaseNameParts As New List(Of String)

        For Each p In splitName
            If (p.ToUpper().Trim() = p.Trim()) Then
                uppercaseNameParts.Add(p)
            Else
                mixedcaseNameParts.Add(p)
            End If
        Next

        Dim newName As String = ""
        For Each p In mixedcaseNameParts
            newName &= p & " "
        Next

        For Each p In uppercaseNameParts
            newName &= p & " "
        Next

        Return newName.Trim()
    End Function

    ''' <summary>
    ''' Joins the texts of the first and second span under the node, with nothing between them, and
    ''' converts the result. Returns -1 when there is no first span and -2 when the joined text is
    ''' empty.
    ''' </summary>
    Private Function GetSectorTimeFromSectorNode(aNode As HtmlNode) As Double

        Dim secondsNode As HtmlNode = aNode.SelectSingleNode(".//span[1]")
        Dim fractionNode As HtmlNode = aNode.SelectSingleNode(".//span[2]")

        Dim timeString As String = ""
        If secondsNode IsNot Nothing Then timeString &= secondsNode.InnerText Else Return -1
        If fractionNode IsNot Nothing Then timeString &= fractionNode.InnerText

        If timeString = "" Then Return -2

        Dim sectorTime As Double = LapTimeStrings.ConvertTimeStringToDouble(timeString)

        Return sectorTime
    End Function

    ''' <summary>
    ''' Describes a generic three-sector track. The three 1000-length sectors give the 3000 total
    ''' length passed with sector count 3.
    ''' </summary>
    Private Function CreateDefault3SectorTrack() As AdvTrackInformationMessage
        Dim sector1 As New SectorInfo("S1", "3", "1", 1000, False, True)
        Dim sector2 As New SectorInfo("S2", "1", "2", 1000, False, False)
        Dim sector3 As New SectorInfo("S3", "2", "3", 1000, True, False)

        Dim sectorList As New List(Of SectorInfo)
        sectorList.Add(sector1)
        sectorList.Add(sector2)
        sectorList.Add(sector3)

        Dim dummySectorList As New List(Of SectorInfo)

        Dim primarySectorList As New List(Of SectorInfo)

        Dim speedTrap1 As New SpeedTrapInfo("Speed1", 0)

        Dim speedTrapList As New List(Of SpeedTrapInfo)

        Return New AdvTrackInformationMessage(sectorList,
                                              dummySectorList,
                                              primarySectorList,
                                              speedTrapList,
                                              New List(Of SectorInfo),
                                              "Default ELMS HTML Track", 3000, 3, "3", False)
    End Function

    ''' <summary>
    ''' Describes a generic single-sector track with one 1000-length sector, matching the total
    ''' length and sector count passed to the message. Lap crossings on sector "1" refer to this
    ''' sector.
    ''' </summary>
    Private Function CreateDefault1SectorTrack() As AdvTrackInformationMessage
        Dim sector1 As New SectorInfo("S1", "1", "1", 1000, True, True)
        Dim sectorList As New List(Of SectorInfo)
        sectorList.Add(sector1)

        Dim dummySectorList As New List(Of SectorInfo)

        Dim primarySectorList As New List(Of SectorInfo)

        Dim speedTrap1 As New SpeedTrapInfo("Speed1", 0)

        Dim speedTrapList As New List(Of SpeedTrapInfo)

        Return New AdvTrackInformationMessage(sectorList,
                                              dummySectorList,
                                              primarySectorList,
                                              speedTrapList,
                                              New List(Of SectorInfo),
                                              "Default ELMS HTML Track", 1000, 1, "1", False)
    End Function

End Class
