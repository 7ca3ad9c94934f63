' Bundles four entry-list collections into one object. The constructor stores each list reference
' as given, and every property stays writable afterwards.
Imports IndyCarSchema.Types
Public Class EntryListInformation
    Public Sub New(competitors As List(Of Competitor), drivers As List(Of Driver), entrants As List(Of Entrant), teams As List(Of Team))
        Me.Competitors = competitors
        Me.Drivers = drivers
        Me.Entrants = entrants
        Me.Teams = teams
    End Sub

    Public Property Competitors As List(Of Competitor)
    Public Property Drivers As List(Of Driver)
    Public Property Entrants As List(Of Entrant)
    Public Property Teams As List(Of Team)
End Class
