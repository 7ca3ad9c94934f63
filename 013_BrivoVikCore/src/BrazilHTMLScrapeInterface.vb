' Turns successive snapshots of a timing web page into timing messages. ProcessHTMLPage parses the
' HTML and hands it to ProcessHTMLDoc. That method reads the session name, flag image and elapsed
' time, maps the results table's header cells to columns, then walks each car row. State kept
' between calls (current session, last elapsed time, column indexes, sector columns and the
' HTMLScrapeCar list) lets each page be compared with the previous one, so messages are emitted
' only for changes. A new session name resets cars and sectors, and a track definition is queued
' ahead of that page's car messages.
Imports System.Data.Common
Imports System.Text.RegularExpressions
Imports BeldeVel.Core.NETStandard.Logging
Imports BeldeVel.Core.NETStandard.Helpers
Imports BrivoVik.Core.Communication
Imports BrivoVik.Core.Definitions.Communication
Imports GalveZa.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.Enums
Imports HtmlAgilityPack
Imports NLog

''' <summary>
''' Implements an interface to read the timing data directly from the html pages
''' </summary>
''' <remarks></remarks>
<TSMessageParser("{1E030E05-BCB9-4CFD-8121-8BFA03B10F73}", "Brazil HTML Scraping", "1.0.0", True)>
Public Class BrazilHTMLScrapeInterface
    Implements IHTMLScrapeTSMessageParser

    Private Shared logger As ExtendedLogger = CType(LogManager.GetCurrentClassLogger(GetType(ExtendedLogger)), ExtendedLogger)
