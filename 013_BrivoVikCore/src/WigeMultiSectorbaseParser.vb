' Turns timing nodes from an HtmlAgilityPack-parsed feed into lists of timestamped messages for a
' track with a configurable number of sectors. HandleTimeNode drops repeated COUNT values and
' converts DAYTIME into session time. It then branches on the TYPE code into pit-in, start/finish,
' pit-out and intermediate-line handling, adding whatever the shared feed manager returns for each
' line crossed. Per-transponder state persists between calls: the previous crossing type, the cars
' seen on a track S/F line, and a session start time that can be derived from a lap-1 crossing.
' The two concrete subclasses fix the sector count, the last timing line of a GP lap and the pit
' S/F line; CreateDefaultWigeTrack describes the same layout.
Imports BeldeVel.Core.NETStandard.Helpers
Imports BrivoVik.Core.Definitions.Communication
Imports GalveZa.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.Enums
Imports HtmlAgilityPack

Public MustInherit Class WigeMultiSectorbaseParser
    Inherits WigeProtocol
    ''' <summary>
    ''' Without connection options both option flags stay False and the feed manager is never
    ''' initialized.
    ''' </summary>
    Public Sub New(aNumberOfSectors As Integer, aLastTimingLineOfGpLap As String, aGpLapPitSFLine As String)
        MyBase.New()
        myNumberOfSectors = aNumberOfSectors
        myLastTimingLineOfGpLap = aLastTimingLineOfGpLap
        myGpLapPitSFLine = aGpLapPitSFLine
    End Sub

    ''' <summary>
    ''' Only the "Allow GP Laps" and "Calculate Start Time" keys are read, and a value counts as
    ''' enabled only when it lowercases to "true". Any other value leaves the flag False.
    ''' </summary>
    Public Sub New(aConnectionOptions As CommunicationInterfaceOptions, aNumberOfSectors As Integer, aLastTimingLineOfGpLap As String, aGpLapPitSFLine As String)
        MyBase.New(aConnectionOptions)
        myNumberOfSectors = aNumberOfSectors
        myLastTimingLineOfGpLap = aLastTimingLineOfGpLap
        myGpLapPitSFLine = aGpLapPitSFLine
        If aConnectionOptions IsNot Nothing Then
            For Each item In aConnectionOptions.AdditionalConnectionInformation
                ' Entries with a null key are skipped before the Select Case.
                If item.Key IsNot Nothing Then
                    Select Case item.Key
                        Case "Allow GP Laps"
                            myAllowGpLaps = item.Value.ToLower() = "true"
                        Case "Calculate Start Time"
                            myAutoCalculateSessionStartTime = item.Value.ToLower() = "true"
                    End Select
                End If
            Next
            ' The feed manager is initialized only when options are supplied, so the parameterless
            ' constructor leaves it uninitialized.
            myFeedManager.Initialize(aConnectionOptions, 1)
        End If
    End Sub

    ''' <summary>
    ''' Maps each transponder to the TYPE of its previous crossing. The start/finish branch reads it
    ''' to detect a crossing that directly follows the last timing line of a GP lap.
    ''' </summary>
    Private ReadOnly myDictionaryOfLastCrossings As New Dictionary(Of String, String)
    ''' <summary>
    ''' Holds transponders that have crossed a non-pit S/F line while GP laps are allowed. It is
    ''' only added to here, never read.
    ''' </summary>
    Private ReadOnly myCarsWithLapCountsInitialized As New HashSet(Of String)
    Private myAllowGpLaps As Boolean = False
    Private myAutoCalculateSessionStartTime As Boolean = False

    Private myNumberOfSectors As Integer
    Private myLastTimingLineOfGpLap As String
    Private myGpLapPitSFLine As String

    ''' <summary>
    ''' Latch that lets the session start time be derived only once per reset.
    ''' </summary>
    Private mySessionStartTimeSet As Boolean = False
    ''' <summary>
    ''' Clears the start-time latch so the next qualifying lap-1 crossing sets it again. The
    ''' last-crossing dictionary and the lap-count set are not cleared here.
    ''' </summary>
    Protected Overrides Sub HandleReset()
        MyBase.HandleReset()
        mySessionStartTimeSet = False
        myFeedManager.Reset()
    End Sub

    ''' <summary>
    ''' Returns Nothing for a repeated or unparsable COUNT and for some malformed lap or day-time
    ''' values, so callers must handle Nothing as well as a list.
    ''' </summary>
    Protected Overrides Function HandleTimeNode(aTimeNode As HtmlNode) As List(Of WigeTSMessageContainer)
        Dim lMessageType As String = aTimeNode.Descendants("TYPE")(0).InnerText.Trim
        Dim lTransponder As String = aTimeNode.Descendants("STNR")(0).InnerText.Trim

        Dim lCount As ULong
        If Not ULong.TryParse(aTimeNode.Descendants("COUNT")(0).InnerText.Trim, lCount) Then Return Nothing

        ' COUNT works as a sequence number, and any value the base has already seen is dropped.
        If MessageHasBeenReceived(lCount) Then
            Return Nothing
        End If

        ' The start time is derived only when the option is on, the node is an ITZ crossing, no
        ' start time is set yet, and lap, laptime and daytime children are all present.
        If myAutoCalculateSessionStartTime AndAlso lMessageType = "ITZ" AndAlso Not mySessionStartTimeSet AndAlso aTimeNode.ChildNodes.Any(Function(x) x.Name = "lap") AndAlso aTimeNode.ChildNodes.Any(Function(x) x.Name = "laptime") AndAlso aTimeNode.ChildNodes.Any(Function(x) x.Name = "daytime") Then
            Dim lLap As String = aTimeNode.Descendants("LAP")(0).InnerText.Trim
            Dim lLapTime As String = aTimeNode.Descendants("LAPTIME")(0).InnerText.Trim
            Dim lDayTime As String = aTimeNode.Descendants("DAYTIME")(0).InnerText.Trim
            Dim lLapDouble As Double = LapTimeStrings.ConvertTimeStringToDouble(lLapTime)
            Dim lDayTimeDoube As Double = LapTimeStrings.ConvertTimeStringToDouble(lDayTime)
            Dim lLapInteger As Integer
            If Integer.TryParse(lLap, lLapInteger) Then
                ' Lap 1 with a day time of 50525.5 s and a lap time of 125.5 s gives 50400 s,
                ' which is parsed as 14:00:00.000 and becomes the session start.
                If lLapDouble > 0 AndAlso lDayTimeDoube > 0 AndAlso lLapInteger = 1 Then
                    ' set new session start time
                    DateTime.TryParseExact(LapTimeStrings.ConvertSecondsToTruncatedStringTimeFormat(lDayTimeDoube - lLapDouble, True, Globalization.CultureInfo.InvariantCulture), "HH:mm:ss.fff", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, mySessionStartTime)
                    mySessionStartTimeSet = True
                End If
            End If
        End If

        Dim lReturnList As New List(Of WigeTSMessageContainer)()
        ' A competitor message for the transponder always heads the list, using the transponder as
        ' both identifiers and -1 as its container time.
        lReturnList.Add(New WigeTSMessageContainer(-1, New GalveZa.Core.Definitions.Communication.Messages.CompetitorMessage(lTransponder, lTransponder, 1, 11, "Unknown", "%^&*&^%", "%^&*&^%")))

        Dim lDayTimeDouble As Double = LapTimeStrings.ConvertTimeStringToDouble(aTimeNode.Descendants("DAYTIME")(0).InnerText.Trim)
        ' Session time is day time minus the start time of day. For example, 50525.5 s with a
        ' start of 14:00:00.000 gives 125.5 s.
        Dim lTime As Double = lDayTimeDouble - (GetSessionStartTime().Hour * 3600) - (GetSessionStartTime().Minute * 60) - GetSessionStartTime.Second - (GetSessionStartTime.Millisecond / 1000)

        ' -1 means "no speed", and an unparsable SPEED also maps to -1. Only intermediate-line
        ' crossings later test this value.
        Dim lSpeed As Double = -1
        If aTimeNode.Descendants("SPEED").Count > 0 Then
            lSpeed = StringFunctions.ParseStringAsDouble(aTimeNode.Descendants("SPEED")(0).InnerText)
            If Double.IsNaN(lSpeed) Then lSpeed = -1
        End If

        ' The previous type is read before it is overwritten, so it reflects the crossing before
        ' this one, and it stays empty on a car's first crossing.
        Dim lPreviousLoopCrossing As String = ""
        If myDictionaryOfLastCrossings.ContainsKey(lTransponder) Then
            lPreviousLoopCrossing = myDictionaryOfLastCrossings(lTransponder)
            myDictionaryOfLastCrossings(lTransponder) = lMessageType
        Else
            myDictionaryOfLastCrossings.Add(lTransponder, lMessageType)
        End If

        ' A driver message is produced only when DRIVER parses to a positive number that the car's
        ' DriverLookup contains.
        If aTimeNode.Descendants("DRIVER") IsNot Nothing AndAlso aTimeNode.Descendants("DRIVER").Count > 0 Then
            Dim lDriverNumber = aTimeNode.Descendants("DRIVER")(0).InnerText
            Dim lDriverNumberInt As Integer = -1
            If Integer.TryParse(lDriverNumber, lDriverNumberInt) AndAlso lDriverNumberInt > 0 Then
                Dim lCarInformation = myCarInformations.FirstOrDefault(Function(x) x.CarId = lTransponder)
                If lCarInformation IsNot Nothing AndAlso lCarInformation.DriverLookup.ContainsKey(lDriverNumberInt) Then
                    Dim lMessage As New GalveZa.Core.Definitions.Communication.Messages.DriverMessage("", lCarInformation.DriverLookup(lDriverNumberInt), lTransponder, True)
                    lReturnList.Add(New WigeTSMessageContainer(lDayTimeDouble, lMessage))
                End If
            End If
        End If

        ' In the 9-sector subclass PT is also the pit S/F line. With GP laps allowed, a PT node
        ' therefore yields a pit-in message and also goes through the start/finish branch below.
        If lMessageType = "PT" Then
            'Pit in
            Dim lPIDMsg As New PitInMessage(lTransponder, lTime, lDayTimeDouble)
            lReturnList.Add(New WigeTSMessageContainer(lDayTimeDouble, lPIDMsg))
        End If

        ' ITZ always enters this branch, and so does the pit S/F line (PF without GP laps, the
        ' configured line with them). This is the same set IsPitLaneSF tests, plus ITZ.
        If lMessageType = "ITZ" OrElse (Not myAllowGpLaps AndAlso lMessageType = "PF") OrElse (myAllowGpLaps AndAlso lMessageType = myGpLapPitSFLine) Then
            'ITZ gives us the start/finish loop stuff
            Dim lSinceLastLap As String = aTimeNode.Descendants("INTTIME")(0).InnerText.Trim
            Dim lLapTime As String = aTimeNode.Descendants("LAPTIME")(0).InnerText.Trim

            ' A car whose previous crossing was the GP lap's last timing line first gets an
            ' untimed crossing of the final sector (all times -1).
            If lPreviousLoopCrossing = myLastTimingLineOfGpLap Then
                ' With GP laps it also gets a lap crossing with a Double.MaxValue lap time, and
                ' processing continues below.
                If myAllowGpLaps Then
                    lReturnList.Add(New WigeTSMessageContainer(lDayTimeDouble, New AdvSectorTimeLineCrossing(lTransponder, myNumberOfSectors.ToString, -1, -1, False, -1, True)))
                    For Each item In myFeedManager.ProcessExternalLoopCrossing(lTransponder, myNumberOfSectors.ToString, mySessionStartTime.ToOADate, lDayTimeDouble)
                        lReturnList.Add(New WigeTSMessageContainer(lDayTimeDouble, item))
                    Next
                    lReturnList.Add(New WigeTSMessageContainer(lDayTimeDouble, New BasicTimeCrossingMessage(lTransponder, Double.MaxValue, lTime, True, False)))
                Else
                    ' Without GP laps, the pit stop flag is cleared and the method returns early,
                    ' skipping lap times and results for this crossing.
                    lReturnList.Add(New WigeTSMessageContainer(lDayTimeDouble, New AdvSectorTimeLineCrossing(lTransponder, myNumberOfSectors.ToString, -1, -1, False, -1, True)))
                    For Each item In myFeedManager.ProcessExternalLoopCrossing(lTransponder, myNumberOfSectors.ToString, mySessionStartTime.ToOADate, lDayTimeDouble)
                        lReturnList.Add(New WigeTSMessageContainer(lDayTimeDouble, item))
                    Next
                    lReturnList.Add(New WigeTSMessageContainer(lDayTimeDouble, New ClearPitStopFlagMessage(lTransponder)))
                    Return lReturnList
                End If
            End If

            Dim lSinceLastLapDouble As Double = LapTimeStrings.ConvertTimeStringToDouble(lSinceLastLap)
            Dim lLapTimeDouble As Double = LapTimeStrings.ConvertTimeStringToDouble(lLapTime)

            ' Without GP laps only a positive lap time counts; with them a zero lap time is also
            ' accepted. Lap numbers of zero or below are rejected only when GP laps are off.
            If (Not myAllowGpLaps AndAlso lLapTimeDouble > 0) OrElse (myAllowGpLaps AndAlso lLapTimeDouble >= 0) Then
                Dim lLap As Integer
                If Not Integer.TryParse(aTimeNode.Descendants("LAP")(0).InnerText.Trim, lLap) Then Return Nothing
                If lLap <= 0 AndAlso Not myAllowGpLaps Then Return Nothing

                Dim lReturnMsg1 As AdvSectorTimeLineCrossing
                Dim lReturnMsg2 As BasicTimeCrossingMessage
                Dim lReturnMsg3 As GalveZa.Core.Definitions.Communication.Messages.HeartbeatMessage
                ' The green heartbeat is added only when the base accepts lTime through
                ' CheckAndUpdateLastSessionTime.
                If CheckAndUpdateLastSessionTime(lTime) Then
                    lReturnMsg3 = New GalveZa.Core.Definitions.Communication.Messages.HeartbeatMessage(eTrackStatus.Green, -1, -1, lTime, lDayTimeDouble)
                    lReturnList.Add(New WigeTSMessageContainer(lDayTimeDouble, lReturnMsg3))
                End If
                ' A non-positive INTTIME becomes -1 for the sector time.
                If lSinceLastLapDouble > 0 Then
                    lReturnMsg1 = New AdvSectorTimeLineCrossing(lTransponder, myNumberOfSectors.ToString, lDayTimeDouble, lSinceLastLapDouble, True, lTime, True)
                Else
                    lReturnMsg1 = New AdvSectorTimeLineCrossing(lTransponder, myNumberOfSectors.ToString, lDayTimeDouble, -1, True, lTime, True)
                End If
                ' Pit-lane S/F crossings carry no lap time (Double.MaxValue) and False as the last
                ' flag. Track crossings use LAPTIME, and map a zero value (possible only with GP
                ' laps) to Double.MaxValue.
                If IsPitLaneSF(lMessageType) Then
                    lReturnMsg2 = New BasicTimeCrossingMessage(lTransponder, Double.MaxValue, lTime, IsPitLaneSF(lMessageType), False)
                Else
                    lReturnMsg2 = New BasicTimeCrossingMessage(lTransponder, If(lLapTimeDouble <= 0, Double.MaxValue, lLapTimeDouble), lTime, IsPitLaneSF(lMessageType), True)
                End If

                lReturnList.Add(New WigeTSMessageContainer(lDayTimeDouble, lReturnMsg1))
                lReturnList.Add(New WigeTSMessageContainer(lDayTimeDouble, lReturnMsg2))
                For Each item In myFeedManager.ProcessExternalLoopCrossing(lTransponder, myNumberOfSectors.ToString, mySessionStartTime.ToOADate, lDayTimeDouble)
                    lReturnList.Add(New WigeTSMessageContainer(lDayTimeDouble, item))
                Next
                ' With GP laps no results update is sent here. Without them, each track S/F
                ' crossing sends one with the lap number and session time.
                If myAllowGpLaps Then
                    If Not IsPitLaneSF(lMessageType) AndAlso Not myCarsWithLapCountsInitialized.Contains(lTransponder) Then
                        myCarsWithLapCountsInitialized.Add(lTransponder)
                    End If
                Else
                    If Not IsPitLaneSF(lMessageType) Then
                        lReturnList.Add(New WigeTSMessageContainer(lDayTimeDouble, New SessionResultsUpdateMessage(True, lTransponder, lLap, Double.MaxValue, lTime)))
                    End If
                End If
            End If
        End If

        ' PO and OU both mean pit out, and the branch does not return, so the intermediate-line
        ' check below still runs.
        If lMessageType = "PO" OrElse lMessageType = "OU" Then
            'Crossing the pit out loop, now a car on track
            Dim lPOMsg As New PitOutMessage(lTransponder, lTime, -1, lDayTimeDouble)
            lReturnList.Add(New WigeTSMessageContainer(lDayTimeDouble, lPOMsg))
        End If

        ' Covers IT-prefixed types other than ITZ, with the remaining suffix as the sector name.
        ' For example, IT3 becomes sector "3".
        If lMessageType <> "ITZ" AndAlso lMessageType.StartsWith("IT") Then
            'Extra internal loops. We just have splits, we don't have timings between these loops
            Dim lTimingSeconds As Double = LapTimeStrings.ConvertTimeStringToDouble(aTimeNode.Descendants("INTTIME")(0).InnerText.Trim)
            Dim lLapCountString As String = aTimeNode.Descendants("LAP")(0).InnerText.Trim
            Dim lLapCount As Integer = -1
            Integer.TryParse(lLapCountString, lLapCount)
            ' On lap 0, an IT1 crossing with a zero INTTIME takes the session time as its split.
            ' For example, lTime 42.0 gives a split of 42.0.
            If lTimingSeconds = 0 AndAlso lTime > 0 AndAlso lMessageType = "IT1" AndAlso lLapCount = 0 Then
                lTimingSeconds = lTime
            End If

            If CheckAndUpdateLastSessionTime(lTime) Then
                Dim lReturnMsg3 As New GalveZa.Core.Definitions.Communication.Messages.HeartbeatMessage(eTrackStatus.Green, -1, -1, lTime, lDayTimeDouble)
                lReturnList.Add(New WigeTSMessageContainer(lDayTimeDouble, lReturnMsg3))
            End If
            ' Without GP laps, an IT1 crossing with lap > 0 sends a results update timed at lTime
            ' minus the split. For example, 300.0 − 20.0 gives 280.0.
            If Not myAllowGpLaps And lMessageType = "IT1" AndAlso lLapCount > 0 Then
                lReturnList.Add(New WigeTSMessageContainer(lDayTimeDouble, New SessionResultsUpdateMessage(True, lTransponder, lLapCount, Double.MaxValue, lTime - lTimingSeconds)))
            End If
            ' Zero or negative splits add no sector or speed message. A negative day time makes
            ' the whole node return Nothing.
            If lTimingSeconds > 0 Then
                'Only real split crossings are considered here. If we have a zero time just ignore the crossing
                If lDayTimeDouble < 0 Then
                    Return Nothing
                End If
                Dim lSectorName As String = lMessageType.Replace("IT", "")
                Dim lReturnMsg As New AdvSectorTimeLineCrossing(lTransponder, lSectorName, lDayTimeDouble, lTimingSeconds, False, lTime, True)
                lReturnList.Add(New WigeTSMessageContainer(lDayTimeDouble, lReturnMsg))
                For Each item In myFeedManager.ProcessExternalLoopCrossing(lTransponder, lSectorName, mySessionStartTime.ToOADate, lDayTimeDouble)
                    lReturnList.Add(New WigeTSMessageContainer(lDayTimeDouble, item))
                Next

                'Next message is for a speed trap speed
                If lSpeed <> -1 Then
                    ' The speed trap name "Spd" plus the sector name matches the Spd1…Spd(n−1)
                    ' traps declared in CreateDefaultWigeTrack.
                    Dim lSpeedMsg As New SpeedTrapCrossingMessage(lTransponder, String.Concat("Spd", lSectorName), lSpeed, lSpeed, 1, lTime, False)
                    lReturnList.Add(New WigeTSMessageContainer(lDayTimeDouble, lSpeedMsg))
                End If
            End If
        End If

        Return lReturnList
    End Function


    ''' <summary>
    ''' Chooses PF as the pit S/F line when GP laps are off and the subclass's configured line when
    ''' they are on.
    ''' </summary>
    Private Function IsPitLaneSF(timeLineName As String) As Boolean
        Return (Not myAllowGpLaps AndAlso timeLineName = "PF") OrElse (myAllowGpLaps AndAlso timeLineName = myGpLapPitSFLine)
    End Function


    ''' <summary>
    ''' This manager is shared by the constructor, the reset, each crossing's extra messages, and
    ''' the track's extra sectors and speed traps.
    ''' </summary>
    Protected myFeedManager As New BaseDoubleFeedManager

    ''' <summary>
    ''' Builds n sectors, each 1000 long, where S1 starts at line n (the name given to S/F
    ''' crossings) and each later sector starts at line i. For n = 5 this gives S1 5→1, S2 1→2, up
    ''' to S5 4→5, and a track length of 5000.
    ''' </summary>
    Protected Overrides Function CreateDefaultWigeTrack() As AdvTrackInformationMessage

        Dim lSectors As New List(Of SectorInfo)
        Dim lSpeedTraps As New List(Of SpeedTrapInfo)
        For i = 0 To myNumberOfSectors - 1
            lSectors.Add(New SectorInfo(String.Format("S{0}", i + 1), If(i = 0, String.Format("{0}", myNumberOfSectors), String.Format("{0}", i)), String.Format("{0}", i + 1), 1000, i = myNumberOfSectors - 1, i = 0))
            If i <> myNumberOfSectors - 1 Then lSpeedTraps.Add(New SpeedTrapInfo(String.Format("Spd{0}", i + 1), i))
        Next

        For Each item In myFeedManager.GetSpeedTraps()
            lSpeedTraps.Add(item)
        Next

        Dim lAddedSectors As New List(Of SectorInfo)
        For Each item In myFeedManager.GetSectors()
            ' Feed manager sectors are deduplicated by name, keeping the first one seen.
            If Not lAddedSectors.Any(Function(x) x.SectorName = item.SectorName) Then
                lAddedSectors.Add(item)
            End If
        Next

        Return New AdvTrackInformationMessage(lSectors, New List(Of SectorInfo), New List(Of SectorInfo), lSpeedTraps, lAddedSectors, String.Format("Default WIGE {0} Sectors Track", myNumberOfSectors), myNumberOfSectors * 1000, 1, "1", False)
    End Function



