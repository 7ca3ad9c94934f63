' Parses a two-endpoint Al Kamel feed on top of the standard Al Kamel protocol. Each split message
' goes to one AlkamelDoubleFeedManager, along with the session start and the inherited parser. The
' default track merges the manager's speed traps and sectors into fixed ones. Because of this, the
' manager must be initialized, as the constructor does, before either override runs.
Imports BrivoVik.Core.Definitions.Communication
Imports BrivoVik.Core.Definitions.DataContainers
Imports GalveZa.Core.Definitions.Communication.Messages

<TSMessageParser("{7A8F5AED-BE73-4177-9AB0-D81505174A50}", "Old Al Kamel Double Feed", "1.0.0", NumberOfEndPoints:=2)>
Public Class AlKamelDoubleFeed
    Inherits AlKamelStandardProtocol
    Private Shared logger As BeldeVel.Core.NETStandard.Logging.ExtendedLogger = NLog.LogManager.GetCurrentClassLogger(GetType(BeldeVel.Core.NETStandard.Logging.ExtendedLogger))

    'in this implementation we have 2 GPScontrol units, 
    Protected Overrides Property PROTOCOL_ID As Guid = System.Guid.Parse("{7A8F5AED-BE73-4177-9AB0-D81505174A50}")
    Private myDoubleFeedManager As AlkamelDoubleFeedManager = New AlkamelDoubleFeedManager


    Public Sub New(aConnectionOptions As CommunicationInterfaceOptions)
        MyBase.New()
        myDoubleFeedManager.Initialize(aConnectionOptions, 1)
    End Sub

    Protected Overrides Function ProcessSplitMessageString(aRawString As String, aSocketID As String, ByVal line As String()) As BaseTimingMessage()
        ' The inherited parser is passed as a delegate so the manager can invoke the standard
        ' parsing itself, and whatever the manager returns is returned unchanged.
        Return myDoubleFeedManager.ProcessMessage(aRawString, aSocketID, line, SessionStartTimeStamp, AddressOf MyBase.ProcessSplitMessageString)
    End Function

    Protected Overrides Function CreateDefault3SectorTrack() As AdvTrackInformationMessage
        ' The second and third arguments chain as (3,1), (1,2), (2,3): each sector's third value
        ' reappears as the next sector's second.
        Dim lSectorTimingPoint1 = New SectorInfo("S1", "3", "1", 1000, False, True)
        Dim lSectorTimingPoint2 = New SectorInfo("S2", "1", "2", 1000, False, False)
        Dim lSectorTimingPoint3 = New SectorInfo("S3", "2", "3", 1000, True, False)
        Dim lMainSectors = New List(Of SectorInfo)
        lMainSectors.Add(lSectorTimingPoint1)
        lMainSectors.Add(lSectorTimingPoint2)
        lMainSectors.Add(lSectorTimingPoint3)
        Dim lSubSectors = New List(Of SectorInfo)
        Dim lOptionalSectors = New List(Of SectorInfo)
        Dim lSpeedTrapInfo = New SpeedTrapInfo("Speed1", 0)
        Dim lSpeedTraps = New List(Of SpeedTrapInfo)
        lSpeedTraps.Add(lSpeedTrapInfo)

        For Each lSpeedTrap In myDoubleFeedManager.GetSpeedTraps
            lSpeedTraps.Add(lSpeedTrap)
        Next
        Dim lConnectionSectorInfo = New List(Of SectorInfo)
        For Each lSectorInfo In myDoubleFeedManager.GetSectors
            lConnectionSectorInfo.Add(lSectorInfo)
        Next
        ' The 3000 equals the three sector values summed (1000 + 1000 + 1000), so changing one
        ' sector value means changing this total too.
        Return New AdvTrackInformationMessage(lMainSectors, lSubSectors, lOptionalSectors, lSpeedTraps, lConnectionSectorInfo, "Al Kamel Double Feed Track", 3000, 3, "3", False)
    End Function


    Public Overrides Function FastForwardToBeginningOfSession(aRawMessageList As List(Of BaseTimingMessage)) As Int32
        Dim i As Integer = 0
        Try
            ' Returns the index of the first BasicTimeCrossingMessage, or Count when there is
            ' none. Two other messages followed by a crossing give 2, and an empty list gives 0. A
            ' Nothing list throws on Count, the exception is caught, and 0 is returned.
            Do Until i >= aRawMessageList.Count OrElse TypeOf (aRawMessageList(i)) Is BasicTimeCrossingMessage
                i += 1
            Loop
        Catch ex As Exception

        End Try

        Return i
    End Function


End Class
