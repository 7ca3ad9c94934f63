Imports BrivoVik.Core.Definitions.Communication
Imports GalveZa.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.Enums
Imports BeldeVel.Core.NETStandard.Logging
Imports BeldeVel.Core.NETStandard.Helpers
Imports HtmlAgilityPack


<TSMessageParser("{1210A8E9-A9E1-4F6A-B7EA-CB3766201978}", "SportResult.com HTML Scraping", "1.0.0", HTMLRequiresIFrameRead:=True)>
Public Class SportResultHTMLScrapeInterface
    Implements IHTMLScrapeTSMessageParser
    Implements ISetSessionStartTimeMessageParser

    Private Shared logger As ExtendedLogger = CType(NLog.LogManager.GetCurrentClassLogger(GetType(ExtendedLogger)), ExtendedLogger)

    Private Enum ScoreboardMode
        Timed = 0
        Race = 1
    End Enum

    ''' <summary>
    ''' Shared, so every instance of this parser uses one time datum, and a session change seen
    ''' by any instance resets it for all of them.
    ''' </summary>
    Public Shared Property SessionTimeDatum_RealTime As Date = Date.Now
    Public Shared Property SessionTimeDatum_SessionTime As Double = 0.0

    Protected myListOfCars As New List(Of HTMLScrapeCar)
    Private myCurrentSessionName As String = ""
    Private myTableInitialized As Boolean = False
    Private myKnownClasses As New HashSet(Of String)

    Private carNumberIndex As Integer = -1
    Private carClassIndex As Integer = -1
    Private teamDriverIndex As Integer = -1
    Private bestLapIndex As Integer = -1
    Private lastLapGapIndex As Integer = -1
    Private lapNumberIndex As Integer = -1
    Private pitStopIndex As Integer = -1
    Private s1Index As Integer = -1
    Private s2Index As Integer = -1
    Private s3Index As Integer = -1
    Private myTrackMessageSent As Boolean = False

    Private mySentRaceControlMessages As New HashSet(Of String)

    Protected Function GetCarByID(anID As String) As HTMLScrapeCar
        For Each aCar In myListOfCars
            If aCar.ID = anID Then
                Return aCar
            End If
        Next
        Return Nothing
    End Function

