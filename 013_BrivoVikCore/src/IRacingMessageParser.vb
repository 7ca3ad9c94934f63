Imports BrivoVik.Core.Definitions.Communication

<TSMessageParser("{B1D65498-5305-41CD-A0AF-812FAB8924FF}", "iRacing", "1.0.0")>
Partial Public Class IRacingMessageParser
    Implements IMessageParser

    ' The game's data arrives through IRacingInterface, so there is nothing to send at the start.
    Public Function GetInitializationMessages() As BaseTimingMessage() Implements IMessageParser.GetInitializationMessages
        Return Nothing
    End Function
End Class
