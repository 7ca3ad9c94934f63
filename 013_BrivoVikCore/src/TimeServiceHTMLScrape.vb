' Turns a scraped timing-results HTML page into timing messages for the rest of the system. It
' keeps per-session state between calls so that mostly changes are reported. ProcessHTMLPage loads
' the HTML and hands it to ProcessHTMLDoc. That method reads the start time, session name and
' track state from fixed XPath positions, then maps the header cells of the first "resultsGrid"
' table to column indices and reads each body row into a RowModel. Each row is then compared with
' its stored HTMLScrapeCar to emit competitor, class, driver, pit, sector, lap and lap-count
' messages. The start time must first be set through UpdateSessionStartTime, because the page's
' own start time is only read once the stored value is no longer DateTime.MinValue.
Imports System.Text.RegularExpressions
Imports BeldeVel.Core.NETStandard.Helpers
Imports BrivoVik.Core.Definitions.Communication
Imports BrivoVik.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions.Enums
Imports HtmlAgilityPack

''' <summary>
'''     Responsible for parsing messages from Time Service and re-directing them to the appropriate handlers
''' </summary>
Public Class TimeServiceHTMLScrape
    Implements IHTMLScrapeTSMessageParser, ISetSessionStartTimeMessageParser

    ''' <summary>
    ''' Shared by all instances; used only to record exceptions caught in ProcessHTMLPage.
    ''' </summary>
    Private Shared ReadOnly logger As BeldeVel.Core.NETStandard.Logging.ExtendedLogger = NLog.LogManager.GetCurrentClassLogger(GetType(BeldeVel.Core.NETStandard.Logging.ExtendedLogger))


    ''' <summary>
    ''' Cars seen in the current session, looked up by GetCarByID. It is cleared when the session
    ''' name changes, so every car is re-announced with a new CompetitorMessage.
    ''' </summary>
    Protected myListOfCars As New List(Of HTMLScrapeCar)
#Region "Private Members"
    Private Const DELAY_FOR_UPDATE_RESULTS As Integer = 5
    ''' <summary>
    ''' Last non-empty session name read from the page; a different name starts a new session.
    ''' </summary>
    Private myCurrentSessionName As String = ""
    ''' <summary>
    ''' Stays at MinValue until UpdateSessionStartTime sets it. While it is MinValue, ProcessHTMLDoc
    ''' never reads the page's start time, so it returns Nothing on every call.
    ''' </summary>
    Private myCurrentSessionStartTime As DateTime = DateTime.MinValue
    ''' <summary>
    ''' Class IDs already seen this session, so each class is announced at most once.
    ''' </summary>
    Private myListOfClasses As New List(Of String)

    ''' <summary>
    ''' Whole hours added to the start time parsed from the page; set from the "Time zone delta"
    ''' option.
    ''' </summary>
    Private myTimezoneOffset As Integer = 0

    ''' <summary>
    ''' Raw start-time text last read from the page. It is kept so the text is only reparsed when it
    ''' changes, and it gates processing while empty.
    ''' </summary>
    Private myStartTimeString As String = ""

    ''' <summary>
    ''' Header text that identifies the driver column. It is stored upper-case because header cells
    ''' are upper-cased before matching.
    ''' </summary>
    Private myNameOfDriverColumn As String = "NAME"

    Private myNameOfTeamNameColumn As String = "TEAM"

    ''' <summary>
    ''' When True, header cells are not scanned for sector columns, so the track always gets one
    ''' sector.
    ''' </summary>
    Private myBlockMultipleSectors As Boolean = False
    ''' <summary>
    ''' Toggled on every pass that gets as far as the heartbeat, so a HeartbeatMessage goes out on
    ''' every other page.
    ''' </summary>
    Private heartbeatFlag As Boolean = True

    ''' <summary>
    ''' Ensures the track-information message is sent once per session; reset when the session name
    ''' changes.
    ''' </summary>
    Private myTrackIsInitialized As Boolean = False

    ''' <summary>
    ''' Maps a sector number (1-based) to its column index in the results table; rebuilt on every
    ''' page.
    ''' </summary>
    Private myListOfSectorIndices As Dictionary(Of Integer, Integer)

