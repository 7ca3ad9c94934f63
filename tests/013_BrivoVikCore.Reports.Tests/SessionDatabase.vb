Imports System.Threading
Imports BrivoVik.Core

''' <summary>
''' A session database as a new project makes it (the shipped template copied and opened by
''' SQLiteDatabaseInterface), with laps recorded through DatabaseSharedMem, and the container the
''' report evaluators read it through.
''' </summary>
Public Class SessionDatabase
    Implements IDisposable

    Private ReadOnly myDirectory As String = Path.Combine(Path.GetTempPath(), "BrivoVikCore.Reports.Tests", Guid.NewGuid().ToString("N"))
    Private ReadOnly myDatabase As SQLiteDatabaseInterface

    Public ReadOnly Property SharedMem As New DatabaseSharedMem
    Public ReadOnly Property Container As ReportDatabaseClassContainer
    Public ReadOnly Property SessionID As Guid = Guid.NewGuid()
    Public ReadOnly Property ConnectionString As String

    Public Sub New()
        Directory.CreateDirectory(myDirectory)
        Dim lFile As String = Path.Combine(myDirectory, "HHDatabase.ixberen2")
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", "HHDatabase_v24.ixberen2"), lFile)
        ConnectionString = SQLiteDatabaseInterface.GetDatabaseConnectionStringFromFilePath(lFile)
        myDatabase = New SQLiteDatabaseInterface(SharedMem, ConnectionString, True)
        Container = New ReportDatabaseClassContainer(New SelectResultInbox(SharedMem), SharedMem, myDatabase)
    End Sub

    ''' <summary>
    ''' Records the laps of one car in one stint of the session under green, lap 1 (the out lap) first.
    ''' </summary>
    Public Sub RecordLaps(aCarID As String, ParamArray aLapTimes As Double())
        Dim lStintID As Guid = Guid.NewGuid()
        Dim lElapsed As Double = 0
        For i As Integer = 0 To aLapTimes.Length - 1
            lElapsed += aLapTimes(i)
            SharedMem.AddInsertMessageToQueue(New DB_LapMessage(Guid.NewGuid(), SessionID.ToString(), aCarID, "D1", aLapTimes(i), CInt(Definitions.Enums.eTrackStatus.Green), False, 1, 1, lElapsed, i + 1, 0, 0, False, i = 0, lStintID, True, -1, False, False, 36000 + lElapsed))
        Next
    End Sub

    ''' <summary>
    ''' Hands the queued statements to the database and the results to the evaluators until the
    ''' evaluator is ready.
    ''' </summary>
    Public Sub WaitUntilReady(anEvaluator As MasterExpressionEvaluator)
        Dim lDeadline As DateTime = DateTime.Now.AddSeconds(20)
        Do Until anEvaluator.EvaluatorReady() OrElse DateTime.Now > lDeadline
            Container.FlushDBResults()
            Thread.Sleep(50)
        Loop
    End Sub

    Public Sub WaitUntilReady(anEvaluator As BaseFunctionEvaluator)
        Dim lDeadline As DateTime = DateTime.Now.AddSeconds(20)
        Do Until anEvaluator.EvaluatorReady OrElse DateTime.Now > lDeadline
            Container.FlushDBResults()
            Thread.Sleep(50)
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        myDatabase.ExitDatabase()
        Try
            Directory.Delete(myDirectory, True)
        Catch ex As IOException
        End Try
    End Sub
End Class
