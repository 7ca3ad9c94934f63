' Talks to a WebDAV server over HttpWebRequest: it downloads a file with GET, lists a folder with
' a Depth 1 PROPFIND, and checks reachability with the same PROPFIND. Host, DefaultFolder and
' Credentials must be set before any call, because every URL is built from Host, DefaultFolder and
' the user name. A listing runs GetDetailedListing, which parses the XML reply and passes it
' through GetFolderList and GetSwissTimingFolder to build list items. GetNameListing reduces those
' items to their hrefs, which DownloadFile accepts back as paths. Download failures are logged and
' rethrown, listing failures are logged and give an empty list, and Connect turns failures into
' False.
Imports System.Net
Imports WinSCP
Imports BeldeVel.Core.NETStandard.Logging
Imports BrivoVik.Core.Definitions.Communication
Public Class HHWebDavClient
    Implements BrivoVik.Core.Definitions.Communication.IHHFtpWebDAVClient
    Private Shared logger As ExtendedLogger = CType(NLog.LogManager.GetCurrentClassLogger(GetType(ExtendedLogger)), ExtendedLogger)

    Public Sub New()

    End Sub

    Public Property Host As String

    Public Property Credentials As NetworkCredential

    ''' <summary>
    ''' Path prefix placed between Host and the user name; it is also used to recognise paths that
    ''' already carry the full prefix.
    ''' </summary>
    Public Property DefaultFolder As String = "/remote.php/dav/files/"

    Public Property Session As Session Implements IHHFtpWebDAVClient.Session
    Public Property SessionOptions As SessionOptions Implements IHHFtpWebDAVClient.SessionOptions

