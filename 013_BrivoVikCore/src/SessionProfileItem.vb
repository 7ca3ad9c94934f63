' Display settings for a session: its name, start time, report name, and line and marker styling.
Imports BeldeVel.Core.NETStandard.Enums
Imports BeldeVel.ReportGeneration.Globals

Public Class SessionProfileItem
    ''' <summary>
    ''' A Guid, unlike the string identifiers on car and driver profiles.
    ''' </summary>
    Public Property ID As Guid
    Public Property StartTime As DateTime
    Public Property SessionName As String
    Public Property ReportName As String
    Public Property LineColour As String
    Public Property LineStyle As eDashStyle
    Public Property LineWidth As Integer
    Public Property MarkerColour As String
    Public Property MarkerStyle As eMarkerStyle
    Public Property MarkerSize As Integer
End Class
