Imports BrivoVik.Core.Definitions.Communication

''' <summary>
''' The rFactor 2 protocol: rF2Interface reads the game's shared memory itself, so the parser only
''' names the protocol and has nothing to send at the start.
''' </summary>
<TSMessageParser("{23710912-26A5-4407-83D4-27BA25CF46BB}", "rFactor 2", "1.0.0")>
Public Class rF2MessageParser
    Implements IMessageParser

    Public Function GetInitializationMessages() As BaseTimingMessage() Implements IMessageParser.GetInitializationMessages
        Return Nothing
    End Function
End Class
