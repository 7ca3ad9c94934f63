''' <summary>
''' Registers a WebDAV variant of the Swiss Timing parser that adds no behaviour of its own; it only
''' passes the connection options and its fixed protocol GUID, the same one as in the attribute, to
''' the base parser.
''' </summary>
<BrivoVik.Core.Definitions.Communication.TSMessageParserAttribute("{C3B32D0C-3B60-484E-A4DE-A9BA5D7F4528}", "Swiss Timing WebDAV", "1.0.0")>
Public Class SwissTimingWebDavMessageParser
    Inherits SwissTimingMessageParser
    Implements Definitions.Communication.IWebDAVTSMessageParser

    Private Shared SWISSTIMING_WEBDAV_PROTOCOL_ID As Guid = Guid.Parse("{C3B32D0C-3B60-484E-A4DE-A9BA5D7F4528}")

    Public Sub New(aConnectionOptions As CommunicationInterfaceOptions)
        MyBase.New(aConnectionOptions, SWISSTIMING_WEBDAV_PROTOCOL_ID)
    End Sub

End Class