#Region "Get Data"
    Public Sub DownloadFile(aFileName As String, aTargetDirectory As String) Implements IHHFtpWebDAVClient.DownloadFile
        Dim response As HttpWebResponse = Nothing
        Dim responseStream As System.IO.Stream = Nothing
        Dim fs As System.IO.FileStream = Nothing
        Try

            Dim request As HttpWebRequest = Nothing

            ' Example: with Host "H" and user "u", aFileName "a.txt" becomes "/a.txt" and then
            ' "H/remote.php/dav/files/u/a.txt". An href from a listing such as
            ' "/remote.php/dav/files/u/a.txt/" already holds the prefix, so it is appended to Host
            ' alone and its trailing slash is trimmed. An empty aFileName throws at the
            ' first-character check.
            Dim strFileName As String = Host & DefaultFolder & Credentials.UserName
            If Not CStr(aFileName(0)) = "/" Then aFileName = "/" & aFileName
            If aFileName.Contains(DefaultFolder & Credentials.UserName) Then
                strFileName = Host & aFileName
            Else
                strFileName = strFileName & aFileName
            End If

            If CStr(strFileName(strFileName.Length - 1)) = "/" Then
                strFileName = strFileName.Remove(strFileName.Length - 1, 1)
            End If

            request = CType(WebRequest.Create(strFileName), HttpWebRequest)
            request.Credentials = Credentials
            request.Method = "GET"

            response = CType(request.GetResponse, HttpWebResponse)

            Dim ContentLength As Long = response.ContentLength

            Dim bytes(4095) As Byte
            Dim read As Integer = 0
            Dim totalRead As Long = 0
            ' aTargetDirectory is used as the full output file path, and FileMode.Create
            ' overwrites any existing file.
            fs = New System.IO.FileStream(aTargetDirectory, IO.FileMode.Create, IO.FileAccess.Write)
            responseStream = response.GetResponseStream

            ' Copies the body in 4096-byte chunks until Read returns 0, writing only the bytes
            ' actually read in each pass.
            Do
                read = responseStream.Read(bytes, 0, bytes.Length)
                If read > 0 Then
                    totalRead += read
                    fs.Write(bytes, 0, read)
                End If
            Loop While read > 0

            ' On success the resources are released and their variables cleared here, so the
            ' Finally block only acts when an exception left some of them open.
            responseStream.Close()
            responseStream.Dispose()
            responseStream = Nothing

            fs.Close()
            fs.Dispose()
            fs = Nothing

            response.Close()
            response = Nothing

        Catch ex As Exception
            logger.Error(ex, "{778FFC59-F7A6-4027-8411-32D02966A89C}", "Error Downloading File")
            Throw
        Finally
            If responseStream IsNot Nothing Then responseStream.Dispose()
            If fs IsNot Nothing Then fs.Dispose()
            If response IsNot Nothing Then response.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Because GetDetailedListing logs and swallows errors, a failed request gives an empty array
    ''' here rather than an exception.
    ''' </summary>
    Private Function GetNameListing(aWorkingDirectory As String) As String() Implements IHHFtpWebDAVClient.GetNameListing

        Dim detailedList As New List(Of IHHFtpWebDAVListItem)
        detailedList = GetDetailedListing(aWorkingDirectory)

        Dim nameList As New List(Of String)
        For Each item In detailedList
            nameList.Add(item.FullName)
        Next

        Return nameList.ToArray()

    End Function

    Public Function GetDetailedListing(aWorkingDirectory As String) As List(Of IHHFtpWebDAVListItem) Implements IHHFtpWebDAVClient.GetDetailedListing

        Dim itemList As New List(Of IHHFtpWebDAVListItem)
        Try
            Dim request As HttpWebRequest = Nothing

            ' The URL is built exactly as in DownloadFile, including the prefix check and the
            ' trimming of a trailing slash.
            Dim strFileName As String = Host & DefaultFolder & Credentials.UserName

            If Not CStr(aWorkingDirectory(0)) = "/" Then aWorkingDirectory = "/" & aWorkingDirectory

            If aWorkingDirectory.Contains(DefaultFolder & Credentials.UserName) Then
                strFileName = Host & aWorkingDirectory
            Else
                strFileName = strFileName & aWorkingDirectory
            End If

            If CStr(strFileName(strFileName.Length - 1)) = "/" Then
                strFileName = strFileName.Remove(strFileName.Length - 1, 1)
            End If

            request = CType(WebRequest.Create(strFileName), HttpWebRequest)
            request.Credentials = Credentials
            request.Method = "PROPFIND"
            ' Depth 1 asks for the folder and its direct children only, not the whole subtree.
            request.Headers.Add("Depth", "1")

            Dim response As HttpWebResponse = Nothing

            response = CType(request.GetResponse, HttpWebResponse)

            Using responseReader As New System.IO.StreamReader(response.GetResponseStream())
                Dim xDoc As XDocument = XDocument.Parse(responseReader.ReadToEnd())
                itemList = GetFolderList(xDoc)
            End Using

            response.Close()
            response = Nothing

        Catch ex As Exception
            ' The exception is not rethrown, so callers receive whatever itemList holds, normally
            ' the empty list.
            logger.Error(ex, "{6E45D06D-7E13-4065-8C28-3B03A58F1BF9}", "Error Getting File List")
        End Try

        Return itemList

    End Function

    Private Function GetFolderList(doc As XDocument) As List(Of IHHFtpWebDAVListItem)
        Dim lstFolderListItems As New List(Of IHHFtpWebDAVListItem)
        Dim intCount As Integer = 0
        ' Skips the first child of the multistatus root, which in a Depth 1 reply is normally the
        ' requested folder itself. Entries for which GetSwissTimingFolder returned Nothing are
        ' also dropped.
        For Each x As XElement In doc.Root.Elements()
            Dim sd As HHHWebDavListItem = GetSwissTimingFolder(x)
            If Not intCount = 0 AndAlso sd IsNot Nothing Then
                lstFolderListItems.Add(sd)
            End If
            intCount += 1
        Next
        Return lstFolderListItems
    End Function

    Private Function GetSwissTimingFolder(x As XElement) As HHHWebDavListItem

        Dim folderListItem As BrivoVik.Core.HHHWebDavListItem

        Dim strHref As String = ""
        Dim datLastModified As DateTime

        ' Takes the href and searches every propstat child's children for getlastmodified; if
        ' several are present, the last one parsed wins.
        For Each xE As XElement In x.Elements
            Select Case xE.Name.LocalName
                Case "href"
                    strHref = xE.Value
                Case "propstat"
                    For Each xE1 As XElement In xE.Elements
                        For Each xE2 As XElement In xE1.Elements
                            Select Case xE2.Name.LocalName
                                Case "getlastmodified"
                                    ' The date is parsed with the invariant culture and stored as
                                    ' UTC. If it is absent, Modified keeps the default Date.
                                    datLastModified = DateTime.Parse(xE2.Value, System.Globalization.CultureInfo.InvariantCulture).ToUniversalTime
                            End Select
                        Next
                    Next
            End Select
        Next

        ' Any href containing "readme" in any letter case yields Nothing, which GetFolderList
        ' filters out. A response without an href yields an item with an empty FullName.
        If Not strHref.ToLower.Contains("readme") Then
            folderListItem = New HHHWebDavListItem With {
                .FullName = strHref,
                .Modified = datLastModified
            }
        End If

        Return folderListItem

    End Function

#End Region

    ''' <summary>
    ''' Probes the user's root with the same PROPFIND a listing uses; a non-success status makes
    ''' GetResponse throw, which becomes False. The request is created before the Try, so a
    ''' malformed Host or missing Credentials raises an exception instead of returning False.
    ''' </summary>
    Public Function Connect() As Boolean
        Dim request As HttpWebRequest = CType(WebRequest.Create(Host & DefaultFolder & Credentials.UserName), HttpWebRequest)
        request.Credentials = Credentials
        request.Method = "PROPFIND"
        request.Headers.Add("Depth", "1")

        Dim response As HttpWebResponse = Nothing
        Try
            response = CType(request.GetResponse, HttpWebResponse)
            response.Close()
            Return True
        Catch ex As Exception
            logger.Error(ex, "{81D7B62B-66BB-4300-8659-01F6F5E32A53}", "Connection Error")
            Return False
        End Try
    End Function


End Class
