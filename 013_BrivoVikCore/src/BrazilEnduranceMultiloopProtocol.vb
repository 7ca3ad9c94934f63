' Registers a parser for the Brazil endurance feed. It reuses the Brazil multiloop base with its
' own protocol ID, takes speed traps from sections named "SSTRAP", and reads the team name from
' field 10 of an entry message.
Imports BrivoVik.Core.Definitions.Communication

<TSMessageParser("{F2D4566E-58E2-49AE-8E5D-27091819BC04}", "Brazil Endurance Multiloop Timing Protocol", "1.0.0")>
Public Class BrazilEnduranceMultiloopProtocol
    Inherits BaseBrazilMultiloopProtocol

    Protected Overrides Property PROTOCOL_ID As Guid = Guid.Parse("{F2D4566E-58E2-49AE-8E5D-27091819BC04}")
    Public Sub New(aConnectionOptions As CommunicationInterfaceOptions)
        MyBase.New(aConnectionOptions)
        myIsInMiles = False
    End Sub

    Protected Overrides Function GetSpeedTrapsFromSections(sections As List(Of RawSectionDefinition)) As IEnumerable(Of RawSectionDefinition)
        ' The match is case-sensitive and exact, unlike the pit-lane lookup.
        Return sections.Where(Function(x) x.SectionName = "SSTRAP")
    End Function

    Protected Overrides Function GetTeamFromEntryMessage(splitMessage() As String) As String
        ' Messages with fewer than 11 fields give an empty team name.
        If (splitMessage.Length < 11) Then
            Return ""
        End If

        Return splitMessage(10) 'Team name at this point in the message for Brazil.
    End Function
End Class
