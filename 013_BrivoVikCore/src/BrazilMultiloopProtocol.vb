' A Brazil multiloop parser variant that does not report distances in miles and treats sections
' named SPT as speed traps.
Imports BrivoVik.Core.Definitions.Communication

<TSMessageParser("{30BA2D29-1536-46BB-8FE2-8DDA05609DCC}", "Brazil Multiloop Timing Protocol", "1.0.0")>
Public Class BrazilMultiloopProtocol
    Inherits BaseBrazilMultiloopProtocol


    Public Sub New(aConnectionOptions As CommunicationInterfaceOptions)
        MyBase.New(aConnectionOptions)
        ' Fixes the protocol id to the same GUID given in the TSMessageParser attribute.
        PROTOCOL_ID = Guid.Parse("{30BA2D29-1536-46BB-8FE2-8DDA05609DCC}")
        myIsInMiles = False
    End Sub

    Private _PROTOCOL_ID As Guid
    Protected Overrides Property PROTOCOL_ID As Guid
        Get
            Return _PROTOCOL_ID
        End Get
        Set(value As Guid)
            _PROTOCOL_ID = value
        End Set
    End Property

    Protected Overrides Function GetSpeedTrapsFromSections(sections As List(Of RawSectionDefinition)) As IEnumerable(Of RawSectionDefinition)
        ' Only exact, case-sensitive name matches count.
        Return sections.Where(Function(x) x.SectionName = "SPT")
    End Function

End Class
