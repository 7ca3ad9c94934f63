' Turns each scraped live-timing HTML page into a batch of timing messages that describe only what
' changed since the previous page. ProcessHTMLPage parses the raw HTML with HtmlAgilityPack and
' passes it to ProcessHTMLDoc. ProcessHTMLDoc reads the session name and the flag image, and
' resets all per-session state when the name changes. It then maps the table's heading texts to
' column indexes and sends a default track layout the first time. Each data row is compared
' against a cached HTMLScrapeCar, and every page ends with a heartbeat. Cars, known classes,
' column indexes and the session clock all persist between calls, so pages must be fed in the
' order they were scraped.
Imports BeldeVel.Core.NETStandard.Logging
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.Communication

''' <summary>
''' Identifies this parser by a fixed GUID, a display name and a version string.
''' </summary>
<TSMessageParser("{B08E98F1-D6CE-4598-8900-3C3B6086BBF8}", "Super Taikyu HTML Scraping", "1.0.0", HTMLRequiresIFrameRead:=False)>
Public Class SuperTaikyuHTMLScrapeInterface
    Implements IHTMLScrapeTSMessageParser

    ''' <summary>
    ''' Receives the errors from whole-page parsing and from individual rows; neither kind of
    ''' failure is rethrown.
    ''' </summary>
    Private Shared logger As ExtendedLogger = CType(NLog.LogManager.GetCurrentClassLogger(GetType(ExtendedLogger)), ExtendedLogger)

    ''' <summary>
    ''' The session clock is this wall-clock anchor plus SessionTimeDatum_SessionTime. For example,
    ''' an anchor of 10:00:00 with 120 seconds, read at 10:00:30, gives a session time of 150. Being
    ''' Shared, it is one clock for every instance.
    ''' </summary>
    Public Shared Property SessionTimeDatum_RealTime As DateTime
    Public Shared Property SessionTimeDatum_SessionTime As Double

    ''' <summary>
    ''' Caches cars between pages so that only changes produce messages; it is emptied whenever the
    ''' session name changes.
    ''' </summary>
    Protected myListOfCars As New List(Of HTMLScrapeCar)

    ''' <summary>
    ''' Starts empty, so the first non-empty session name read counts as a new session.
    ''' </summary>
    Private myCurrentSessionName As String = ""
    ''' <summary>
    ''' Stays Practice unless the session name contains "race" in any letter case; only Race
    ''' sessions re-anchor the clock from sector 1.
    ''' </summary>
    Private myCurrentSessionType As Definitions.Enums.eSessionType = Definitions.Enums.eSessionType.Practice
    ''' <summary>
    ''' Set once the first heading row has been read, and never cleared in this class, so the layout
    ''' check relies on newSession after that.
    ''' </summary>
    Private myTableInitialized As Boolean = False
    ''' <summary>
    ''' Class names already announced in this session, so each ClassInformationMessage goes out
    ''' once.
    ''' </summary>
    Private myKnownClasses As New HashSet(Of String)
    ''' <summary>
    ''' Lets a Race session re-anchor its clock only once, from the first positive S1 value seen.
    ''' </summary>
    Private mySessionStartTimeSetFromFirstSector As Boolean = False

    ''' <summary>
    ''' Column positions in the scoreboard table, taken from the heading texts. A value of -1 means
    ''' the column was not found, and every cell read checks both the -1 case and the row's cell
    ''' count.
    ''' </summary>
    Private carNumberIndex As Integer = -1
    Private carStatusIndex As Integer = -1
    Private carClassIndex As Integer = -1
    Private teamIndex As Integer = -1
    Private driverIndex As Integer = -1
    Private bestLapIndex As Integer = -1
    Private bestLapInIndex As Integer = -1
    Private lastLapGapIndex As Integer = -1
    Private lastLapTimeIndex As Integer = -1
    Private lapNumberIndex As Integer = -1
    Private pitStopIndex As Integer = -1
    Private speedIndex As Integer = -1
    Private s1Index As Integer = -1
    Private s2Index As Integer = -1
    Private s3Index As Integer = -1
    Private s4Index As Integer = -1

    ''' <summary>
    ''' Records that a layout message has gone out; together with myTableInitialized it decides
    ''' whether the session must be re-announced before another layout.
    ''' </summary>
    Private myTrackMessageSent As Boolean = False
    Private mySentRaceControlMessages As New HashSet(Of String)

    Private Enum ScoreboardMode
        Timed
        Race
    End Enum

    Public Enum eJapanChampionship
        SuperGT
        SuperFormula
    End Enum

    ''' <summary>
    ''' Starts the shared session clock at zero from the moment of construction; any later instance
    ''' resets it for all instances.
    ''' </summary>
    Public Sub New()

        SessionTimeDatum_RealTime = Date.Now
        SessionTimeDatum_SessionTime = 0

    End Sub

    ''' <summary>
    ''' Does a linear search on the exact car number text and returns the first match, or Nothing
    ''' when the car is new.
    ''' </summary>
    Protected Function GetCarByID(ByVal anID As String) As HTMLScrapeCar

        For Each aCar As HTMLScrapeCar In myListOfCars
            If aCar.ID = anID Then Return aCar
        Next
        Return Nothing

    End Function

    ''' <summary>
    ''' An empty or Nothing page, or any exception thrown by ProcessHTMLDoc, gives Nothing. A page
    ''' that parses but has no session name gives an empty array instead.
    ''' </summary>
    Public Function ProcessHTMLPage(aPageHTMl As String) As BaseTimingMessage() Implements IHTMLScrapeTSMessageParser.ProcessHTMLPage

        Dim myHTMLDoc As HtmlAgilityPack.HtmlDocument

        If aPageHTMl <> "" Then
            myHTMLDoc = New HtmlAgilityPack.HtmlDocument()
            myHTMLDoc.LoadHtml(aPageHTMl)

            Try
                Return ProcessHTMLDoc(myHTMLDoc)
            Catch ex As Exception
                logger.Error(ex, "{542C3254-8C22-42F1-BB60-3E5AA3A956B5}", "Error parsing HTML document")
            End Try
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Reads the session and flag state first, then the table, and adds messages in the order they
    ''' must be applied. Session and layout messages come before competitor and timing messages, and
    ''' the heartbeat comes last.
    ''' </summary>
    Private Function ProcessHTMLDoc(aDoc As HtmlAgilityPack.HtmlDocument) As BaseTimingMessage()

        Dim myMessageList As New List(Of BaseTimingMessage)
        ' Estimated seconds into the session for this page, from the shared anchor; a session
        ' change or a Race S1 re-anchor further down overwrites it.
        Dim mySessionTime As Double = (Date.Now - SessionTimeDatum_RealTime).TotalSeconds + SessionTimeDatum_SessionTime

        Dim myTrackStatus As Definitions.Enums.eTrackStatus = Definitions.Enums.eTrackStatus.Unknown
        Dim myCurrentSessionNameAsString As String = Nothing
        Dim newSession As Boolean = False
        Dim myNewSessionType As Definitions.Enums.eSessionType

        Try
            ' The session name is the text of the first div under the article. If the lookup
            ' fails, the exception is swallowed and the name stays Nothing, which stops processing
            ' at the early return below.
            Dim myCurrentSessionNameNodes = aDoc.DocumentNode.SelectNodes("/body/article/div")
            If myCurrentSessionNameNodes IsNot Nothing AndAlso myCurrentSessionNameNodes.Count > 0 Then
                myCurrentSessionNameAsString = myCurrentSessionNameNodes(0).InnerText
            End If
        Catch ex As Exception
        End Try

        ' The flag state comes from the src of the first image in the second body div. An unlisted
        ' src leaves the status Unknown; note that green_off maps to FullCourseYellow.
        Try
            ' Get the track status
            Dim myTrackStatusNodes = aDoc.DocumentNode.SelectNodes("/body/div[2]/img")
            If myTrackStatusNodes IsNot Nothing AndAlso myTrackStatusNodes.Count > 0 Then
                For Each aTrackStatusAttr In myTrackStatusNodes(0).Attributes
                    If aTrackStatusAttr.Name = "src" Then
                        Select Case aTrackStatusAttr.Value
                            Case "pages/images/green_off.png"
                                myTrackStatus = Definitions.Enums.eTrackStatus.FullCourseYellow
                            Case "pages/images/green_on.png"
                                myTrackStatus = Definitions.Enums.eTrackStatus.Green
                            Case "pages/images/red_on.png"
                                myTrackStatus = Definitions.Enums.eTrackStatus.Red
                            Case "pages/images/yellow_on.png"
                                myTrackStatus = Definitions.Enums.eTrackStatus.LocalYellow
                        End Select
                    End If
                Next
            End If
        Catch ex As Exception
        End Try

        ' A non-empty name different from the stored one starts a new session. This resets the
        ' clock to zero, clears all column indexes, cars and classes, and sends a
        ' SessionInfoMessage ahead of everything else on this page.
        If myCurrentSessionNameAsString IsNot Nothing AndAlso myCurrentSessionNameAsString <> "" AndAlso myCurrentSessionNameAsString <> myCurrentSessionName Then

            SessionTimeDatum_RealTime = Date.Now
            SessionTimeDatum_SessionTime = 0
            mySessionTime = 0
            mySessionStartTimeSetFromFirstSector = False

            myTrackMessageSent = False
            mySentRaceControlMessages.Clear()

            carNumberIndex = -1
            carClassIndex = -1
            teamIndex = -1
            driverIndex = -1
            bestLapIndex = -1
            bestLapInIndex = -1
            lastLapGapIndex = -1
            lastLapTimeIndex = -1
            lapNumberIndex = -1
            pitStopIndex = -1
            speedIndex = -1
            s1Index = -1
            s2Index = -1
            s3Index = -1
            s4Index = -1

            myCurrentSessionName = myCurrentSessionNameAsString
            myNewSessionType = Definitions.Enums.eSessionType.Practice
            ' For example, "Final Race" gives Race, while "Qualifying 1" stays Practice.
            If myCurrentSessionName.ToLower.Contains("race") Then myNewSessionType = Definitions.Enums.eSessionType.Race
            myCurrentSessionType = myNewSessionType
            myListOfCars.Clear()
            myKnownClasses.Clear()
            myMessageList.Add(New SessionInfoMessage(myCurrentSessionName, myCurrentSessionName, myNewSessionType, Me, Date.Now))
            newSession = True

        End If

        ' With no session name the page yields no messages at all, not even a heartbeat.
        If myCurrentSessionNameAsString Is Nothing Then Return myMessageList.ToArray

        myNewSessionType = myCurrentSessionType
        ' The first tr of this table is the heading row. If the table is absent, only the
        ' heartbeat is sent.
        Dim scoreboardNode = aDoc.DocumentNode.SelectSingleNode("/body/article/section[1]/div[2]/table")
        Dim tableHeadingNode = scoreboardNode?.SelectSingleNode("tr")
        If tableHeadingNode IsNot Nothing AndAlso tableHeadingNode.SelectNodes("th") IsNot Nothing Then

            ' Headings are matched lower-cased and exactly, and unlisted headings are ignored. An
            ' index keeps its old value if its heading is missing from a later page of the same
            ' session.
            For ii = 0 To tableHeadingNode.SelectNodes("th").Count - 1

                Select Case tableHeadingNode.SelectNodes("th")(ii).InnerText.ToLower
                    Case "no." : carNumberIndex = ii
                    Case "inpit" : carStatusIndex = ii
                    Case "class" : carClassIndex = ii
                    Case "machinename" : teamIndex = ii
                    Case "drivername" : driverIndex = ii
                    Case "bestlaptime" : bestLapIndex = ii
                    Case "(l)" : bestLapInIndex = ii
                    Case "gaps" : lastLapGapIndex = ii
                    Case "lastlaptime" : lastLapTimeIndex = ii
                    Case "laps" : lapNumberIndex = ii
                    Case "pit" : pitStopIndex = ii
                    Case "speed" : speedIndex = ii
                    Case "s1" : s1Index = ii
                    Case "s2" : s2Index = ii
                    Case "s3" : s3Index = ii
                    Case "s4" : s4Index = ii
                End Select

            Next

            If newSession OrElse Not myTableInitialized Then
                ' Outside a new session, a layout that was already sent is preceded by a session
                ' with random GUID names and then the current session again, so the new layout
                ' follows a fresh session announcement.
                If Not newSession AndAlso myTrackMessageSent Then
                    myMessageList.Add(New SessionInfoMessage(Guid.NewGuid.ToString, Guid.NewGuid.ToString, myNewSessionType, Me, Date.Now))
                    myMessageList.Add(New SessionInfoMessage(myCurrentSessionName, myCurrentSessionName, myNewSessionType, Me, Date.Now))
                End If

                ' All four sector headings give the 4-sector layout and S1 to S3 give the 3-sector
                ' one. Any other mix, such as only S1 and S2, gives the single-sector layout.
                If s1Index >= 0 AndAlso s2Index >= 0 AndAlso s3Index >= 0 AndAlso s4Index >= 0 Then
                    myMessageList.Add(CreateDefault4SectorTrack())
                    myTrackMessageSent = True
                ElseIf s1Index >= 0 AndAlso s2Index >= 0 AndAlso s3Index >= 0 Then
                    myMessageList.Add(CreateDefault3SectorTrack())
                    myTrackMessageSent = True
                Else
                    myMessageList.Add(CreateDefault1SectorTrack())
                    myTrackMessageSent = True
                End If

            End If

            myTableInitialized = True

            If scoreboardNode.SelectNodes("tr") IsNot Nothing Then

                ' The heading row holds th rather than td, so the td check skips it. Each row has
                ' its own Try, so one malformed row is logged and the rest are still processed.
                For Each aNode As HtmlAgilityPack.HtmlNode In scoreboardNode.SelectNodes("tr")

                    Try

                        If aNode.SelectSingleNode("td") IsNot Nothing Then

                            ' A value of -1 marks a field that was absent or blank on this row,
                            ' and later checks test for negative versus positive. A class of
                            ' "Unknown" is never announced.
                            Dim aCarNumber As String = ""
                            Dim aClassname As String = "Unknown"
                            Dim aTeam As String = ""
                            Dim aDriverName As String = ""
                            Dim aLastLaptime As Double = -1
                            Dim aBestLaptime As Double = -1
                            Dim aBestLapIn As Integer = -1
                            ' Every car gets this same fixed make string, because no heading is
                            ' mapped to a make column.
                            Dim aMessageMake As String = "%^&*&^%"
                            Dim s1Time As Double = -1
                            Dim s2Time As Double = -1
                            Dim s3Time As Double = -1
                            Dim s4Time As Double = -1
                            Dim speedTrapTime As Double = -1
                            Dim isInPits As Boolean = False
                            Dim LapNumber As Integer = -1

                            Dim aCar As HTMLScrapeCar = Nothing

                            ' The car number text is the car's ID. A row without it is skipped
                            ' entirely.
                            If carNumberIndex >= 0 AndAlso carNumberIndex < aNode.SelectNodes("td").Count Then aCarNumber = aNode.SelectNodes("td")(carNumberIndex).InnerText
                            If aCarNumber <> "" Then

                                aCar = GetCarByID(aCarNumber)

                                If carClassIndex >= 0 AndAlso carClassIndex < aNode.SelectNodes("td").Count Then
                                    aClassname = aNode.SelectNodes("td")(carClassIndex).InnerText
                                    If aClassname = "" Then aClassname = "Unknown"
                                End If

                                ' The car counts as in the pits when the cell's HTML, markup
                                ' included, contains an upper-case "P".
                                If carStatusIndex >= 0 AndAlso carStatusIndex < aNode.SelectNodes("td").Count Then isInPits = aNode.SelectNodes("td")(carStatusIndex).InnerHtml.Contains("P")

                                If teamIndex >= 0 AndAlso teamIndex < aNode.SelectNodes("td").Count Then aTeam = aNode.SelectNodes("td")(teamIndex).InnerText
                                If driverIndex >= 0 AndAlso driverIndex < aNode.SelectNodes("td").Count Then aDriverName = aNode.SelectNodes("td")(driverIndex).InnerText

                                If lapNumberIndex >= 0 AndAlso lapNumberIndex < aNode.SelectNodes("td").Count Then
                                    Dim aCurrentLapNumberString As String = aNode.SelectNodes("td")(lapNumberIndex).InnerText
                                    If aCurrentLapNumberString <> "" Then
                                        ' A failed TryParse sets LapNumber to 0, not -1. For
                                        ' example, a cell reading "-" becomes 0 and is later
                                        ' dropped by the LapNumber > 0 check.
                                        Integer.TryParse(aCurrentLapNumberString, LapNumber)
                                    End If
                                End If

                                If lastLapTimeIndex >= 0 AndAlso lastLapTimeIndex < aNode.SelectNodes("td").Count Then
                                    Dim aLaptimeString As String = aNode.SelectNodes("td")(lastLapTimeIndex).InnerText
                                    If aLaptimeString <> "" Then
                                        ' The apostrophe is passed as the minutes separator for
                                        ' this page's time format.
                                        aLastLaptime = BeldeVel.Core.NETStandard.Helpers.LapTimeStrings.ConvertTimeStringToDouble(aLaptimeString, "'"c)
                                    End If
                                End If

                                If bestLapIndex >= 0 AndAlso bestLapIndex < aNode.SelectNodes("td").Count Then
                                    ' The best lap is read from InnerHtml, whereas the last lap is
                                    ' read from InnerText.
                                    Dim aBestLaptimeString As String = aNode.SelectNodes("td")(bestLapIndex).InnerHtml
                                    If aBestLaptimeString <> "" Then
                                        aBestLaptime = BeldeVel.Core.NETStandard.Helpers.LapTimeStrings.ConvertTimeStringToDouble(aBestLaptimeString, "'"c)
                                    End If
                                End If

                                If bestLapInIndex >= 0 AndAlso bestLapInIndex < aNode.SelectNodes("td").Count Then
                                    Dim aBestLapInString As String = aNode.SelectNodes("td")(bestLapInIndex).InnerText
                                    ' A cell that fails to parse gives 0, which passes the -1
                                    ' check below, so the best-lap update is sent with lap 0.
                                    If aBestLapInString <> "" Then Integer.TryParse(aBestLapInString, aBestLapIn)
                                End If

                                ' Sectors are read only when S1 to S3 are all mapped; S4 also
                                ' needs its own index to be found.
                                If s1Index >= 0 AndAlso s2Index >= 0 AndAlso s3Index >= 0 Then
                                    Dim aSString As String = ""
                                    If s1Index < aNode.SelectNodes("td").Count Then
                                        aSString = aNode.SelectNodes("td")(s1Index).InnerText
                                        If aSString <> "" Then s1Time = BeldeVel.Core.NETStandard.Helpers.LapTimeStrings.ConvertTimeStringToDouble(aSString, "'"c)
                                    End If
                                    If s2Index < aNode.SelectNodes("td").Count Then
                                        aSString = aNode.SelectNodes("td")(s2Index).InnerText
                                        If aSString <> "" Then s2Time = BeldeVel.Core.NETStandard.Helpers.LapTimeStrings.ConvertTimeStringToDouble(aSString, "'"c)
                                    End If
                                    If s3Index < aNode.SelectNodes("td").Count Then
                                        aSString = aNode.SelectNodes("td")(s3Index).InnerText
                                        If aSString <> "" Then s3Time = BeldeVel.Core.NETStandard.Helpers.LapTimeStrings.ConvertTimeStringToDouble(aSString, "'"c)
                                    End If
                                    If s4Index >= 0 AndAlso s4Index < aNode.SelectNodes("td").Count Then
                                        aSString = aNode.SelectNodes("td")(s4Index).InnerText
                                        If aSString <> "" Then s4Time = BeldeVel.Core.NETStandard.Helpers.LapTimeStrings.ConvertTimeStringToDouble(aSString, "'"c)
                                    End If
                                End If

                                ' In a Race session the first positive S1 re-anchors the clock to
                                ' that value. For example, an S1 of 35.2 read at 14:00:00 means a
                                ' page at 14:00:10 reports 45.2. Messages built for earlier rows
                                ' of this page keep the old session time.
                                If Not mySessionStartTimeSetFromFirstSector Then
                                    If myCurrentSessionType = Definitions.Enums.eSessionType.Race AndAlso s1Time > 0 Then
                                        SessionTimeDatum_RealTime = Date.Now
                                        SessionTimeDatum_SessionTime = s1Time
                                        mySessionTime = s1Time
                                        mySessionStartTimeSetFromFirstSector = True
                                    End If
                                End If


                                If speedIndex >= 0 AndAlso speedIndex < aNode.SelectNodes("td").Count Then
                                    ' A failed parse leaves 0, which the > 0 check below
                                    ' suppresses.
                                    Double.TryParse(aNode.SelectNodes("td")(speedIndex).InnerText.Trim, speedTrapTime)
                                End If

                                ' Announces each real class name once per session, before any
                                ' competitor that uses it.
                                If aClassname <> "" AndAlso aClassname <> "Unknown" AndAlso Not myKnownClasses.Contains(aClassname) Then
                                    myMessageList.Add(New ClassInformationMessage(aClassname, aClassname))
                                    myKnownClasses.Add(aClassname)
                                End If

                                Dim wasNewCar As Boolean = False
                                If aCar Is Nothing Then
                                    ' A new car is sized for four sectors only when S4 sits at a
                                    ' column index above 0; otherwise it gets three. A
                                    ' CompetitorMessage then registers it with its class and team.
                                    aCar = New HTMLScrapeCar(aCarNumber, aMessageMake, aTeam)
                                    If s4Index > 0 Then
                                        aCar.UpdateNumberOfSectors(4)
                                    Else
                                        aCar.UpdateNumberOfSectors(3)
                                    End If

                                    myListOfCars.Add(aCar)
                                    myMessageList.Add(New CompetitorMessage(aCar.ID, aCar.ID, 0, CompetitorMessage.eParticipantCategory.Competitor, aClassname, aTeam, aMessageMake))
                                    wasNewCar = True
                                Else
                                    ' When an existing car's team changes, its CompetitorMessage
                                    ' is sent again.
                                    If aMessageMake <> aCar.CarMake OrElse aTeam <> aCar.Team Then
                                        aCar.CarMake = aMessageMake
                                        aCar.Team = aTeam
                                        myMessageList.Add(New CompetitorMessage(aCar.ID, aCar.ID, 0, CompetitorMessage.eParticipantCategory.Competitor, aClassname, aTeam, aMessageMake))
                                    End If
                                End If

                                ' A blank driver cell is ignored, so it never clears the stored
                                ' driver name.
                                If aDriverName <> "" Then
                                    If aDriverName <> aCar.DriverName Then
                                        aCar.DriverName = aDriverName
                                        myMessageList.Add(New DriverMessage("", aDriverName, aCar.ID, True))
                                    End If
                                End If

                                ' A sector time is sent only when it differs from the cached one.
                                ' A blank cell resets the cache to -1, so the same time
                                ' reappearing is sent again. For example, 40.1, then blank, then
                                ' 40.1 gives two crossings, while a 0 leaves the cache unchanged.
                                If s1Time > 0 Then
                                    If aCar.LastSectorTimes(0) <> s1Time Then
                                        aCar.LastSectorTimes(0) = s1Time
                                        myMessageList.Add(New AdvSectorTimeLineCrossing(aCar.ID, "1", -1, s1Time, False, mySessionTime, False))
                                    End If
                                ElseIf s1Time < 0 Then
                                    aCar.LastSectorTimes(0) = -1
                                End If

                                If s2Time > 0 Then
                                    If aCar.LastSectorTimes(1) <> s2Time Then
                                        aCar.LastSectorTimes(1) = s2Time
                                        myMessageList.Add(New AdvSectorTimeLineCrossing(aCar.ID, "2", -1, s2Time, False, mySessionTime, False))
                                    End If
                                ElseIf s2Time < 0 Then
                                    aCar.LastSectorTimes(1) = -1
                                End If

                                If s3Time > 0 Then
                                    If aCar.LastSectorTimes(2) <> s3Time Then
                                        aCar.LastSectorTimes(2) = s3Time
                                        myMessageList.Add(New AdvSectorTimeLineCrossing(aCar.ID, "3", -1, s3Time, True, mySessionTime, False))
                                    End If
                                ElseIf s3Time < 0 Then
                                    aCar.LastSectorTimes(2) = -1
                                End If

                                ' S4 is handled only when the S4 column sits at an index above 0,
                                ' matching how the car was sized.
                                If s4Index > 0 Then
                                    If s4Time > 0 Then
                                        If aCar.LastSectorTimes(3) <> s4Time Then
                                            aCar.LastSectorTimes(3) = s4Time
                                            myMessageList.Add(New AdvSectorTimeLineCrossing(aCar.ID, "4", -1, s4Time, True, mySessionTime, False))
                                        End If
                                    ElseIf s4Time < 0 Then
                                        aCar.LastSectorTimes(3) = -1
                                    End If

                                End If

                                ' The speed-trap crossing is sent on every page where the value is
                                ' positive, not only when it changes.
                                If speedTrapTime > 0 Then
                                    myMessageList.Add(New SpeedTrapCrossingMessage(aCar.ID, "Speed1", speedTrapTime, -1, -1, mySessionTime, True))
                                End If

                                ' Sends pit messages only on a transition, using the cached
                                ' IsInPits state from the previous page.
                                If isInPits AndAlso Not aCar.IsInPits Then
                                    myMessageList.Add(New PitInMessage(aCar.ID, mySessionTime, -1))
                                    aCar.IsInPits = True
                                ElseIf Not isInPits AndAlso aCar.IsInPits Then
                                    myMessageList.Add(New PitOutMessage(aCar.ID, mySessionTime, -1, -1))
                                    aCar.IsInPits = False
                                End If

                                Dim addedLaptime As Boolean = False
                                ' A positive last-lap time that differs from the cached one is
                                ' taken as a new line crossing.
                                If aLastLaptime > 0 AndAlso aCar.LastLapTime <> aLastLaptime Then
                                    aCar.LastLapTime = aLastLaptime
                                    myMessageList.Add(New BasicTimeCrossingMessage(aCar.ID, aLastLaptime, mySessionTime, False, False))
                                    addedLaptime = True
                                End If

                                ' Results are refreshed only on pages without a crossing, and then
                                ' only for a new car, after more than one minute, or when the car
                                ' has never been refreshed. This throttles each car to roughly one
                                ' results update per minute.
                                If Not addedLaptime AndAlso (wasNewCar OrElse (Date.Now - aCar.LastResultsUpdate).TotalMinutes > 1 OrElse Not aCar.ResultUpdated) Then
                                    aCar.LastResultsUpdate = Date.Now
                                    aCar.ResultUpdated = True
                                    If LapNumber <> -1 Then
                                        ' If we know the lap number but not the time, this means a lap is incomplete due to not passing the line
                                        If aLastLaptime <= 0 OrElse s3Time <= 0 Then
                                            If aLastLaptime < 0 AndAlso s3Time < 0 Then
                                                LapNumber -= 1
                                            Else
                                                LapNumber = -1
                                            End If
                                        End If

                                        ' A value of 1 that was decremented to 0 is not sent.
                                        If LapNumber > 0 Then
                                            myMessageList.Add(New LaptimeResultsUpdateMessage(aCar.ID, LapNumber, aLastLaptime, -1, -1, -1))
                                        End If
                                    End If

                                    ' The best lap is sent only when both its time and its lap
                                    ' number were read.
                                    If aBestLaptime <> -1 AndAlso aBestLapIn <> -1 Then
                                        myMessageList.Add(New LaptimeResultsUpdateMessage(aCar.ID, -1, -1, aBestLaptime, aBestLapIn, -1))
                                    End If
                                End If

                            End If

                        End If

                    Catch ex As Exception
                        logger.Error(ex, "{02E13795-CD27-4EFA-BF7B-DE5BEF51B46C}", "Error processing car in Super GT HTML scrape")
                    End Try

                Next

            End If

        End If

        ' Sent for every page that has a session name, with the flag status and the session time.
        myMessageList.Add(New HeartbeatMessage(myTrackStatus, -1, -1, mySessionTime, -1))

        Return myMessageList.ToArray

    End Function

    ''' <summary>
    ''' A fallback layout of three 1000-unit sectors, 3000 in total. Each sector's second and third
    ''' strings chain from the previous sector's end, with S1 wrapping round from "3". Subclasses
    ''' can override it.
    ''' </summary>
    Protected Overridable Function CreateDefault3SectorTrack() As AdvTrackInformationMessage

        Dim s1Info As New DataContainers.SectorInfo("S1", "3", "1", 1000, False, True)
        Dim s2Info As New DataContainers.SectorInfo("S2", "1", "2", 1000, False, False)
        Dim s3Info As New DataContainers.SectorInfo("S3", "2", "3", 1000, True, False)
        Dim myStartFinishSectors As New List(Of DataContainers.SectorInfo)
        myStartFinishSectors.Add(s1Info)
        myStartFinishSectors.Add(s2Info)
        myStartFinishSectors.Add(s3Info)
        Dim myPitInSectors As New List(Of DataContainers.SectorInfo)
        Dim myPitOutSectors As New List(Of DataContainers.SectorInfo)
        Dim speedTrap1 As New DataContainers.SpeedTrapInfo("Speed1", 0)
        Dim speedTraps As New List(Of DataContainers.SpeedTrapInfo)
        speedTraps.Add(speedTrap1)
        Return New AdvTrackInformationMessage(myStartFinishSectors, myPitInSectors, myPitOutSectors, speedTraps, New List(Of DataContainers.SectorInfo), "Default Super GT Track", 3000, 3, "3", False)

    End Function

    ''' <summary>
    ''' The same chained pattern as the 3-sector layout, but with four sectors of 1000 each, 4000 in
    ''' total; S4 carries the final-sector flag instead of S3.
    ''' </summary>
    Protected Overridable Function CreateDefault4SectorTrack() As AdvTrackInformationMessage

        Dim s1Info As New DataContainers.SectorInfo("S1", "4", "1", 1000, False, True)
        Dim s2Info As New DataContainers.SectorInfo("S2", "1", "2", 1000, False, False)
        Dim s3Info As New DataContainers.SectorInfo("S3", "2", "3", 1000, False, False)
        Dim s4Info As New DataContainers.SectorInfo("S4", "3", "4", 1000, True, False)
        Dim myStartFinishSectors As New List(Of DataContainers.SectorInfo)
        myStartFinishSectors.Add(s1Info)
        myStartFinishSectors.Add(s2Info)
        myStartFinishSectors.Add(s3Info)
        myStartFinishSectors.Add(s4Info)
        Dim myPitInSectors As New List(Of DataContainers.SectorInfo)
        Dim myPitOutSectors As New List(Of DataContainers.SectorInfo)
        Dim speedTrap1 As New DataContainers.SpeedTrapInfo("Speed1", 0)
        Dim speedTraps As New List(Of DataContainers.SpeedTrapInfo)
        speedTraps.Add(speedTrap1)
        Return New AdvTrackInformationMessage(myStartFinishSectors, myPitInSectors, myPitOutSectors, speedTraps, New List(Of DataContainers.SectorInfo), "Default Super GT Track", 4000, 4, "4", False)

    End Function

    ''' <summary>
    ''' A single sector that both starts and ends at "1", with both flags set; unlike the other
    ''' layouts it cannot be overridden.
    ''' </summary>
    Protected Function CreateDefault1SectorTrack() As AdvTrackInformationMessage

        Dim s1Info As New DataContainers.SectorInfo("S1", "1", "1", 1000, True, True)
        Dim myStartFinishSectors As New List(Of DataContainers.SectorInfo)
        myStartFinishSectors.Add(s1Info)
        Dim myPitInSectors As New List(Of DataContainers.SectorInfo)
        Dim myPitOutSectors As New List(Of DataContainers.SectorInfo)
        Dim speedTrap1 As New DataContainers.SpeedTrapInfo("Speed1", 0)
        Dim speedTraps As New List(Of DataContainers.SpeedTrapInfo)
        speedTraps.Add(speedTrap1)
        Return New AdvTrackInformationMessage(myStartFinishSectors, myPitInSectors, myPitOutSectors, speedTraps, New List(Of DataContainers.SectorInfo), "Default Super GT Track", 1000, 1, "1", False)

    End Function

    ''' <summary>
    ''' Returns no messages at start-up; the track layout is instead sent from ProcessHTMLDoc when
    ''' the first table is read.
    ''' </summary>
    Public Function GetInitializationMessages() As BaseTimingMessage() Implements IHTMLScrapeTSMessageParser.GetInitializationMessages

        Return Nothing

    End Function

End Class