End Class


''' <summary>
''' Five sectors, with the GP lap ending at IT1 and PF as the pit S/F line. The protocol id repeats
''' the attribute's GUID.
''' </summary>
<TSMessageParserAttribute("{F589687C-C9BF-45A7-AB75-B0EE18FEED87}", "Wige 5 Sectors", "1.0.0")>
Public Class WigeNurburgring24Hours5Sectors
    Inherits WigeMultiSectorbaseParser
    Public Sub New()
        MyBase.New(5, "IT1", "PF")
    End Sub

    Public Sub New(aConnectionOptions As CommunicationInterfaceOptions)
        MyBase.New(aConnectionOptions, 5, "IT1", "PF")
    End Sub

    Protected Overrides Property PROTOCOL_ID As Guid = Guid.Parse("{F589687C-C9BF-45A7-AB75-B0EE18FEED87}")

End Class

''' <summary>
''' Nine sectors, with the GP lap ending at IT2 and PT as the pit S/F line, which also triggers
''' pit-in messages.
''' </summary>
<TSMessageParserAttribute("{120EAF14-A937-454E-A383-46CEE35E31C3}", "Wige 9 Sectors", "1.0.0")>
Public Class WigeNurburgring24Hours9Sectors
    Inherits WigeMultiSectorbaseParser
    Public Sub New()
        MyBase.New(9, "IT2", "PT")
    End Sub

    Public Sub New(aConnectionOptions As CommunicationInterfaceOptions)
        MyBase.New(aConnectionOptions, 9, "IT2", "PT")
    End Sub

    Protected Overrides Property PROTOCOL_ID As Guid = Guid.Parse("{120EAF14-A937-454E-A383-46CEE35E31C3}")

End Class
