Imports BrivoVik.Core.Definitions.Communication
Imports GalveZa.Core.Definitions.Communication.Messages

<TSMessageParserAttribute("{CF10CA3B-522D-4CB8-835A-761A1C2908BE}", "Time Service Team Stream", "1.0.0", ErrorRetryAttempts:=5)>
Public Class TimeServiceTeamStreamInterface
    Inherits TimeServiceTeamStreamBase
    Implements ISocketTSMessageParser

    ''' <summary>
    ''' Database input goes through the same socket parsing, so it shares the myMessageString buffer
    ''' with socket data and can complete a line left unfinished by either source.
    ''' </summary>
    Public Overrides Function ProcessDatabaseStream(streamData As String, socketID As String) As BaseTimingMessage()
        Return ProcessSocketStream(streamData, socketID)
    End Function

    Private _Timeout As Integer = TimeoutLength
    Public ReadOnly Property Timeout As Integer Implements ISocketTSMessageParser.Timeout
        Get
            Return _Timeout
        End Get
    End Property

    Public Event ErrorReceivedFromTSServer As ErrorReceivedFromTSServerHandler _
        Implements ISocketTSMessageParser.ErrorReceivedFromTSServer

    Public Event SendDataToServer As EventHandler(Of SendDataToServerEventArgs) _
        Implements ISocketTSMessageParser.SendDataToServer

    Public Sub HandleSocketConnectionEnded() Implements ISocketTSMessageParser.HandleSocketConnectionEnded
        'nothing to do
    End Sub

    Public Sub HandleSocketConnectionMade(args As HandleSocketConnectionMadeArgs) Implements ISocketTSMessageParser.HandleSocketConnectionMade
        ' On connect the key element is sent first, then the calling thread blocks for 500 ms
        ' before each message from ListOfConnectionMessages is sent, so the key always reaches the
        ' server ahead of them.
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
        ' With no options the base is given Nothing and Guid.Empty instead of the identifier that
        ' the options constructor parses.
        MyBase.New(Nothing, Guid.Empty)
    End Sub

    Public Sub New(aConnectionOptions As CommunicationInterfaceOptions)
        MyBase.New(aConnectionOptions, Guid.Parse("{CF10CA3B-522D-4CB8-835A-761A1C2908BE}"))
    End Sub

    ''' <summary>
    ''' Text received but not yet ended by a CRLF; it is kept between calls so a line split across
    ''' two reads is joined before parsing.
    ''' </summary>
    Private myMessageString As String = ""

    ''' <summary>
    ''' The result starts with a RawTextMessage of the input, followed by whatever each complete
    ''' CRLF-ended line parses into; a denied authorisation gives Nothing and leaves the buffer
    ''' untouched.
    ''' </summary>
    Public Function ProcessSocketStream(streamData As String, socketID As String) As BaseTimingMessage() Implements ISocketTSMessageParser.ProcessSocketStream
        Dim theRawStream = New RawTextMessage(streamData)
        Dim toReturn As New List(Of BaseTimingMessage) From {theRawStream}

        Dim endIndex As Integer
        If IsAuthDenied(streamData) Then
            RaiseEvent ErrorReceivedFromTSServer(Me, New ErrorReceivedFromTSServerEventArgs(streamData, socketID))
            Return Nothing
        End If

        myMessageString &= streamData

        endIndex = myMessageString.IndexOf(vbCrLf)
        ' Leading CRLF pairs are dropped so an empty line does not stop parsing, e.g. a buffer of
        ' CRLF CRLF "A" CRLF becomes "A" CRLF with endIndex 1.
        Do While endIndex = 0 AndAlso myMessageString.Length >= 2
            myMessageString = myMessageString.Remove(0, 2)
            endIndex = myMessageString.IndexOf(vbCrLf)
        Loop

        ' An endIndex of -1 means no complete line yet, so the remainder stays buffered for the
        ' next call.
        While endIndex > 0

            Dim aString = myMessageString.Substring(0, endIndex)
            myMessageString = myMessageString.Remove(0, endIndex + 2)
            ' Each line is wrapped in a root element so it parses as one XML document, and every
            ' message from this read gets the raw message's timestamp.
            Dim aReturn = ProcessIndividualString($"<root>{aString}</root>", theRawStream.MessageTime)

            If aReturn IsNot Nothing Then
                toReturn.AddRange(aReturn)
            End If

            endIndex = myMessageString.IndexOf(vbCrLf)
            Do While endIndex = 0 AndAlso myMessageString.Length >= 2
                myMessageString = myMessageString.Remove(0, 2)
                endIndex = myMessageString.IndexOf(vbCrLf)
            Loop
        End While

        Return toReturn.ToArray
    End Function

End Class
