' Holds one period of a single track status, bounded by start and end time and by start and end
' lap; the constructor fills every field except SessionID, which callers must assign themselves.
Imports BrivoVik.Core.Definitions

Public Class CurrentTrackStatusRecord
    Public Property ID As Guid
    Public Property SessionID As Guid
    Public Property TrackStatus As Enums.eTrackStatus
    Public Property StartTime As Double
    Public Property EndTime As Double
    Public Property StartLap As Integer
    Public Property EndLap As Integer

    Sub New(aTrackStatus As Enums.eTrackStatus, aStartTime As Double, anEndTime As Double, aStartLap As Integer, anEndLap As Integer)
        ' Each construction draws a fresh Guid, so two records with identical values still get
        ' distinct IDs.
        Me.ID = Guid.NewGuid
        Me.TrackStatus = aTrackStatus
        Me.StartTime = aStartTime
        Me.EndTime = anEndTime
        Me.StartLap = aStartLap
        Me.EndLap = anEndLap
    End Sub
End Class
