Imports System.IO
Imports System.Text
Imports BrivoVik.Core
Imports Microsoft.Data.Sqlite

Public Class ReplayTests

    ''' <summary>
    ''' Runs a replay to its end and returns the session times the receiver collected.
    ''' </summary>
    Private Shared Function Replay(aReplay As BaseReplayInterface, aReceiver As ReplayTestReceiver) As List(Of Double)
        ' The handler is attached before the start, so a replay that finishes at once still sets
        ' the event.
        AddHandler aReplay.ReplayFinished, Sub(s, e) aReceiver.Finished.Set()
        aReplay.StartInterface()
        Try
            Assert.True(aReceiver.Finished.Wait(TimeSpan.FromSeconds(20)), "the replay did not finish")
        Finally
            ' StopInterface runs even when the wait times out, so no replay is left running after
            ' a failed test.
            aReplay.StopInterface()
        End Try
        Return aReceiver.SessionTimes()
    End Function

    <Fact>
    Public Sub ExportedReplayFileIsReplayedInSessionTimeOrder()
        ' An exported .hhreplay: a "!!!|" header, then one "marker|message|tag" line a stored
        ' message, base64 or plain, the tag optional.
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".hhreplay")
        ' Encodes text as UTF-8, then base64, the form most stored messages take in the file.
        Dim b64 = Function(s As String) Convert.ToBase64String(Encoding.UTF8.GetBytes(s))
        File.WriteAllLines(path, {
            "!!!|HH replay export",
            "0|" & b64("7;10.5"),
            "0|" & b64("12;20.25") & "|socket1",
            "0|7;30.5",
            "0|" & b64("12;40")})
        Try
            Dim receiver As New ReplayTestReceiver
            Dim parser As New ReplayTestParser
            ' The parser records each message's tag and turns "car;time" into one crossing.
            Dim times = Replay(New DatabaseTextFileReplayInterface(receiver, parser, path), receiver)

            ' The header carries no message; the plain (not base64) line reaches the parser as it
            ' stands. The last message of a replay is sent too.
            Assert.Equal({"", "socket1", "", ""}, parser.Tags)
            ' Times arrive in the order of the file's lines, 10.5 through 40.
            Assert.Equal({10.5, 20.25, 30.5, 40.0}, times)
        Finally
            File.Delete(path)
        End Try
    End Sub

    <Fact>
    Public Sub ExportedRawMessagesKeepEachRowsOwnSocket()
        ' Both the database and its export share the GUID name and differ only in extension.
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".ixberen2")
        Dim target = IO.Path.ChangeExtension(path, ".hhreplay")
        Dim session = Guid.NewGuid()
        Using connection As New SqliteConnection("Data Source=" & path)
            connection.Open()
            Using create = connection.CreateCommand()
                ' Row 2 has a NULL SocketId; both rows belong to the session exported below.
                create.CommandText = "CREATE TABLE RawMessagesTable (ID INTEGER, SessionID TEXT, ReceiveTime TEXT, MessageString TEXT, SocketId TEXT);" &
                    "INSERT INTO RawMessagesTable VALUES (1, $s, 't1', '7;10', 'socket1'), (2, $s, 't2', '7;20', NULL)"
                create.Parameters.AddWithValue("$s", session.ToString())
                create.ExecuteNonQuery()
            End Using
        End Using
        Try
            ' The second GUID matches no row; only the session GUID selects the rows to export.
            Call New RawMessageExport().ProcessExport("Data Source=" & path, session, Guid.NewGuid(), target, True)

            Dim receiver As New ReplayTestReceiver
            Dim parser As New ReplayTestParser
            Replay(New DatabaseTextFileReplayInterface(receiver, parser, target), receiver)

            ' The NULL socket comes back as an empty tag, while socket1 stays with its own row.
            Assert.Equal({"socket1", ""}, parser.Tags)
        Finally
            File.Delete(path)
            File.Delete(target)
        End Try
    End Sub

    <Fact>
    Public Sub SessionDatabaseReplayTakesTheSessionsRawMessagesInReceiveTimeOrder()
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".ixberen2")
        Dim session = Guid.NewGuid()
        Dim otherSession = Guid.NewGuid()
        Using connection As New SqliteConnection("Data Source=" & path)
            connection.Open()
            Using create = connection.CreateCommand()
                ' This table has no SocketId values filled in, only the three columns inserted
                ' below.
                create.CommandText = "CREATE TABLE RawMessagesTable (SessionID TEXT, ReceiveTime TEXT, MessageString TEXT, SocketId TEXT)"
                create.ExecuteNonQuery()
            End Using
            ' Stored out of order; another session's row stays out of the replay.
            For Each row In {({session, "2024-05-01 12:00:20", "12;20"}),
                             ({session, "2024-05-01 12:00:10", "7;10"}),
                             ({otherSession, "2024-05-01 12:00:15", "99;15"}),
                             ({session, "2024-05-01 12:00:40", "7;40"}),
                             ({session, "2024-05-01 12:00:30", "7;30"})}
                Using insert = connection.CreateCommand()
                    insert.CommandText = "INSERT INTO RawMessagesTable (SessionID, ReceiveTime, MessageString) VALUES ($s, $t, $m)"
                    insert.Parameters.AddWithValue("$s", row(0).ToString())
                    ' The times use "yyyy-MM-dd HH:mm:ss" text, so ordering them as text is the
                    ' same as ordering them by time.
                    insert.Parameters.AddWithValue("$t", row(1))
                    insert.Parameters.AddWithValue("$m", row(2))
                    insert.ExecuteNonQuery()
                End Using
            Next
        End Using

        Try
            Dim receiver As New ReplayTestReceiver
            ' The replay reads the rows of the given session straight from the SQLite database
            ' named by the connection string.
            Dim times = Replay(New DatabaseReplayInterface(receiver, New ReplayTestParser, "Data Source=" & path, session, "sqlite"), receiver)

            ' Sorted by receive time (10, 20, 30, 40); the other session's 99;15 row does not
            ' appear.
            Assert.Equal({10.0, 20.0, 30.0, 40.0}, times)
        Finally
            File.Delete(path)
        End Try
    End Sub
End Class
