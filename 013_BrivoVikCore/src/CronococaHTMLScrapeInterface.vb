' Turns a Cronococa live-timing HTML page into timing messages, keeping just enough per-session
' state between pages to send only what has changed. ProcessHTMLPage parses the page and hands it
' to ProcessHTMLDoc. That method reads the event and session headings, the remaining-time field,
' the flag image and the classification table, in that order, and builds one list of messages.
' Car, class, track and session-name state live in the instance fields and are cleared when the
' session heading changes. The session start time comes from the connection options or the
' ISetSessionStartTimeMessageParser calls, and it sets the session time stamped on every message.
Imports System.Globalization
Imports BeldeVel.Core.NETStandard.Helpers
Imports BeldeVel.Core.NETStandard.Logging
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.Communication
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.Enums
Imports GalveZa.Core.Definitions.Communication
Imports GalveZa.Core.Definitions.Communication.Messages
Imports BeldeVel.Core.NETStandard.Logging.ExtendedLogger
Imports HtmlAgilityPack

''' <summary>
''' Registers this parser with its identifier, display name and version so it can be selected as a
''' message parser.
''' </summary>
<TSMessageParser("{69B80004-6274-4C1F-9CF7-1488F2C38DF2}", "Cronococa HTML Scraping", "1.0.0", False)>
Public Class CronococaHTMLScrapeInterface
    Implements IHTMLScrapeTSMessageParser
    Implements ISetSessionStartTimeMessageParser

    Private Shared _
        logger As ExtendedLogger = NLog.LogManager.GetCurrentClassLogger(GetType(ExtendedLogger))


    ''' <summary>
    ''' Holds the cars seen in the current session, matched by car number, with the last sector,
    ''' lap, driver and result values already sent for each; it is emptied when the session changes.
    ''' </summary>
    Private myListOfCars As List(Of HTMLScrapeCar) = New List(Of HTMLScrapeCar)

    ''' <summary>
    ''' Holds the last non-empty session heading; a different heading on a later page is what counts
    ''' as a new session.
    ''' </summary>
    Private myCurrentSessionName As String = ""
    ''' <summary>
    ''' Becomes True after the first page that has a session heading and is not reset afterwards, so
    ''' the default track goes out at most once outside of session changes.
    ''' </summary>
    Private myTableInitialized As Boolean = False
    ''' <summary>
    ''' Holds the classes already announced in this session, so each ClassInformationMessage is sent
    ''' once per class until the next session change.
    ''' </summary>
    Private myKnownClasses As HashSet(Of String) = New HashSet(Of String)

    ''' <summary>
    ''' Records whether the default track message has been sent; it is reset on a session change and
    ''' set again when the track is queued.
    ''' </summary>
    Private myTrackMessageSent As Boolean = False

    Private mySentRaceControlMessages As HashSet(Of String) = New HashSet(Of String)

    ''' <summary>
    ''' Holds the reference point for every session time this parser stamps; session time is the
    ''' number of seconds between this value and the moment a page is processed.
    ''' </summary>
    Private mySessionStartTime As Date
    Private myLastAdjustedSessionTime As Double = Double.MaxValue
    Private myRolloverCount As Integer = 0

    Private Enum ScoreboardMode
        [Timed]
        [Race]
    End Enum

    ''' <summary>
    ''' Starts the session clock at construction time unless the options carry a parsable "Session
    ''' Start Time" entry; a Nothing options object or entries with a Nothing key leave that default
    ''' in place.
    ''' </summary>
    Public Sub New(aConnectionOptions As CommunicationInterfaceOptions)
        MyBase.New()
        mySessionStartTime = DateTime.Now

        If aConnectionOptions IsNot Nothing Then
            For Each infoPair In aConnectionOptions.AdditionalConnectionInformation
                If infoPair.Key IsNot Nothing Then
                    Select Case infoPair.Key
                        Case "Session Start Time"
                            ' If parsing fails, the DateTime.Now default set above is kept.
                            ' The key must match exactly and the value must be in one of these
                            ' 24-hour formats.
                            Dim parsedStartTime As Date
                            If Date.TryParseExact(infoPair.Value, {"yyyy-MM-dd HH:mm:ss", "dd/MM/yyyy HH:mm:ss"},
                                               CultureInfo.InvariantCulture, DateTimeStyles.AssumeLocal,
                                               parsedStartTime) Then
                                mySessionStartTime = parsedStartTime
                            End If
                    End Select
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Exposes the start time that ProcessHTMLDoc subtracts from the current time to get the
    ''' session time.
    ''' </summary>
    Public Function GetSessionStartTime() As Date Implements ISetSessionStartTimeMessageParser.GetSessionStartTime
        Return mySessionStartTime
    End Function

    ''' <summary>
    ''' Replaces the session start time; every page processed afterwards measures its session time
    ''' from the new value, while messages already sent keep their old times.
    ''' </summary>
    Public Sub UpdateSessionStartTime(aNewTime As Date) Implements ISetSessionStartTimeMessageParser.UpdateSessionStartTime
        mySessionStartTime = aNewTime
    End Sub

    ''' <summary>
    ''' Returns the same day-first pattern that the constructor accepts as its second format, so a
    ''' value entered by the user in this form can also be parsed back from the connection options.
    ''' </summary>
    Public Function GetDateTimeFormatForUser() As String Implements ISetSessionStartTimeMessageParser.GetDateTimeFormatForUser
        Return "dd/MM/yyyy HH:mm:ss"
    End Function

    ''' <summary>
    ''' No messages are queued at startup; the track layout and session info are sent with the first
    ''' processed page instead.
    ''' </summary>
    Public Function GetInitializationMessages() As BaseTimingMessage() Implements IMessageParser.GetInitializationMessages
        Return Nothing
    End Function

    ''' <summary>
    ''' Under VB string comparison a Nothing page equals "", so both empty and Nothing input return
    ''' Nothing without parsing; any exception raised while building the messages is logged and also
    ''' yields Nothing, so the caller receives either the whole list or nothing.
    ''' </summary>
    Public Function ProcessHTMLPage(aPageHTMl As String) As BaseTimingMessage() Implements IHTMLScrapeTSMessageParser.ProcessHTMLPage
        If aPageHTMl <> "" Then
            Dim doc = New HtmlDocument()
            doc.LoadHtml(aPageHTMl)
            Try
                Return ProcessHTMLDoc(doc).ToArray()
            Catch ex As Exception
                logger.Error(ex, "{555EEC6C-3592-483E-846E-79C19B270B6D}", "Error parsing HTML document")
            End Try
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' These are zero-based td positions in each classification row; every read checks index &gt;=
    ''' 0 and index &lt; column count, so setting an index to -1 or pointing it past the row simply
    ''' leaves that field at its default.
    ''' </summary>
    Private carNumberIndex As Integer = 1
    Private driverIndex As Integer = 2
    Private teamIndex As Integer = 3
    Private carClassIndex As Integer = 6
    Private numberOfLapsIndex As Integer = 7
    Private bestLapIndex As Integer = 10
    Private bestTimeIndex As Integer = 11
    Private speedIndex As Integer = 12
    Private s1Index As Integer = 14
    Private s2Index As Integer = 15
    Private s3Index As Integer = 16
    Private lastTimeIndex As Integer = 17

    ''' <summary>
    ''' Builds one page's messages in a fixed order: session info and track (when needed), a
    ''' heartbeat, then per-row class, competitor, driver, speed, sector, lap and result messages.
    ''' Each stage has its own Try, so a failure in one stage is logged and the later stages still
    ''' run with whatever values were set before it.
    ''' </summary>
    Protected Function ProcessHTMLDoc(aDoc As HtmlDocument) As List(Of BaseTimingMessage)
        Dim usableMessagesToSend As List(Of BaseTimingMessage) = New List(Of BaseTimingMessage)
        Dim usableSessionTime As Double = -1
        Dim usableLeaderTime As Double = -1
        Dim usableSessionStatus = eTrackStatus.Unknown
        Dim newSessionName As String = Nothing
        Dim newEventName As String = Nothing
        Try
            ' The event title and session heading are taken from the first element with id
            ' "Titulo" and "TituloPosicion", trimmed; if either is missing, that name stays
            ' Nothing.
            Dim elements = aDoc.DocumentNode.SelectNodes("//*[@id=""Titulo""]")
            If elements IsNot Nothing AndAlso elements.Count > 0 Then
                newEventName = elements(0).InnerText.Trim()
            End If

            Dim elements2 = aDoc.DocumentNode.SelectNodes("//*[@id=""TituloPosicion""]")
            If (elements2 IsNot Nothing) AndAlso (elements2.Count > 0) Then
                newSessionName = elements2(0).InnerText.Trim()
            End If


        Catch ex As Exception
            logger.Error(ex, "{C6472AD6-D803-437A-8A3B-D0B03A1B1527}",
                         "Error processing Session Name in Cronococa HTML scrape")
        End Try

        Dim isNewSession = False

        ' The session type is Race only when the heading starts with "race" in any letter case;
        ' anything else, including a missing heading, is treated as Practice.
        Dim newSessionType As eSessionType =
            (If(newSessionName IsNot Nothing AndAlso newSessionName.ToLower.StartsWith("race"), eSessionType.Race, eSessionType.Practice))

        ' A non-empty heading that differs from the stored one starts a new session. For example,
        ' going from "Practice 1" to "Race 1" clears the cars and classes, resets the track flag,
        ' and queues SessionInfoMessage("Race 1", "<event> - Race 1", Race). An empty heading
        ' never triggers this.
        If newSessionName IsNot Nothing AndAlso newSessionName <> "" AndAlso newSessionName <> myCurrentSessionName Then
            ' New session.
            myTrackMessageSent = False
            mySentRaceControlMessages.Clear()
            myCurrentSessionName = newSessionName
            ' On a session change the looser Contains test also marks the session as Race, so a
            ' heading such as "Final Race" counts as a race here, even though the StartsWith test
            ' above would not.
            If myCurrentSessionName.ToLower.Contains("race") Then
                newSessionType = eSessionType.Race
            End If
            myListOfCars.Clear()
            myKnownClasses.Clear()
            usableMessagesToSend.Add(
                New SessionInfoMessage(myCurrentSessionName, newEventName + " - " + myCurrentSessionName, newSessionType,
                                       Me, DateTime.Now))
            isNewSession = True
        End If

        If newSessionName Is Nothing Then
            Return usableMessagesToSend
        End If

        ' The default three-sector track is queued after every session change and on the first
        ' page with a heading, so receivers have sector and speed-trap definitions before any
        ' crossing messages arrive.
        If isNewSession OrElse Not myTableInitialized Then
            If Not isNewSession AndAlso myTrackMessageSent Then
                usableMessagesToSend.Add(
                    New SessionInfoMessage(Guid.NewGuid().ToString(), Guid.NewGuid().ToString(), newSessionType, Me,
                                           DateTime.Now))
                usableMessagesToSend.Add(
                    New SessionInfoMessage(myCurrentSessionName, myCurrentSessionName, newSessionType, Me, DateTime.Now))
            End If
            usableMessagesToSend.Add(CreateDefault3SectorTrack())
            myTrackMessageSent = True
        End If

        ' Set after the track check so that later pages from the same session skip the track
        ' message.
        myTableInitialized = True

        Try
            Dim elements = aDoc.DocumentNode.SelectNodes("//*[@id=""TiempoSesion""]")
            If elements IsNot Nothing AndAlso elements.Count > 0 Then
                Dim remainingString = elements(0).InnerText
                ' The remaining-time text has its "Remaining : " prefix stripped and is converted
                ' into the leader time field of the heartbeat; a "-" placeholder leaves the leader
                ' time at -1.
                remainingString = (remainingString.Replace("Remaining : ", "")).Trim()
                If remainingString <> "-" Then
                    usableLeaderTime = LapTimeStrings.ConvertTimeStringToDouble(remainingString)
                End If
            End If

            ' Session time is wall-clock seconds since the session start. For example, a start of
            ' 14:00:00 and a page processed at 14:05:30 give 330. A start time in the future is
            ' clamped to 0, and this one value stamps every message from this page.
            usableSessionTime = (DateTime.Now - mySessionStartTime).TotalSeconds
            If usableSessionTime < 0 Then
                usableSessionTime = 0
            End If
        Catch ex As Exception
            logger.Error(ex, "{1C18BDF2-E24D-4483-B9BE-7EA46053DCC9}",
                         "Error processing Session times in Cronococa HTML scrape")
        End Try

        Try
            ' A page with no "status" element is read as a finished session. For an img, the alt
            ' text chooses the flag state; any other element type or an unrecognised alt text
            ' leaves the status Unknown.
            Dim element = aDoc.GetElementbyId("status")
            If element Is Nothing Then
                usableSessionStatus = eTrackStatus.Finished
            ElseIf element.Name = "img" Then
                For Each imgAttribute As HtmlAttribute In element.Attributes
                    If imgAttribute.Name = "alt" Then
                        Select Case imgAttribute.Value
                            Case "Green Flag"
                                usableSessionStatus = eTrackStatus.Green
                                Exit Select
                            Case "Yellow Flag"
                                usableSessionStatus = eTrackStatus.Yellow
                                Exit Select
                            Case "Red Flag"
                                usableSessionStatus = eTrackStatus.Red
                                Exit Select
                            Case "Chequered Flag"
                                usableSessionStatus = eTrackStatus.Chequered
                                Exit Select
                        End Select
                    End If
                Next
            End If
        Catch ex As Exception
            logger.Error(ex, "{8E5E391C-9DF2-4806-86FA-ECBEC2C6DE40}",
                         "Error processing Session Status in Cronococa HTML scrape")
        End Try

        ' Exactly one heartbeat is sent for each page that has a session heading, even when the
        ' status or time parsing above failed, so receivers keep getting the latest status and
        ' clock.
        usableMessagesToSend.Add(New HeartbeatMessage(usableSessionStatus, -1, usableLeaderTime, usableSessionTime, -1))

        Try
            ' Rows are taken from the tbody of the element with id "clasificacion"; if that
            ' element, its tbody or its rows are missing, no car messages are produced and the
            ' heartbeat still goes out.
            Dim element = aDoc.DocumentNode.SelectSingleNode("//*[@id=""clasificacion""]")
            If element IsNot Nothing Then
                Dim tbodyhtml = element.SelectSingleNode("tbody")
                If tbodyhtml IsNot Nothing Then
                    If tbodyhtml.SelectNodes("tr") IsNot Nothing Then
                        Dim rows As HtmlNodeCollection = tbodyhtml.SelectNodes("tr")
                        If rows IsNot Nothing Then
                            For r As Integer = 0 To rows.Count - 1
                                ' Each row has its own Try, so a row that fails to parse is logged
                                ' and skipped while the remaining rows are still processed.
                                Try
                                    Dim columns As HtmlNodeCollection = rows(r).SelectNodes("td")

                                    Dim carToUpdate As HTMLScrapeCar = Nothing


                                    Dim carNumber As String = ""
                                    If carNumberIndex >= 0 AndAlso carNumberIndex < columns.Count Then
                                        carNumber = columns(carNumberIndex).InnerText
                                    End If


                                    ' Rows with an empty car-number cell are ignored. The number
                                    ' is compared untrimmed and exactly with stored IDs, so the
                                    ' same number with different surrounding whitespace would be
                                    ' tracked as a separate car.
                                    If carNumber <> "" Then
                                        carToUpdate = (From x In myListOfCars Where x.ID = carNumber).FirstOrDefault
                                        ' A missing or blank class cell becomes "Unknown", and
                                        ' such a class is never announced through a
                                        ' ClassInformationMessage.
                                        Dim carClass As String = "Unknown"
                                        Dim carMake As String = "%^&*&^%"

                                        If carClassIndex >= 0 AndAlso carClassIndex < columns.Count Then
                                            carClass = columns(carClassIndex).InnerText.Trim()
                                            If carClass = "" Then
                                                carClass = "Unknown"
                                            End If
                                        End If
                                        Dim teamName As String = ""
                                        ' A blank team cell becomes "Unknown", but a row too short
                                        ' to reach the team column leaves the name as "", which is
                                        ' then compared and sent as it is.
                                        If teamIndex >= 0 AndAlso teamIndex < columns.Count Then
                                            teamName = columns(teamIndex).InnerText.Trim()
                                            If teamName = "" Then
                                                teamName = "Unknown"
                                            End If
                                        End If

                                        Dim DriverName As String = ""
                                        If driverIndex >= 0 AndAlso driverIndex < columns.Count Then
                                            Dim nameNode As HtmlNode = columns(driverIndex)

                                            ' The driver name is read only when the cell has child
                                            ' nodes; an empty name never replaces the stored one
                                            ' and never produces a DriverMessage.
                                            If nameNode.ChildNodes.Count > 0 Then
                                                DriverName = nameNode.InnerText.Trim()
                                            End If
                                        End If


                                        Dim lastLapTime As Double = -1
                                        If lastTimeIndex >= 0 AndAlso lastTimeIndex < columns.Count Then
                                            Dim lastLapTimeHTML As String = columns(lastTimeIndex).InnerText
                                            If lastLapTimeHTML <> "" Then
                                                lastLapTime = LapTimeStrings.ConvertTimeStringToDouble(lastLapTimeHTML)
                                            End If
                                        End If


                                        Dim bestLapNumber As Integer = -1
                                        If bestLapIndex >= 0 AndAlso bestLapIndex < columns.Count Then
                                            Dim bestLapNumberHTML As String = columns(bestLapIndex).InnerText
                                            If bestLapNumberHTML <> "" Then
                                                ' The best-lap number cell goes through the
                                                ' time-string converter and is then rounded to an
                                                ' integer by CInt; an empty cell leaves it at -1.
                                                bestLapNumber = CInt(LapTimeStrings.ConvertTimeStringToDouble(bestLapNumberHTML))
                                            End If
                                        End If

                                        Dim bestLapTime As Double = -1
                                        If bestTimeIndex >= 0 AndAlso bestTimeIndex < columns.Count Then
                                            Dim bestLapTimeHTML As String = columns(bestTimeIndex).InnerText
                                            If bestLapTimeHTML <> "" Then
                                                bestLapTime = LapTimeStrings.ConvertTimeStringToDouble(bestLapTimeHTML)
                                            End If
                                        End If

                                        Dim laps As Integer = -1

                                        If numberOfLapsIndex >= 0 AndAlso numberOfLapsIndex < columns.Count Then
                                            Integer.TryParse(columns(numberOfLapsIndex).InnerText.Trim(), laps)
                                        End If

                                        If speedIndex >= 0 AndAlso speedIndex < columns.Count Then
                                            Dim speedString = columns(speedIndex).InnerText.Trim()

                                            Dim speed As Integer = -1
                                            ' An unparsable or zero speed becomes 0 or less and is
                                            ' dropped. A positive speed is sent on every page,
                                            ' even if it has not changed, against the "Speed1"
                                            ' trap that the default track defines.
                                            Integer.TryParse(speedString, speed)
                                            If speed > 0 Then
                                                usableMessagesToSend.Add(New SpeedTrapCrossingMessage(carNumber, "Speed1", speed, -1, -1, usableSessionTime, True))
                                            End If
                                        End If

                                        Dim rowSectorTimeString = ""
                                        Dim RowSectorTime As Double = -1

                                        Dim row2SectorTimeString = ""
                                        Dim row2SectorTime As Double = -1

                                        Dim row3SectorTimeString = ""
                                        Dim row3SectorTime As Double = -1

                                        ' Better work out if we got any sector times now
                                        If s1Index >= 0 AndAlso s2Index >= 0 AndAlso s3Index >= 0 Then

                                            If s1Index < columns.Count Then
                                                rowSectorTimeString = columns(s1Index).InnerText
                                                If rowSectorTimeString <> "" Then
                                                    RowSectorTime = LapTimeStrings.ConvertTimeStringToDouble(rowSectorTimeString)
                                                End If
                                            End If
                                            If s2Index < columns.Count Then
                                                row2SectorTimeString = columns(s2Index).InnerText
                                                If row2SectorTimeString <> "" Then
                                                    row2SectorTime = LapTimeStrings.ConvertTimeStringToDouble(row2SectorTimeString)
                                                End If
                                            End If
                                            If s3Index < columns.Count Then
                                                row3SectorTimeString = columns(s3Index).InnerText
                                                If row3SectorTimeString <> "" Then
                                                    row3SectorTime = LapTimeStrings.ConvertTimeStringToDouble(row3SectorTimeString)
                                                End If
                                            End If

                                        End If

                                        ' Each new named class is announced before the competitor
                                        ' message that refers to it, and only once per session
                                        ' because the set is cleared on session change.
                                        If carClass <> "" AndAlso carClass <> "Unknown" AndAlso Not myKnownClasses.Contains(carClass) Then
                                            usableMessagesToSend.Add(New ClassInformationMessage(carClass, carClass))
                                            myKnownClasses.Add(carClass)
                                        End If

                                        ' Car info now updated, do messages etc.
                                        Dim createdNewCar = False

                                        ' A car number not yet seen in this session gets a
                                        ' three-sector record and a CompetitorMessage, with its
                                        ' number used as both identifiers; an existing car resends
                                        ' the competitor message only when its stored make or team
                                        ' differs from this row.
                                        If carToUpdate Is Nothing Then
                                            carToUpdate = New HTMLScrapeCar(carNumber, carMake, teamName)

                                            carToUpdate.UpdateNumberOfSectors(3)

                                            myListOfCars.Add(carToUpdate)
                                            usableMessagesToSend.Add(
                                                New CompetitorMessage(carToUpdate.ID, carToUpdate.ID, 0, 11, carClass,
                                                                      teamName, carMake))
                                            createdNewCar = True

                                        ElseIf (carMake <> carToUpdate.CarMake) OrElse (teamName <> carToUpdate.Team) Then
                                            carToUpdate.CarMake = carMake
                                            carToUpdate.Team = teamName
                                            usableMessagesToSend.Add(
                                                New CompetitorMessage(carToUpdate.ID, carToUpdate.ID, 0, 11, carClass, teamName,
                                                                      carMake))
                                        End If

                                        If DriverName <> "" Then
                                            If DriverName <> carToUpdate.DriverName Then
                                                carToUpdate.DriverName = DriverName
                                                usableMessagesToSend.Add(
                                                        New DriverMessage("", carToUpdate.DriverName, carToUpdate.ID, True))
                                            End If
                                        End If

                                        ' Sectors are reported in a cascade: all three positive
                                        ' sends S1–S3, only S1 and S2 sends those two, only S1
                                        ' sends S1, and S2 without S1 sends nothing. Each sector
                                        ' is sent only if it differs from the stored value. For
                                        ' example, stored 30.1/29.5/31.0 and a row showing
                                        ' 30.1/29.8/31.0 send only sector 2. Sector 3 is the only
                                        ' one sent with True in the fourth argument.
                                        If RowSectorTime > 0 AndAlso
                                            row2SectorTime > 0 AndAlso row3SectorTime > 0 Then
                                            If carToUpdate.LastSectorTimes(0) <> RowSectorTime Then
                                                carToUpdate.LastSectorTimes(0) = RowSectorTime
                                                usableMessagesToSend.Add(
                                                    New AdvSectorTimeLineCrossing(carToUpdate.ID, "1", -1, RowSectorTime, False, usableSessionTime, False))
                                            End If

                                            If carToUpdate.LastSectorTimes(1) <> row2SectorTime Then
                                                carToUpdate.LastSectorTimes(1) = row2SectorTime
                                                usableMessagesToSend.Add(
                                                    New AdvSectorTimeLineCrossing(carToUpdate.ID, "2", -1, row2SectorTime, False, usableSessionTime, False))
                                            End If

                                            If carToUpdate.LastSectorTimes(2) <> row3SectorTime Then
                                                carToUpdate.LastSectorTimes(2) = row3SectorTime
                                                usableMessagesToSend.Add(
                                                    New AdvSectorTimeLineCrossing(carToUpdate.ID, "3", -1, row3SectorTime, True, usableSessionTime, False))
                                            End If

                                        ElseIf RowSectorTime > 0 AndAlso row2SectorTime > 0 Then
                                            If carToUpdate.LastSectorTimes(0) <> RowSectorTime Then
                                                carToUpdate.LastSectorTimes(0) = RowSectorTime
                                                usableMessagesToSend.Add(
                                                    New AdvSectorTimeLineCrossing(carToUpdate.ID, "1", -1, RowSectorTime, False, usableSessionTime, False))
                                            End If

                                            If carToUpdate.LastSectorTimes(1) <> row2SectorTime Then
                                                carToUpdate.LastSectorTimes(1) = row2SectorTime
                                                usableMessagesToSend.Add(
                                                    New AdvSectorTimeLineCrossing(carToUpdate.ID, "2", -1, row2SectorTime, False, usableSessionTime, False))
                                            End If

                                        ElseIf RowSectorTime > 0 AndAlso carToUpdate.LastSectorTimes(0) <> RowSectorTime Then
                                            carToUpdate.LastSectorTimes(0) = RowSectorTime
                                            usableMessagesToSend.Add(
                                                New AdvSectorTimeLineCrossing(carToUpdate.ID, "1", -1, RowSectorTime, False, usableSessionTime, False))
                                        End If

                                        Dim isIntoBoxes As Boolean = False


                                        If isIntoBoxes AndAlso Not (carToUpdate.IsInPits) Then
                                            usableMessagesToSend.Add(New PitInMessage(carToUpdate.ID, usableSessionTime, -1))
                                            carToUpdate.IsInPits = True
                                        End If

                                        If Not (isIntoBoxes) AndAlso carToUpdate.IsInPits Then
                                            usableMessagesToSend.Add(
                                                New PitOutMessage(carToUpdate.ID, usableSessionTime, -1, -1))
                                            carToUpdate.IsInPits = False
                                        End If

                                        Dim sentLapTimeUpdate = False

                                        ' A lap crossing is sent only for a positive last-lap time
                                        ' that differs from the stored one, so two consecutive
                                        ' laps with exactly the same time look unchanged and send
                                        ' nothing.
                                        If (lastLapTime > 0) AndAlso
                                            carToUpdate.LastLapTime <> lastLapTime Then
                                            carToUpdate.LastLapTime = lastLapTime

                                            usableMessagesToSend.Add(
                                                New BasicTimeCrossingMessage(carToUpdate.ID, lastLapTime,
                                                                             usableSessionTime, False, False))
                                            sentLapTimeUpdate = True
                                        End If

                                        ' Results are refreshed only on passes without a lap
                                        ' crossing, and only for a new car, a car not yet marked
                                        ' updated, or one whose last refresh was more than a
                                        ' minute ago. For example, a car unchanged for 70 seconds
                                        ' gets a refresh, while one refreshed 30 seconds ago is
                                        ' skipped.
                                        If Not (sentLapTimeUpdate) AndAlso
                                            ((createdNewCar OrElse
                                              ((DateTime.Now - carToUpdate.LastResultsUpdate).TotalMinutes > 1) OrElse
                                              Not (carToUpdate.ResultUpdated))) Then
                                            carToUpdate.LastResultsUpdate = DateTime.Now
                                            carToUpdate.ResultUpdated = True

                                            ' The lap count message needs a positive count. The
                                            ' best-lap message only needs a best time other than
                                            ' -1, so it can carry laps of -1 or 0 and a best-lap
                                            ' number of -1.
                                            If laps <> -1 AndAlso laps > 0 Then
                                                usableMessagesToSend.Add(
                                                    New LaptimeResultsUpdateMessage(carToUpdate.ID, laps, -1, -1, -1,
                                                                                    -1))
                                            End If
                                            If bestLapTime <> -1 Then
                                                usableMessagesToSend.Add(
                                                    New LaptimeResultsUpdateMessage(carToUpdate.ID, laps, -1, bestLapTime,
                                                                                    bestLapNumber, -1))
                                            End If
                                        End If
                                    End If
                                Catch exCar As Exception
                                    logger.Error(exCar, "{81A45752-7CD7-459C-AD15-1FF33315B223}",
                                                 "Error processing car in Cronococa HTML scrape")
                                End Try
                            Next
                        End If
                    End If
                End If
            End If
        Catch exRows As Exception
            logger.Error(exRows, "{3CB24B44-0FFC-4EB3-BDEC-C0399404FE4C}",
                         "Error processing column rows in Cronococa HTML scrape")
        End Try

        Return usableMessagesToSend
    End Function

    ''' <summary>
    ''' Builds a generic 3000-unit lap of three 1000-unit sectors chained as 3→1, 1→2 and 2→3,
    ''' together with the single "Speed1" trap that the speed messages refer to, since the page
    ''' gives no real track layout.
    ''' </summary>
    Private Function CreateDefault3SectorTrack() As AdvTrackInformationMessage
        Dim s1 = New SectorInfo("S1", "3", "1", 1000, False, True)
        Dim s2 = New SectorInfo("S2", "1", "2", 1000, False, False)
        Dim s3 = New SectorInfo("S3", "2", "3", 1000, True, False)

        Dim sectorinfo As New List(Of SectorInfo) From {s1, s2, s3}
        Dim minisectorInfo As New List(Of SectorInfo) From {}
        Dim driverChangeMarkInfo As New List(Of SectorInfo) From {}

        Dim defaultSpeedTrap As New SpeedTrapInfo("Speed1", 0)
        Dim speedTrapInfo As New List(Of SpeedTrapInfo) From {defaultSpeedTrap}
        Return New AdvTrackInformationMessage(sectorinfo, minisectorInfo, driverChangeMarkInfo, speedTrapInfo,
                                              New List(Of SectorInfo),
                                              "Default Cronococa HTML Track", 3000, 3, "3", False)
    End Function

End Class
