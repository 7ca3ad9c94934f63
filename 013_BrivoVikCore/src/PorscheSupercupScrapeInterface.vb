' Turns scraped HTML from a Porsche Supercup live-timing page into timing messages, one page at a
' time. ProcessHTMLPage parses the text and hands it to ProcessHTMLDoc, which reads the session
' title, the session clock, the header row and then each driver row. Each car's last known values
' are cached in an HTMLScrapeCar, so repeated polls of an unchanged page produce only the
' heartbeat. A change of session title clears the per-session state and announces the session, its
' class and a default three-sector track before any car messages. All state lives in the instance,
' so one parser should serve one feed, polled in order.
Imports Telemetry
Imports BrivoVik.Core.Definitions.Publishing
Imports HtmlAgilityPack
Imports BeldeVel.Core.Logging
Imports BeldeVel.Core.NETStandard.Helpers
Imports BeldeVel.Core.NETStandard.Logging
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.Communication
Imports GalveZa.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.Enums

<TSMessageParserAttribute("{B8026CCE-BB73-406B-9199-36EFD7E9334A}", "Porsche Supercup HTML Scraping", "1.0.0", False)>
Public Class PorscheSupercupScrapeInterface
    Implements IHTMLScrapeTSMessageParser

    ''' <summary>
    ''' Cars seen in the current session, matched by the id taken from each row's element id;
    ''' cleared when the session title changes.
    ''' </summary>
    Private myListOfCars As New List(Of HTMLScrapeCar)
    ''' <summary>
    ''' Title of the current session; a different non-empty title on the page starts a new session
    ''' and resets the per-session state.
    ''' </summary>
    Private myCurrentSessionName As String = ""
    ''' <summary>
    ''' Classes already announced with a ClassInformationMessage, so each is sent once per session.
    ''' </summary>
    Private myKnownClasses As New HashSet(Of String)
    ''' <summary>
    ''' Only ever cleared here, on a session change.
    ''' </summary>
    Private mySentRaceControlMessages As New HashSet(Of String)
    ''' <summary>
    ''' Session time stamped on every heartbeat, crossing and pit message; recomputed on each page
    ''' that has a session title.
    ''' </summary>
    Private myLastAdjustedSessionTime As Double = -1


    Private myRolloverCount As Integer = 0
    ''' <summary>
    ''' Set only by the options constructor; stays 0 when the setting is absent.
    ''' </summary>
    Private ReadOnly mySessionLength As Double

    Private Shared logger As BeldeVel.Core.NETStandard.Logging.ExtendedLogger = DirectCast(NLog.LogManager.GetCurrentClassLogger(GetType(BeldeVel.Core.NETStandard.Logging.ExtendedLogger)), BeldeVel.Core.NETStandard.Logging.ExtendedLogger)


    Public Sub New()
    End Sub

    ''' <summary>
    ''' Reads the session length from the one recognised additional-setting key and ignores all
    ''' other keys.
    ''' </summary>
    Public Sub New(ByVal aConnectionOptions As CommunicationInterfaceOptions)
        If aConnectionOptions IsNot Nothing Then
            For Each lAdditionalSettings In aConnectionOptions.AdditionalConnectionInformation
                Select Case lAdditionalSettings.Key
                    Case "Session Length (HH:MM:SS)"
                        mySessionLength = LapTimeStrings.ConvertTimeStringToDouble(lAdditionalSettings.Value)
                End Select
            Next
        End If
    End Sub

    ''' <summary>
    ''' Linear search of the cached cars; returns Nothing when no car has that ID.
    ''' </summary>
    Protected Function GetCarByID(ByVal anID As String) As HTMLScrapeCar
        For Each lCar In myListOfCars
            If lCar.ID = anID Then
                Return lCar
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' An empty or Nothing page returns Nothing without parsing; any exception while processing is
    ''' logged and also yields Nothing, so callers must handle a Nothing result.
    ''' </summary>
    Public Function ProcessHTMLPage(aPageHTMl As String) As BaseTimingMessage() Implements IHTMLScrapeTSMessageParser.ProcessHTMLPage
        If aPageHTMl <> "" Then

            Dim lDoc As New HtmlDocument()
            lDoc.LoadHtml(aPageHTMl)

            Try
                Return ProcessHTMLDoc(lDoc)
            Catch ex As Exception
                logger.Error(ex, "{44FE135A-D313-41A7-B6F2-FEEC34B3D9A9}", "Error parsing HTML document")
            End Try
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Header column positions, found by matching header text and reset to -1 whenever a new
    ''' session starts.
    ''' </summary>
    Private CarNumberIndex As Integer = -1
    Private DriverIndex As Integer = -1
    Private BestLapIndex As Integer = -1
    Private LastLapIndex As Integer = -1
    Private LastLapGapIndex As Integer = -1
    Private LapNumberIndex As Integer = -1
    Private PitStopIndex As Integer = -1
    Private SectorsIndex As Integer = -1

    Private Function ProcessHTMLDoc(ByVal aDoc As HtmlDocument) As BaseTimingMessage()
        Dim lReturnMessages As New List(Of BaseTimingMessage)
        Dim lSessionLapTime As Double = -1
        Dim lSessionName As String = Nothing
        'First get the session
        '   /html/body/div/div[3]/div[2]
        Try
            ' The session title is taken from the element with id "subtitle"; any failure leaves
            ' lSessionName as Nothing.
            Dim lHeadingSelection = aDoc.DocumentNode.SelectNodes("//*[@id=""subtitle""]")
            If lHeadingSelection IsNot Nothing AndAlso lHeadingSelection.Count > 0 Then
                lSessionName = lHeadingSelection(0).InnerText.Replace(vbCr, "").Replace(vbLf, "").Trim()
            End If
        Catch ex As Exception

        End Try
        Dim lSendSessionInfo = False
        Dim lCurrentSessionType As eSessionType = eSessionType.NonMotorsport

        ' Runs only when a non-empty title differs from the stored one, so the first page of a
        ' session resets the column indexes, cars and classes and emits the first
        ' SessionInfoMessage.
        If lSessionName IsNot Nothing AndAlso lSessionName <> "" AndAlso myCurrentSessionName <> lSessionName Then
            mySentRaceControlMessages.Clear()
            CarNumberIndex = -1
            DriverIndex = -1
            BestLapIndex = -1
            LastLapGapIndex = -1
            LapNumberIndex = -1
            PitStopIndex = -1
            LastLapIndex = -1
            SectorsIndex = -1
            myCurrentSessionName = lSessionName

            ' Any title containing "race" in any case becomes a Race session; all others stay
            ' NonMotorsport.
            If myCurrentSessionName.ToLower.Contains("race") Then
                lCurrentSessionType = eSessionType.Race
            End If

            myListOfCars.Clear()
            myKnownClasses.Clear()
            lReturnMessages.Add(New SessionInfoMessage(myCurrentSessionName, myCurrentSessionName, lCurrentSessionType, Me, Date.Now))

            lSendSessionInfo = True
        End If

        ' A page with no title stops here: no clock, heartbeat or car messages are produced.
        If lSessionName Is Nothing Then Return lReturnMessages.ToArray

        ' /html/body/div/div[3]/div[3]
        Try
            Dim lClockTimeSelection = aDoc.DocumentNode.SelectNodes("//*[@id=""ext-time""]")
            If lClockTimeSelection IsNot Nothing AndAlso lClockTimeSelection.Count > 0 Then
                Dim lTimeAsString = lClockTimeSelection(0).InnerText

                If lTimeAsString <> "-" Then
                    lSessionLapTime = LapTimeStrings.ConvertTimeStringToDouble(lTimeAsString)
                End If
            End If
            ' Converts the clock reading into elapsed time. For example, a length converting to
            ' 1800 and a clock converting to 600 gives 1200. A clock showing "-" leaves
            ' lSessionLapTime at -1, giving length + 1. With no configured length the result is
            ' the negative clock value, which also stops pit-in detection.
            myLastAdjustedSessionTime = mySessionLength - lSessionLapTime
        Catch ex As Exception
            logger.Error(ex, "{AD6DC109-A55B-40BB-B58C-ADC13F560235}", "Error processing Session times in Porsche Supercup HTML scrape")
        End Try

        ' Car rows are processed only when this header container is found; without it the page
        ' yields at most the session messages above.
        Dim lTable = aDoc.DocumentNode.SelectNodes("/body/div/div[4]/div[1]")
        If lTable IsNot Nothing AndAlso lTable.Nodes IsNot Nothing Then

            ' Each header div's position among the container's child nodes is recorded against its
            ' lower-cased, trimmed text.
            For cRowIndex As Integer = 0 To lTable.Nodes.Count - 1
                Dim lRow = lTable.Nodes(cRowIndex)
                If lRow.Name = "div" Then
                    Dim lName = lRow.InnerText.Replace(vbCr, "").Replace(vbLf, "").Trim().ToLower()
                    Select Case lName
                        Case "driver"
                            CarNumberIndex = cRowIndex
                        Case "best lap"
                            BestLapIndex = cRowIndex
                        Case "gap"
                            LastLapGapIndex = cRowIndex
                        Case "laps"
                            LapNumberIndex = cRowIndex

                        Case "status"
                            PitStopIndex = cRowIndex
                        Case "last lap"
                            LastLapIndex = cRowIndex

                        Case "sector"
                            SectorsIndex = cRowIndex

                    End Select
                End If
            Next

            ' On a new session a second pair of session infos is sent: one with fresh random ids,
            ' then the real title, so the last session info in the batch names the current
            ' session. The default track follows.
            If lSendSessionInfo Then
                'Also send a session indo incase a new session is 'starting'

                lReturnMessages.Add(New SessionInfoMessage(Guid.NewGuid.ToString, Guid.NewGuid.ToString(), lCurrentSessionType, Me, Date.Now))
                lReturnMessages.Add(New SessionInfoMessage(myCurrentSessionName, myCurrentSessionName, lCurrentSessionType, Me, Date.Now))

                lReturnMessages.Add(CreateDefault3SectorTrack())
            End If
            ' The heartbeat always reports green track status.
            lReturnMessages.Add(New HeartbeatMessage(eTrackStatus.Green, -1, -1, myLastAdjustedSessionTime))

            Dim lResultsTable = aDoc.DocumentNode.SelectNodes("//*[@id=""drivers-container""]")
            If lResultsTable IsNot Nothing AndAlso lResultsTable.Nodes.Count > 0 Then
                ' Every child div whose id doesn't contain "separator" is treated as a car row;
                ' the id minus "driver-" is the car ID, and rows whose id reduces to an empty
                ' string are skipped.
                For Each lRow In lResultsTable.Nodes.Where(Function(x) x.Name = "div" AndAlso Not x.Id.Contains("separator"))
                    ' Errors are caught per row, so one bad row is logged and the loop moves on to
                    ' the next car.
                    Try : Dim cCarID = lRow.Id.Replace("driver-", "")
                        Dim lCar As HTMLScrapeCar = Nothing

                        If cCarID <> "" Then
                            lCar = myListOfCars.FirstOrDefault(Function(x) x.ID = cCarID)

                            'Got a car, check that it's info is up to date
                            Dim lDriverName = lRow.SelectNodes("//*[@id=""driver-" & cCarID & "-name""]").First.InnerText.Replace(vbCr, "").Replace(vbLf, "").Trim
                            '-------- Driver Name info ----------
                            Dim lCarClassID As String = "Supercup"
                            Dim lCarTeamID As String = ""
                            Dim lCarMake As String = "Porsche"
                            Dim lLastBestLapTime As Double = -1
                            Dim lLastLapTime As Double = -1
                            Dim lCurrentSector1TimeMS As Double = -1
                            Dim lCurrentSector2TimeMS As Double = -1
                            Dim lCurrentSector3TimeMS As Double = -1
                            Dim lLaps As Integer = -1
                            Dim lGapToLeader As Integer = -1


                            ' An XPath starting with "//" searches the whole document, not just
                            ' lRow, so each cell is found by the car ID embedded in its element
                            ' id. If no cell matches, SelectNodes returns Nothing and the lookup
                            ' throws, which skips the row.
                            Dim lBestLap = lRow.SelectNodes("//*[@id=""driver-" & cCarID & "-best""]").First.InnerText.Replace(vbCr, "").Replace(vbLf, "").Trim
                            If lBestLap <> "" Then lLastBestLapTime = LapTimeStrings.ConvertTimeStringToDouble(lBestLap)

                            Dim lLastLap = lRow.SelectNodes("//*[@id=""driver-" & cCarID & "-lastLap""]").First.InnerText.Replace(vbCr, "").Replace(vbLf, "").Trim
                            If lLastLap <> "" Then lLastLapTime = LapTimeStrings.ConvertTimeStringToDouble(lLastLap)

                            Dim lLapNumber = lRow.SelectNodes("//*[@id=""driver-" & cCarID & "-laps""]").First.InnerText.Replace(vbCr, "").Replace(vbLf, "").Trim
                            ' Integer.TryParse writes 0 when the text isn't a whole number, and
                            ' the later lap check ignores 0.
                            If lLapNumber <> "" Then Integer.TryParse(lLapNumber, lLaps)


                            Dim lGapInfo = lRow.SelectNodes("//*[@id=""driver-" & cCarID & "-gapToLeader""]").First.InnerText.Replace(vbCr, "").Replace(vbLf, "").Trim
                            If lGapInfo <> "" Then
                                ' "lead" marks the leader and maps to a gap of 0.
                                If lGapInfo.ToLower = "lead" Then
                                    lGapToLeader = 0
                                Else
                                    Integer.TryParse(lGapInfo, lGapToLeader)
                                End If
                            End If


                            Dim lSector1 = lRow.SelectNodes("//*[@id=""driver-" & cCarID & "-sector1""]").First.InnerText.Replace(vbCr, "").Replace(vbLf, "").Trim
                            If lSector1 <> "" Then lCurrentSector1TimeMS = LapTimeStrings.ConvertTimeStringToDouble(lSector1)

                            Dim lSector2 = lRow.SelectNodes("//*[@id=""driver-" & cCarID & "-sector2""]").First.InnerText.Replace(vbCr, "").Replace(vbLf, "").Trim
                            If lSector2 <> "" Then lCurrentSector2TimeMS = LapTimeStrings.ConvertTimeStringToDouble(lSector2)

                            Dim lSector3 = lRow.SelectNodes("//*[@id=""driver-" & cCarID & "-sector3""]").First.InnerText.Replace(vbCr, "").Replace(vbLf, "").Trim
                            If lSector3 <> "" Then lCurrentSector3TimeMS = LapTimeStrings.ConvertTimeStringToDouble(lSector3)


                            Dim lRunStatus = lRow.SelectNodes("//*[@id=""driver-" & cCarID & "-status""]").First.InnerText.Replace(vbCr, "").Replace(vbLf, "").Trim.ToLower
                            ' A car counts as in the pits only while status reads "pit" and the
                            ' adjusted session time is positive.
                            Dim lIsInPits As Boolean = lRunStatus = "pit" AndAlso myLastAdjustedSessionTime > 0

                            ' The class is the fixed value "Supercup", so this announces it once
                            ' after each session reset.
                            If myKnownClasses.Contains(lCarClassID) Then

                            Else
                                lReturnMessages.Add(New ClassInformationMessage(lCarClassID, lCarClassID))
                                myKnownClasses.Add(lCarClassID)
                            End If

                            Dim lCarIsNew As Boolean = False
                            ' A car ID not yet cached is created, stored and announced with a
                            ' CompetitorMessage; lCarIsNew forces a results update later in this
                            ' pass.
                            If lCar Is Nothing Then
                                'Create a new car info
                                lCar = New HTMLScrapeCar(cCarID, lCarMake, lCarTeamID)
                                lCar.UpdateNumberOfSectors(4)
                                myListOfCars.Add(lCar)
                                lReturnMessages.Add(New CompetitorMessage(lCar.ID, lCar.ID, 0, 11, lCarClassID, lCarTeamID, lCarMake))
                                lCarIsNew = True
                            ElseIf (lCarMake <> lCar.CarMake OrElse lCarTeamID <> lCar.Team) Then
                                lCar.CarMake = lCarMake
                                lCar.Team = lCarTeamID
                                lReturnMessages.Add(New CompetitorMessage(lCar.ID, lCar.ID, 0, 11, lCarClassID, lCarTeamID, lCarMake))
                            End If

                            ' A driver message is sent only when a non-empty name differs from the
                            ' cached one.
                            If lDriverName <> "" AndAlso lDriverName <> lCar.DriverName Then
                                lCar.DriverName = lDriverName
                                lReturnMessages.Add(New DriverMessage("", lDriverName, lCar.ID, True))
                            End If

                            ' The number of positive sector times decides how many sectors are
                            ' checked, and each one is sent only when it differs from the cached
                            ' value. For example, with S1 unchanged at 32.1 and a new S2, only the
                            ' S2 crossing is emitted. Only the third sector's crossing passes
                            ' True.
                            If lCurrentSector1TimeMS > 0 AndAlso lCurrentSector2TimeMS > 0 AndAlso lCurrentSector3TimeMS > 0 Then
                                'lap complete
                                If lCar.LastSectorTimes(0) <> lCurrentSector1TimeMS Then
                                    lCar.LastSectorTimes(0) = lCurrentSector1TimeMS
                                    lReturnMessages.Add(New AdvSectorTimeLineCrossing(lCar.ID, "1", -1, lCurrentSector1TimeMS, False, myLastAdjustedSessionTime))
                                End If
                                If lCar.LastSectorTimes(1) <> lCurrentSector2TimeMS Then
                                    lCar.LastSectorTimes(1) = lCurrentSector2TimeMS
                                    lReturnMessages.Add(New AdvSectorTimeLineCrossing(lCar.ID, "2", -1, lCurrentSector2TimeMS, False, myLastAdjustedSessionTime))
                                End If
                                If lCar.LastSectorTimes(2) <> lCurrentSector3TimeMS Then
                                    lCar.LastSectorTimes(2) = lCurrentSector3TimeMS
                                    lReturnMessages.Add(New AdvSectorTimeLineCrossing(lCar.ID, "3", -1, lCurrentSector3TimeMS, True, myLastAdjustedSessionTime))
                                End If

                            ElseIf lCurrentSector1TimeMS > 0 AndAlso lCurrentSector2TimeMS > 0 Then
                                If lCar.LastSectorTimes(0) <> lCurrentSector1TimeMS Then
                                    lCar.LastSectorTimes(0) = lCurrentSector1TimeMS
                                    lReturnMessages.Add(New AdvSectorTimeLineCrossing(lCar.ID, "1", -1, lCurrentSector1TimeMS, False, myLastAdjustedSessionTime))
                                End If
                                If lCar.LastSectorTimes(1) <> lCurrentSector2TimeMS Then
                                    lCar.LastSectorTimes(1) = lCurrentSector2TimeMS
                                    lReturnMessages.Add(New AdvSectorTimeLineCrossing(lCar.ID, "2", -1, lCurrentSector2TimeMS, False, myLastAdjustedSessionTime))
                                End If

                            ElseIf lCurrentSector1TimeMS > 0 Then
                                If lCar.LastSectorTimes(0) <> lCurrentSector1TimeMS Then
                                    lCar.LastSectorTimes(0) = lCurrentSector1TimeMS
                                    lReturnMessages.Add(New AdvSectorTimeLineCrossing(lCar.ID, "1", -1, lCurrentSector1TimeMS, False, myLastAdjustedSessionTime))
                                End If

                            End If
                            ' Pit in and pit out are emitted only on a change against the cached
                            ' flag, so a car sitting in the pits produces one PitInMessage.
                            If lIsInPits AndAlso lCar.IsInPits = False Then
                                'entered the pits
                                lReturnMessages.Add(New PitInMessage(lCar.ID, myLastAdjustedSessionTime))
                                lCar.IsInPits = True
                            ElseIf lIsInPits = False AndAlso lCar.IsInPits Then
                                'left the pits
                                lReturnMessages.Add(New PitOutMessage(lCar.ID, myLastAdjustedSessionTime))
                                lCar.IsInPits = False
                            End If


                            Dim lNewLapWasSent As Boolean = False
                            ' A changed positive last-lap time is sent as a lap crossing and
                            ' cached; that blocks the results update for this car in the same
                            ' pass.
                            If lLastLapTime > 0 AndAlso lCar.LastLapTime <> lLastLapTime Then
                                lCar.LastLapTime = lLastLapTime
                                lReturnMessages.Add(New BasicTimeCrossingMessage(lCar.ID, lLastLapTime, myLastAdjustedSessionTime, False, False))
                                lNewLapWasSent = True
                            End If
                            If Not lNewLapWasSent Then
                                ' Results are refreshed for a new car, when more than one minute
                                ' has passed since the last refresh, or when ResultUpdated is
                                ' still False. For example, a car last refreshed 30 seconds ago
                                ' with an unchanged lap gets nothing.
                                If lCarIsNew OrElse (Date.Now - lCar.LastResultsUpdate).TotalMinutes > 1 OrElse Not lCar.ResultUpdated Then
                                    lCar.LastResultsUpdate = Date.Now
                                    lCar.ResultUpdated = True

                                    ' Only a positive lap count is sent.
                                    If lLaps <> -1 AndAlso lLaps > 0 Then
                                        lReturnMessages.Add(New LaptimeResultsUpdateMessage(lCar.ID, lLaps, -1R, -1R, -1, myLastAdjustedSessionTime))
                                    End If

                                    ' The best lap is re-sent on every refresh when it parsed,
                                    ' whether or not it changed.
                                    If lLastBestLapTime <> -1 Then
                                        lReturnMessages.Add(New LaptimeResultsUpdateMessage(lCar.ID, -1, -1, lLastBestLapTime))
                                    End If
                                End If
                            End If

                        End If

                    Catch ex As Exception
                        logger.Error(ex, "{1EC2F49F-D9DA-449A-AB39-27AB88368C70}", "Error processing car in Supercup HTML scrape")
                    End Try

                Next

            End If

        End If

        Return lReturnMessages.ToArray

    End Function

    ''' <summary>
    ''' Builds three chained sectors of length 1000 each (3000 total): S1 runs from 3 to 1, S2 from
    ''' 1 to 2 and S3 from 2 to 3. Best times are blocked on the out-lap for S1 and on the in-lap
    ''' for S3. Overridable, so a subclass can supply a different layout.
    ''' </summary>
    Protected Overridable Function CreateDefault3SectorTrack() As AdvTrackInformationMessage
        Dim lDefaultSector1 As New Core.Definitions.DataContainers.SectorInfo("S1", "3", "1", 1000, aBlockBestOnInLap:=False, aBlockBestOnOutLap:=True)
        Dim lDefaultSector2 As New Core.Definitions.DataContainers.SectorInfo("S2", "1", "2", 1000, aBlockBestOnInLap:=False, aBlockBestOnOutLap:=False)
        Dim lDefaultSector3 As New Core.Definitions.DataContainers.SectorInfo("S3", "2", "3", 1000, aBlockBestOnInLap:=True, aBlockBestOnOutLap:=False)
        Dim lDefaultSectors As New List(Of Core.Definitions.DataContainers.SectorInfo)
        lDefaultSectors.Add(lDefaultSector1)
        lDefaultSectors.Add(lDefaultSector2)
        lDefaultSectors.Add(lDefaultSector3)
        Return New AdvTrackInformationMessage(lDefaultSectors, New List(Of SectorInfo), New List(Of SectorInfo), New List(Of SpeedTrapInfo), New List(Of SectorInfo), "Default SportResult Track", 3000, 3, "3", isOverridden:=False)
    End Function

    ''' <summary>
    ''' No initialization messages are produced; callers get Nothing rather than an empty array.
    ''' </summary>
    Public Function GetInitializationMessages() As BaseTimingMessage() Implements IHTMLScrapeTSMessageParser.GetInitializationMessages
        Return Nothing
    End Function

    Private Enum ScoreboardMode
        Timed
        Race
    End Enum


End Class
