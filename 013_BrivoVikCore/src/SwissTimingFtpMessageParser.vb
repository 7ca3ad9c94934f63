''' <summary>
''' Declares an FTP variant of the Swiss Timing message parser that reuses the base parser's
''' behavior and hands it this protocol GUID when built with connection options.
''' </summary>
<BrivoVik.Core.Definitions.Communication.TSMessageParserAttribute(
    "{AEFE3427-02CB-4818-AA14-F8C801193CA9}",
    "Swiss Timing FTP",
    "1.0.0")>
Public Class SwissTimingFtpMessageParser
    Inherits SwissTimingMessageParser
    Implements BrivoVik.Core.Definitions.Communication.IFtpTSMessageParser

    ''' <summary>
    ''' Same GUID as the attribute's first argument, so both must change together.
    ''' </summary>
    Private Shared SWISSTIMING_FTP_PROTOCOL_ID As Guid = Guid.Parse("{AEFE3427-02CB-4818-AA14-F8C801193CA9}")

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(aConnectionOptions As CommunicationInterfaceOptions)
        MyBase.New(aConnectionOptions, SWISSTIMING_FTP_PROTOCOL_ID)
    End Sub
End Class
