Imports System.ComponentModel
Imports System.IO
Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.Desktop
Imports Xunit

''' <summary>
''' Main's replay side, with the Main the other tests of the class share (Main once a process).
''' </summary>
Partial Public Class MainTests

    Private Shared Function ReplayControlOf(aWorkbook As Workbook) As ReplayControl
        ' Finds the toolbar by name under the workbook, then the replay control by name under the
        ' toolbar; Single throws if either is missing or found twice.
        Dim myToolbar As WorkbookToolbar = DirectCast(aWorkbook.Controls.Find("WorkbookToolbar1", True).Single(), WorkbookToolbar)
        Return DirectCast(myToolbar.Controls.Find("ReplayControl1", True).Single(), ReplayControl)
    End Function

    <Fact>
    Public Sub TheReplayControlShowsDuringAReplayAndItsSpeedReachesTheReplay()
        Dim myControl As ReplayControl = ReplayControlOf(myMain.ListOfWorkbooks(0))
        ' The state and status a running replay reports (DataDistribution.StartCommunicationForReplay).
        myMain.ReceiveUIUpdateMessage(New SoftwareStatusUIUpdateMessage(Guid.Empty, Guid.Empty, eSoftwareState.RunningReplay, eSoftwareStatus.ConnectedAndRunning, "Running replay", ""))
        ' The message just sent sets the software state to RunningReplay, and that state is what
        ' must enable the replay control.
        Try
            Assert.True(myControl.Enabled)
            ' Both the control and its parent must have width, so the control actually takes up
            ' space on the toolbar.
            Assert.True(myControl.Parent.Width > 0 AndAlso myControl.Width > 0)

            Dim myChanged As New List(Of String)
            Dim myHandler As PropertyChangedEventHandler = Sub(s, e) myChanged.Add(e.PropertyName)
            ' The handler is attached only around the slider change, so myChanged holds just the
            ' property changes that this change caused.
            AddHandler myMain.PropertyChanged, myHandler
            DirectCast(myControl.Controls.Find("sli_ReplaySpeed", True).Single(), TrackBar).Value = 4
            RemoveHandler myMain.PropertyChanged, myHandler
            Assert.Equal(4, myMain.ReplaySpeed)
            Assert.Contains(NameOf(Main.ReplaySpeed), myChanged)
        Finally
            ' Reports the replay as finished even if an assert fails, so the shared Main leaves
            ' replay mode for the tests after this one.
            myMain.ReceiveUIUpdateMessage(New SoftwareStatusUIUpdateMessage(Guid.Empty, Guid.Empty, eSoftwareState.NotConnected, eSoftwareStatus.ReplayFinished, "", ""))
        End Try
        ' Checked only after the finished status, which must disable the control again.
        Assert.False(myControl.Enabled)
    End Sub

    <Fact>
    Public Sub TheOnlineReplayRepositoryStandsBesideTheReplayCommandsWithItsFolderSet()
        Dim myCommands As List(Of String) = CommandTexts(myMain.ListOfWorkbooks(0))
        Assert.Contains("Timing/Replay Repository", myCommands)
        Assert.Equal(Path.Combine(Globals.APP_DATA_FOLDER, "Replays"), ApiHelpers.ReplayRepoPath)
    End Sub

    <Fact>
    Public Sub TheDesktopsDatabaseModesReadTheProjectsDatabase()
        WithNewProject("Imola",
                       Sub(aFolder)
                           ' The modes the desktop's callers ask with (the auto report's car profile manager, session
                           ' reports, the multi-session scoreboard, analysis) reach the project's database.
                           For Each myMode In {BrivoVikCoreGlobals.eSoftwareMode.DEVELOPER, BrivoVikCoreGlobals.eSoftwareMode.Normal, BrivoVikCoreGlobals.eSoftwareMode.PC, BrivoVikCoreGlobals.eSoftwareMode.Analysis}
                               ' Each mode opens its own context, which is disposed at once; a new
                               ' project holds no stints, so a count of 0 shows that the mode
                               ' reached the project's database without failing.
                               Using myContext = BaseDatabaseInterface.GetDBContext(myMode)
                                   Assert.Equal(0, myContext.Stints.Count())
                               End Using
                           Next
                           ' The auto report's car profile manager asks in VB's string comparisons, which EF Core 3.1 takes rewritten.
                           Assert.Empty(New DesktopCarProfileManager(New List(Of CarProjectItem), Nothing, Nothing, Nothing, False).GetAllStintIDsForDriver("S", "7", "D"))
                       End Sub)
    End Sub

    <Fact>
    Public Sub AReplayFromTheProjectDatabaseStartsItsOwnSessionWhenTheScoreboardIsCleared()
        Dim myFolder As String = Path.Combine(Path.GetTempPath(), "BrivoVikMainTests_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(myFolder)
        ' Attached to Idle only around CreateNewProject, and removed in the Finally as well, so it
        ' answers nothing once the project exists.
        Dim myAnswer As EventHandler = AnswerNewProjectForm(myFolder, "Spa")
        ' "Clear Scoreboard?" answered Yes.
        Dim myYes As EventHandler = Sub(sender, e)
                                        ' ToList copies the open forms first, because clicking Yes
                                        ' closes the box and would change Application.OpenForms
                                        ' while it is being enumerated; Replace drops the & that
                                        ' marks a button's access key.
                                        For Each myForm As Form In Application.OpenForms.Cast(Of Form).Where(Function(f) f.Visible AndAlso f.Text = "Clear Scoreboard?").ToList()
                                            myForm.Controls.OfType(Of Button)().First(Function(b) b.Text.Replace("&", "") = "Yes").PerformClick()
                                        Next
                                    End Sub
        AddHandler Application.Idle, myAnswer
        Try
            Assert.True(myMain.CreateNewProject())
            RemoveHandler Application.Idle, myAnswer
            ' Registers the parsers from RMonitorProtocol's assembly before the session is
            ' recorded and replayed.
            CommunicationInterfaceFactory.RegisterMessageParsers(GetType(RMonitorProtocol).Assembly)
            Dim myDataDistribution As DataDistribution = DirectCast(GetType(Main).GetProperty("DataDistribution", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(myMain), DataDistribution)

            ' A session recorded from an RMonitor feed.
            Dim myParser As New RMonitorProtocol()
            ' The parsed lines go straight into the receiver's queue, as a live feed's would; the
            ' two $J lines give the car the two completed laps that the wait below looks for.
            myDataDistribution.TandSMessageReceiver.AddMessagesToQueue(myParser.ProcessSocketStream(String.Join(vbCrLf, "$B,5,""Race 1""", "$C,1,""GT3""", "$A,""1"",""1"",1001,""Anna"",""Alpha"",""GER"",1",
                "$F,9999,""00:59:00"",""00:01:00"",""00:01:00"",""Green""", "$J,""1"",""00:01:40.000"",""00:01:40.000""", "$J,""1"",""00:01:35.000"",""00:03:15.000""") & vbCrLf, "").ToList())
            Dim myDeadline As DateTime = DateTime.Now.AddSeconds(20)
            ' DoEvents keeps UI events running while the test polls every 50 ms, for up to 20
            ' seconds.
            Do Until myDataDistribution.ListOfCars.Any(Function(c) c.NumberOfLapsCompleted = 2) OrElse DateTime.Now > myDeadline
                Application.DoEvents()
                Threading.Thread.Sleep(50)
            Loop
            ' The session the recorded data went into; the replay must not reuse it.
            Dim myRecorded As Guid = myDataDistribution.CurrentSessionID

            ' Yes is clicked only while the replay starts, so clearing the scoreboard is what
            ' gives the replay its own session.
            AddHandler Application.Idle, myYes
            myMain.StartReplayFromDatabase("Race 1", myDataDistribution.CurrentDatabaseConnectionString, myRecorded, New Guid("{FF551402-78B8-4BC6-9E6A-7C713C8B5E4D}"), Nothing, "sqlite")
            RemoveHandler Application.Idle, myYes

            ' A replay that cleared the scoreboard runs under a new, non-empty session ID instead
            ' of the recorded one.
            Assert.NotEqual(myRecorded, myDataDistribution.CurrentSessionID)
            Assert.NotEqual(Guid.Empty, myDataDistribution.CurrentSessionID)
            myMain.StopReplay()
        Finally
            ' Removing a handler that was never added, or was already removed, does nothing, so
            ' the cleanup repeats each removal.
            RemoveHandler Application.Idle, myAnswer
            RemoveHandler Application.Idle, myYes
            UseFirstWorkbook(myMain)
            ' Closes the project before its temp folder is deleted along with everything in it.
            myMain.CloseProject()
            Directory.Delete(myFolder, True)
        End Try
    End Sub

    <Fact>
    Public Sub AReplayWhoseFileAnswers404GivesNoFileAndTellsTheUser()
        ' The file link on 127.0.0.1 answers 404.
        Dim myListener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        myListener.Start()
        myListener.BeginAcceptTcpClient(Sub(r)
                                            Try
                                                Using myClient = myListener.EndAcceptTcpClient(r), myReader As New StreamReader(myClient.GetStream())
                                                    ' Reads the request's header lines up to the blank
                                                    ' line, then answers 404 with an empty body.
                                                    While myReader.ReadLine() <> ""
                                                    End While
                                                    Dim myAnswer As Byte() = Text.Encoding.ASCII.GetBytes("HTTP/1.1 404 Not Found" & vbCrLf & "Content-Length: 0" & vbCrLf & vbCrLf)
                                                    myClient.GetStream().Write(myAnswer, 0, myAnswer.Length)
                                                End Using
                                            Catch ex As ObjectDisposedException
                                                ' The listener was stopped.
                                            End Try
                                        End Sub, Nothing)
        Dim myReplay As New ReplayFile("s3", "i3", Guid.NewGuid().ToString("N"), "Race 3 replay", "race3.txt", "RMonitor", "p", "RMonitor")
        ' Cleared so that the assert below sees only the boxes this download shows.
        myShownBoxes.Clear()
        Dim myWaitForm As New PleaseWaitForm(New Threading.CancellationTokenSource)
        myWaitForm.Show()
        ' Main's download as the repository command calls it, with its wait form; the box is answered
        ' from a timer (Mono raises no Idle in a box shown while events are pumped).
        Using myTimer As New Timer With {.Interval = 50}
            ' Every 50 ms the tick answers any message box the download shows.
            AddHandler myTimer.Tick, AddressOf CloseMessageBoxes
            myTimer.Start()
            ' DownloadContentAsync is non-public and returns a Task(Of String); it gets the wait
            ' form's message handler, the URL on the listener's port, the replay, a progress
            ' reporter bound to the wait form and no cancellation.
            Dim myDownload = DirectCast(GetType(Main).GetMethod("DownloadContentAsync", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(myMain, {New DownloadProgressMessageHandler(myWaitForm), "http://127.0.0.1:" & CType(myListener.LocalEndpoint, Net.IPEndPoint).Port & "/race3.txt", myReplay, New Progress(Of ProgressInfo)(AddressOf myWaitForm.SetProgressValue), Threading.CancellationToken.None}), Task(Of String))
            ' Pumps UI events until the task completes, so the parts of the download that need the
            ' UI thread, including the message box, can run.
            While Not myDownload.IsCompleted
                Application.DoEvents()
            End While
            myListener.Stop()
            ' A 404 has to yield Nothing as the file path, not an exception.
            Assert.Null(myDownload.Result)
        End Using
        Assert.Equal({"Cannot download replay file"}, myShownBoxes)
        Assert.False(myWaitForm.Visible)
        Dim myFolder As String = Path.GetDirectoryName(ApiHelpers.GetFilePathForReplayFile(myReplay))
        ' No file may be left in the replay's folder after the failed download; the folder is then
        ' removed, which Directory.Delete only allows when it is empty.
        Assert.Empty(Directory.GetFiles(myFolder))
        Directory.Delete(myFolder)
    End Sub

End Class
