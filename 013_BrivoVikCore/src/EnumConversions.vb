Imports BeldeVel.Core.NETStandard.Enums
Imports OxyPlot

''' <summary>
''' Converts the program's line styles to OxyPlot's, for the graphs and the driver interfaces.
''' </summary>
Public Module EnumConversions

    ''' <summary>
    ''' Each eDashStyle is matched to the OxyPlot LineStyle with the same pattern, and any value not
    ''' listed below falls through to Solid.
    ''' </summary>
    Public Function ConvertHHDashToOxyLineStyle(aDashStyle As eDashStyle) As LineStyle
        Select Case aDashStyle
            Case eDashStyle.Dash
                Return LineStyle.Dash
            Case eDashStyle.Dot
                Return LineStyle.Dot
            Case eDashStyle.DashDot
                Return LineStyle.DashDot
            Case eDashStyle.DashDotDot
                Return LineStyle.DashDotDot
            ' DashDash is drawn as LongDash.
            Case eDashStyle.DashDash
                Return LineStyle.LongDash
            ' None gives LineStyle.None, so no line is drawn for it, while unmatched values are
            ' drawn solid.
            Case eDashStyle.None
                Return LineStyle.None
            Case Else
                Return LineStyle.Solid
        End Select
    End Function

End Module
