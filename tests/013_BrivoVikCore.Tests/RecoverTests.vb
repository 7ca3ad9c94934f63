Imports System.ComponentModel
Imports System.Threading
Imports BrivoVik.Core
Imports GalveZa.Core.Definitions.Communication.Messages
Imports Microsoft.Data.Sqlite
Imports Xunit

''' <summary>
''' Recover rebuilds a session from its raw messages in the session database, as Main's Recover
''' Session calls it, and stores nothing a second time.
''' </summary>
Public Class RecoverTests
    Implements IDisposable

    ''' <summary>
    ''' A fixed ID passed to RecoverDatabase together with the replay type.
    ''' </summary>
    Private Shared ReadOnly RMonitorID As New Guid("{FF551402-78B8-4BC6-9E6A-7C713C8B5E4D}")
    ''' <summary>
    ''' A unique folder per instance keeps each test's database copy apart.
    ''' </summary>
    Private ReadOnly myDirectory As String = Path.Combine(Path.GetTempPath(), "BrivoVikCore.Tests", Guid.NewGuid().ToString("N"))
    Private ReadOnly myDataDistribution As New DataDistribution()

    Public Sub New()
        Directory.CreateDirectory(myDirectory)
        myDataDistribution.StartScoreboardMessageProcessingThread()
    End Sub

    ''' <summary>
    ''' Processing is stopped and the database disconnected before the folder is deleted. A failing
    ''' delete is ignored.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        myDataDistribution.StopScoreboardMessageProcessingThread()
        myDataDistribution.DisconnectDatabase()
        Try
            Directory.Delete(myDirectory, True)
        Catch ex As IOException
        End Try
    End Sub

    ''' <summary>
    ''' Counts every LapTable row, with no filter, so any duplicate written by recovery would raise
    ''' the count.
    ''' </summary>
    Private Shared Function LapRows(aConnectionString As String) As Long
        Using lConnection As New SqliteConnection(aConnectionString)
            lConnection.Open()
            Using lCommand As New SqliteCommand("SELECT COUNT(*) FROM LapTable", lConnection)
                Return CLng(lCommand.ExecuteScalar())
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Unlike the polling helper in MovingAverageTests, this one asserts itself and allows 30
    ''' seconds.
    ''' </summary>
    Private Shared Sub WaitFor(aCondition As Func(Of Boolean))
        Dim lDeadline As DateTime = DateTime.Now.AddSeconds(30)
        Do Until aCondition() OrElse DateTime.Now > lDeadline
            Thread.Sleep(50)
        Loop
        Assert.True(aCondition())
    End Sub

    <Fact>
    Public Sub RecoverLeavesTheLapTableAsItWas()
        Dim lFile As String = Path.Combine(myDirectory, "HHDatabase.ixberen2")
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", "HHDatabase_v24.ixberen2"), lFile)
        Dim lConnectionString As String = SQLiteDatabaseInterface.GetDatabaseConnectionStringFromFilePath(lFile)
        myDataDistribution.ConnectToExistingDatabase_SQLite("HHDatabase", lConnectionString, True)
        ' Registers the parsers found in RMonitorProtocol's assembly before recovery is started.
        CommunicationInterfaceFactory.RegisterMessageParsers(GetType(RMonitorProtocol).Assembly)

        ' An RMonitor feed of ten cars and ten laps, recorded with its raw records.
        Dim lRecords As New List(Of String) From {"$B,5,""Race 1""", "$I,""12:00:00.000"",""15 Dec 26""", "$C,1,""GT3"""}
        For lCar = 1 To 10
            lRecords.Add($"$A,""{lCar}"",""{1000 + lCar}"",1,""Driver{lCar}"",""D"",""GER"",1")
        Next
        For lLap = 1 To 10
            ' Car c's lap time is 1:40 + c seconds and its elapsed time after lap n is n × (100 +
            ' c) seconds. For car 3 on lap 2 that is 00:01:43.000 and 206 s, written 00:03:26.000.
            lRecords.Add($"$F,9999,""00:00:00"",""12:{lLap:00}:00"",""00:00:00"",""Green """)
            For lCar = 1 To 10
                lRecords.Add($"$J,""{lCar}"",""00:01:{40 + lCar:00}.000"",""{TimeSpan.FromSeconds(lLap * (100 + lCar)):hh\:mm\:ss\.fff}""")
            Next
        Next
        ' The records are sent as one CRLF-joined stream with a trailing CRLF, so the last record
        ' is terminated too.
        myDataDistribution.TandSMessageReceiver.AddMessagesToQueue(New RMonitorProtocol().ProcessSocketStream(String.Join(vbCrLf, lRecords) & vbCrLf, "").ToList())
        Dim lSessionID As Guid = Guid.Empty
        ' The session ID is read on every poll, so the value kept is the one current when LapTable
        ' reached 110 rows.
        WaitFor(Function()
                    lSessionID = myDataDistribution.SessionInfo.CurrentSessionID
                    Return LapRows(lConnectionString) = 110
                End Function)

        Dim lFinished As Boolean = False
        ' The completion callback first runs DatabaseRecoverBackgroundWorkerFinished and only then
        ' sets lFinished, so the wait below ends after that handler has returned.
        myDataDistribution.RecoverDatabase(lConnectionString, Globals.ReplayType.Database, RMonitorID, lSessionID, "Race 1", "", 0,
                                           Sub(sender As Object, e As RunWorkerCompletedEventArgs)
                                               myDataDistribution.DatabaseRecoverBackgroundWorkerFinished(sender, e)
                                               lFinished = True
                                           End Sub, Nothing, "sqlite", "")
        WaitFor(Function() lFinished)
        ' The database's timer has had time to write anything queued.
        Thread.Sleep(3000)

        ' An unchanged count of 110 shows recovery stored no lap a second time, and the rebuilt
        ' car list still holds the ten cars.
        Assert.Equal(110L, LapRows(lConnectionString))
        Assert.Equal(10, myDataDistribution.ListOfCars.Count)
    End Sub

End Class
