Imports System.Threading
Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Desktop
Imports GalveZa.Core.Definitions.Communication.Messages
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The displays as the program joins them to DataDistribution: registered as update controls,
''' fed by timing messages through the feed queue, and painted by the UI update tick.
''' </summary>
Public Class DisplayTests
    Implements IDisposable

    Private ReadOnly myDataDistribution As New DataDistribution()
    Private ReadOnly myDirectory As String = IO.Path.Combine(IO.Path.GetTempPath(), "BrivoVikDesktop.Displays.Tests", Guid.NewGuid().ToString("N"))
    Private ReadOnly myForm As New Form()

    Public Sub New()
        ' The program's start sets the options up before any display is made.
        UserOptions.Initialize(UserOptions.UserOptionsMode.Server)
        ' A project's session database, copied from the shipped template as a new project does.
        IO.Directory.CreateDirectory(myDirectory)
        Dim lFile As String = IO.Path.Combine(myDirectory, "HHDatabase.ixberen2")
        IO.File.Copy(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", "HHDatabase_v24.ixberen2"), lFile)
        myDataDistribution.ConnectToExistingDatabase_SQLite("HHDatabase", SQLiteDatabaseInterface.GetDatabaseConnectionStringFromFilePath(lFile), True)
        myDataDistribution.StartScoreboardMessageProcessingThread()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        myDataDistribution.StopScoreboardMessageProcessingThread()
        myDataDistribution.DisconnectDatabase()
        myForm.Dispose()
        Try
            IO.Directory.Delete(myDirectory, True)
        Catch ex As IO.IOException
        End Try
    End Sub

    Private Sub Show(aDisplay As Control)
        aDisplay.Dock = DockStyle.Fill
        myForm.Controls.Add(aDisplay)
        myForm.Show()
        myDataDistribution.RegisterIUIUpdateControl(aDisplay)
    End Sub

    Private Sub Feed(ParamArray aMessages As BaseTimingMessage())
        myDataDistribution.TandSMessageReceiver.AddMessagesToQueue(aMessages.ToList())
    End Sub

    ''' <summary>
    ''' Runs the UI update tick, as the program's timer does, until the condition holds.
    ''' </summary>
    Private Sub TickUntil(aCondition As Func(Of Boolean))
        Dim lDeadline As DateTime = DateTime.Now.AddSeconds(20)
        Do Until aCondition() OrElse DateTime.Now > lDeadline
            myDataDistribution.UpdateUIControls()
            Application.DoEvents()
            Thread.Sleep(50)
        Loop
    End Sub

    Private Shared Function Find(Of T As Control)(aParent As Control, aName As String) As T
        Return DirectCast(aParent.Controls.Find(aName, True).Single(), T)
    End Function

    <Fact>
    Public Sub TheSessionClockShowsTheTimeRemainingOfATimedSession()
        Dim lClock As New SessionClock With {.ClockMode = SessionClock.ClockModeEnum.TimeRemaining}
        Show(lClock)
        Dim lLabel As Control = Find(Of Control)(lClock, "Label1")

        ' 50 minutes to go, 10 minutes into the session.
        Feed(New SessionInfoMessage("R1", "Race 1", eSessionType.eRace, New RMonitorProtocol(), DateTime.Now),
             New HeartbeatMessage(eTrackStatus.Green, -1, 3000, 600))

        TickUntil(Function() lLabel.Text = "50:00.000")
        Assert.Equal("50:00.000", lLabel.Text)
    End Sub

End Class
