Imports System.IO.Compression
Imports BrivoVik.Core.Definitions.Communication
Imports GalveZa.Core.Definitions.Communication.Messages
Imports System.Text

''' <summary>
''' This identifier must match the one parsed in the options constructor below.
''' </summary>
<TSMessageParserAttribute("{8FB05E94-F054-4334-B83A-B5A36FE51E8D}", "Time Service Team Stream (SSL)", "1.0.0", ErrorRetryAttempts:=5)>
Public Class TimeServiceTeamStreamSSLInterface
    Inherits TimeServiceTeamStreamBase
    Implements ISocketTSMessageParser
    Implements IByteArraySocketTSMessageParser
    Implements IConfigurableSSLMessageParser

    Public Overrides Function ProcessDatabaseStream(streamData As String, socketID As String) As BaseTimingMessage()
        Return ProcessSocketStream(streamData, socketID)
    End Function

    Private _Timeout As Integer = TimeoutLength
    Public ReadOnly Property Timeout As Integer Implements ISocketTSMessageParser.Timeout
        Get
            Return _Timeout
        End Get
    End Property

    Public Overridable ReadOnly Property UseSsl() As Boolean() Implements IConfigurableSSLMessageParser.UseSsl
        Get
            ' A one-element array holding True, so this parser asks for an SSL connection.
            Return {True}
        End Get
    End Property

    Public Event ErrorReceivedFromTSServer As ErrorReceivedFromTSServerHandler _
        Implements ISocketTSMessageParser.ErrorReceivedFromTSServer

    Public Event SendDataToServer As EventHandler(Of SendDataToServerEventArgs) _
        Implements ISocketTSMessageParser.SendDataToServer

    Private Event SendDataToServerByte As EventHandler(Of SendByteArrayDataToServerEventArgs) Implements IByteArraySocketTSMessageParser.SendDataToServer

    Public Sub HandleSocketConnectionEnded() Implements ISocketTSMessageParser.HandleSocketConnectionEnded
        'nothing to do
    End Sub

    Public Sub HandleSocketConnectionMade(args As HandleSocketConnectionMadeArgs) Implements ISocketTSMessageParser.HandleSocketConnectionMade
        ' This uses the same handshake as the plain-text parser: the key first, a 500 ms pause,
        ' then the connection messages.
        RaiseEvent SendDataToServer(Me, New SendDataToServerEventArgs($"<key>{myKey}</key>"))
        Threading.Thread.Sleep(500)
        For Each aMessage In ListOfConnectionMessages()
            RaiseEvent SendDataToServer(Me, aMessage)
        Next
    End Sub

    Public Function GetInitializationMessages() As BaseTimingMessage() Implements ISocketTSMessageParser.GetInitializationMessages
        Return Nothing
    End Function
    Public Sub New()
        MyBase.New(Nothing, Guid.Empty)
    End Sub

    Public Sub New(aConnectionOptions As CommunicationInterfaceOptions)
        MyBase.New(aConnectionOptions, Guid.Parse("{8FB05E94-F054-4334-B83A-B5A36FE51E8D}"))
    End Sub

    ''' <summary>
    ''' Bytes received but not yet forming a complete length-prefixed frame; they carry over between
    ''' calls.
    ''' </summary>
    Private partialBuffer As New List(Of Byte)
    ''' <summary>
    ''' Frames are a 4-byte length followed by that many payload bytes, and the loop takes frames
    ''' until less than one full frame is buffered.
    ''' </summary>
    Public Function ProcessSocketStream(bytes() As Byte, socketID As String) As BaseTimingMessage() Implements IByteArraySocketTSMessageParser.ProcessSocketStream
        partialBuffer.AddRange(bytes)

        Dim returnList As New List(Of BaseTimingMessage)
        While partialBuffer.Count >= 4
            Dim bytesForHeader = partialBuffer.Take(4)
            ' The length is little-endian, e.g. header bytes 16, 1, 0, 0 give 16 + 1 × 256 = 272
            ' payload bytes.
            Dim headerValue As Long = CLng(bytesForHeader(0)) + (CLng(bytesForHeader(1)) * 256L) + (CLng(bytesForHeader(2)) * 65536L) + (CLng(bytesForHeader(3)) * 16777216L)
            ' If the frame is incomplete, the messages parsed so far are returned and its bytes
            ' wait for the next read.
            If partialBuffer.Count >= 4 + headerValue Then
                Dim actualMessageBytes = partialBuffer.GetRange(4, CInt(headerValue))
                Dim actualMessageString = String.Empty
                ' 31 and 139 are the gzip magic bytes, so only gzip-marked payloads are
                ' decompressed; the rest are read as UTF-8.
                If actualMessageBytes.Count >= 2 AndAlso actualMessageBytes(0) = 31 AndAlso actualMessageBytes(1) = 139 Then
                    actualMessageString = GetUnGzippedString(actualMessageBytes.ToArray)
                Else
                    actualMessageString = Encoding.UTF8.GetString(actualMessageBytes.ToArray)
                End If
                ' Null characters are stripped, and each frame is handed whole to the string
                ' overload without any CRLF splitting.
                Dim parsedMessages = ProcessSocketStream(actualMessageString.Replace(Convert.ToChar(0), String.Empty), socketID)
                If parsedMessages IsNot Nothing Then
                    returnList.AddRange(parsedMessages)
                End If
                ' The frame's header and payload are dropped only after parsing, so the next
                ' iteration reads the next header at index 0.
                partialBuffer.RemoveRange(0, CInt(headerValue + 4))
            Else
                Return returnList.ToArray
            End If
        End While

        Return returnList.ToArray
    End Function

    Private Function GetUnGzippedString(bytes() As Byte) As String
        ' The data is read in 4096-byte chunks until Read returns 0, then the collected bytes are
        ' decoded as UTF-8.
        Using gzipStream As New GZipStream(New System.IO.MemoryStream(bytes), CompressionMode.Decompress)
            Dim buffer As Byte() = New Byte(4096) {}
            Using memoryStream = New System.IO.MemoryStream()
                Dim count As Integer = 0
                Do
                    count = gzipStream.Read(buffer, 0, 4096)
                    If count > 0 Then memoryStream.Write(buffer, 0, count)
                Loop While count > 0

                Return System.Text.Encoding.UTF8.GetString(memoryStream.ToArray())
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Unlike the plain-text parser, this keeps no text buffer: the whole input is one document
    ''' under a single root element.
    ''' </summary>
    Public Function ProcessSocketStream(streamData As String, socketID As String) As BaseTimingMessage() Implements ISocketTSMessageParser.ProcessSocketStream
        Dim theRawStream = New RawTextMessage(streamData)
        Dim toReturn As New List(Of BaseTimingMessage) From {theRawStream}

        If IsAuthDenied(streamData) Then
            RaiseEvent ErrorReceivedFromTSServer(Me, New ErrorReceivedFromTSServerEventArgs(streamData, socketID))
            ' The byte overload skips this Nothing, so a denied frame adds no messages, not even
            ' the raw one.
            Return Nothing
        End If

        Dim aReturn = ProcessIndividualString($"<root>{streamData}</root>", theRawStream.MessageTime)

        If aReturn IsNot Nothing Then
            toReturn.AddRange(aReturn)
        End If


        Return toReturn.ToArray
    End Function

End Class