#Region "Private member variables"
    ''' <summary>
    ''' Compared with each page's session name, and a change starts a new session. It starts empty,
    ''' and pages with an empty name are skipped, so the first valid page is always treated as a new
    ''' session.
    ''' </summary>
    Private myCurrentSessionName As String = ""
    ''' <summary>
    ''' Last elapsed session time seen. A heartbeat is sent only when it changes, and it is the
    ''' timestamp used for pit and sector messages.
    ''' </summary>
    Private myLastSessionTime As Double
    ''' <summary>
    ''' Sector columns found in the header row, rebuilt on every page. Its count decides between
    ''' single- and multi-sector handling and is passed to each new car.
    ''' </summary>
    Private mySectorList As New List(Of HTMLScrapeSector)
    ''' <summary>
    ''' Set once the track definition message has been queued for the current session.
    ''' </summary>
    Private myTrackIsDefined As Boolean = False
    ''' <summary>
    ''' Cars seen in this session, matched by car number and cleared when the session changes.
    ''' </summary>
    Protected myListOfCars As New List(Of HTMLScrapeCar)
    ''' <summary>
    ''' Child-node indexes of header cells, -1 until found. They are only ever assigned, never
    ''' reset, so an index found on one page stays in use on later pages even if that header
    ''' disappears.
    ''' </summary>
    Dim myCarNumberColumn As Integer = -1
    Dim myCarMakeColumn As Integer = -1
    Dim myTeamColumn As Integer = -1
    Dim myDriverNameColumn As Integer = -1
    Dim myLastLapColumn As Integer = -1
    Dim myBestLapColumn As Integer = -1
    Dim myElapsedTimeColumn As Integer = -1
    Dim myBestInColumn As Integer = -1
    Dim myNumberOfLapsColumn As Integer = -1
    ''' <summary>
    ''' Last-lap cell values, compared in lower case, that mark a car as entering the pits.
    ''' </summary>
    Shared myPitInWords As String() = {"pit", "pit in"}
#End Region

#Region "Properties and member access methods"

    ''' <summary>
    ''' Linear search of the session's cars by number. Returning Nothing for an unseen car is how
    ''' ProcessHTMLDoc detects new competitors.
    ''' </summary>
    Protected Function GetCarByID(anID As String) As HTMLScrapeCar
        For Each aCar In myListOfCars
            If (aCar.ID = anID) Then
                Return (aCar)
            End If
        Next

        Return Nothing
    End Function
#End Region

#Region "IHTMLScrapeTimingParser Implementation"
    ''' <summary>
    ''' Process the page HTML and return any timing messages
    ''' </summary>
    ''' <param name="aPageHTMl"></param>
    ''' <returns></returns>
    Public Function ProcessHTMLPage(aPageHTMl As String) As BaseTimingMessage() Implements IHTMLScrapeTSMessageParser.ProcessHTMLPage
        ' Empty input produces Nothing without parsing.
        If aPageHTMl <> "" Then
            Dim anHTMDoc As New HtmlDocument
            anHTMDoc.LoadHtml(aPageHTMl)
            Try
                ' Any exception while reading the document is logged and becomes a Nothing result.
                ' Callers must therefore handle both Nothing and the empty array returned for
                ' skipped pages.
                Return (ProcessHTMLDoc(anHTMDoc))
            Catch ex As Exception
                logger.Error(ex, "{474F0167-69A5-4C74-81FF-F4C01437C059}", "Error parsing HTML document")
            End Try
        End If

        Return (Nothing)

    End Function

    ''' <summary>
    ''' Process a html document and return any timing messages
    ''' </summary>
    ''' <param name="aDoc"></param>
    ''' <returns></returns>
    Private Function ProcessHTMLDoc(aDoc As HtmlDocument) As BaseTimingMessage()
        Dim anMsgList As New List(Of BaseTimingMessage)
        ' A 404 page yields no messages and leaves all state unchanged.
        If (IsTitleError(aDoc)) Then
            Return (Array.Empty(Of BaseTimingMessage))
        End If
        Dim aSessionName As String = GetSessionName(aDoc)
        ' Without a session name the page cannot be tied to a session, so it is skipped before any
        ' state is touched.
        If (aSessionName = "") Then
            Return (Array.Empty(Of BaseTimingMessage))
        End If

        If (aSessionName <> myCurrentSessionName) Then
            myCurrentSessionName = aSessionName
            myTrackIsDefined = False

            Dim aSessionType As eSessionType = eSessionType.Qualification
            ' Session type is inferred from the name: a name containing "Corrida" in any case
            ' gives Race, and every other name is reported as Qualification.
            If (myCurrentSessionName.ToLower.Contains("corrida")) Then
                aSessionType = eSessionType.Race
            End If
            ' Clear car list - reset on new session
            myListOfCars.Clear()

            ' Session info is queued first so it precedes the track and car messages of this page.
            anMsgList.Add(New SessionInfoMessage(myCurrentSessionName, myCurrentSessionName, aSessionType, Me, Date.Now))

            ' Sectors are rebuilt from the header below, and myTrackIsDefined was reset, so a new
            ' track definition follows.
            mySectorList.Clear()
        End If

        Dim aTrackStatus As eTrackStatus = GetSessionStatus(aDoc)
        ' Returns -1 when the ElapsedTime element is missing.
        Dim aTime As Double = GetElapsedTime(aDoc)
        ' Heartbeats carry the flag status but are sent only when the elapsed time moves, so a
        ' frozen clock yields no heartbeat even if the flag changes.
        If (myLastSessionTime <> aTime) Then
            myLastSessionTime = aTime
            anMsgList.Add(New HeartbeatMessage(aTrackStatus, -1, -1, aTime, -1))
        End If

        Dim aTableCollection As IEnumerable(Of HtmlNode) = aDoc.DocumentNode.Descendants("table")
        If (aTableCollection.Count > 0) Then
            ' Uses the second child node of the first table as the row container. Its first child
            ' is read as the header row and the rest as car rows.
            Dim aTable As HtmlNode = aTableCollection(0).ChildNodes.Item(1)

            If (aTable.ChildNodes.Count > 0) Then
                Dim aRow As HtmlNode = aTable.ChildNodes.Item(0)

                ' Sector columns are re-read on every page, so the indexes used for sector times
                ' always come from the current header.
                mySectorList.Clear()
                ' Determine what column each piece of information is in
                For x As Integer = 0 To aRow.ChildNodes.Count - 1
                    ' Only td nodes are considered, but x counts all child nodes, including
                    ' whitespace text. Data rows must therefore have the same node layout as the
                    ' header for these indexes to line up.
                    If (aRow.ChildNodes.Item(x).Name = "td") Then
                        Dim aColName As String = aRow.ChildNodes.Item(x).InnerText
                        ' Determine which column each name is in
                        Select Case aColName
                            Case "#"
                                myCarNumberColumn = x
                            Case "Name"
                                myDriverNameColumn = x
                            Case "Team"
                                myTeamColumn = x
                            Case "Model"
                                myCarMakeColumn = x
                            Case "Last Lap"
                                myLastLapColumn = x
                            Case "Best Lap"
                                myBestLapColumn = x
                            Case "In Lap"
                                myBestInColumn = x
                            Case "Laps"
                                myNumberOfLapsColumn = x
                        End Select
                        ' Header cells made of S plus one digit, such as S1 or S3, become sector
                        ' columns in header order, and that order is the zero-based sector index
                        ' used later.
                        If (Regex.IsMatch(aRow.ChildNodes.Item(x).InnerText, "^S\d$")) Then
                            Dim aSectorDef As New HTMLScrapeSector(x, aRow.ChildNodes.Item(x).InnerText)
                            mySectorList.Add(aSectorDef)
                        End If
                    End If
                Next

                If Not (myTrackIsDefined) Then
                    myTrackIsDefined = True
                    ' With zero or one sector column a one-sector track is declared. With none,
                    ' the Last Lap column stands in as sector S1, so the lap time also drives the
                    ' sector slots.
                    If mySectorList.Count <= 1 Then
                        anMsgList.Add(CreateDefault1SectorTrack())
                        If (mySectorList.Count = 0) Then
                            mySectorList.Add(New HTMLScrapeSector(myLastLapColumn, "S1"))
                        End If
                    Else
                        anMsgList.Add(CreateDefaultMultiSectorTrack(mySectorList))
                    End If
                Else
                    ' New track, but with already existing car - need to define sector
                    ' 1
                    If (mySectorList.Count = 0) Then
                        mySectorList.Add(New HTMLScrapeSector(myLastLapColumn, "S1"))
                    End If
                End If

            End If

            'Okay, we have all of our columns need to start parsing the lines
            If (myCarNumberColumn <> -1 AndAlso myLastLapColumn <> -1) Then

                ' Car rows are read only when both the car-number and last-lap columns are known.
                ' Row 0 is the header, so the loop starts at 1.
                For i As Integer = 1 To aTable.ChildNodes.Count - 1
                    Dim aRow As HtmlNode = aTable.ChildNodes.Item(i)

                    ' Non-tr nodes such as whitespace text are skipped.
                    If (aRow.Name = "tr") Then
                        Dim aCarNum As String = aRow.ChildNodes.Item(myCarNumberColumn).InnerText.Trim

                        ' Rows with a blank car number are ignored.
                        If (aCarNum <> "") Then
                            Dim aCar = GetCarByID(aCarNum)
                            Dim aCarMake As String = ""
                            If (myCarMakeColumn <> -1) Then
                                aCarMake = aRow.ChildNodes.Item(myCarMakeColumn).InnerText.Trim
                            End If
                            Dim aTeamName As String = ""
                            If (myTeamColumn <> -1) Then
                                aTeamName = aRow.ChildNodes.Item(myTeamColumn).InnerText.Trim
                            End If
                            ' On a car's first sighting in this session it is stored, given the
                            ' sector count and announced with a competitor message whose driver is
                            ' still Unknown.
                            If (aCar Is Nothing) Then
                                aCar = New HTMLScrapeCar(aCarNum, aCarMake, aTeamName)
                                myListOfCars.Add(aCar)
                                aCar.UpdateNumberOfSectors(mySectorList.Count)
                                anMsgList.Add(New CompetitorMessage(aCar.ID, aCar.ID, 0, 11, "Unknown", aTeamName, aCarMake))
                            End If

                            Dim aDriverName As String = "Unknown"
                            If (myDriverNameColumn <> -1) Then
                                aDriverName = aRow.ChildNodes.Item(myDriverNameColumn).InnerText.Trim
                            End If
                            ' A driver message is sent whenever the name read from the row differs
                            ' from the one stored on the car. Without a name column the driver
                            ' stays Unknown.
                            If (aCar.DriverName <> aDriverName) Then
                                anMsgList.Add(New DriverMessage("", aDriverName, aCar.ID, True))
                                aCar.DriverName = aDriverName
                            End If

                            ' The lap start time defaults to the page's elapsed session time, and
                            ' a '-' in an elapsed-time column gives 0.
                            Dim aLastLapStartTime As Double = myLastSessionTime
                            If (myElapsedTimeColumn <> -1) Then
                                Dim aElapedTimeString As String = aRow.ChildNodes.Item(myElapsedTimeColumn).InnerText.Trim
                                If (aElapedTimeString = "-") Then
                                    aLastLapStartTime = 0.0
                                Else
                                    aLastLapStartTime = LapTimeStrings.ConvertTimeStringToDouble(aElapedTimeString)
                                End If
                            End If

                            Dim aLastLapTimeString As String = aRow.ChildNodes.Item(myLastLapColumn).InnerText.Trim
                            ' Pit entry is reported only when the last-lap cell shows a pit word
                            ' and the car is not already marked in the pits. IsInPits itself is
                            ' set after the sector loop.
                            If ((myPitInWords.Contains(aLastLapTimeString.ToLower) AndAlso Not aCar.IsInPits)) Then
                                anMsgList.Add(New PitInMessage(aCar.ID, myLastSessionTime, -1))
                            End If
                            ' Update sector times for car
                            Dim aSectorLength As Double = If(mySectorList.Count > 0, 800 / mySectorList.Count, 800)
                            For x As Integer = 0 To mySectorList.Count - 1
                                Dim aSectorDef = mySectorList(x)
                                Dim aSectorTime As String = aRow.ChildNodes.Item(aSectorDef.ColumnIndex).InnerText.Trim
                                If (aSectorTime = "-") Then
                                    ' When a car is in the pits and its last lap no longer shows a
                                    ' pit word, a cleared sector is taken as the car leaving the
                                    ' pits.
                                    If (aCar.LastSectorTimes(x) <> aSectorLength) Then
                                        ' Sector time has been cleared
                                        aCar.LastSectorTimes(x) = aSectorLength
                                        If (aCar.IsInPits AndAlso Not myPitInWords.Contains(aLastLapTimeString.ToLower)) Then
                                            aCar.IsInPits = False
                                            anMsgList.Add(New PitOutMessage(aCar.ID, -1, -1, -1))
                                        End If
                                    End If
                                ElseIf (aSectorTime <> "-") Then
                                    Dim aCurrentSectorTime As Double = LapTimeStrings.ConvertTimeStringToDouble(aSectorTime)
                                    ' A -1 parse result is ignored, and an unchanged time is not
                                    ' reported again.
                                    If (aCurrentSectorTime <> -1 AndAlso aCurrentSectorTime <> aCar.LastSectorTimes(x)) Then
                                        If (aCar.IsInPits AndAlso Not myPitInWords.Contains(aLastLapTimeString.ToLower)) Then
                                            aCar.IsInPits = False
                                            anMsgList.Add(New PitOutMessage(aCar.ID, -1, -1, -1))
                                        End If
                                        aCar.LastSectorTimes(x) = aCurrentSectorTime
                                        ' Per-sector crossings are sent only on multi-sector
                                        ' tracks, with the zero-based index as the line name and
                                        ' the last sector flagged. Single-sector tracks get their
                                        ' crossing from the lap time below.
                                        If (mySectorList.Count > 1) Then
                                            anMsgList.Add(New AdvSectorTimeLineCrossing(aCar.ID, CStr(x), -1, aCurrentSectorTime, x = mySectorList.Count - 1, myLastSessionTime, False))
                                        End If
                                    End If
                                End If
                            Next

                            Dim aCurrentLapTime As Double = -1
                            ' On pit entry the lap is closed with the sum of the stored sector
                            ' times, stamped with the elapsed session time and flagged true; a
                            ' normal lap below passes false. For example, stored sectors of 30.1
                            ' and 31.4 give 61.5.
                            If (myPitInWords.Contains(aLastLapTimeString.ToLower)) Then
                                If Not (aCar.IsInPits) Then
                                    aCar.IsInPits = True
                                    Dim totalSectorTime As Double = 0
                                    For Each aSectorTime As Double In aCar.LastSectorTimes
                                        totalSectorTime += aSectorTime
                                    Next
                                    If (mySectorList.Count = 1) Then
                                        anMsgList.Add(New AdvSectorTimeLineCrossing(aCar.ID, "1", -1, totalSectorTime, True, myLastSessionTime, False))
                                    End If
                                    anMsgList.Add(New BasicTimeCrossingMessage(aCar.ID, totalSectorTime, myLastSessionTime, True, False))
                                End If
                            ElseIf (aLastLapTimeString <> "-") Then
                                ' A new lap time ends any pit stop and reports the lap, stamped
                                ' with the lap start time. It must parse and differ from the
                                ' stored one.
                                aCurrentLapTime = LapTimeStrings.ConvertTimeStringToDouble(aLastLapTimeString)

                                If (aCurrentLapTime <> -1 AndAlso aCurrentLapTime <> aCar.LastLapTime) Then
                                    aCar.LastLapTime = aCurrentLapTime
                                    If (aCar.IsInPits) Then
                                        aCar.IsInPits = False
                                        anMsgList.Add(New PitOutMessage(aCar.ID, -1, -1, -1))
                                    End If
                                    If (mySectorList.Count = 1) Then
                                        anMsgList.Add(New AdvSectorTimeLineCrossing(aCar.ID, "1", -1, aCurrentLapTime, True, aLastLapStartTime, False))
                                    End If
                                    anMsgList.Add(New BasicTimeCrossingMessage(aCar.ID, aCurrentLapTime, aLastLapStartTime, False, False))
                                End If
                            End If

                            If (myBestLapColumn <> -1) Then
                                ' When their columns are missing, the best-in lap defaults to 1
                                ' and the lap count to -1. Integer.TryParse leaves 0 when a
                                ' present cell does not parse.
                                Dim aBestLapIn As Integer = 1
                                If (myBestInColumn <> -1) Then
                                    Integer.TryParse(aRow.ChildNodes.Item(myBestInColumn).InnerText.Trim, aBestLapIn)
                                End If

                                Dim aNumberOfLaps As Integer = -1
                                If (myNumberOfLapsColumn <> -1) Then
                                    Integer.TryParse(aRow.ChildNodes.Item(myNumberOfLapsColumn).InnerText.Trim, aNumberOfLaps)
                                End If

                                Dim aBestLapTimeString As String = aRow.ChildNodes.Item(myBestLapColumn).InnerText.Trim
                                ' Double.MaxValue stands for no best lap yet ('-').
                                Dim aBestLapTime As Double = Double.MaxValue
                                If (aBestLapTimeString <> "-") Then
                                    aBestLapTime = LapTimeStrings.ConvertTimeStringToDouble(aBestLapTimeString)
                                End If

                                ' The update is suppressed only when the row carries nothing: 0
                                ' laps, no new lap time, no best lap and a lap start time of 0.
                                If (aNumberOfLaps <> 0 OrElse aCurrentLapTime <> -1 OrElse aBestLapTime <> Double.MaxValue OrElse aLastLapStartTime <> 0) Then
                                    anMsgList.Add(New LaptimeResultsUpdateMessage(aCar.ID, aNumberOfLaps, aCurrentLapTime, aBestLapTime, aBestLapIn, aLastLapStartTime))
                                End If
                            End If
                        End If
                    End If
                Next
            End If
        End If



        Return (anMsgList.ToArray)
    End Function

    ''' <summary>
    ''' Get the session name from the current page
    ''' </summary>
    ''' <param name="aDoc"></param>
    ''' <returns></returns>
    Private Function GetSessionName(aDoc As HtmlDocument) As String
        ' The XPath picks the second h1 under body. A missing node yields an empty name, which
        ' makes ProcessHTMLDoc skip the page.
        Dim aNode As HtmlNode = aDoc.DocumentNode.SelectSingleNode("body/h1[2]")

        If aNode Is Nothing Then
            Return ""
        Else
            Return aNode.InnerText
        End If
    End Function

    Private Function GetElapsedTime(aDoc As HtmlDocument) As Double
        Dim aNode As HtmlNode = aDoc.GetElementbyId("ElapsedTime")

        If aNode Is Nothing Then
            Return -1
        Else
            Return LapTimeStrings.ConvertTimeStringToDouble(aNode.InnerText)
        End If
    End Function

    Private Function IsTitleError(aDoc As HtmlDocument) As Boolean
        Dim aNode As HtmlNode = aDoc.GetElementbyId("Title")

        ' Only an element with id Title containing the 404 text counts as an error page.
        If aNode IsNot Nothing AndAlso aNode.InnerText.Contains("404 - File or directory not found.") Then
            Return True
        End If

        Return False
    End Function

    Private Function GetSessionStatus(aDoc As HtmlDocument) As eTrackStatus
        ' A page without a body node throws here, and ProcessHTMLPage catches and logs it.
        Dim tracStatLineupNode = aDoc.DocumentNode.SelectSingleNode("body").ChildNodes
        ' Only direct children of body with id Title are inspected, and the first img whose src
        ' matches a known flag image decides the status.
        Dim matchingNodes As IEnumerable(Of HtmlNode) = tracStatLineupNode.Where(Function(x) x.Id = "Title")
        For Each matchingNode In matchingNodes
            For Each aSubNode In matchingNode.ChildNodes
                If aSubNode.Name = "img" Then
                    For Each anAttr In aSubNode.Attributes
                        If anAttr.Name = "src" Then
                            Select Case anAttr.Value
                                Case "Images/_GreenFlag.png"
                                    Return eTrackStatus.GreenFlag
                                Case "Images/_YellowFlag.png"
                                    Return eTrackStatus.YellowFlag
                                Case "Images/_RedFlag.png"
                                    Return eTrackStatus.RedFlag
                                Case "Images/_CheckeredFlag.png"
                                    Return eTrackStatus.FinishedFlag
                                Case "Images/_Stop.png"
                                    ' The stop image is also reported as a red flag.
                                    Return eTrackStatus.RedFlag
                            End Select
                        End If
                    Next
                End If
            Next
        Next
        ' No recognised flag image gives BlackFlag.
        Return eTrackStatus.BlackFlag
    End Function

    ''' <summary>
    ''' Create a default 1 sector per lap track definition for this script
    ''' </summary>
    ''' <returns></returns>
    Protected Overridable Function CreateDefault1SectorTrack() As AdvTrackInformationMessage
        Dim aSector As New SectorInfo("S1", "1", "1", 1000, True, True)
        Dim aSectorList As New List(Of SectorInfo)
        aSectorList.Add(aSector)

        Return (New AdvTrackInformationMessage(aSectorList, New List(Of SectorInfo), New List(Of SectorInfo), New List(Of SpeedTrapInfo), New List(Of SectorInfo), "Default Brazil Track", 1000, 1, "1", False))
    End Function

    ''' <summary>
    ''' Create a default multi sector per lap track definition for this script
    ''' </summary>
    ''' <returns></returns>
    Protected Overridable Function CreateDefaultMultiSectorTrack(aList As List(Of HTMLScrapeSector)) As AdvTrackInformationMessage
        Dim aSectorDefs As New List(Of SectorInfo)
        ' Sector x runs from line x-1 to line x, and the first sector wraps from the last line.
        ' This makes line names match the zero-based indexes used in the sector crossings of
        ' ProcessHTMLDoc.
        For x As Integer = 0 To aList.Count - 1
            If x = 0 Then
                aSectorDefs.Add(New SectorInfo(aList(x).SectorName, CStr(aList.Count - 1), CStr(x), 1000, False, True))
            ElseIf x = aList.Count - 1 Then
                aSectorDefs.Add(New SectorInfo(aList(x).SectorName, CStr(x - 1), CStr(x), 1000, True, False))
            Else
                aSectorDefs.Add(New SectorInfo(aList(x).SectorName, CStr(x - 1), CStr(x), 1000, False, False))
            End If
        Next
        ' Track length is 1000 per sector, so 3 sectors give 3000.
        Return (New AdvTrackInformationMessage(aSectorDefs, New List(Of SectorInfo), New List(Of SectorInfo), New List(Of SpeedTrapInfo), New List(Of SectorInfo), "Multi Sector Brazil Track", aSectorDefs.Count * 1000, 10, CStr(aSectorDefs.Count), False))
    End Function

    ''' <summary>
    ''' No messages are sent up front, because session, track and competitor messages all come from
    ''' processing pages.
    ''' </summary>
    Public Function GetInitializationMessages() As BaseTimingMessage() Implements IHTMLScrapeTSMessageParser.GetInitializationMessages
        Return (Nothing)
    End Function

#End Region


End Class
