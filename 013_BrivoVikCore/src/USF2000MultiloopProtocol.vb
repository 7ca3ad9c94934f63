Imports BrivoVik.Core.Definitions.Communication

''' <summary>
''' Handles incoming text from Lap-by-Lap protocol and converts into relevant TimingMessage (QMessage) object to be placed on the queue for processing.
''' </summary>
<Definitions.Communication.TSMessageParserAttribute("{20E3B955-1EA1-4AA8-847D-713FC59E79AC}", "USF2000 Multiloop Timing Protocol", "1.0.0", IsResetScoreboardRequiredWhenReadHistory:=True)>
Public Class USF2000MultiloopProtocol
    Inherits MultiloopProtocol

    ''' <summary>
    ''' PROTOCOL_ID below repeats the GUID from this class's TSMessageParserAttribute, so change
    ''' the two together.
    ''' </summary>
    Public Sub New(aConnectionOptions As CommunicationInterfaceOptions)
        MyBase.New(aConnectionOptions)
        ' Both overridden properties are set here, before the object is used, instead of
        ' having fixed values.
        TIME_PRECISION = 10000
        PROTOCOL_ID = System.Guid.Parse("{20E3B955-1EA1-4AA8-847D-713FC59E79AC}")
    End Sub

    Protected Overrides Property TIME_PRECISION As Integer

    Protected Overrides Property PROTOCOL_ID As Guid

End Class
