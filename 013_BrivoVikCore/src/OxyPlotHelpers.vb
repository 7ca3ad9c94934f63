' Converts the report layer's colour and marker-style values into their OxyPlot equivalents, one
' function per kind, with no shared state.
Imports OxyPlot

''' <summary>
''' Helper functions to move between Drawing.Color and OxyColor
''' </summary>
Public Module OxyPlotHelpers
    ''' <summary>
    ''' Copies all four channels, alpha included, so transparency survives: A=128, R=255, G=0, B=0
    ''' becomes a half-transparent red OxyColor.
    ''' </summary>
    Public Function GetOxyColor(aColour As Drawing.Color) As OxyColor
        Return OxyColor.FromArgb(aColour.A, aColour.R, aColour.G, aColour.B)
    End Function

    ''' <summary>
    ''' Maps each named marker style to the OxyPlot marker of the same shape, except X, which
    ''' becomes Cross. Any other value falls through to MarkerType.None, so no marker is drawn.
    ''' </summary>
    Public Function ConvertMarkerStyle(style As BeldeVel.ReportGeneration.Globals.eMarkerStyle) As MarkerType
        Select Case style
            Case BeldeVel.ReportGeneration.Globals.eMarkerStyle.Circle
                Return MarkerType.Circle
            Case BeldeVel.ReportGeneration.Globals.eMarkerStyle.Square
                Return MarkerType.Square
            Case BeldeVel.ReportGeneration.Globals.eMarkerStyle.Diamond
                Return MarkerType.Diamond
            Case BeldeVel.ReportGeneration.Globals.eMarkerStyle.Triangle
                Return MarkerType.Triangle
            Case BeldeVel.ReportGeneration.Globals.eMarkerStyle.X
                Return MarkerType.Cross
            Case BeldeVel.ReportGeneration.Globals.eMarkerStyle.Plus
                Return MarkerType.Plus
            Case BeldeVel.ReportGeneration.Globals.eMarkerStyle.Star
                Return MarkerType.Star
            Case Else
                Return MarkerType.None
        End Select
    End Function
End Module
