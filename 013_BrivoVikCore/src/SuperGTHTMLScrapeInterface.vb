' Turns successive snapshots of a SuperGT or SuperFormula live timing HTML page into timing
' messages, comparing each snapshot with per-car state kept from the previous one so that most
' messages go out only when something changes. ProcessHTMLPage picks the championship layout and
' parses the HTML. ProcessHTMLDoc then reads the session name and flag icon, resets all state when
' the session name changes, and maps header text to column positions. It emits a track layout once
' per session, a heartbeat per page, and per-car competitor, driver, sector, speed, pit, lap and
' result messages. Column indexes, the car list and the known class set persist between calls, so
' pages must reach one instance in time order. The session clock lives in Shared properties, so
' every instance reads and moves the same datum, and the session start time interface reads and
' writes it directly.
Imports BeldeVel.Core.NETStandard.Helpers
Imports BeldeVel.Core.NETStandard.Logging
Imports BrivoVik.Core.Definitions.Communication
Imports BrivoVik.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.Enums
Imports HtmlAgilityPack

<TSMessageParserAttribute("{3C608FDC-C9E2-4400-8BE3-E02E2A80C514}", "SuperGT/SuperFormula HTML Scraping", "1.0.0",
                          HTMLRequiresIFrameRead:=True)>
