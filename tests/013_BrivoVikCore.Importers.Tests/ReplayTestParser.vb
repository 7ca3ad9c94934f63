Imports BrivoVik.Core.Definitions.Communication
Imports GalveZa.Core.Definitions.Communication.Messages

''' <summary>
''' Reads the replayed text "car;session time" into one line crossing, as a session's own parser
''' reads its stored raw messages.
''' </summary>
Friend Class ReplayTestParser
    Implements IDatabaseReplayTSMessageParser

    Public ReadOnly Tags As New List(Of String)

    Public Function ProcessDatabaseStream(streamData As String, socketID As String) As BaseTimingMessage() Implements IDatabaseReplayTSMessageParser.ProcessDatabaseStream
        Tags.Add(socketID)
        Dim fields = streamData.Split(";"c)
        Return {New BasicTimeCrossingMessage(fields(0), 0, Double.Parse(fields(1), Globalization.CultureInfo.InvariantCulture), False, False)}
    End Function

    Public Function FastForwardToBeginningOfSession(completeMessageList As List(Of BaseTimingMessage)) As Integer Implements IReplayTSMessageParser.FastForwardToBeginningOfSession
        Return 0
    End Function

    Public Function GetInitializationMessages() As BaseTimingMessage() Implements IMessageParser.GetInitializationMessages
        Return Nothing
    End Function
End Class
