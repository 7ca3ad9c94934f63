Imports System.Net
Imports System.Text
Imports System.Threading
Imports BrivoVik.Core
Imports Xunit

''' <summary>
''' The replay repository through ApiHelpers: the list of replays read from the data management
''' API (here a listener on 127.0.0.1 that the test's App.config names) and a replay file
''' downloaded into the local repository.
''' </summary>
Public Class ReplayRepositoryTests
    Implements IDisposable

    ''' <summary>
    ''' Listing requests go to this address, and the download test builds its file URL from it too.
    ''' </summary>
    Private Const Prefix As String = "http://127.0.0.1:18765/"
    Private ReadOnly myListener As New HttpListener
    ''' <summary>
    ''' A fresh folder for each test instance, so downloads never land in a folder another test has
    ''' used.
    ''' </summary>
    Private ReadOnly myRepository As String = Path.Combine(Path.GetTempPath(), "BrivoVikCore.Replays.Tests", Guid.NewGuid().ToString("N"))
    Private ReadOnly myProtocolID As Guid = Guid.NewGuid()
    ''' <summary>
    ''' Status and body that every request is answered with; a test sets them before calling
    ''' ApiHelpers.
    ''' </summary>
    Private myStatus As Integer = 200
    Private myBody As Byte() = {}
    ''' <summary>
    ''' Each request is recorded as "path?query key", the key being the X-Api-Key header. The lock
    ''' is needed because Serve adds from a background task.
    ''' </summary>
    Private ReadOnly myRequests As New List(Of String)

    Public Sub New()
        ' The repository path is set before any download, so files go into this test's folder.
        ApiHelpers.ReplayRepoPath = myRepository
        myListener.Prefixes.Add(Prefix)
        myListener.Start()
        ' Serve blocks on GetContext, so it runs on its own task while the constructor returns.
        Task.Run(AddressOf Serve)
    End Sub

    Private Sub Serve()
        Try
            Do
                ' Blocks until a request arrives; once Dispose closes the listener, it throws, and
                ' the Catch ends the loop.
                Dim lContext As HttpListenerContext = myListener.GetContext()
                SyncLock myRequests
                    myRequests.Add(lContext.Request.Url.PathAndQuery & " " & lContext.Request.Headers("X-Api-Key"))
                End SyncLock
                ' Status and body are read at each request, so whatever a test set before its call
                ' decides the answer.
                lContext.Response.StatusCode = myStatus
                lContext.Response.ContentLength64 = myBody.Length
                lContext.Response.OutputStream.Write(myBody, 0, myBody.Length)
                lContext.Response.Close()
            Loop
        Catch ex As Exception
            ' The listener was stopped.
        End Try
    End Sub

    ''' <summary>
    ''' Closing the listener ends Serve; the repository folder goes with all its downloads.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        myListener.Close()
        If Directory.Exists(myRepository) Then Directory.Delete(myRepository, True)
    End Sub

    ''' <summary>
    ''' A JSON object whose Id and Name are both aName, with the given text as its Parameters.
    ''' </summary>
    Private Shared Function Part(aName As String, aParameters As String) As String
        Return "{""Id"":""" & aName & """,""Name"":""" & aName & """,""Parameters"":{" & aParameters & "}}"
    End Function

    ''' <summary>
    ''' A replay item whose protocol carries the GUID in upper case and whose single attached file
    ''' has the Id "f-" &amp; anItemId.
    ''' </summary>
    Private Function Replay(anItemId As String, aProtocolId As Guid) As String
        Return "{""Id"":""" & anItemId & """,""Parameters"":{""Protocol"":" & Part("p", """DisplayName"":""Test Protocol"",""ProtocolId"":""" & aProtocolId.ToString().ToUpper() & """") &
            "},""AttachedFiles"":[" & Part("f-" & anItemId, """Name"":""Race replay"",""FileName"":""race.txt""") & "]}"
    End Function

    <Fact>
    Public Sub TheReplaysOfSupportedProtocolsAreListedBySeriesYearEventAndSession()
        ' Registering the protocol makes replay i1 supported; i2's random protocol GUID stays
        ' unregistered.
        CommunicationInterfaceFactory.CommunicationInterfaceDefinitions(myProtocolID) = New CommunicationInterfaceDefinition With {.ID = myProtocolID, .Name = "Test Feed"}
        ' One series with two events: Monza's Race holds replays i1 and i2, its Practice has empty
        ' collections, and Spa's Race has no Collections at all.
        myBody = Encoding.UTF8.GetBytes("[{""Id"":""c1"",""Parameters"":{""Series"":" & Part("GT World", "") & ",""Year"":2024},""Events"":[" &
            "{""Id"":""e1"",""Name"":""Monza"",""Sessions"":[" &
            "{""Id"":""s1"",""Name"":""Race"",""Collections"":{""Replays"":[" & Replay("i1", myProtocolID) & "," & Replay("i2", Guid.NewGuid()) & "]}}," &
            "{""Id"":""s2"",""Name"":""Practice"",""Collections"":{}}]}," &
            "{""Id"":""e2"",""Name"":""Spa"",""Sessions"":[{""Id"":""s3"",""Name"":""Race""}]}]}]")

        Dim lResult As ReplaysResult = ApiHelpers.GetReplays().Result

        ' The listing takes a single request, to a path under /accounts/.
        Assert.StartsWith("/accounts/", myRequests.Single())
        Assert.EndsWith(" <api-key>", myRequests.Single())
        ' Only i1 in Monza's Race is supported, so each level of the tree has a single entry.
        Dim lSeries As SeriesReplay = Assert.Single(lResult.Series)
        Assert.Equal("GT World", lSeries.Name)
        Dim lYear As YearReplay = Assert.Single(lSeries.Years)
        Assert.Equal("2024", lYear.Year)
        Dim lEvent As EventReplay = Assert.Single(lYear.Events)
        Assert.Equal("Monza", lEvent.Name)
        Dim lSession As SessionReplay = Assert.Single(lEvent.Sessions)
        Assert.Equal("s1", lSession.Id)
        Dim lReplay As ReplayFile = Assert.Single(lSession.Replays)
        ' The protocol ID arrives upper case but comes back in Guid.ToString's lower-case form.
        Assert.Equal({"s1", "i1", "f-i1", "Race replay", "race.txt", "Test Protocol", myProtocolID.ToString(), "Test Feed"},
                     {lReplay.SessionId, lReplay.ItemId, lReplay.AttachedFileId, lReplay.Name, lReplay.FileName, lReplay.CALLEDEXProtocol, lReplay.ProtocolId, lReplay.BrivoVikProtocol})
    End Sub

    <Fact>
    Public Sub AFailedListingGivesNoResult()
        myStatus = 500
        ' A 500 answer makes the listing task give Nothing, not throw.
        Assert.Null(ApiHelpers.GetReplays().Result)
    End Sub

    <Fact>
    Public Sub AReplayIsDownloadedIntoItsFolderOfTheRepository()
        myBody = Encoding.UTF8.GetBytes("replay data")
        Dim lReplay As New ReplayFile("s1", "i1", "f1", "Race replay", "race.txt", "Test Protocol", "p", "Test Feed")

        Dim lPath As String = ApiHelpers.DownloadReplayFile(Prefix & "files/race.txt", lReplay, Nothing, CancellationToken.None).Result

        ' The file goes under the repository, in a folder named for the attached file's ID and
        ' under its own file name.
        Assert.Equal(Path.Combine(myRepository, "f1", "race.txt"), lPath)
        Assert.Equal("replay data", File.ReadAllText(lPath))
        ' No ".tmp" file is left beside the finished download.
        Assert.False(File.Exists(lPath & ".tmp"))
    End Sub

    <Fact>
    Public Sub ACancelledDownloadLeavesNoFile()
        Dim lReplay As New ReplayFile("s1", "i1", "f1", "Race replay", "race.txt", "Test Protocol", "p", "Test Feed")

        ' An already-cancelled token makes the download task give Nothing.
        Assert.Null(ApiHelpers.DownloadReplayFile(Prefix & "files/race.txt", lReplay, Nothing, New CancellationToken(True)).Result)

        ' The attached file's folder exists but holds no file; Directory.GetFiles would throw if
        ' it were missing.
        Assert.Empty(Directory.GetFiles(Path.Combine(myRepository, "f1")))
    End Sub

End Class