Public Class SuperGTHTMLScrapeInterface : Implements IHTMLScrapeTSMessageParser
    Implements ISetSessionStartTimeMessageParser

    ''' <summary>
    ''' Chosen on every page from its content and used only to pick the XPath of the column header
    ''' table.
    ''' </summary>
    Public Enum eJapanChampionship
        SuperGT
        SuperFormula
    End Enum

    ''' <summary>
    ''' Wall-clock instant at which the session clock read SessionTimeDatum_SessionTime; elapsed
    ''' session seconds are the time since this instant plus that offset. Being Shared, it is common
    ''' to every instance and is reset to Now whenever a new session name is seen.
    ''' </summary>
    Public Shared Property SessionTimeDatum_RealTime As DateTime = DateTime.Now

    ''' <summary>
    ''' Session seconds at SessionTimeDatum_RealTime. Example: a datum set 90 seconds ago with
    ''' offset 0 gives a session time of 90 on the next page. This class only sets it back to 0 on a
    ''' session change.
    ''' </summary>
    Public Shared Property SessionTimeDatum_SessionTime As Double = 0

    ''' <summary>
    ''' Last detected championship; persists between pages but is overwritten by each non-empty
    ''' page.
    ''' </summary>
    Private myChampionshipName As eJapanChampionship = eJapanChampionship.SuperGT

    Public Sub New()

    End Sub

    Private Shared logger As ExtendedLogger = NLog.LogManager.GetCurrentClassLogger(GetType(ExtendedLogger))
    ''' <summary>
    ''' Cars seen in the current session, found by number through GetCarByID; each entry holds the
    ''' last sent values used for change detection, and all are dropped when the session name
    ''' changes.
    ''' </summary>
    Protected myListOfCars As List(Of HTMLScrapeCar) = New List(Of HTMLScrapeCar)
    ''' <summary>
    ''' Starts empty, so the first non-empty session name read is always treated as a session
    ''' change.
    ''' </summary>
    Private myCurrentSessionName As String = ""
    ''' <summary>
    ''' Set once a header table has been found; nothing in this class clears it, so after the first
    ''' read only a session change brings another track message.
    ''' </summary>
    Private myTableInitialized As Boolean = False
    ''' <summary>
    ''' Class names already announced with a ClassInformationMessage in this session, so each is
    ''' sent once per session.
    ''' </summary>
    Private myKnownClasses As HashSet(Of String) = New HashSet(Of String)

    ''' <summary>
    ''' Returns the Shared datum, so every instance gives the same value.
    ''' </summary>
    Public Function GetSessionStartTime() As Date Implements ISetSessionStartTimeMessageParser.GetSessionStartTime
        Return SessionTimeDatum_RealTime
    End Function

    ''' <summary>
    ''' Moving the datum shifts the session time of every later page, since ProcessHTMLDoc measures
    ''' elapsed time from it; a later session change overwrites it with Now.
    ''' </summary>
    Public Sub UpdateSessionStartTime(aNewTime As Date) Implements ISetSessionStartTimeMessageParser.UpdateSessionStartTime
        SessionTimeDatum_RealTime = aNewTime
    End Sub

    ''' <summary>
    ''' Day-first, 24-hour pattern for showing and entering the start time.
    ''' </summary>
    Public Function GetDateTimeFormatForUser() As String Implements ISetSessionStartTimeMessageParser.GetDateTimeFormatForUser
        Return "dd/MM/yyyy HH:mm:ss"
    End Function


    Private Enum ScoreboardMode
        Timed
        Race
    End Enum


    ''' <summary>
    ''' Column positions among the header row's child nodes, found by header text; -1 means the
    ''' column has not been seen. They persist between pages and are only reset on a session change,
    ''' so a column that disappears from a later header keeps its old position.
    ''' </summary>
    Private carNumberIndex As Integer = -1
    Private carStatusIndex As Integer = -1
    Private carClassIndex As Integer = -1
    Private teamDriverIndex As Integer = -1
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
    ''' True once a track layout message has been emitted for the current session; cleared on
    ''' session change.
    ''' </summary>
    Private myTrackMessageSent As Boolean = False
    ''' <summary>
    ''' Cleared on each session change.
    ''' </summary>
    Private mySentRaceControlMessages As HashSet(Of String) = New HashSet(Of String)

    ''' <summary>
    ''' Linear search by car number text; returns the first match, or Nothing, which the caller
    ''' takes as a new car.
    ''' </summary>
    Protected Function GetCarByID(anID As String) As HTMLScrapeCar
        For Each lCar In myListOfCars
            If lCar.ID = anID Then
                Return lCar
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns Nothing for an empty page and also when parsing throws, after logging. In VB a
    ''' Nothing string compares equal to an empty string, so a null page takes the same path. The
    ''' championship test is a case-insensitive search for the word anywhere in the page, so any
    ''' page without it is read with the SuperGT layout.
    ''' </summary>
    Public Function ProcessHTMLPage(aPageHTMl As String) As BaseTimingMessage() Implements _
        IHTMLScrapeTSMessageParser.ProcessHTMLPage
        If aPageHTMl <> "" Then
            If aPageHTMl.ToLower().Contains("superformula") Then
                myChampionshipName = eJapanChampionship.SuperFormula
            Else
                myChampionshipName = eJapanChampionship.SuperGT
            End If

            Dim aDoc As HtmlDocument = New HtmlDocument()
            aDoc.LoadHtml(aPageHTMl)

            Try
                ' Per-row failures are caught inside ProcessHTMLDoc; this catch covers the header
                ' and track steps, which have no handler of their own.
                Return ProcessHTMLDoc(aDoc)
            Catch ex As Exception
                logger.Error(ex, "{542C3254-8C22-42F1-BB60-3E5AA3A956B5}", "Error parsing HTML document")
            End Try
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Builds the messages for one page in a fixed order: a session start first on a session
    ''' change, then at most one track layout, a heartbeat, then per-car messages. Returns an empty
    ''' array when no session name can be read and never returns Nothing itself.
    ''' </summary>
    Private Function ProcessHTMLDoc(aDoc As HtmlDocument) As BaseTimingMessage()
        Dim lReturnList As List(Of BaseTimingMessage) = New List(Of BaseTimingMessage)

        ' Computed before any reset below, so on a page that starts a new session the heartbeat
        ' and crossings still carry time measured from the old datum.
        Dim lSessionTime As Double = (DateTime.Now - SessionTimeDatum_RealTime).TotalSeconds + SessionTimeDatum_SessionTime

        Dim lTrackStatus As eTrackStatus = eTrackStatus.Unknown

        ' Stays Nothing when the list item is missing or the lookup throws, which makes the method
        ' return early further down.
        Dim lSessionName As String = Nothing

        Try
            ' The first list item under the second top-level div holds the session name.
            Dim lSessionName_List = aDoc.DocumentNode.SelectNodes("/body/div[2]/ul[1]/li")
            If lSessionName_List IsNot Nothing AndAlso lSessionName_List.Count > 0 Then
                lSessionName = lSessionName_List(0).InnerText
            End If
        Catch lEx As Exception

        End Try

        Try
            ' Only the first image's src is inspected; an unrecognised icon leaves the status
            ' Unknown, which the heartbeat then carries.
            Dim lStatusIcons As HtmlNodeCollection = aDoc.DocumentNode.SelectNodes("/body/div[2]/img")
            If lStatusIcons IsNot Nothing AndAlso lStatusIcons.Count > 0 Then
                For Each lAttr In lStatusIcons(0).Attributes
                    If lAttr.Name = "src" Then
                        Select Case lAttr.Value
                            Case "pages/images/green_off.png"
                                lTrackStatus = eTrackStatus.NoFlags
                            Case "pages/images/green_on.png"
                                lTrackStatus = eTrackStatus.Green
                            Case "pages/images/red_on.png"
                                lTrackStatus = eTrackStatus.Red
                            Case "pages/images/yellow_on.png"
                                lTrackStatus = eTrackStatus.FCY
                        End Select
                    End If
                Next
            End If
        Catch lEx As Exception

        End Try

        Dim lSessionChanged As Boolean = False
        ' Only recomputed when this page starts a session, so on every other pass it stays
        ' Practice, including in the session info messages re-sent below.
        Dim lSessionType As eSessionType = eSessionType.Practice

        ' An empty name neither counts as a change nor replaces the current one, so such a page is
        ' processed with the existing columns and cars.
        If lSessionName IsNot Nothing AndAlso lSessionName <> "" AndAlso lSessionName <> myCurrentSessionName Then
            ' Restarts the Shared session clock from now with zero offset, which also replaces any
            ' start time set through UpdateSessionStartTime.
            SessionTimeDatum_RealTime = DateTime.Now
            SessionTimeDatum_SessionTime = 0
            ' A new session needs its own track message, so the flag is cleared here.
            myTrackMessageSent = False
            mySentRaceControlMessages.Clear()

            'Reset column indexes
            carNumberIndex = -1
            ' Columns must be found again from the new session's header, since the layout can
            ' differ between sessions.
            carStatusIndex = -1
            carClassIndex = -1
            teamDriverIndex = -1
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

            myCurrentSessionName = lSessionName
            ' Case-insensitive, so names such as Race 1 or RACE both give Race; anything else
            ' stays Practice.
            If myCurrentSessionName.ToLower().Contains("race") Then
                lSessionType = eSessionType.Race
            End If
            ' Clearing the cars means every car is announced again with a CompetitorMessage, and
            ' its stored sector, lap and pit values start from a new object.
            myListOfCars.Clear()
            myKnownClasses.Clear()

            'Send session start message
            lReturnList.Add(New SessionInfoMessage(myCurrentSessionName, myCurrentSessionName, lSessionType, Me,
                                                   System.DateTime.Now))

            ' Forces the track layout to be re-sent on this page even though the table was
            ' initialised before.
            lSessionChanged = True
        End If

        ' No readable session name: return what has been gathered, which is empty here since a
        ' session change needs a name.
        If lSessionName Is Nothing Then
            Return lReturnList.ToArray()
        End If

        'Process table
        Dim lTableNodes As HtmlNodeCollection
        ' SuperGT headers sit in a thead under the fourth div and SuperFormula headers in a tbody
        ' under the third div; car rows are read from the fourth div for both.
        If myChampionshipName = eJapanChampionship.SuperGT Then
            lTableNodes = aDoc.DocumentNode.SelectNodes("/body/div[4]/div/div[1]/table/thead")
        Else
            lTableNodes = aDoc.DocumentNode.SelectNodes("/body/div[3]/table/tbody")
        End If
        If lTableNodes IsNot Nothing Then
            If lTableNodes.Nodes IsNot Nothing Then

                ' Each header row's child nodes are matched by their lower-cased text; a later row
                ' or cell with the same text overwrites an earlier index. Child nodes are counted
                ' here the same way as the car row cells below, so the positions line up only when
                ' both rows are laid out alike.
                For lNodeIndex As Integer = 0 To lTableNodes.Nodes.Count - 1
                    Dim lColumnNode As HtmlNode = lTableNodes.Nodes(lNodeIndex)
                    For i As Integer = 0 To lColumnNode.ChildNodes.Count - 1
                        'Get index of necessary columns
                        Select Case lColumnNode.ChildNodes(i).InnerText.ToLower()
                            Case "no."
                                carNumberIndex = i
                            ' A cell with no text is taken as the status column; if several are
                            ' empty, the last one wins.
                            Case ""
                                carStatusIndex = i
                            Case "cls"
                                carClassIndex = i
                            Case "driver/team"
                                teamDriverIndex = i
                            ' Both header spellings map to the same best lap column.
                            Case "best"
                                bestLapIndex = i
                            Case "besttime"
                                bestLapIndex = i
                            Case "(l)"
                                bestLapInIndex = i
                            Case "gap"
                                lastLapGapIndex = i
                            Case "lastlap"
                                lastLapTimeIndex = i
                            Case "laps"
                                lapNumberIndex = i
                            Case "pit"
                                pitStopIndex = i
                            Case "speed"
                                speedIndex = i
                            Case "s1"
                                s1Index = i
                            Case "s2"
                                s2Index = i
                            Case "s3"
                                s3Index = i
                            Case "s4"
                                s4Index = i
                        End Select
                    Next
                Next

                'Add these sector messages even if the track info is the same as before if session has been 
                ' restarted. This ensures the sector definitions are correct if the track layout and session 
                'name are the same for different sessions
                If lSessionChanged OrElse Not myTableInitialized Then
                    ' Inside this block, this branch means the table is read for the first time
                    ' while a track message was already sent without a session change; the first
                    ' message has random names so it starts a separate set.
                    If Not lSessionChanged AndAlso myTrackMessageSent Then
                        'Add session info message to start a brand new set of session messages. This ensures the old
                        ' track message and the new one are in different sets (cleared for use) so they're both respected
                        lReturnList.Add(New SessionInfoMessage(Guid.NewGuid.ToString(), Guid.NewGuid.ToString(), lSessionType,
                                                               Me, DateTime.Now))
                        'Add in a new session info message/track message set so that the session details remain the same
                        lReturnList.Add(New SessionInfoMessage(myCurrentSessionName, myCurrentSessionName, lSessionType, Me,
                                                               DateTime.Now))
                    End If

                    ' Layout follows the sector columns found: four when S1 to S4 all exist, three
                    ' when S1 to S3 exist, otherwise a single sector covering the whole lap.
                    If s1Index >= 0 AndAlso s2Index >= 0 AndAlso s3Index >= 0 AndAlso s4Index >= 0 Then
                        lReturnList.Add(CreateDefault4SectorTrack())
                        myTrackMessageSent = True
                    ElseIf s1Index >= 0 AndAlso s2Index >= 0 AndAlso s3Index >= 0 Then
                        lReturnList.Add(CreateDefault3SectorTrack())
                        myTrackMessageSent = True
                    Else
                        lReturnList.Add(CreateDefault1SectorTrack())
                        myTrackMessageSent = True
                    End If
                End If

                ' Together with the session flag, this limits track messages to the first table
                ' read and one per new session.
                myTableInitialized = True

                'Send heartbeat message
                lReturnList.Add(New HeartbeatMessage(lTrackStatus, -1, -1, lSessionTime, -1))

                'Process car and driver list
                Dim lCarTable As HtmlNodeCollection = aDoc.DocumentNode.SelectNodes("/body/div[4]/div")
                ' Each child div of the fourth top-level div is a car row, except header rows
                ' whose class is h or th.
                If lCarTable IsNot Nothing AndAlso lCarTable.Nodes.Count > 0 Then
                    For Each lCarNode As HtmlNode In lCarTable.Nodes
                        Select Case lCarNode.GetAttributeValue("class", "")
                            Case "h", "th"
                            Case Else
                                ' A failure in one row is logged and skipped, so the remaining
                                ' cars on the page are still processed.
                                Try
                                    ' Cells are the child nodes of the first tr of the row's inner
                                    ' table; rows lacking this structure or having an empty tr are
                                    ' ignored.
                                    If lCarNode.SelectSingleNode("table") IsNot Nothing _
                                    AndAlso lCarNode.SelectSingleNode("table").SelectSingleNode("tbody") IsNot Nothing _
                                    AndAlso lCarNode.SelectSingleNode("table").SelectSingleNode("tbody").SelectSingleNode("tr") _
                                    IsNot Nothing _
                                    AndAlso lCarNode.SelectSingleNode("table").SelectSingleNode("tbody").SelectSingleNode("tr") _
                                        .HasChildNodes Then
                                        Dim lTableInnerList As HtmlNodeCollection _
                                                = lCarNode.SelectSingleNode("table").SelectSingleNode("tbody") _
                                                    .SelectSingleNode("tr").ChildNodes

                                        Dim lCar As HTMLScrapeCar = Nothing
                                        Dim lCarNumber As String = ""
                                        Dim lClass As String = "Unknown"
                                        Dim lTeam As String = ""
                                        Dim lDriver As String = ""
                                        ' -1 marks a cell that is missing, blank or outside the
                                        ' row; later steps treat a negative value as absent.
                                        Dim lLastLapTime As Double = -1
                                        Dim lBestLapTime As Double = -1
                                        Dim lBestLapNumber As Integer = -1

                                        Dim lLastLapS1 As Double = -1
                                        Dim lLastLapS2 As Double = -1
                                        Dim lLastLapS3 As Double = -1
                                        Dim lLastLapS4 As Double = -1
                                        Dim lLastLapSpeedTrap As Integer = -1

                                        Dim lCurrentLapNumber As Integer = -1

                                        ' The same literal is passed as the make for every car on
                                        ' every page.
                                        Dim lCarMake As String = "%^&*&^%"

                                        Dim lIsPitting As Boolean = False

                                        ' Each cell read is bounds-checked, since a row can have
                                        ' fewer cells than the header; the car number is required
                                        ' and doubles as the car's ID.
                                        If carNumberIndex >= 0 AndAlso carNumberIndex < lTableInnerList.Count Then
                                            lCarNumber = lTableInnerList(carNumberIndex).InnerText
                                        End If

                                        ' Rows without a car number produce no messages.
                                        If lCarNumber <> "" Then
                                            lCar = GetCarByID(lCarNumber)

                                            ' An empty class cell becomes Unknown, which never
                                            ' gets a class message.
                                            If carClassIndex >= 0 AndAlso carClassIndex < lTableInnerList.Count Then
                                                lClass = lTableInnerList(carClassIndex).InnerText
                                                If lClass = "" Then
                                                    lClass = "Unknown"
                                                End If
                                            End If

                                            If carStatusIndex >= 0 AndAlso carStatusIndex < lTableInnerList.Count Then
                                                ' The car counts as pitting when the status cell's
                                                ' markup references the pit image; this drives the
                                                ' pit in and out edges below.
                                                lIsPitting = lTableInnerList(carStatusIndex).InnerHtml.Contains("pit.png")
                                            End If

                                            If teamDriverIndex >= 0 AndAlso teamDriverIndex < lTableInnerList.Count Then
                                                ' The cell's first child must have exactly three
                                                ' child nodes: the first gives the driver and the
                                                ' last the team; any other shape leaves both empty.
                                                Dim lDriverTeamNode As HtmlNode = lTableInnerList(teamDriverIndex).FirstChild
                                                If lDriverTeamNode.ChildNodes.Count = 3 Then
                                                    lDriver = lDriverTeamNode.FirstChild.InnerText
                                                    lTeam = lDriverTeamNode.LastChild.InnerText
                                                End If
                                            End If

                                            If lapNumberIndex >= 0 AndAlso lapNumberIndex < lTableInnerList.Count Then
                                                Dim lLapNumberString As String = lTableInnerList(lapNumberIndex).InnerText
                                                If lLapNumberString <> "" Then
                                                    ' Integer.TryParse sets the result to 0 on failure,
                                                    ' so an unparsable lap count leaves 0 rather than
                                                    ' -1.
                                                    Integer.TryParse(lLapNumberString, lCurrentLapNumber)
                                                End If
                                            End If

                                            If lastLapTimeIndex >= 0 AndAlso lastLapTimeIndex < lTableInnerList.Count Then
                                                Dim lLastLapTimeString As String = lTableInnerList(lastLapTimeIndex).InnerText
                                                If lLastLapTimeString <> "" Then
                                                    ' Lap and sector strings go through the shared time
                                                    ' converter; blank cells keep -1.
                                                    lLastLapTime = LapTimeStrings.ConvertTimeStringToDouble(lLastLapTimeString)
                                                End If
                                            End If

                                            If bestLapIndex >= 0 AndAlso bestLapIndex < lTableInnerList.Count Then
                                                Dim lBestLapTimeString As String = lTableInnerList(bestLapIndex).InnerText
                                                If lBestLapTimeString <> "" Then
                                                    lBestLapTime = LapTimeStrings.ConvertTimeStringToDouble(lBestLapTimeString)
                                                End If
                                            End If

                                            If bestLapInIndex >= 0 AndAlso bestLapInIndex < lTableInnerList.Count Then
                                                Dim lBestLapNumberString As String = lTableInnerList(bestLapInIndex).InnerText
                                                If lBestLapNumberString <> "" Then
                                                    ' A failed parse yields 0 here as well.
                                                    Integer.TryParse(lBestLapNumberString, lBestLapNumber)
                                                End If
                                            End If

                                            ' Sector cells are only read when S1 to S3 were all
                                            ' found; S4 is optional on top of those.
                                            If s1Index >= 0 AndAlso s2Index >= 0 AndAlso s3Index >= 0 Then
                                                Dim lSectorTimeString As String = ""

                                                If s1Index < lTableInnerList.Count Then
                                                    lSectorTimeString = lTableInnerList(s1Index).InnerText
                                                    If lSectorTimeString <> "" Then
                                                        lLastLapS1 = LapTimeStrings.ConvertTimeStringToDouble(lSectorTimeString)
                                                    End If
                                                End If

                                                If s2Index < lTableInnerList.Count Then
                                                    lSectorTimeString = lTableInnerList(s2Index).InnerText
                                                    If lSectorTimeString <> "" Then
                                                        lLastLapS2 = LapTimeStrings.ConvertTimeStringToDouble(lSectorTimeString)
                                                    End If
                                                End If

                                                If s3Index < lTableInnerList.Count Then
                                                    lSectorTimeString = lTableInnerList(s3Index).InnerText
                                                    If lSectorTimeString <> "" Then
                                                        lLastLapS3 = LapTimeStrings.ConvertTimeStringToDouble(lSectorTimeString)
                                                    End If
                                                End If

                                                If s4Index >= 0 AndAlso s4Index < lTableInnerList.Count Then
                                                    lSectorTimeString = lTableInnerList(s4Index).InnerText
                                                    If lSectorTimeString <> "" Then
                                                        lLastLapS4 = LapTimeStrings.ConvertTimeStringToDouble(lSectorTimeString)
                                                    End If
                                                End If
                                            End If

                                            If speedIndex >= 0 AndAlso speedIndex < lTableInnerList.Count Then
                                                ' Whitespace is trimmed before parsing; a failed
                                                ' parse gives 0, which sends no speed message.
                                                Integer.TryParse(lTableInnerList(speedIndex).InnerText.Trim(), lLastLapSpeedTrap)
                                            End If

                                            'Add class message if it's a new class
                                            If lClass <> "" AndAlso lClass <> "Unknown" AndAlso Not myKnownClasses.Contains(lClass) Then
                                                ' Added to the output ahead of any competitor
                                                ' message for this row, and recorded so later rows
                                                ' and pages skip it.
                                                lReturnList.Add(New ClassInformationMessage(lClass, lClass))
                                                myKnownClasses.Add(lClass)
                                            End If

                                            ' Set for a newly created car so its results are sent
                                            ' on this same page.
                                            Dim lCarResultsUpdated As Boolean = False

                                            'If car doesn't exist, add it
                                            If lCar Is Nothing Then
                                                ' New cars get four sectors only when s4Index is
                                                ' above 0, otherwise three, including when no sector
                                                ' columns exist.
                                                lCar = New HTMLScrapeCar(lCarNumber, lCarMake, lTeam)
                                                If s4Index > 0 Then
                                                    lCar.UpdateNumberOfSectors(4)
                                                Else
                                                    lCar.UpdateNumberOfSectors(3)
                                                End If
                                                myListOfCars.Add(lCar)
                                                lReturnList.Add(New CompetitorMessage(lCar.ID, lCar.ID, 0, 11, lClass, lTeam, lCarMake))
                                                lCarResultsUpdated = True
                                            ElseIf lCarMake <> lCar.CarMake OrElse lTeam <> lCar.Team Then
                                                ' A known car is re-announced only when its make or
                                                ' team differs from the stored value; a team cell
                                                ' that stops parsing gives an empty team, which also
                                                ' counts as a change.
                                                lCar.CarMake = lCarMake
                                                lCar.Team = lTeam
                                                lReturnList.Add(New CompetitorMessage(lCar.ID, lCar.ID, 0, 11, lClass, lTeam, lCarMake))
                                            End If

                                            ' A blank driver cell never clears the stored name;
                                            ' only a new non-empty name is sent.
                                            If lDriver <> "" AndAlso lDriver <> lCar.DriverName Then
                                                lCar.DriverName = lDriver
                                                lReturnList.Add(New DriverMessage("", lDriver, lCar.ID, True))
                                            End If

                                            'Handle sector times
                                            If lLastLapS1 > 0 Then
                                                ' Each sector is sent only when its time differs
                                                ' from the last one stored. A blank cell resets the
                                                ' stored time to -1, so a repeated time on the next
                                                ' lap still goes out: S1 of 32.5 stored, the cell
                                                ' empties to -1, the next lap shows 32.5 again and
                                                ' it is sent. A parsed 0 leaves the stored value
                                                ' untouched.
                                                If lCar.LastSectorTimes(0) <> lLastLapS1 Then
                                                    lCar.LastSectorTimes(0) = lLastLapS1
                                                    lReturnList.Add(New AdvSectorTimeLineCrossing(lCar.ID, "1", -1, lLastLapS1, False,
                                                                                                  lSessionTime, False))
                                                End If
                                            ElseIf lLastLapS1 < 0 Then
                                                lCar.LastSectorTimes(0) = -1
                                            End If
                                            If lLastLapS2 > 0 Then
                                                If lCar.LastSectorTimes(1) <> lLastLapS2 Then
                                                    lCar.LastSectorTimes(1) = lLastLapS2
                                                    lReturnList.Add(New AdvSectorTimeLineCrossing(lCar.ID, "2", -1, lLastLapS2, False,
                                                                                                  lSessionTime, False))
                                                End If
                                            ElseIf lLastLapS2 < 0 Then
                                                lCar.LastSectorTimes(1) = -1
                                            End If
                                            If lLastLapS3 > 0 Then
                                                If lCar.LastSectorTimes(2) <> lLastLapS3 Then
                                                    lCar.LastSectorTimes(2) = lLastLapS3
                                                    lReturnList.Add(New AdvSectorTimeLineCrossing(lCar.ID, "3", -1, lLastLapS3, True,
                                                                                                  lSessionTime, False))
                                                End If
                                            ElseIf lLastLapS3 < 0 Then
                                                lCar.LastSectorTimes(2) = -1
                                            End If
                                            ' The fourth sector is tracked only when s4Index is
                                            ' above 0, the same test that set the car's sector
                                            ' count.
                                            If s4Index > 0 Then
                                                If lLastLapS4 > 0 Then
                                                    If lCar.LastSectorTimes(3) <> lLastLapS4 Then
                                                        lCar.LastSectorTimes(3) = lLastLapS4
                                                        lReturnList.Add(New AdvSectorTimeLineCrossing(lCar.ID, "4", -1, lLastLapS4, True,
                                                                                                      lSessionTime, False))
                                                    End If
                                                ElseIf lLastLapS4 < 0 Then
                                                    lCar.LastSectorTimes(3) = -1
                                                End If
                                            End If

                                            ' Speed is not compared with a previous value, so a
                                            ' positive speed is emitted on every page that shows
                                            ' it, under the Speed1 trap named in the track layout.
                                            If lLastLapSpeedTrap > 0 Then
                                                lReturnList.Add(New SpeedTrapCrossingMessage(lCar.ID, "Speed1", lLastLapSpeedTrap, -1, -1,
                                                                                             lSessionTime, True))
                                            End If
                                            ' Pit in and pit out follow changes of the stored
                                            ' IsInPits flag, so each transition is sent once; a
                                            ' new car whose row already shows the pit image gets a
                                            ' pit in on its first page.
                                            If lIsPitting AndAlso Not lCar.IsInPits Then
                                                lReturnList.Add(New PitInMessage(lCar.ID, lSessionTime, -1))
                                                lCar.IsInPits = True
                                            End If

                                            If Not lIsPitting AndAlso lCar.IsInPits Then
                                                lReturnList.Add(New PitOutMessage(lCar.ID, lSessionTime, -1, -1))
                                                lCar.IsInPits = False
                                            End If

                                            Dim lLapTimeUpdated As Boolean = False

                                            ' A lap crossing is sent when the last lap time
                                            ' changes; the flag then holds back the results update
                                            ' below for this page.
                                            If lLastLapTime > 0 Then
                                                If lCar.LastLapTime <> lLastLapTime Then
                                                    lCar.LastLapTime = lLastLapTime
                                                    lReturnList.Add(New BasicTimeCrossingMessage(lCar.ID, lLastLapTime, lSessionTime, False, False))
                                                    lLapTimeUpdated = True
                                                End If
                                            End If

                                            'Update best time results
                                            If Not lLapTimeUpdated AndAlso
                                               (lCarResultsUpdated OrElse
                                                   (Date.Now - lCar.LastResultsUpdate).TotalMinutes > 1 OrElse
                                                   Not lCar.ResultUpdated) Then
                                                ' Results are refreshed when no lap crossing was
                                                ' sent and the car is new, not yet updated, or last
                                                ' refreshed over a minute ago. The lap count is used
                                                ' as shown when the last lap and S3 are both
                                                ' positive, reduced by one when both are negative,
                                                ' and dropped otherwise. Example: laps 12 with blank
                                                ' last lap and S3 gives lap 11; laps 12 with a last
                                                ' lap but no S3, including when no sector columns
                                                ' exist, sends no lap result.
                                                lCar.LastResultsUpdate = Date.Now
                                                lCar.ResultUpdated = True

                                                If lCurrentLapNumber <> -1 Then
                                                    If Not (lLastLapTime > 0 AndAlso lLastLapS3 > 0) Then
                                                        If lLastLapTime < 0 AndAlso lLastLapS3 < 0 Then
                                                            lCurrentLapNumber -= 1
                                                        Else
                                                            lCurrentLapNumber = -1
                                                        End If
                                                    End If

                                                    ' A count of zero or less, as after reducing a count
                                                    ' of 1 or after a failed parse, sends nothing.
                                                    If lCurrentLapNumber > 0 Then
                                                        lReturnList.Add(
                                                            New LaptimeResultsUpdateMessage(lCar.ID, lCurrentLapNumber, lLastLapTime, -1, -1,
                                                                                            -1))
                                                    End If
                                                End If

                                                ' Best lap time and its lap number are sent
                                                ' together, only when neither is -1.
                                                If lBestLapTime <> -1 AndAlso lBestLapNumber <> -1 Then
                                                    lReturnList.Add(New LaptimeResultsUpdateMessage(lCar.ID, -1, -1, lBestLapTime, lBestLapNumber, -1))
                                                End If
                                            End If
                                        End If
                                    End If
                                Catch lEx As Exception
                                    logger.Error(lEx, "{02E13795-CD27-4EFA-BF7B-DE5BEF51B46C}",
                                                 "Error processing car in Super GT HTML scrape")
                                End Try
                        End Select
                    Next
                End If
            End If
        End If

        ' When the header table is missing, this holds at most the session start message.
        Return lReturnList.ToArray()
    End Function

    ''' <summary>
    ''' Three equal sectors of 1000 totalling 3000. Each sector's third argument is the next
    ''' sector's second, and S1 takes S3's value, so the sectors chain into a closed lap; the values
    ''' 1 to 3 match the sector IDs in the crossing messages. Only S3 gets True in the fifth
    ''' argument and only S1 in the sixth. Overridable, so a derived class can replace the layout.
    ''' </summary>
    Protected Overridable Function CreateDefault3SectorTrack() As AdvTrackInformationMessage
        Dim lSector1 As SectorInfo = New SectorInfo("S1", "3", "1", 1000, False, True)
        Dim lSector2 As SectorInfo = New SectorInfo("S2", "1", "2", 1000, False, False)
        Dim lSector3 As SectorInfo = New SectorInfo("S3", "2", "3", 1000, True, False)

        Dim lSectorInfoList As List(Of SectorInfo) = New List(Of SectorInfo)()
        lSectorInfoList.Add(lSector1)
        lSectorInfoList.Add(lSector2)
        lSectorInfoList.Add(lSector3)
        Dim lBlankSectorList As List(Of SectorInfo) = New List(Of SectorInfo)()
        Dim lSpeedTrapInfoList As List(Of SectorInfo) = New List(Of SectorInfo)

        ' The in-lap trap is named Speed1, the same name used by the speed trap crossing messages.
        Dim lInLapSpeedTrap = New SpeedTrapInfo("Speed1", 0)
        Dim lInLapSpeedTrapList = New List(Of SpeedTrapInfo)
        lInLapSpeedTrapList.Add(lInLapSpeedTrap)

        Return New AdvTrackInformationMessage(lSectorInfoList, lBlankSectorList, lSpeedTrapInfoList, lInLapSpeedTrapList, _
                                              New List(Of SectorInfo), "Default Super GT Track", 3000, 3, "3", False)
    End Function

    ''' <summary>
    ''' Same pattern with four sectors totalling 4000; S1 starts from 4 and the fifth-argument True
    ''' moves to S4.
    ''' </summary>
    Protected Overridable Function CreateDefault4SectorTrack() As AdvTrackInformationMessage
        Dim lSector1 As SectorInfo = New SectorInfo("S1", "4", "1", 1000, False, True)
        Dim lSector2 As SectorInfo = New SectorInfo("S2", "1", "2", 1000, False, False)
        Dim lSector3 As SectorInfo = New SectorInfo("S3", "2", "3", 1000, False, False)
        Dim lSector4 As SectorInfo = New SectorInfo("S4", "3", "4", 1000, True, False)

        Dim lSectorInfoList As List(Of SectorInfo) = New List(Of SectorInfo)()
        lSectorInfoList.Add(lSector1)
        lSectorInfoList.Add(lSector2)
        lSectorInfoList.Add(lSector3)
        lSectorInfoList.Add(lSector4)
        Dim lBlankSectorList As List(Of SectorInfo) = New List(Of SectorInfo)()
        Dim lSpeedTrapInfoList As List(Of SectorInfo) = New List(Of SectorInfo)

        Dim lInLapSpeedTrap = New SpeedTrapInfo("Speed1", 0)
        Dim lInLapSpeedTrapList = New List(Of SpeedTrapInfo)
        lInLapSpeedTrapList.Add(lInLapSpeedTrap)

        Return New AdvTrackInformationMessage(lSectorInfoList, lBlankSectorList, lSpeedTrapInfoList, lInLapSpeedTrapList, _
                                              New List(Of SectorInfo), "Default Super GT Track", 4000, 4, "4", False)
    End Function

    ''' <summary>
    ''' A single sector running from 1 to 1 with both flags set, used when fewer than three sector
    ''' columns are found; unlike the three and four sector builders it is not Overridable.
    ''' </summary>
    Protected Function CreateDefault1SectorTrack() As AdvTrackInformationMessage
        Dim lSector1 As SectorInfo = New SectorInfo("S1", "1", "1", 1000, True, True)

        Dim lSectorInfoList As List(Of SectorInfo) = New List(Of SectorInfo)()
        lSectorInfoList.Add(lSector1)
        Dim lBlankSectorList As List(Of SectorInfo) = New List(Of SectorInfo)()
        Dim lSpeedTrapInfoList As List(Of SectorInfo) = New List(Of SectorInfo)

        Dim lInLapSpeedTrap = New SpeedTrapInfo("Speed1", 0)
        Dim lInLapSpeedTrapList = New List(Of SpeedTrapInfo)
        lInLapSpeedTrapList.Add(lInLapSpeedTrap)

        ' The same track name is used for SuperFormula pages.
        Return New AdvTrackInformationMessage(lSectorInfoList, lBlankSectorList, lSpeedTrapInfoList, lInLapSpeedTrapList, _
                                              New List(Of SectorInfo), "Default Super GT Track", 1000, 1, "1", False)
    End Function

    ''' <summary>
    ''' No initialization messages are built; session, track and competitor messages all come from
    ''' the pages processed.
    ''' </summary>
    Public Function GetInitializationMessages() As BaseTimingMessage() Implements _
        IHTMLScrapeTSMessageParser.GetInitializationMessages

        Return Nothing
    End Function
End Class
