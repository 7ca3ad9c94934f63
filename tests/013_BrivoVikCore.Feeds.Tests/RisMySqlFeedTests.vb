Imports System.Collections.ObjectModel
Imports BeldeVel.Core.NETStandard.Communication
Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports GalveZa.Core.Definitions.Communication.Messages
Imports MySqlConnector
Imports Xunit

''' <summary>
''' The RIS feed: MySQLInterface polls the ris_data.trame table of a MariaDB server on 127.0.0.1
''' (user brivovik, password brivovik, set up by .ci/run) and RISMessageParser turns new rows into
''' timing messages.
''' </summary>
Public Class RisMySqlFeedTests
    ''' <summary>
    ''' These connection values are shared by OpenDatabase and by the feed's
    ''' SocketConnectionInformation, so the test and the feed reach the same server.
    ''' </summary>
    Private Const Host As String = "127.0.0.1"
    Private Const Port As Integer = 3306
    Private Const User As String = "brivovik"
    Private Const Password As String = "brivovik"

    Private Shared Function OpenDatabase() As MySqlConnection
        ' The ris_data database is named here, and that is where each test creates the trame table
        ' the feed polls.
        Dim conn As New MySqlConnection($"Server={Host};Port={Port};User ID={User};Password={Password};Database=ris_data;SslMode=None")
        conn.Open()
        Return conn
    End Function

    Private Shared Sub Execute(conn As MySqlConnection, sql As String, ParamArray values() As Object)
        Using cmd As New MySqlCommand(sql, conn)
            For i = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' The session name is the fifth field; the start field is the same time of day that the gap
    ''' test measures its crossings from.
    ''' </summary>
    Private Shared Function SessionLine(aSessionName As String) As String
        Return "$ST;1;EV1;Test Event;" & aSessionName & ";01/06/2024;45296789;3"
    End Function

    <Fact>
    Public Sub NewRowsOfTheChosenSessionBecomeTimingMessages()
        Using conn = OpenDatabase()
            ' Each test drops and recreates trame so it starts with no rows and ids from 1; xUnit
            ' runs the tests of one class one after another, so the two database tests do not
            ' overlap.
            Execute(conn, "DROP TABLE IF EXISTS trame")
            Execute(conn, "CREATE TABLE trame (id INT PRIMARY KEY AUTO_INCREMENT, car_index INT NOT NULL, message TEXT NOT NULL, id_session VARCHAR(20) NOT NULL)")
            ' Sessions 7 and 8 each get a session line, and session 7 also gets a row that does
            ' not start with "$". This covers both the session filter and the line filter.
            Execute(conn, "INSERT INTO trame (car_index, message, id_session) VALUES (0, @p0, '7')", SessionLine("Race 1"))
            Execute(conn, "INSERT INTO trame (car_index, message, id_session) VALUES (0, @p0, '8')", SessionLine("Other session"))
            Execute(conn, "INSERT INTO trame (car_index, message, id_session) VALUES (0, 'no dollar line', '7')")

            ' "Session ID" 7 means only rows whose id_session is '7' should reach the parser.
            Dim options As New CommunicationInterfaceOptions(New ReadOnlyDictionary(Of String, String)(New Dictionary(Of String, String) From {{"Session ID", "7"}}))
            Dim receiver As New CollectingReceiver()
            Dim feed As New MySQLInterface(receiver, New RISMessageParser(options), New SocketConnectionInformation(Host, Port, User, Password, False))
            feed.StartInterface()
            Try
                Assert.True(receiver.WaitFor(Function(m) m.OfType(Of SessionInfoMessage).Any()))
                ' The start hands over the default track before any row.
                Assert.IsType(Of AdvTrackInformationMessage)(receiver.GetMessagesFromQueue().First())

                ' This row is added after the feed has started, so it can only arrive through a
                ' later poll.
                Execute(conn, "INSERT INTO trame (car_index, message, id_session) VALUES (0, @p0, '7')", SessionLine("Race 2"))
                ' At least two SessionInfoMessages means the row added during polling has come
                ' through.
                Assert.True(receiver.WaitFor(Function(m) m.OfType(Of SessionInfoMessage).Count() >= 2))
                ' The extra wait gives any repeated read of old rows time to reach the queue
                ' before the exact list is checked.
                Threading.Thread.Sleep(1200)

                Dim sessions = receiver.GetMessagesFromQueue().OfType(Of SessionInfoMessage).Select(Function(s) s.SessionDescription).ToList()
                ' Each row is read once, rows of other sessions not at all.
                Assert.Equal(New String() {"Race 1", "Race 2"}, sessions.ToArray())
                ' The session-7 row without a leading "$" must not appear even as raw text.
                Dim raw = receiver.GetMessagesFromQueue().OfType(Of RawTextMessage).Select(Function(r) r.MessageString).ToList()
                Assert.DoesNotContain("no dollar line", raw)
            Finally
                feed.StopInterface()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub ClassGapOfTwoCarsIsTheDifferenceOfTheirCrossings()
        Using conn = OpenDatabase()
            Execute(conn, "DROP TABLE IF EXISTS trame")
            Execute(conn, "CREATE TABLE trame (id INT PRIMARY KEY AUTO_INCREMENT, car_index INT NOT NULL, message TEXT NOT NULL, id_session VARCHAR(20) NOT NULL)")
            ' Start 12:34:56.789; the cars of class GT3 cross at 100 s and 102.7 s (time of day in ms).
            For Each line In {SessionLine("Race 1"), "$PI;1;1;;Team A;Car A;ALPHA Anna" & New String(";"c, 17) & "GT3", "$PI;1;2;;Team B;Car B;BETA Ben" & New String(";"c, 17) & "GT3",
                              "$CH;1;1;45396789;0;100000;;1;;", "$CH;2;1;45399489;0;102700;;1;;"}
                ' Each crossing's time of day minus the start equals its elapsed field: 45396789 −
                ' 45296789 = 100000 and 45399489 − 45296789 = 102700.
                Execute(conn, "INSERT INTO trame (car_index, message, id_session) VALUES (0, @p0, '7')", line)
            Next

            Dim options As New CommunicationInterfaceOptions(New ReadOnlyDictionary(Of String, String)(New Dictionary(Of String, String) From {{"Session ID", "7"}}))
            ' The scoreboard thread is started before the feed so that messages arriving at
            ' TandSMessageReceiver are turned into cars in ListOfCars.
            Dim distribution As New DataDistribution()
            distribution.StartScoreboardMessageProcessingThread()
            Dim feed As New MySQLInterface(distribution.TandSMessageReceiver, New RISMessageParser(options), New SocketConnectionInformation(Host, Port, User, Password, False))
            feed.StartInterface()
            Try
                Dim deadline = Date.UtcNow.AddSeconds(10)
                ' The loop waits up to 10 s, checking every 100 ms, for car 2 to complete its
                ' first lap. If time runs out, the gap lookup below fails instead.
                While Date.UtcNow < deadline AndAlso Not distribution.ListOfCars.Any(Function(c) c.CarID = "2" AndAlso c.NumberOfLapsCompleted = 1)
                    Threading.Thread.Sleep(100)
                End While
                ' This gives the scoreboard thread time to finish its work on the crossing before
                ' the gaps are read.
                Threading.Thread.Sleep(1200)

                ' The Category gap is the class gap; Single throws unless car 2 has exactly one.
                Dim classGap = distribution.ListOfCars.First(Function(c) c.CarID = "2").GetGapMessages(Guid.Empty).OfType(Of GapUIUpdateMessage).Single(Function(g) g.GapType = GapUIUpdateMessage.PositionType.Category)
                ' The expected gap is 102.7 s − 100 s = 2.7 s, compared to 3 decimal places.
                Assert.Equal(2.7, classGap.Gap, 3)
            Finally
                feed.StopInterface()
                distribution.StopScoreboardMessageProcessingThread()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub EntrantLineSentTwiceGivesItsMessagesWithoutEmptySlots()
        ' The parser is used alone with no options, so lines go straight to
        ' ProcessSingleRawMessage without any database or session filter.
        Dim parser As New RISMessageParser(New CommunicationInterfaceOptions(New ReadOnlyDictionary(Of String, String)(New Dictionary(Of String, String))))
        Dim line = "$PI;1;1;;Team A;Car A;ALPHA Anna" & New String(";"c, 17) & "GT3"
        ' The first call's result is discarded; only the answer to the repeated line is checked.
        parser.ProcessSingleRawMessage(line, "test")

        Dim messages = parser.ProcessSingleRawMessage(line, "test")

        ' The messages for the repeated line must contain no Nothing entries.
        Assert.DoesNotContain(Nothing, messages)
        ' The repeated line must still give exactly one CompetitorMessage, with id "1".
        Assert.Equal("1", messages.OfType(Of CompetitorMessage).Single().CompetitorID)
    End Sub
End Class
