Imports System.Runtime.CompilerServices
Imports System.Threading
Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Core.Definitions.UIUpdate.Interfaces
Imports BrivoVik.Desktop
Imports GalveZa.Core.Definitions.Communication.Messages

''' <summary>
''' DataDistribution as the program runs it for the displays: made as the main window makes it,
''' with a project's session database, the displays registered with it, timing messages fed
''' through its feed queue and the UI update tick run.
''' </summary>
Public Module LiveDataDistribution

    ''' <summary>
    ''' The options set up as the program's start does, then DataDistribution made as the main
    ''' window makes it: UI updates not blocked, its UI timer and scoreboard thread started, no
    ''' timing server.
    ''' </summary>
    Public Function NewLiveDataDistribution(aSortScoreboardAtSectors As Boolean) As DataDistribution
        UserOptions.Initialize(UserOptions.UserOptionsMode.Server)
        Return New DataDistribution(False, New List(Of CarDataItem), New Random(), aSortScoreboardAtSectors, False, 0, New RaceProjectionSettingsContainer(), Nothing, False, False)
    End Function

    ''' <summary>
    ''' Stops the UI timer and the scoreboard thread and closes the form.
    ''' </summary>
    <Extension>
    Public Sub StopAndClose(aDataDistribution As DataDistribution, aForm As Form)
        aDataDistribution.StopUIUpdateTimer()
        aDataDistribution.StopScoreboardMessageProcessingThread()
        aForm.Dispose()
    End Sub

    ''' <summary>
    ''' A project's session database, copied from the shipped template into a new folder as a new
    ''' project does, and connected. Returns the folder.
    ''' </summary>
    <Extension>
    Public Function ConnectNewSessionDatabase(aDataDistribution As DataDistribution) As String
        Dim lDirectory As String = IO.Path.Combine(IO.Path.GetTempPath(), "BrivoVikDesktop.Displays.Tests", Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(lDirectory)
        Dim lFile As String = IO.Path.Combine(lDirectory, "HHDatabase.ixberen2")
        IO.File.Copy(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", "HHDatabase_v24.ixberen2"), lFile)
        aDataDistribution.ConnectToExistingDatabase_SQLite("HHDatabase", SQLiteDatabaseInterface.GetDatabaseConnectionStringFromFilePath(lFile), True)
        Return lDirectory
    End Function

    <Extension>
    Public Sub DisconnectSessionDatabase(aDataDistribution As DataDistribution, aDirectory As String)
        aDataDistribution.DisconnectDatabase()
        Try
            IO.Directory.Delete(aDirectory, True)
        Catch ex As IO.IOException
        End Try
    End Sub

    ''' <summary>
    ''' Puts the display on the form, shows the form (unless told not to) and registers the display
    ''' as an update control, after its filter where one is given, in the order of the main window's
    ''' InitializeControl.
    ''' </summary>
    <Extension>
    Public Sub ShowRegistered(aDataDistribution As DataDistribution, aForm As Form, aDisplay As Control, Optional aFilter As IUIUpdateControl = Nothing, Optional aShowForm As Boolean = True)
        aForm.Controls.Add(aDisplay)
        If aShowForm Then aForm.Show()
        If aFilter IsNot Nothing Then aDataDistribution.RegisterIUIUpdateControl(aFilter)
        aDataDistribution.RegisterIUIUpdateControl(aDisplay)
    End Sub

    <Extension>
    Public Sub Feed(aDataDistribution As DataDistribution, ParamArray aMessages As BaseTimingMessage())
        aDataDistribution.TandSMessageReceiver.AddMessagesToQueue(aMessages.ToList())
    End Sub

    ''' <summary>
    ''' Runs the UI update tick, as the program's timer does, until the condition holds, with the
    ''' message loop run after each tick unless told not to.
    ''' </summary>
    <Extension>
    Public Sub TickUntil(aDataDistribution As DataDistribution, aCondition As Func(Of Boolean), Optional aRunMessageLoop As Boolean = True)
        WaitUntil(aCondition, Sub()
                                  aDataDistribution.UpdateUIControls()
                                  If aRunMessageLoop Then Application.DoEvents()
                              End Sub)
    End Sub

    ''' <summary>
    ''' Runs the message loop, in which the program's own UI timer updates the displays, until the
    ''' condition holds.
    ''' </summary>
    Public Sub RunMessageLoopUntil(aCondition As Func(Of Boolean))
        WaitUntil(aCondition, AddressOf Application.DoEvents)
    End Sub

    Private Sub WaitUntil(aCondition As Func(Of Boolean), aStep As Action)
        Dim lDeadline As DateTime = DateTime.Now.AddSeconds(20)
        Do Until aCondition() OrElse DateTime.Now > lDeadline
            aStep()
            Thread.Sleep(50)
        Loop
    End Sub

    Public Function RaceSession() As SessionInfoMessage
        Return New SessionInfoMessage("R1", "Race 1", eSessionType.eRace, New RMonitorProtocol(), DateTime.Now)
    End Function

    Public Function Competitor(aCarID As String, aClass As String, aTeam As String, aMake As String) As CompetitorMessage
        Return New CompetitorMessage(aCarID, aCarID, 0, 0, aClass, aTeam, aMake)
    End Function

    ''' <summary>
    ''' A car crossing the line on the track (not in the pits).
    ''' </summary>
    Public Function Crossing(aCarID As String, aLapTime As Double, aLapNumber As Integer, aTotalTime As Double) As BasicTimeCrossingMessage
        Return New BasicTimeCrossingMessage(aCarID, aLapTime, aLapNumber, aTotalTime, False, True)
    End Function

End Module
