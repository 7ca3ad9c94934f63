' Holds one display row for a timing event: event, car and detail text, session time and time of
' day, and track status and pit entry and exit light states, each kept both as text and as an
' enum. It also holds back and fore color pairs for the whole row and for individual cells.
Imports BrivoVik.Core.Definitions.Enums

Public Class LoopCrossingRow
    Public Property EventType As String
    Public Property CarNumber As String
    Public Property Detail As String
    Public Property SessionTime As Double
    Public Property TimeOfDay As Double
    Public Property TrackStatus As String = ""
    ''' <summary>
    ''' Each enum starts at NotSet and its text at an empty string. Nothing in this class keeps the
    ''' text and enum forms in step.
    ''' </summary>
    Public Property TrackStatusEnum As eTrackStatus = eTrackStatus.NotSet
    Public Property PitEntryLight As String = ""
    Public Property PitEntryLightEnum As ePitLightStatus = ePitLightStatus.NotSet
    Public Property PitExitLight As String = ""
    Public Property PitExitLightEnum As ePitLightStatus = ePitLightStatus.NotSet
    ''' <summary>
    ''' Every color in this class defaults to Color.Transparent until it is assigned.
    ''' </summary>
    Public Property RowBackColor As Color = Color.Transparent
    Public Property RowForeColor As Color = Color.Transparent
    Public Property ColorTypeOnly As Boolean = False
    Public Property IsSafetyCar As Boolean = False
    Public Property TypeBack As Color = Color.Transparent
    Public Property TypeFore As Color = Color.Transparent
    Public Property DefaultBack As Color = Color.Transparent
    Public Property DefaultFore As Color = Color.Transparent
    Public Property TrackStatusBack As Color = Color.Transparent
    Public Property TrackStatusFore As Color = Color.Transparent
    Public Property PitEntryBack As Color = Color.Transparent
    Public Property PitEntryFore As Color = Color.Transparent
    Public Property PitExitBack As Color = Color.Transparent
    Public Property PitExitFore As Color = Color.Transparent
End Class
