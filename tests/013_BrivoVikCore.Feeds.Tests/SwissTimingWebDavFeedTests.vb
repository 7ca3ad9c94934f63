Imports System.Collections.ObjectModel
Imports System.IO.Compression
Imports System.Net
Imports System.Net.Sockets
Imports BrivoVik.Core
Imports GalveZa.Core.Definitions.Communication.Messages
Imports Xunit

''' <summary>
''' The Swiss Timing feed read over WebDAV: HHWebDavClient lists and downloads from a small WebDAV
''' server on 127.0.0.1 (PROPFIND and GET), and SwissTimingWebDavMessageParser turns the zipped
''' entry list it finds into timing messages.
''' </summary>
Public Class SwissTimingWebDavFeedTests
    ''' <summary>
    ''' The server lists and serves files only under this folder plus "/race", so the test passes
    ''' only if the client's request for "/race" reaches this path.
    ''' </summary>
    Private Const UserFolder As String = "/remote.php/dav/files/timing"

    ''' <summary>
    ''' The archive is built in memory, and leaveOpen True keeps the buffer usable after the archive
    ''' is disposed. ToArray runs only after the archive's End Using, when the zip's directory has
    ''' been written.
    ''' </summary>
    Private Shared Function ZippedEntryList(aName As String, aXml As String) As Byte()
        Using buffer As New MemoryStream()
            Using zip As New ZipArchive(buffer, ZipArchiveMode.Create, True)
                Using writer As New StreamWriter(zip.CreateEntry(aName & ".xml").Open())
                    writer.Write(aXml)
                End Using
            End Using
            Return buffer.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' The folder itself comes first in the listing, then one response per file, as a PROPFIND of a
    ''' collection returns; every entry carries the same last-modified value.
    ''' </summary>
    Private Shared Function PropfindAnswer(aFolder As String, aFiles As IEnumerable(Of String)) As String
        Dim items = {aFolder & "/"}.Concat(aFiles.Select(Function(f) aFolder & "/" & f))
        Return "<?xml version=""1.0""?><d:multistatus xmlns:d=""DAV:"">" &
            String.Concat(items.Select(Function(href) $"<d:response><d:href>{href}</d:href><d:propstat><d:prop><d:getlastmodified>Sat, 01 Jun 2024 12:00:00 GMT</d:getlastmodified></d:prop></d:propstat></d:response>")) &
            "</d:multistatus>"
    End Function

    ''' <summary>
    ''' Serves aFiles in the folder UserFolder/race; every other folder is empty.
    ''' </summary>
    Private Shared Sub Serve(listener As HttpListener, aFiles As Dictionary(Of String, Byte()))
        While listener.IsListening
            Dim context As HttpListenerContext
            Try
                context = listener.GetContext()
            Catch ex As Exception
                Return
            End Try
            ' Trimming the trailing slash makes "/race" and "/race/" match the same folder.
            Dim path = context.Request.Url.AbsolutePath.TrimEnd("/"c)
            Dim bytes As Byte()
            If context.Request.HttpMethod = "PROPFIND" Then
                ' Only UserFolder/race has children; any other folder's listing holds just the
                ' folder itself.
                Dim children = If(path = UserFolder & "/race", aFiles.Keys, Enumerable.Empty(Of String)())
                bytes = Text.Encoding.UTF8.GetBytes(PropfindAnswer(path, children))
                ' 207 is the WebDAV Multi-Status code that a PROPFIND answer carries.
                context.Response.StatusCode = 207
                context.Response.ContentType = "application/xml"
            ElseIf aFiles.ContainsKey(IO.Path.GetFileName(path)) AndAlso path.StartsWith(UserFolder & "/race/") Then
                bytes = aFiles(IO.Path.GetFileName(path))
            Else
                bytes = New Byte() {}
                ' Everything else gets an empty 404 body.
                context.Response.StatusCode = 404
            End If
            ' Setting ContentLength64 before writing sends a fixed-length response instead of a
            ' chunked one.
            context.Response.ContentLength64 = bytes.Length
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
            context.Response.Close()
        End While
    End Sub

    <Fact>
    Public Sub EntryListOnTheServerBecomesCompetitorMessages()
        ' Port 0 lets the OS choose a free loopback port, which is released at once for the
        ' HttpListener.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()

        ' The server offers one zip at version 4, holding a single GT3 entrant numbered 22.
        Dim files As New Dictionary(Of String, Byte()) From {
            {"ENTRY_LIST_V_4.zip", ZippedEntryList("ENTRY_LIST_V_4", "<Entries><ENTR><Bib>22</Bib><Car>Car 22</Car><Team>Team C</Team><Class>GT3</Class></ENTR></Entries>")}}
        Dim listener As New HttpListener()
        listener.Prefixes.Add($"http://127.0.0.1:{port}/")
        listener.Start()
        Dim server As New Threading.Thread(Sub() Serve(listener, files)) With {.IsBackground = True}
        server.Start()
        Try
            ' Credentials are supplied, but Serve never checks them.
            Dim client As New HHWebDavClient() With {.Host = $"http://127.0.0.1:{port}", .Credentials = New NetworkCredential("timing", "secret")}
            ' "FTP Directory" names the folder the parser asks the client to list.
            Dim options As New CommunicationInterfaceOptions(New ReadOnlyDictionary(Of String, String)(New Dictionary(Of String, String) From {{"FTP Directory", "/race"}}))
            Dim parser As New SwissTimingWebDavMessageParser(options)

            ' A single call lists the folder, downloads the zip it finds and parses the entry list
            ' inside.
            Dim messages = parser.ProcessStream(client)

            Dim competitor = messages.OfType(Of CompetitorMessage).Single()
            Assert.Equal("22", competitor.CompetitorNumber)
            Assert.Equal("Team C", competitor.TeamName)
            Assert.Contains(messages.OfType(Of ClassInformationMessage), Function(c) c.ClassID = "GT3")
            ' The next poll finds nothing new.
            Assert.Empty(parser.ProcessStream(client).OfType(Of CompetitorMessage))
        Finally
            ' Stopping the listener ends the server thread's loop.
            listener.Stop()
        End Try
    End Sub
End Class