#Region "IHTMLScrapeTSMessageParser"

    ''' <summary>
    ''' Returns Nothing, not an empty array, when the page is empty or parsing throws. Errors in
    ''' a single row or in race control are caught further in and never reach this handler.
    ''' </summary>
    Public Function ProcessHTMLPage(aPageHTMl As String) As BaseTimingMessage() Implements IHTMLScrapeTSMessageParser.ProcessHTMLPage
        If aPageHTMl <> "" Then
            Dim doc As New HtmlDocument()
            doc.LoadHtml(aPageHTMl)

            Try
                Return ProcessHTMLDoc(doc)
            Catch ex As Exception
                logger.Error(ex, "{44FE135A-D313-41A7-B6F2-FEEC34B3D9A9}", "Error parsing HTML document")
            End Try
        End If
        Return Nothing
    End Function

    Private Function ProcessHTMLDoc(aDoc As HtmlDocument) As BaseTimingMessage()
        Dim outMsgs As New List(Of BaseTimingMessage)()
        ' Seconds elapsed since the datum, plus the session time held at the datum. For
        ' example, a datum set 90 s ago with a session time of 0.0 gives 90.0.
        Dim sessionTime As Double = (Date.Now - SessionTimeDatum_RealTime).TotalSeconds + SessionTimeDatum_SessionTime

        ' Try to add a new SessionInfoMessage
        Dim newSessionInfoString As String = Nothing
        Try
            ' Absolute path into the page layout. If it finds nothing, newSessionInfoString
            ' stays Nothing and the page yields no messages at all.
            Dim nodes As HtmlNodeCollection = aDoc.DocumentNode.SelectNodes("/body/div/div/div/div/div[2]/div[1]/div[1]/div")
            If nodes IsNot Nothing AndAlso nodes.Count > 0 Then
                newSessionInfoString = nodes(0).InnerText
            End If
        Catch ex As Exception
        End Try

        Dim sessionInfoChanged As Boolean = False
        Dim mySessionType As eSessionType = eSessionType.Practice
        ' A new session name clears all per-session state. The column indices must go back to
        ' -1, because the header loop only sets the columns it finds, and a missing column
        ' would otherwise keep its position from the old table.
        If newSessionInfoString IsNot Nothing AndAlso newSessionInfoString <> "" AndAlso newSessionInfoString <> myCurrentSessionName Then
            SessionTimeDatum_RealTime = Date.Now
            SessionTimeDatum_SessionTime = 0.0

            myTrackMessageSent = False
            mySentRaceControlMessages.Clear()

            carNumberIndex = -1
            carClassIndex = -1
            teamDriverIndex = -1
            bestLapIndex = -1
            lastLapGapIndex = -1
            lapNumberIndex = -1
            pitStopIndex = -1
            s1Index = -1
            s2Index = -1
            s3Index = -1

            myCurrentSessionName = newSessionInfoString
            ' Only a name containing "race" (any case) makes the session a race; every other
            ' name is sent as Practice.
            If myCurrentSessionName.ToLower.Contains("race") Then mySessionType = eSessionType.Race
            myListOfCars.Clear()
            myKnownClasses.Clear()
            outMsgs.Add(New SessionInfoMessage(myCurrentSessionName, myCurrentSessionName, mySessionType, Me, Date.Now))
            sessionInfoChanged = True
        End If

        ' outMsgs is always empty here, because a session change requires a non-Nothing name.
        ' The caller therefore gets an empty array.
        If newSessionInfoString Is Nothing Then
            Return outMsgs.ToArray()
        End If

        Dim nodesHeader As HtmlNodeCollection = aDoc.DocumentNode.SelectNodes("/body/div/div/div/div/div[2]/div[4]/table/thead/tr")
        If nodesHeader IsNot Nothing AndAlso nodesHeader.Nodes IsNot Nothing Then
            'Get relevant column names:

            For colNo As Integer = 0 To nodesHeader.Nodes.Count - 1
                ' Counts every child node of the header row, including text nodes. Each row is
                ' read by the same positions through ChildNodes, so header and rows must share
                ' the same node layout.
                Dim colName As String = nodesHeader.Nodes.ElementAtOrDefault(colNo).InnerText.ToLower()
                If colName <> "" Then
                    Select Case colName
                        Case "car" : carNumberIndex = colNo
                        Case "class" : carClassIndex = colNo
                        Case "driver / team" : teamDriverIndex = colNo
                        Case "best lap" : bestLapIndex = colNo
                        Case "lap timegap" : lastLapGapIndex = colNo
                        Case "lap" : lapNumberIndex = colNo 'This seems to be the lap number the last message was generated on?
                        Case "pit stops" : pitStopIndex = colNo
                        Case "s1" : s1Index = colNo
                        Case "s2" : s2Index = colNo
                        Case "s3" : s3Index = colNo
                    End Select
                End If
            Next
            'Create initialization messages if required:
            If sessionInfoChanged OrElse Not myTableInitialized Then
                ' When a track was already sent outside a session change, a session with a
                ' random name is emitted and then the current session again, before the new
                ' track message.
                If Not sessionInfoChanged AndAlso myTrackMessageSent Then
                    outMsgs.Add(New SessionInfoMessage(Guid.NewGuid.ToString, Guid.NewGuid.ToString, mySessionType, Me, Date.Now))
                    outMsgs.Add(New SessionInfoMessage(myCurrentSessionName, myCurrentSessionName, mySessionType, Me, Date.Now))
                End If
                ' The 3-sector layout needs all three sector columns. With any one missing, a
                ' single-sector track is sent and sector cells are never read.
                If s1Index >= 0 AndAlso s2Index >= 0 AndAlso s3Index >= 0 Then
                    outMsgs.Add(CreateDefault3SectorTrack())
                    myTrackMessageSent = True
                Else
                    outMsgs.Add(CreateDefault1SectorTrack())
                    myTrackMessageSent = True
                End If
            End If
            myTableInitialized = True

            ' One heartbeat per parsed page carries the current session time. Track status is
            ' always Unknown.
            outMsgs.Add(New HeartbeatMessage(eTrackStatus.Unknown, -1, -1.0, sessionTime, -1.0))

            'Loop through each row in the table and process the data as required (Re-loop if required)
            Dim nodesTable As HtmlNodeCollection = aDoc.DocumentNode.SelectNodes("/body/div/div/div/div/div[2]/div[4]/table/tbody")
            If nodesTable IsNot Nothing AndAlso nodesTable.Nodes.Count > 0 Then
                For Each tRow As HtmlNode In nodesTable.Nodes
                    ' A failure inside one row is logged and the loop moves on to the next
                    ' row. Messages already added for the failing row stay in the output.
                    Try
                        'Get relevant data form each row
                        Dim carNumber As String = ""
                        Dim carClass As String = "Unknown"
                        ' Make is not read from the page. This fixed value is passed for every
                        ' car.
                        Dim carMake As String = "%^&*&^%"
                        Dim teamName As String = ""
                        Dim driverName As String = ""
                        Dim lastLapTime As Double = -1
                        Dim bestLaptime As Double = -1
                        Dim boxNow As Integer = -1
                        Dim s1 As Double = -1
                        Dim s2 As Double = -1
                        Dim s3 As Double = -1
                        Dim bIsInPits As Boolean = False

                        Dim lastCompletedLapNumber As Integer = -1

                        If carNumberIndex >= 0 AndAlso carNumberIndex < tRow.ChildNodes.Count Then
                            carNumber = tRow.ChildNodes.Item(carNumberIndex).InnerText
                        End If

                        ' Whitespace text nodes between rows have no child cells, so their car
                        ' number stays "" and they are skipped here.
                        If carNumber <> "" Then
                            Dim myCar As HTMLScrapeCar = GetCarByID(carNumber)

                            ' Both statements after Then belong to the single-line If.
                            ' "Unknown" is therefore only substituted when the class column
                            ' exists but is empty.
                            If carClassIndex >= 0 AndAlso carClassIndex < tRow.ChildNodes.Count Then carClass = tRow.ChildNodes.Item(carClassIndex).InnerText : If carClass = "" Then carClass = "Unknown"
                            If teamDriverIndex >= 0 AndAlso teamDriverIndex < tRow.ChildNodes.Count Then
                                Dim aCompileNode As HtmlNode = tRow.ChildNodes.Item(teamDriverIndex)
                                Dim driverNode As HtmlNode = aCompileNode.SelectSingleNode(".//span[contains(@class, 'font-normal_bold') and contains(@class, 'leading-none')]")
                                ' A missing span yields the literal "Unknown", which is then
                                ' sent as a driver name like any other.
                                driverName = If(driverNode IsNot Nothing, driverNode.InnerText.Trim, "Unknown")
                                Dim teamNode As HtmlNode = aCompileNode.SelectSingleNode(".//span[contains(@class, 'text-xs') and contains(@class, 'first:text-sm')]")
                                teamName = If(teamNode IsNot Nothing, teamNode.InnerText.Trim, "Unknown")
                            End If
                            If lastLapGapIndex >= 0 AndAlso lastLapGapIndex < tRow.ChildNodes.Count Then
                                Dim lapTimeGapNode As HtmlNode = tRow.ChildNodes.Item(lastLapGapIndex)
                                If lapTimeGapNode.ChildNodes.Count > 0 Then
                                    'Get lap time
                                    Dim lapTimeNode As HtmlNode = lapTimeGapNode.SelectSingleNode(".//span[1]")
                                    If lapTimeNode IsNot Nothing Then
                                        Dim lapTime As String = lapTimeNode.InnerText
                                        If lapTime <> "" Then
                                            lastLapTime = LapTimeStrings.ConvertTimeStringToDouble(lapTime)
                                        End If
                                    End If
                                End If
                            End If
                            ' Lap number is only read for a car already in the list. A car's
                            ' first row never produces a lap count update.
                            If lapNumberIndex >= 0 AndAlso lapNumberIndex < tRow.ChildNodes.Count AndAlso myCar IsNot Nothing Then
                                Dim lapNumberString As String = tRow.ChildNodes.Item(lapNumberIndex).InnerText
                                If lapNumberString <> "" Then
                                    ' A failed parse sets the value to 0, which the > 0 check
                                    ' later suppresses.
                                    Integer.TryParse(lapNumberString, lastCompletedLapNumber)
                                End If
                            End If
                            If bestLapIndex >= 0 AndAlso bestLapIndex < tRow.ChildNodes.Count Then
                                Dim bestLapNode As HtmlNode = tRow.ChildNodes.Item(bestLapIndex)
                                If bestLapNode.ChildNodes.Count > 0 Then
                                    Dim lapTimeNode As HtmlNode = bestLapNode.SelectSingleNode(".//span[1]")
                                    ' The best-lap cell needs both spans. The first holds the
                                    ' time and the second an integer stored in boxNow.
                                    Dim lapTimeNodeNumber As HtmlNode = bestLapNode.SelectSingleNode(".//span[2]")
                                    If lapTimeNode IsNot Nothing AndAlso lapTimeNodeNumber IsNot Nothing Then
                                        Dim lapTime As String = lapTimeNode.InnerText
                                        Dim lapTimeNumberString As String = lapTimeNodeNumber.InnerText
                                        If lapTime <> "" Then
                                            bestLaptime = LapTimeStrings.ConvertTimeStringToDouble(lapTime)
                                        End If
                                        If lapTimeNumberString <> "" Then
                                            ' A failed parse sets boxNow to 0 rather than
                                            ' leaving -1, so the best-lap update is still sent
                                            ' with 0.
                                            Integer.TryParse(lapTimeNumberString, boxNow)
                                        End If
                                    End If
                                End If
                            End If

                            If s1Index >= 0 AndAlso s2Index >= 0 AndAlso s3Index >= 0 Then
                                Dim sectorTimeString As String = ""
                                If s1Index < tRow.ChildNodes.Count Then
                                    sectorTimeString = tRow.ChildNodes.Item(s1Index).InnerText
                                    If sectorTimeString <> "" Then
                                        s1 = LapTimeStrings.ConvertTimeStringToDouble(sectorTimeString)
                                    End If
                                End If
                                If s2Index < tRow.ChildNodes.Count Then
                                    sectorTimeString = tRow.ChildNodes.Item(s2Index).InnerText
                                    If sectorTimeString <> "" Then
                                        s2 = LapTimeStrings.ConvertTimeStringToDouble(sectorTimeString)
                                    End If
                                End If
                                If s3Index < tRow.ChildNodes.Count Then
                                    sectorTimeString = tRow.ChildNodes.Item(s3Index).InnerText
                                    If sectorTimeString <> "" Then
                                        s3 = LapTimeStrings.ConvertTimeStringToDouble(sectorTimeString)
                                    End If
                                End If
                            End If

                            ' Pit state comes only from a "pit-in" CSS class on the pit stops
                            ' cell. Without that class the car counts as out of the pits.
                            If pitStopIndex >= 0 AndAlso pitStopIndex < tRow.ChildNodes.Count AndAlso tRow.ChildNodes.Item(pitStopIndex).GetAttributeValue("class", "").Contains("pit-in") Then bIsInPits = True

                            ' Each class is announced once per session; the set is cleared on
                            ' a session change.
                            If Not carClass = "" AndAlso carClass <> "Unknown" AndAlso Not myKnownClasses.Contains(carClass) Then
                                outMsgs.Add(New ClassInformationMessage(carClass, carClass))
                                myKnownClasses.Add(carClass)
                            End If

                            'Create messages based on new information
                            Dim bHasDriverChanged As Boolean = False

                            'If we've not heard from this car before, add it to the list and send a CompetitorMessage
                            If myCar Is Nothing Then
                                myCar = New HTMLScrapeCar(carNumber, carMake, teamName)
                                ' Always three sectors, even with a single-sector track,
                                ' because LastSectorTimes is indexed 0 to 2 below.
                                myCar.UpdateNumberOfSectors(3)
                                myListOfCars.Add(myCar)
                                ' The competitor carries the class from its first row. A later
                                ' class change is only resent if the team text changes too.
                                outMsgs.Add(New CompetitorMessage(myCar.ID, myCar.ID, 0, eTeamCategory.EntrySportsCar, carClass, teamName, carMake))
                                bHasDriverChanged = True
                            ElseIf carMake <> myCar.CarMake OrElse teamName <> myCar.Team Then
                                myCar.CarMake = carMake
                                myCar.Team = teamName
                                outMsgs.Add(New CompetitorMessage(myCar.ID, myCar.ID, 0, eTeamCategory.EntrySportsCar, carClass, teamName, carMake))
                            End If
                            If driverName <> "" AndAlso driverName <> myCar.DriverName Then
                                myCar.DriverName = driverName
                                outMsgs.Add(New DriverMessage("", driverName, myCar.ID, True))
                            End If

                            ' A crossing is sent only when a positive time differs from the
                            ' stored one. A blank cell (-1) clears the stored value, so the
                            ' same time appearing again is sent again. A time of exactly 0
                            ' leaves the stored value untouched.
                            If s1 > 0 Then
                                If myCar.LastSectorTimes(0) <> s1 Then
                                    myCar.LastSectorTimes(0) = s1
                                    outMsgs.Add(New AdvSectorTimeLineCrossing(myCar.ID, "1", -1, s1, False, sessionTime, False))
                                End If
                            ElseIf s1 < 0 Then
                                myCar.LastSectorTimes(0) = -1
                            End If
                            If s2 > 0 Then
                                If myCar.LastSectorTimes(1) <> s2 Then
                                    myCar.LastSectorTimes(1) = s2
                                    outMsgs.Add(New AdvSectorTimeLineCrossing(myCar.ID, "2", -1, s2, False, sessionTime, False))
                                End If
                            ElseIf s2 < 0 Then
                                myCar.LastSectorTimes(1) = -1
                            End If
                            If s3 > 0 Then
                                If myCar.LastSectorTimes(2) <> s3 Then
                                    myCar.LastSectorTimes(2) = s3
                                    outMsgs.Add(New AdvSectorTimeLineCrossing(myCar.ID, "3", -1, s3, True, sessionTime, False))
                                End If
                            ElseIf s3 < 0 Then
                                myCar.LastSectorTimes(2) = -1
                            End If

                            ' Pit entry and exit are sent only on a change from the stored
                            ' state, so a car sitting in the pits yields one PitInMessage.
                            If bIsInPits AndAlso Not myCar.IsInPits Then
                                outMsgs.Add(New PitInMessage(myCar.ID, sessionTime, -1))
                                myCar.IsInPits = True
                            End If
                            If Not bIsInPits AndAlso myCar.IsInPits Then
                                outMsgs.Add(New PitOutMessage(myCar.ID, sessionTime, -1, -1))
                                myCar.IsInPits = False
                            End If

                            Dim bHasNewLapTime As Boolean = False
                            ' Change detection is by value. A new lap with exactly the same
                            ' time as the previous lap is not reported.
                            If lastLapTime > 0 AndAlso myCar.LastLapTime <> lastLapTime Then
                                myCar.LastLapTime = lastLapTime
                                outMsgs.Add(New BasicTimeCrossingMessage(myCar.ID, lastLapTime, sessionTime, False, False))
                                bHasNewLapTime = True
                            End If
                            If Not bHasNewLapTime Then
                                ' Result updates are held back while a new lap time was just
                                ' sent. They go out for a new car, for a car not yet updated,
                                ' or when more than one minute has passed since the last
                                ' update.
                                If bHasDriverChanged OrElse (Date.Now - myCar.LastResultsUpdate).TotalMinutes > 1 OrElse Not myCar.ResultUpdated Then
                                    myCar.LastResultsUpdate = (Date.Now)
                                    myCar.ResultUpdated = True
                                    If lastCompletedLapNumber <> -1 Then
                                        'The lap numbers reported by tsw are reporting the lap that the time/sector are based on, not completed, so export one lower
                                        If Not lastLapTime > 0.0 OrElse Not s3 > 0.0 Then
                                            ' The lap number is kept when both lap time and S3
                                            ' are positive. It is reduced by one when both are
                                            ' missing. It is dropped when only one of them is
                                            ' present, or when either is exactly 0. For example,
                                            ' lap 12 with blank lap time and blank S3 sends 11;
                                            ' lap 12 with a lap time but blank S3 sends nothing.
                                            If lastLapTime < 0.0 AndAlso s3 < 0.0 Then
                                                lastCompletedLapNumber -= 1
                                            Else
                                                lastCompletedLapNumber = -1
                                            End If
                                        End If
                                        If lastCompletedLapNumber > 0 Then
                                            outMsgs.Add(New LaptimeResultsUpdateMessage(myCar.ID, lastCompletedLapNumber, -1.0, -1.0, -1, -1.0))
                                        End If
                                    End If
                                    ' Both best time and boxNow must have been read, or no
                                    ' best-lap update is sent.
                                    If bestLaptime <> -1 AndAlso boxNow <> -1 Then
                                        outMsgs.Add(New LaptimeResultsUpdateMessage(myCar.ID, -1, -1.0, bestLaptime, boxNow, -1.0))
                                    End If
                                End If
                            End If
                        End If

                    Catch ex As Exception
                        logger.Error(ex, "{F4C7792A-10E9-43FC-8861-432C19147416}", "Error processing car in SportResult HTML scrape")
                    End Try
                Next
            End If

            Try
                ' Handle race control messages
                Dim nodesRaceControl As HtmlNodeCollection = aDoc.DocumentNode.SelectNodes("/body/div/div/div/div/div[2]/div[3]/div[2]")
                ' Race control entries are deduplicated by time text joined to message text.
                ' The set is cleared on a session change, so the same entry can be sent again
                ' in a new session.
                If nodesRaceControl IsNot Nothing AndAlso nodesRaceControl.Count > 0 Then
                    For Each raceControlNode As HtmlNode In nodesRaceControl
                        Dim timeNode As HtmlNode = raceControlNode.SelectSingleNode(".//span[1]")
                        Dim lapNode As HtmlNode = raceControlNode.SelectSingleNode(".//span[3]")

                        If timeNode IsNot Nothing AndAlso lapNode IsNot Nothing Then
                            Dim timeString As String = timeNode.InnerText.Trim()
                            Dim messageContent As String = lapNode.InnerText.Trim()

                            If timeString.Length > 0 AndAlso messageContent.Length > 0 AndAlso
                                Not mySentRaceControlMessages.Contains(timeString & messageContent) Then

                                mySentRaceControlMessages.Add(timeString & messageContent)

                                ' Stamped with the current session time, not the time shown on
                                ' the page.
                                outMsgs.Add(New GeneralRaceControlMessage(messageContent, sessionTime))
                            End If
                        End If
                    Next
                End If

            Catch ex As Exception
                logger.Error(ex, "{C7D1CFE1-2608-408F-AAB6-C3D54F6088F7}", "Error processing race control message in SportResult HTML scrape")
            End Try

        End If

        Return outMsgs.ToArray
    End Function

    Private Function GetSectorTimeFromSectorNode(aNode As HtmlNode) As Double
        Dim lapTimeNode As HtmlNode = aNode.SelectSingleNode(".//span[1]")
        Dim lapTimeNumberNode As HtmlNode = aNode.SelectSingleNode(".//span[2]")

        Dim sectorString As String = ""

        If lapTimeNode IsNot Nothing Then
            sectorString &= lapTimeNode.InnerText
        Else : Return -1.0
        End If
        If lapTimeNumberNode IsNot Nothing Then
            sectorString &= lapTimeNumberNode.InnerText
        End If

        If sectorString = "" Then
            Return -2.0
        Else
            Return LapTimeStrings.ConvertTimeStringToDouble(sectorString)
        End If
    End Function

    ''' <summary>
    ''' Three 1000-length sectors make the 3000 total. Each sector starts where the previous one
    ''' ends, with sector 3 closing the lap.
    ''' </summary>
    Protected Overridable Function CreateDefault3SectorTrack() As AdvTrackInformationMessage
        Dim s1 As New SectorInfo("S1", "3", "1", 1000, False, True)
        Dim s2 As New SectorInfo("S2", "1", "2", 1000, False, False)
        Dim s3 As New SectorInfo("S3", "2", "3", 1000, True, False)

        Dim sList As New List(Of SectorInfo)
        sList.Add(s1) : sList.Add(s2) : sList.Add(s3)
        Dim stList As New List(Of SectorInfo)
        Dim sEList As New List(Of SectorInfo)

        Dim ts1 As New SpeedTrapInfo("Speed1", 0)
        Dim stpList As New List(Of SpeedTrapInfo)

        Return New AdvTrackInformationMessage(sList, stList, sEList, stpList, New List(Of SectorInfo)(), "Default SportResult Track", 3000, 3, "3", False)
    End Function

    Protected Function CreateDefault1SectorTrack() As AdvTrackInformationMessage
        Dim s1 As New SectorInfo("S1", "1", "1", 1000, True, True)

        Dim sList As New List(Of SectorInfo)
        sList.Add(s1)
        Dim stList As New List(Of SectorInfo)
        Dim sEList As New List(Of SectorInfo)

        Dim ts1 As New SpeedTrapInfo("Speed1", 0)
        Dim stpList As New List(Of SpeedTrapInfo)

        Return New AdvTrackInformationMessage(sList, stList, sEList, stpList, New List(Of SectorInfo)(), "Default SportResult Track", 1000, 1, "1", False)
    End Function

    Public Function GetInitializationMessages() As BaseTimingMessage() Implements IMessageParser.GetInitializationMessages
        ' Nothing is provided up front. Session and track messages come from the first page
        ' parsed instead.
        Return Nothing
    End Function
#End Region

#Region "ISetSessionStartTimeMessageParser"

    ''' <summary>
    ''' Get the current session start time
    ''' </summary>
    Public Function GetSessionStartTime() As Date Implements ISetSessionStartTimeMessageParser.GetSessionStartTime
        Return SessionTimeDatum_RealTime
    End Function
    ''' <summary>
    ''' Force a new message to be sent with the specified start time
    ''' </summary>
    Public Sub UpdateSessionStartTime(aNewTime As Date) Implements ISetSessionStartTimeMessageParser.UpdateSessionStartTime
        ' Because the datum is shared, this shifts the session time of every instance. At the
        ' next page, session time is Now minus aNewTime plus SessionTimeDatum_SessionTime.
        SessionTimeDatum_RealTime = aNewTime
    End Sub
    ''' <summary>
    ''' Gets the date time format for the format the user will supply a new date time value in for UpdateSessionStartTime
    ''' </summary>
    Public Function GetDateTimeFormatForUser() As String Implements ISetSessionStartTimeMessageParser.GetDateTimeFormatForUser
        ' Day before month, with a 24-hour clock.
        Return "dd/MM/yyyy HH:mm:ss"
    End Function

#End Region

End Class