#End Region

    ''' <summary>
    ''' Returns the start time as set externally or as last parsed from the page, including the time
    ''' zone offset.
    ''' </summary>
    Public Function GetSessionStartTime() As DateTime Implements ISetSessionStartTimeMessageParser.GetSessionStartTime
        Return myCurrentSessionStartTime
    End Function

    ''' <summary>
    ''' Setting any value other than MinValue enables reading the start time from the page on later
    ''' calls; a later page value overwrites it.
    ''' </summary>
    Public Sub UpdateSessionStartTime(aNewTime As DateTime) Implements ISetSessionStartTimeMessageParser.UpdateSessionStartTime
        myCurrentSessionStartTime = aNewTime
    End Sub

    ''' <summary>
    ''' Format string that callers use to show or enter the session start time.
    ''' </summary>
    Public Function GetDateTimeFormatForUser() As String Implements ISetSessionStartTimeMessageParser.GetDateTimeFormatForUser
        Return "dd/MM/yyyy HH:mm:ss"
    End Function

#Region "Constructors"

    ''' <summary>
    ''' Reads optional settings from AdditionalConnectionInformation; with Nothing options, or a
    ''' missing key, every default stays.
    ''' </summary>
    Public Sub New(anOptions As CommunicationInterfaceOptions)
        If anOptions IsNot Nothing Then
            Dim myValueString As String
            If anOptions.AdditionalConnectionInformation.ContainsKey("Time zone delta") Then
                ' A non-integer value leaves the offset at 0. For example, "2" shifts parsed start
                ' times two hours later and "-1" one hour earlier.
                If Not Integer.TryParse(anOptions.AdditionalConnectionInformation("Time zone delta"), myTimezoneOffset) Then
                    myTimezoneOffset = 0
                End If
            End If

            If anOptions.AdditionalConnectionInformation.ContainsKey("Driver column name") Then
                myValueString = anOptions.AdditionalConnectionInformation("Driver column name")
                If Not String.IsNullOrEmpty(myValueString) Then
                    myNameOfDriverColumn = myValueString.ToUpper
                End If
            End If

            If anOptions.AdditionalConnectionInformation.ContainsKey("Team column name") Then
                myValueString = anOptions.AdditionalConnectionInformation("Team column name")
                If Not String.IsNullOrEmpty(myValueString) Then
                    myNameOfTeamNameColumn = myValueString.ToUpper
                End If
            End If

            If anOptions.AdditionalConnectionInformation.ContainsKey("Block multiple sectors") Then
                myValueString = anOptions.AdditionalConnectionInformation("Block multiple sectors")
                ' Only the text "true", in any letter case, enables blocking; any other value
                ' leaves sector detection on.
                If Not String.IsNullOrEmpty(myValueString) AndAlso myValueString.ToLower() = "true" Then
                    myBlockMultipleSectors = True
                End If
            End If

        End If
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Raw values from one table row. LastLap, BestLap and LapsCompleted start at their type's
    ''' MaxValue, so an absent column is distinguishable from a parsed value.
    ''' </summary>
    Private Class RowModel
        Public Property State As String = ""
        Public Property CarNumber As String = ""
        Public Property DriverName As String = ""
        Public Property Category As String = ""
        Public Property Gap As String = ""
        Public Property LastLap As Double = Double.MaxValue
        Public Property BestLap As Double = Double.MaxValue
        Public Property CarMake As String = "%^&*&^%"
        Public Property TeamName As String = "%^&*&^%"
        Public Property IsPitLap As Boolean = False
        Public Property LapsCompleted As Integer = Integer.MaxValue
        Public Property ListOfSectorTimes As New List(Of Double)
    End Class

    ''' <summary>
    ''' Builds the messages for one page, or returns Nothing to skip the page. It returns Nothing
    ''' when the start-time text is still unknown or the session-name cell is empty. Car, class and
    ''' session state are updated as a side effect, so calls must come in page order.
    ''' </summary>
    Private Function ProcessHTMLDoc(aDoc As HtmlDocument) As List(Of BaseTimingMessage)
        Dim myTables = aDoc.DocumentNode.Descendants("table")

        Dim myRowList As New List(Of RowModel)

        Dim myMessageList As New List(Of BaseTimingMessage)

        ' Fixed positional XPath into the page layout. If the layout shifts, the node is not found
        ' and the start time is never read.
        Dim myStartTimeNode = aDoc.DocumentNode.SelectSingleNode("/body/div[1]/section[1]/section[1]/section[3]/div[1]/div[2]/section[1]/div[1]/div[1]/table[1]/tbody[1]/tr[2]/td[2]")
        If myCurrentSessionStartTime <> DateTime.MinValue AndAlso myStartTimeNode IsNot Nothing Then
            ' With no start time known yet and an empty cell, the page is skipped entirely.
            If myStartTimeString = "" AndAlso myStartTimeNode.InnerText = "" Then
                Return Nothing
            End If

            If myStartTimeString <> myStartTimeNode.InnerText Then
                myStartTimeString = myStartTimeNode.InnerText
                ' Only a single "yyyy-MM-dd H:mm" match is used. If there is no match or more than
                ' one, the start time stays as it was, but the text is still remembered so it is
                ' not retried until it changes.
                Dim myMatches = Regex.Matches(myStartTimeString, "(\d{4})-(\d{2})-(\d{2}) (\d{1,2}):(\d{2})")
                If myMatches.Count = 1 Then
                    Dim myYear = myMatches(0).Groups(1).Value
                    Dim myMonth = myMatches(0).Groups(2).Value
                    Dim myDay = myMatches(0).Groups(3).Value
                    Dim myHour = myMatches(0).Groups(4).Value
                    Dim myMinute = myMatches(0).Groups(5).Value

                    ' Seconds are always zero. For example, a match whose time part is 9:05 with
                    ' an offset of -1 gives 08:05:00 on the matched day.
                    myCurrentSessionStartTime = New DateTime(CInt(myYear), CInt(myMonth), CInt(myDay), CInt(myHour), CInt(myMinute), 0) + New TimeSpan(myTimezoneOffset, 0, 0)
                End If
            End If
        End If

        Dim mySessionNameNode = aDoc.DocumentNode.SelectSingleNode("/body/div[1]/section[1]/div[4]/div[4]")

        If mySessionNameNode IsNot Nothing Then
            Dim mySessionName = mySessionNameNode.InnerText.Trim()
            If mySessionName <> "" Then
                ' A new session name clears the cars and classes, so every car, class and the
                ' track are announced again. The new session is always reported as a Race.
                If myCurrentSessionName <> mySessionName Then
                    myCurrentSessionName = mySessionName
                    myListOfCars.Clear()
                    myListOfClasses.Clear()
                    myMessageList.Add(New SessionInfoMessage(mySessionName, mySessionName, eSessionType.Race, Me, DateTime.Now))
                    myTrackIsInitialized = False
                End If
            Else
                ' An empty session-name cell skips the page. A missing node, by contrast, lets
                ' processing continue with the previous name.
                Return Nothing
            End If
        End If

        ' Nothing further is produced until a start-time string has been read from the page, even
        ' if the session name was just reported.
        If myStartTimeString = "" Then
            Return Nothing
        End If

        ' Defaults to RaceSession when the state cell is missing or its text matches none of the
        ' checks below. The checks run in order, so text containing both "green flag" and "red
        ' flag" gives Green.
        Dim myTrackState As eTrackStatus = eTrackStatus.RaceSession
        Dim myTrackStateNode = aDoc.DocumentNode.SelectSingleNode("/body/div[1]/section[1]/div[4]/div[2]")

        If myTrackStateNode IsNot Nothing Then
            Dim myTSString = myTrackStateNode.InnerText.Trim.ToLower

            If myTSString.Contains("green flag") Then

                myTrackState = eTrackStatus.Green

            ElseIf myTSString.Contains("red flag") Then
                myTrackState = eTrackStatus.Red
            ElseIf myTSString.Contains("safety car") Or myTSString.Contains("code 60") Then
                myTrackState = eTrackStatus.Yellow
            End If
        End If

        Dim mySessionTime As Double = -1
        ' Elapsed seconds since the session start, used as the timestamp for every message on this
        ' page. For example, a start at 10:00:00 and a current time of 10:01:30 give 90.
        Dim myUTCLapFinishTime As Double = (DateTime.Now - myCurrentSessionStartTime).TotalSeconds
        If heartbeatFlag Then
            myMessageList.Add(New HeartbeatMessage(myTrackState, -1, mySessionTime, myUTCLapFinishTime, myUTCLapFinishTime))
        End If
        heartbeatFlag = Not heartbeatFlag

        Dim myStateColumnIndex As Integer = -1
        Dim myRaceNumberColumnIndex As Integer = -1
        Dim myDriverNameColumnIndex As Integer = -1
        Dim myClassNameColumn As Integer = -1
        Dim myGapToLeaderColumnIndex As Integer = -1
        Dim myLasttLapColumnIndex As Integer = -1
        Dim myBestLapColumnIndex As Integer = -1
        Dim myCarNameColumnIndex As Integer = -1
        Dim myNumberOfLapsColumnIndex As Integer = -1
        Dim myTeamnameColumnIndex As Integer = -1

        ' Starts at 1 and only grows when a header names a higher sector, so a table with no
        ' sector columns gives a one-sector track.
        Dim myNumberOfSectors As Integer = 1

        myListOfSectorIndices = New Dictionary(Of Integer, Integer)

        For Each mytable In myTables
            ' Only tables whose class attribute is exactly "resultsGrid" are processed; the Exit
            ' For after the rows means only the first such table is used.
            Dim myclassAttribute = mytable.Attributes("class")
            If Not myclassAttribute Is Nothing AndAlso myclassAttribute.Value = "resultsGrid" Then
                Dim myTHead = mytable.Descendants("thead")
                If myTHead.Count > 0 Then
                    Dim myTHeadNode = myTHead(0)

                    If myTHeadNode.ChildNodes.Count > 0 Then
                        Dim myTRHead = myTHeadNode.ChildNodes(0)
                        ' Header cells are indexed by position among the first header row's child
                        ' nodes. Body cells are indexed the same way, so both must share the same
                        ' node layout.
                        For iColumnCounter = 0 To myTRHead.ChildNodes.Count - 1
                            Dim myColumnString As String = myTRHead.ChildNodes(iColumnCounter).InnerText
                            If myColumnString IsNot Nothing Then
                                myColumnString = myColumnString.Trim().ToUpper

                                ' Cases are tried in order. A configured driver or team name that
                                ' equals an earlier label such as "NR" is taken by that earlier
                                ' case instead.
                                Select Case myColumnString
                                    Case "STATE", "E.T.A."
                                        myStateColumnIndex = iColumnCounter
                                    Case "NR", "NO"
                                        myRaceNumberColumnIndex = iColumnCounter
                                    Case myNameOfDriverColumn
                                        myDriverNameColumnIndex = iColumnCounter
                                    Case "CLS", "CLASS"
                                        myClassNameColumn = iColumnCounter
                                    Case "GAP"
                                        myGapToLeaderColumnIndex = iColumnCounter
                                    Case "LAST", "LAST LAP"
                                        myLasttLapColumnIndex = iColumnCounter
                                    Case "BEST", "BEST LAP"
                                        myBestLapColumnIndex = iColumnCounter
                                    Case "CAR", "VEHICLE"
                                        myCarNameColumnIndex = iColumnCounter
                                    Case "LAPS"
                                        myNumberOfLapsColumnIndex = iColumnCounter
                                    Case myNameOfTeamNameColumn
                                        myTeamnameColumnIndex = iColumnCounter
                                    Case Else
                                        If Not myBlockMultipleSectors Then
                                            ' Matches on lower-cased text and reads a single
                                            ' digit. For example, "SECTOR 2" and "SECT-2" both
                                            ' give sector 2, while "SECTOR 12" gives sector 1.
                                            Dim mySectorPattern As String = "sect(or)?[\s\.\-](\d)"
                                            Dim myMatches = Regex.Matches(myColumnString.ToLower(), mySectorPattern)
                                            If myMatches.Count > 0 Then
                                                Dim parsedSectorNumber As Integer
                                                If Integer.TryParse(myMatches(0).Groups(2).Value, parsedSectorNumber) Then

                                                    If parsedSectorNumber > myNumberOfSectors Then
                                                        myNumberOfSectors = parsedSectorNumber
                                                    End If
                                                    ' If two columns name the same sector, the first one
                                                    ' wins.
                                                    If Not myListOfSectorIndices.ContainsKey(parsedSectorNumber) Then
                                                        myListOfSectorIndices.Add(parsedSectorNumber, iColumnCounter)
                                                    End If
                                                End If
                                            End If
                                        End If

                                End Select
                            End If
                        Next

                        ' The track layout is decided by the first page of a session only; a later
                        ' change in sector columns does not resend it.
                        If myTrackIsInitialized = False Then
                            If myNumberOfSectors > 1 Then
                                myMessageList.Add(CreateVariableSectorTrack(myNumberOfSectors))
                            Else
                                myMessageList.Add(CreateDefault1SectorTrack)
                            End If
                            myTrackIsInitialized = True
                        End If

                    End If
                End If

                Dim myTBodies = mytable.Descendants("tbody")
                If myTBodies.Count > 0 Then
                    Dim myTBody = myTBodies(0)

                    For iTableCounter = 0 To myTBody.ChildNodes.Count - 1
                        Dim myTableRow = myTBody.ChildNodes(iTableCounter)

                        ' Columns that were not found keep index -1. A row is read only if it has
                        ' more child nodes than the largest found index; for example, a largest
                        ' index of 9 needs at least 10 nodes.
                        If myTableRow.ChildNodes.Count > {myStateColumnIndex, myRaceNumberColumnIndex, myDriverNameColumnIndex, myClassNameColumn, myGapToLeaderColumnIndex, myLasttLapColumnIndex, myBestLapColumnIndex, myCarNameColumnIndex, myNumberOfLapsColumnIndex, myTeamnameColumnIndex}.Max() Then
                            Dim myRowModel = New RowModel

                            If myStateColumnIndex >= 0 Then
                                myRowModel.State = myTableRow.ChildNodes(myStateColumnIndex).InnerText
                            End If
                            If myRaceNumberColumnIndex >= 0 Then
                                myRowModel.CarNumber = myTableRow.ChildNodes(myRaceNumberColumnIndex).InnerText
                            End If
                            If myDriverNameColumnIndex >= 0 Then
                                myRowModel.DriverName = myTableRow.ChildNodes(myDriverNameColumnIndex).InnerText
                            End If
                            If myClassNameColumn >= 0 Then
                                myRowModel.Category = myTableRow.ChildNodes(myClassNameColumn).InnerText
                            End If
                            If myGapToLeaderColumnIndex >= 0 Then
                                myRowModel.Gap = myTableRow.ChildNodes(myGapToLeaderColumnIndex).InnerText
                            End If
                            If myLasttLapColumnIndex >= 0 Then
                                ' Leading and trailing "P" are stripped before parsing the time. A
                                ' "P" anywhere in the cell marks the lap as a pit lap.
                                myRowModel.LastLap = LapTimeStrings.ConvertTimeStringToDouble(myTableRow.ChildNodes(myLasttLapColumnIndex).InnerText.Trim("P"c))
                                If myTableRow.ChildNodes(myLasttLapColumnIndex).InnerText.Contains("P") Then
                                    myRowModel.IsPitLap = True
                                End If
                            End If
                            If myBestLapColumnIndex >= 0 Then
                                myRowModel.BestLap = LapTimeStrings.ConvertTimeStringToDouble(myTableRow.ChildNodes(myBestLapColumnIndex).InnerText.Trim("P"c))
                            End If
                            If myCarNameColumnIndex >= 0 Then
                                myRowModel.CarMake = myTableRow.ChildNodes(myCarNameColumnIndex).InnerText
                            End If
                            If myTeamnameColumnIndex >= 0 Then
                                myRowModel.TeamName = myTableRow.ChildNodes(myTeamnameColumnIndex).InnerText
                            End If

                            If myNumberOfLapsColumnIndex >= 0 Then
                                Dim myLapsString As String = myTableRow.ChildNodes(myNumberOfLapsColumnIndex).InnerText
                                ' Integer.TryParse sets LapsCompleted to 0 on failure, so a
                                ' non-numeric laps cell gives 0 rather than MaxValue.
                                Integer.TryParse(myLapsString, myRowModel.LapsCompleted)
                            End If

                            If myNumberOfSectors > 0 Then

                                ' Sector times are collected in sector order, skipping any sector
                                ' that has no column or whose column is beyond this row's cells.
                                For iCounter = 1 To myNumberOfSectors
                                    Dim mySectorIndex As Integer
                                    If myListOfSectorIndices.TryGetValue(iCounter, mySectorIndex) AndAlso mySectorIndex < myTableRow.ChildNodes.Count Then
                                        Dim parsedSectorTime As Double = LapTimeStrings.ConvertTimeStringToDouble(myTableRow.ChildNodes(mySectorIndex).InnerText)
                                        myRowModel.ListOfSectorTimes.Add(parsedSectorTime)
                                    End If
                                Next
                            End If
                            myRowList.Add(myRowModel)

                        End If
                    Next
                Else
                    ' A results table with no tbody stops the whole table scan.
                    Exit For
                End If

                ' Leader lap count for this table. Each row reassigns it, so the value checked for
                ' a car comes from that row, or from the latest earlier row that supplied one.
                Dim myBestLeaderNumberOfLaps As Integer = 0
                For Each aRowModel In myRowList
                    ' When a laps column exists, its value is used directly. For example, a row
                    ' showing 12 sets it to 12, and a non-numeric cell sets it to 0.
                    If myNumberOfLapsColumnIndex >= 0 AndAlso aRowModel.LapsCompleted <> Integer.MaxValue Then
                        myBestLeaderNumberOfLaps = aRowModel.LapsCompleted
                    Else
                        If myGapToLeaderColumnIndex >= 0 Then
                            ' Without a laps column, a gap such as "-- 7 laps --" gives 7. The
                            ' singular "lap" does not match this pattern, hence the explicit
                            ' checks below.
                            Dim myMatches = Regex.Matches(aRowModel.Gap, "-- (\d+) laps --")
                            If myMatches.Count > 0 Then
                                For Each match As Match In myMatches
                                    Dim parsedNumberOfLaps As Integer
                                    If Integer.TryParse(match.Groups(1).Value, parsedNumberOfLaps) Then
                                        myBestLeaderNumberOfLaps = parsedNumberOfLaps
                                    End If
                                Next
                            Else
                                If aRowModel.Gap = "-- 1 lap --" OrElse aRowModel.Gap = "-- 1 lap   --" Then
                                    myBestLeaderNumberOfLaps = 1
                                End If
                            End If
                        End If
                    End If

                    ' Rows without a car number still affect the leader lap count but update no
                    ' car.
                    If aRowModel.CarNumber <> "" Then
                        'Find the car
                        Dim myCar As HTMLScrapeCar = GetCarByID(aRowModel.CarNumber)

                        If myCar Is Nothing Then
                            'If the car's not found then create it and add it to the list.
                            myCar = New HTMLScrapeCar(aRowModel.CarNumber, aRowModel.CarMake, "%^&*&^%")
                            myCar.ClassID = aRowModel.Category
                            myCar.Team = aRowModel.TeamName
                            myListOfCars.Add(myCar)

                            If myNumberOfSectors > 0 Then
                                ' Sizes the car's LastSectorTimes to the current sector count,
                                ' which the sector comparison below relies on.
                                myCar.UpdateNumberOfSectors(myNumberOfSectors)
                            End If

                            myMessageList.Add(New CompetitorMessage(myCar.ID, myCar.ID, 0, 11, myCar.ClassID, myCar.Team, myCar.CarMake))
                        End If

                        If myListOfClasses.Contains(myCar.ClassID) = False Then
                            myListOfClasses.Add(myCar.ClassID)
                            ' A class named "Unknown" is recorded as seen but never announced.
                            If myCar.ClassID <> "Unknown" Then
                                myMessageList.Add(New ClassInformationMessage(myCar.ClassID, myCar.ClassID))
                            End If
                        End If

                        ' An empty driver cell is reported once as "Unknown". After that, only a
                        ' name change produces another DriverMessage.
                        If aRowModel.DriverName = "" Then
                            If myCar.DriverName <> "Unknown" Then
                                myCar.DriverName = "Unknown"
                                myMessageList.Add(New DriverMessage("", "Unknown", myCar.ID, True))
                            End If
                        Else
                            If myCar.DriverName <> aRowModel.DriverName Then
                                myCar.DriverName = aRowModel.DriverName
                                myMessageList.Add(New DriverMessage("", aRowModel.DriverName, myCar.ID, True))
                            End If
                        End If

                        ' A pit lap counts as pit-in unless the state says "OutLap", so the same
                        ' row cannot trigger both pit-in and the pit-out below. IsInPits prevents
                        ' repeating the message.
                        If aRowModel.State = "In Pit" OrElse (aRowModel.IsPitLap AndAlso aRowModel.State <> "OutLap") Then
                            'Pit In
                            If myCar.IsInPits = False Then
                                myMessageList.Add(New PitInMessage(myCar.ID, myUTCLapFinishTime, myUTCLapFinishTime))
                                myCar.IsInPits = True
                            End If
                        End If

                        If myNumberOfSectors > 1 Then

                            ' Only sectors with a positive time that differs from the stored one
                            ' are reported, with 1-based sector numbers. The last sector is
                            ' flagged as completing the lap.
                            For iSectorCounter = 0 To myNumberOfSectors - 1
                                If myCar.LastSectorTimes.Count > iSectorCounter AndAlso aRowModel.ListOfSectorTimes.Count > iSectorCounter Then
                                    If aRowModel.ListOfSectorTimes(iSectorCounter) > 0 AndAlso myCar.LastSectorTimes(iSectorCounter) <> aRowModel.ListOfSectorTimes(iSectorCounter) Then
                                        myCar.LastSectorTimes(iSectorCounter) = aRowModel.ListOfSectorTimes(iSectorCounter)

                                        Dim iSectorNumber = iSectorCounter + 1

                                        myMessageList.Add(New AdvSectorTimeLineCrossing(myCar.ID, CStr(iSectorNumber), myUTCLapFinishTime, aRowModel.ListOfSectorTimes(iSectorCounter), iSectorNumber = myNumberOfSectors, myUTCLapFinishTime, False))
                                    End If
                                End If
                            Next
                        End If

                        If aRowModel.LastLap > 0 Then
                            If aRowModel.LastLap <> myCar.LastLapTime Then
                                myCar.LastLapTime = aRowModel.LastLap
                                ' On a one-sector track the lap time is also reported as a
                                ' crossing of sector 1 that completes the lap.
                                If myNumberOfSectors = 1 Then
                                    myMessageList.Add(New AdvSectorTimeLineCrossing(myCar.ID, "1", myUTCLapFinishTime, myCar.LastLapTime, True, myUTCLapFinishTime, False))
                                End If

                                myMessageList.Add(New BasicTimeCrossingMessage(myCar.ID, myCar.LastLapTime, myUTCLapFinishTime, myCar.IsInPits, False))

                                ' Carries the row's best lap alongside each new last lap.
                                myMessageList.Add(New LaptimeResultsUpdateMessage(myCar.ID, -1, -1, aRowModel.BestLap, 1, -1))


                            End If
                        End If

                        ' Pit-out happens only for a car currently marked in the pits, which
                        ' clears the flag so a later pit lap can trigger pit-in again.
                        If aRowModel.State = "OutLap" AndAlso myCar.IsInPits = True Then

                            myMessageList.Add(New PitOutMessage(myCar.ID, myUTCLapFinishTime, -1, myUTCLapFinishTime))
                            myCar.IsInPits = False
                        End If

                        ' A lap-count mismatch is only applied after it persists. The counter is
                        ' incremented while below 5, so starting from 0 the sixth consecutive
                        ' mismatching page sets the count. Any matching page, a car in the pits or
                        ' an unknown leader count resets it.
                        If myCar.NumberOfLapsCompleted <> myBestLeaderNumberOfLaps AndAlso myCar.IsInPits = False AndAlso myBestLeaderNumberOfLaps > 0 Then
                            If myCar.TotalLapsIncorrectCounter < 5 Then
                                myCar.TotalLapsIncorrectCounter += 1
                            Else
                                myCar.NumberOfLapsCompleted = myBestLeaderNumberOfLaps
                                myMessageList.Add(New SessionResultsUpdateMessage(True, myCar.ID, myBestLeaderNumberOfLaps, Double.MaxValue, myUTCLapFinishTime))
                                myCar.TotalLapsIncorrectCounter = 0
                            End If
                        Else
                            myCar.TotalLapsIncorrectCounter = 0
                        End If
                    End If


                Next
                ' Only the first "resultsGrid" table is processed.
                Exit For
            End If

        Next

        Return myMessageList
    End Function

    ''' <summary>
    ''' Linear search by exact car number; returns Nothing when the car is not in the current
    ''' session's list.
    ''' </summary>
    Protected Function GetCarByID(anID As String) As HTMLScrapeCar
        For Each myCar In myListOfCars
            If myCar.ID = anID Then
                Return myCar
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Builds one sector per number, each 1000 long, for a total of 1000 times the count. For 3
    ''' sectors, the second labels are "3", "1", "2". The first sector gets (False, True) as its
    ''' last two flags, the last gets (True, False) and middle ones get (False, False).
    ''' </summary>
    Protected Overridable Function CreateVariableSectorTrack(aNumberOfSectors As Integer) As AdvTrackInformationMessage
        Dim allSectors As New List(Of BrivoVik.Core.Definitions.DataContainers.SectorInfo)

        For iCounter = 0 To aNumberOfSectors - 1
            Dim newSector As BrivoVik.Core.Definitions.DataContainers.SectorInfo

            If iCounter = 0 Then
                newSector = New BrivoVik.Core.Definitions.DataContainers.SectorInfo($"S{iCounter + 1}", $"{If(iCounter = 0, aNumberOfSectors, iCounter)}", $"{iCounter + 1}", 1000, False, True)
            ElseIf iCounter = aNumberOfSectors - 1 Then
                newSector = New BrivoVik.Core.Definitions.DataContainers.SectorInfo($"S{iCounter + 1}", $"{If(iCounter = 0, aNumberOfSectors, iCounter)}", $"{iCounter + 1}", 1000, True, False)
            Else
                newSector = New BrivoVik.Core.Definitions.DataContainers.SectorInfo($"S{iCounter + 1}", $"{If(iCounter = 0, aNumberOfSectors, iCounter)}", $"{iCounter + 1}", 1000, False, False)
            End If

            allSectors.Add(newSector)
        Next


        Return New AdvTrackInformationMessage(allSectors, New List(Of BrivoVik.Core.Definitions.DataContainers.SectorInfo), New List(Of BrivoVik.Core.Definitions.DataContainers.SectorInfo),
                                              New List(Of BrivoVik.Core.Definitions.DataContainers.SpeedTrapInfo), New List(Of BrivoVik.Core.Definitions.DataContainers.SectorInfo), "Default TimeService HTML Track", 1000 * aNumberOfSectors, 1, CStr(aNumberOfSectors), False)
    End Function

    ''' <summary>
    ''' The single sector has both flags set, so it is both the first and the last sector of the
    ''' track.
    ''' </summary>
    Protected Overridable Function CreateDefault1SectorTrack() As AdvTrackInformationMessage
        Dim finishLine1 As New BrivoVik.Core.Definitions.DataContainers.SectorInfo("S1", "1", "1", 1000, True, True)
        Dim allSectors As New List(Of BrivoVik.Core.Definitions.DataContainers.SectorInfo)
        allSectors.Add(finishLine1)


        Return New AdvTrackInformationMessage(allSectors, New List(Of BrivoVik.Core.Definitions.DataContainers.SectorInfo),
                                              New List(Of BrivoVik.Core.Definitions.DataContainers.SectorInfo), New List(Of BrivoVik.Core.Definitions.DataContainers.SpeedTrapInfo),
                                              New List(Of BrivoVik.Core.Definitions.DataContainers.SectorInfo), "Default Brazil Track", 1000, 1, "1", False)

    End Function

    ''' <summary>
    ''' An empty page returns Nothing without parsing. A page that ProcessHTMLDoc skips also returns
    ''' Nothing, not an empty array. Any exception during processing is logged and gives Nothing,
    ''' with state possibly partly updated.
    ''' </summary>
    Public Function ProcessHTMLPage(aPageHTMl As String) As BaseTimingMessage() Implements IHTMLScrapeTSMessageParser.ProcessHTMLPage
        If aPageHTMl <> "" Then
            Dim myhtmlDoc = New HtmlDocument
            myhtmlDoc.LoadHtml(aPageHTMl)

            Try
                Dim myMessageList = ProcessHTMLDoc(myhtmlDoc)
                If myMessageList Is Nothing Then
                    Return Nothing
                Else
                    Return myMessageList.ToArray
                End If
            Catch ex As Exception
                logger.Error(ex, "{867B6944-45AA-4A58-8D1D-319B3B91B664}", "Error parsing HTML document")
            End Try
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Nothing is sent up front; track, session and competitor messages are produced from the pages
    ''' themselves.
    ''' </summary>
    Public Function GetInitializationMessages() As BaseTimingMessage() Implements IMessageParser.GetInitializationMessages
        Return Nothing
    End Function

#End Region
End Class
