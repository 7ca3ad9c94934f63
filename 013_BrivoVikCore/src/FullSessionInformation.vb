' Groups a run, its track solution, event, entry-list collections, track, sections and loops into
' one container, so a whole session's context can be passed as a single value.
Imports IndyCarSchema.Types
Imports IndyCarSchema

Public Class FullSessionInformation
    Public Sub New(run As Run, trackSolution As TrackSolution, eventt As [Event], competitors As List(Of Competitor), drivers As List(Of Driver), entrants As List(Of Entrant), teams As List(Of Team), track As Track, sections As List(Of Section), loops As List(Of [Loop]))
        Me.Run = run
        Me.TrackSolution = trackSolution
        ' Event and Loop are Visual Basic keywords, so those types are bracketed. The property
        ' keeps the spelling Eventt.
        Me.Eventt = eventt
        Me.Competitors = competitors
        Me.Drivers = drivers
        Me.Entrants = entrants
        Me.Teams = teams
        Me.Track = track
        Me.Sections = sections
        Me.Loops = loops
    End Sub

    Public Property Run As Run
    Public Property TrackSolution As TrackSolution
    Public Property Eventt As [Event]
    Public Property Competitors As List(Of Competitor)
    Public Property Drivers As List(Of Driver)
    Public Property Entrants As List(Of Entrant)
    Public Property Teams As List(Of Team)
    Public Property Track As Track
    Public Property Sections As List(Of Section)
    Public Property Loops As List(Of [Loop])
End Class
