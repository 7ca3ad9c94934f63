Imports System.Threading
Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions.Enums
Imports GalveZa.Core.Definitions.Communication.Messages
Imports Xunit

''' <summary>
''' The session type a feed sets, as DataDistribution's scoreboard thread takes it.
''' </summary>
Public Class SessionTypeTests

    <Fact>
    Public Sub ARaceUnderTheFeedsOwnNameRunsInRaceMode()
        Dim lDataDistribution As New DataDistribution()
        lDataDistribution.StartScoreboardMessageProcessingThread()
        Try
            ' FIM EWC's race_type 0; the name itself says nothing of a race.
            lDataDistribution.TandSMessageReceiver.AddMessagesToQueue(New List(Of BaseTimingMessage) From {
                New SessionInfoMessage("S1", "8 Hours of Suzuka", eSessionType.RACE_SESSION, New RMonitorProtocol(), DateTime.Now)})
            Dim lDeadline As DateTime = DateTime.Now.AddSeconds(20)
            Do Until lDataDistribution.SessionInfo.CurrentSessionType <> eSessionType.Undefined OrElse DateTime.Now > lDeadline
                Thread.Sleep(50)
            Loop
            Assert.True(lDataDistribution.SessionInfo.IsRaceModeSelected)
        Finally
            lDataDistribution.StopScoreboardMessageProcessingThread()
        End Try
    End Sub
End Class
