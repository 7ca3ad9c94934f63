' Display settings for a driver: the report name plus line and marker styling.
Imports BeldeVel.Core.NETStandard.Enums
Imports BeldeVel.ReportGeneration.Globals

Public Class DriverProfileItem
    Public Property ID As String
    ''' <summary>
    ''' Links the driver to a car by the car's identifier.
    ''' </summary>
    Public Property CarID As String
    Public Property ReportName As String
    Public Property LineColour As String
    Public Property LineStyle As eDashStyle
    Public Property LineWidth As Integer
    Public Property MarkerColour As String
    Public Property MarkerStyle As eMarkerStyle
    Public Property MarkerSize As Integer
End Class
