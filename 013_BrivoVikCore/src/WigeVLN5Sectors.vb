' Turns Wige timing XML time nodes into timing messages for a track split into five sectors, and
' supplies the matching default five-sector track. HandleTimeNode reads a node's type, car number,
' counter and times, and returns Nothing for a counter it has already seen. Otherwise it puts a
' placeholder competitor message first, followed by heartbeat, sector, lap, results or pit
' messages depending on the type. Session times come from the node's time of day measured against
' GetSessionStartTime. A heartbeat is added only when CheckAndUpdateLastSessionTime accepts the
' new session time.
Imports BeldeVel.Core.NETStandard
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.Communication
Imports GalveZa.Core.Definitions
Imports GalveZa.Core.Definitions.Communication
Imports GalveZa.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions.DataContainers
''' <summary>
''' The GUID here is the same one both constructors assign to PROTOCOL_ID.
''' </summary>
<TSMessageParserAttribute("{4D9A76C9-D02E-4D0B-A0AC-9DE5950F00A4}", "Wige (5 Sectors VLN)", "1.0.0")>
Public Class WigeVLN5Sectors
    Inherits WigeProtocol
    Private Shared temp As New Random()

    Public Sub New()
        MyBase.New()
        ' Assigned after the base constructor has run, on the property this class declares itself.
        PROTOCOL_ID = Guid.Parse("{4D9A76C9-D02E-4D0B-A0AC-9DE5950F00A4}")
    End Sub
    Public Sub New(aConnectionOptions As CommunicationInterfaceOptions)
        MyBase.New(aConnectionOptions)
        PROTOCOL_ID = Guid.Parse("{4D9A76C9-D02E-4D0B-A0AC-9DE5950F00A4}")
    End Sub

    ''' <summary>
    ''' Declared with Shadows, so it hides the base member of that name rather than overriding it.
    ''' </summary>
    Protected Overridable Shadows Property PROTOCOL_ID As Guid

    Protected Overrides Function HandleTimeNode(aTimeNode As HtmlAgilityPack.HtmlNode) As List(Of WigeTSMessageContainer)
        Dim TimeType As String = aTimeNode.Descendants("TYPE")(0).InnerText.Trim
        Dim CarNr As String = aTimeNode.Descendants("STNR")(0).InnerText.Trim
        Dim Counter As ULong
        ' A missing or non-numeric COUNT drops the node, and the counter is also what lets
        ' repeated nodes be skipped.
        If Not ULong.TryParse(aTimeNode.Descendants("COUNT")(0).InnerText.Trim, Counter) Then Return Nothing
        If MessageHasBeenReceived(Counter) Then Return Nothing
        Dim aList As New List(Of WigeTSMessageContainer)
        ' We create a dummy CompetitorMessage to make sure the competitor is created
        aList.Add(New WigeTSMessageContainer(-1, New CompetitorMessage(CarNr, CarNr, 1, 0, "Unknown", "%^&*&^%", "%^&*&^%")))
        ' This numeric DAYTIME value is the relative time stamp used by every timed message below.
        Dim TimeRelative As Double = Helpers.LapTimeStrings.ConvertTimeStringToDouble(aTimeNode.Descendants("DAYTIME")(0).InnerText.Trim)
        Select Case TimeType
            Case "IT1", "IT2", "IT3", "IT4"
                Dim SectorCrossingTime As Double = Helpers.LapTimeStrings.ConvertTimeStringToDouble(aTimeNode.Descendants("INTTIME")(0).InnerText.Trim)
                ' First we create a HeartbeatMessage to make sure we get a good SessionTime
                Dim aSessionTime As Double = -1.0
                ' When the interval time is zero or less, only the placeholder competitor message
                ' is returned.
                If SectorCrossingTime > 0 Then
                    ' Get session totaltime
                    If Not aTimeNode.Descendants("DAYTIME") Is Nothing Then
                        Dim aTotalTime As DateTime
                        If DateTime.TryParse(aTimeNode.Descendants("DAYTIME")(0).InnerText.Trim, aTotalTime) Then
                            Dim aSessionStart As DateTime = GetSessionStartTime()
                            If Not aSessionStart = Nothing Then
                                ' The time of day is moved onto the session start's date and
                                ' pushed one day forward when its hour is more than two below the
                                ' start hour. With a start at 14:00, a DAYTIME of 01:30 lands on
                                ' the next day and gives 41400 s, while 13:00 stays on the same
                                ' day and gives -3600 s.
                                aTotalTime = New DateTime(aSessionStart.Year, aSessionStart.Month, aSessionStart.Day, aTotalTime.Hour, aTotalTime.Minute, aTotalTime.Second, aTotalTime.Millisecond).AddDays(If(aTotalTime.Hour < (aSessionStart.Hour - 2), 1, 0))
                                Dim aTimeSpan As TimeSpan = aTotalTime - aSessionStart
                                aSessionTime = aTimeSpan.TotalSeconds
                            End If
                        End If
                    End If
                    ' If DAYTIME cannot be parsed or there is no session start, the whole node is
                    ' discarded, including the placeholder competitor.
                    If aSessionTime = -1 Then Return Nothing
                    ' IT1 to IT4 become sector names 1 to 4, which are the end time lines of S1 to
                    ' S4 in CreateDefaultWigeTrack.
                    Dim Sector As String = TimeType.Replace("IT", "")

                    If CheckAndUpdateLastSessionTime(aSessionTime) Then
                        Dim aHeartbeatMessage As New GalveZa.Core.Definitions.Communication.Messages.HeartbeatMessage(Definitions.Enums.eTrackStatus.None, -1, -1, aSessionTime, TimeRelative)
                        aList.Add(New WigeTSMessageContainer(TimeRelative, aHeartbeatMessage))
                    End If
                    ' The fifth argument is False for intermediate sectors 1 to 4, and True only
                    ' for the sector 5 crossing in the lap case.
                    Dim aSectorcCrossingMsg As New GalveZa.Core.Definitions.Communication.Messages.AdvSectorTimeLineCrossing(CarNr, Sector, TimeRelative, SectorCrossingTime, False, aSessionTime, True)
                    aList.Add(New WigeTSMessageContainer(TimeRelative, aSectorcCrossingMsg))
                End If
            Case "ITZ", "IT5", "PF"
                Dim InTime As String = aTimeNode.Descendants("INTTIME")(0).InnerText.Trim
                Dim LapTime As String = aTimeNode.Descendants("LAPTIME")(0).InnerText.Trim
                ' First we create a HeartbeatMessage to make sure we get a good SessionTime
                Dim aSessionTime As Double = -1
                If Not aTimeNode.Descendants("DAYTIME") Is Nothing Then
                    Dim aTotalTime As DateTime
                    If DateTime.TryParse(aTimeNode.Descendants("DAYTIME")(0).InnerText.Trim, aTotalTime) Then
                        Dim aSessionStart As DateTime = GetSessionStartTime()
                        If Not aSessionStart = Nothing Then
                            aTotalTime = New DateTime(aSessionStart.Year, aSessionStart.Month, aSessionStart.Day, aTotalTime.Hour, aTotalTime.Minute, aTotalTime.Second, aTotalTime.Millisecond).AddDays(If(aTotalTime.Hour < (aSessionStart.Hour - 2), 1, 0))
                            Dim aTimeSpan As TimeSpan = aTotalTime - aSessionStart
                            aSessionTime = aTimeSpan.TotalSeconds
                        End If
                    End If
                End If
                If aSessionTime = -1 Then Return Nothing
                Dim InTimeNumeric As Double = Helpers.LapTimeStrings.ConvertTimeStringToDouble(InTime)
                Dim LapTimeNumeric As Double = Helpers.LapTimeStrings.ConvertTimeStringToDouble(LapTime)
                ' A lap time of zero or less leaves only the placeholder competitor, while a LAP
                ' that is zero, negative or unparsable drops the node altogether.
                If LapTimeNumeric > 0 Then
                    Dim LapNr As Integer
                    If Not Integer.TryParse(aTimeNode.Descendants("LAP")(0).InnerText.Trim, LapNr) Then Return Nothing
                    If LapNr <= 0 Then Return Nothing
                    ' If we didn't add a HeartbeatMessage yet, we do so now
                    If CheckAndUpdateLastSessionTime(aSessionTime) Then
                        Dim aHeartbeatMessage As New GalveZa.Core.Definitions.Communication.Messages.HeartbeatMessage(Definitions.Enums.eTrackStatus.None, -1, -1, aSessionTime, TimeRelative)
                        aList.Add(New WigeTSMessageContainer(TimeRelative, aHeartbeatMessage))
                    End If
                    ' Now we create a SectorTimeLine crossing and a BasicTimeCrossing
                    Dim aSectorcCrossingMsg As AdvSectorTimeLineCrossing
                    ' Without a positive interval time, the sector 5 crossing is still sent, with
                    ' -1 as its time.
                    If InTimeNumeric > 0 Then
                        aSectorcCrossingMsg = New AdvSectorTimeLineCrossing(CarNr, "5", TimeRelative, InTimeNumeric, True, aSessionTime, True)
                    Else
                        aSectorcCrossingMsg = New AdvSectorTimeLineCrossing(CarNr, "5", TimeRelative, -1, True, aSessionTime, True)
                    End If

                    ' The lap time is the parsed LAPTIME, and the If yields True only for PF.
                    Dim aBasicTimecrossingMsg As New BasicTimeCrossingMessage(CarNr, LapTimeNumeric, aSessionTime, If(TimeType = "PF", True, False), False)
                    aList.Add(New WigeTSMessageContainer(TimeRelative, aSectorcCrossingMsg))
                    aList.Add(New WigeTSMessageContainer(TimeRelative, aBasicTimecrossingMsg))
                    If Not TimeType = "PF" Then
                        ' The lap number parsed from LAP is passed along, with Double.MaxValue in
                        ' the fourth argument.
                        aList.Add(New WigeTSMessageContainer(TimeRelative, New SessionResultsUpdateMessage(True, CarNr, LapNr, Double.MaxValue, aSessionTime)))
                    End If
                End If
            Case "OU"
                ' We create a PitExitMessage
                Dim aPitOutMessage As New PitOutMessage(CarNr, -1, -1, TimeRelative)
                aList.Add(New WigeTSMessageContainer(TimeRelative, aPitOutMessage))
            Case "PT"
                ' We create a PitEntryMessage
                Dim aPitInMessage As New PitInMessage(CarNr, -1, TimeRelative)
                aList.Add(New WigeTSMessageContainer(TimeRelative, aPitInMessage))
            Case Else
                ' Unknown types return Nothing rather than the list that already holds the
                ' placeholder competitor.
                Return Nothing
        End Select

        Return aList
    End Function

    ''' <summary>
    ''' The time lines chain 5 to 1 to 2 to 3 to 4 to 5, so S1 starts where S5 ends and the five
    ''' sectors close a loop. Five sectors of 1000 each give the 5000 passed as the length.
    ''' </summary>
    Protected Overrides Function CreateDefaultWigeTrack() As AdvTrackInformationMessage
        ' For now we specify a 5 Sector track definition
        Dim PitEntry1 As New SectorInfo("S1", "5", "1", 1000, False, True)
        Dim PitEntry2 As New SectorInfo("S2", "1", "2", 1000, False, False)
        Dim PitExit As New SectorInfo("S3", "2", "3", 1000, False, False)
        Dim Pre2SFL As New SectorInfo("S4", "3", "4", 1000, False, False)
        ' S5 is the only sector with True in the fifth flag, and S1 the only one with True in the
        ' sixth. This is the same pattern X2Helpers gives the last and first configured sectors.
        Dim SFL As New SectorInfo("S5", "4", "5", 1000, True, False)
        Dim aSectorList As New List(Of SectorInfo)
        aSectorList.Add(PitEntry1) : aSectorList.Add(PitEntry2) : aSectorList.Add(PitExit) : aSectorList.Add(Pre2SFL) : aSectorList.Add(SFL)
        ' The "1" sits in the slot that X2Helpers fills with the first in-pit start/finish line.
        Return New AdvTrackInformationMessage(aSectorList, New List(Of SectorInfo), New List(Of SectorInfo), New List(Of SpeedTrapInfo), New List(Of SectorInfo), "Default WIGE Track", 5000, 1, "1", False)
    End Function

End Class
