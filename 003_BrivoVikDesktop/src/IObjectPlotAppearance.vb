Imports BeldeVel.Core.NETStandard.Enums
Imports BeldeVel.ReportGeneration.Globals

''' <summary>
''' The line and marker appearance of an object drawn in the plots (a car, a driver, a session),
''' as edited by the ObjectPlotAppearanceControl.
''' </summary>
Public Interface IObjectPlotAppearance
    Property LineColour As Color
    Property LineStyle As eDashStyle
    Property LineWidth As Integer
    Property MarkerColour As Color
    Property MarkerSize As Integer
    Property MarkerStyle As eMarkerStyle
End Interface
