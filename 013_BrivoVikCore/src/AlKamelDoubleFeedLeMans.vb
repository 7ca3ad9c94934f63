' Parses a two-endpoint Al Kamel feed for Le Mans on top of the Le Mans Al Kamel protocol. Split
' messages go to one AlkamelDoubleFeedManager, with the session start and the inherited parser as
' a delegate. The default track uses fixed sector values for this circuit and four fixed
' connection sectors. It then appends whatever speed traps and sectors the manager reports, so the
' constructor initializes the manager before any of this can run.
Imports BrivoVik.Core.Definitions.Communication
Imports BrivoVik.Core.Definitions.DataContainers
Imports GalveZa.Core.Definitions.Communication.Messages


<TSMessageParser("{29FB1B2A-28C5-48AC-9FD5-0BEAA2B4D3E3}", "Old Al Kamel Double Feed Le Mans", "1.0.0", NumberOfEndPoints:=2)>
Public Class AlKamelDoubleFeedLeMans
    Inherits AlKamelLeMansProtocol
    Private Shared logger As BeldeVel.Core.NETStandard.Logging.ExtendedLogger = NLog.LogManager.GetCurrentClassLogger(GetType(BeldeVel.Core.NETStandard.Logging.ExtendedLogger))

    'in this implementation we have 2 GPScontrol units, 
    Protected Overrides Property PROTOCOL_ID As Guid = System.Guid.Parse("{29FB1B2A-28C5-48AC-9FD5-0BEAA2B4D3E3}")
    Private myDoubleFeedManager As AlkamelDoubleFeedManager = New AlkamelDoubleFeedManager


    Public Sub New(aConnectionOptions As CommunicationInterfaceOptions)
        MyBase.New()
        myDoubleFeedManager.Initialize(aConnectionOptions, 1)
    End Sub

    Protected Overrides Function ProcessSplitMessageString(aRawString As String, aSocketID As String, ByVal line As String()) As BaseTimingMessage()
        Return myDoubleFeedManager.ProcessMessage(aRawString, aSocketID, line, SessionStartTimeStamp, AddressOf MyBase.ProcessSplitMessageString)
    End Function

    ''' <summary>
    ''' The three main sectors chain their second and third values as (3,1), (1,2), (2,3). Only the
    ''' first sector sets the sixth argument, and only the third sets the fifth.
    ''' </summary>
    Protected Overrides Function CreateDefault3SectorTrack() As AdvTrackInformationMessage
        'From Google Maps using middle of PITBOX :-)
        Dim lSectorTimingPoint1 = New SectorInfo("S1", "3", "1", 1907, False, True)
        Dim lSectorTimingPoint2 = New SectorInfo("S2", "1", "2", 6582, False, False)
        Dim lSectorTimingPoint3 = New SectorInfo("S3", "2", "3", 5140, True, False)
        Dim lMainSectors = New List(Of SectorInfo)
        lMainSectors.Add(lSectorTimingPoint1)
        lMainSectors.Add(lSectorTimingPoint2)
        lMainSectors.Add(lSectorTimingPoint3)
        Dim lSubSectors = New List(Of SectorInfo)
        Dim lOptionalSectors = New List(Of SectorInfo)
        Dim lSpeedTrapInfo = New SpeedTrapInfo("Speed1", 0)
        Dim lSpeedTraps = New List(Of SpeedTrapInfo)
        lSpeedTraps.Add(lSpeedTrapInfo)

        ' Manager speed traps are appended after the fixed Speed1 entry, so Speed1 stays first in
        ' the list.
        For Each lSpeedTrap In myDoubleFeedManager.GetSpeedTraps
            lSpeedTraps.Add(lSpeedTrap)
        Next

        Dim lTSector1 = New SectorInfo("T1", "T1", "T1", 1, False, False)
        Dim lTSector2 = New SectorInfo("T2", "T2", "T2", 1, False, False)
        Dim lTSector3 = New SectorInfo("PORSCHE", "PORSCHE", "PORSCHE", 1, False, False)
        Dim lTSector4 = New SectorInfo("FORD", "FORD", "FORD", 1, True, False)

        ' The four fixed entries T1, T2, PORSCHE and FORD come before the manager's sectors, and
        ' only FORD sets the fifth argument.
        Dim lConnectionSectorInfo = New List(Of SectorInfo)
        lConnectionSectorInfo.Add(lTSector1)
        lConnectionSectorInfo.Add(lTSector2)
        lConnectionSectorInfo.Add(lTSector3)
        lConnectionSectorInfo.Add(lTSector4)
        For Each lSectorInfo In myDoubleFeedManager.GetSectors
            lConnectionSectorInfo.Add(lSectorInfo)
        Next
        ' 13629 equals the sum of the sector values (1907 + 6582 + 5140), so it must be kept in
        ' step with them.
        Return New AdvTrackInformationMessage(lMainSectors, lSubSectors, lOptionalSectors, lSpeedTraps, lConnectionSectorInfo, "Al Kamel Double Feed Track", 13629, 3, "3", False)
    End Function


    Public Overrides Function FastForwardToBeginningOfSession(aRawMessageList As List(Of BaseTimingMessage)) As Int32
        Dim i As Integer = 0
        Try
            ' Yields the index of the first BasicTimeCrossingMessage, Count if there is none, or 0
            ' when a Nothing list throws and the exception is swallowed.
            Do Until i >= aRawMessageList.Count OrElse TypeOf (aRawMessageList(i)) Is BasicTimeCrossingMessage
                i += 1
            Loop
        Catch ex As Exception

        End Try

        Return i
    End Function


End Class
