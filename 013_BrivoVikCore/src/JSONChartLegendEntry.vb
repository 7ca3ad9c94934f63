Imports BeldeVel.ReportGeneration.Globals

''' <summary>
''' Holds the serialisable legend styling for one series: its name, line colour, dash style and
''' width, and marker colour, style and size.
''' </summary>
Public Class JSONChartLegendEntry
    Public Property key As String

    Public Property colour As String
    Public Property lineStyle As BeldeVel.Core.NETStandard.Enums.eDashStyle

    Public Property lineWidth As Integer = 2
    Public Property markerColour As String
    Public Property markerStyle As eMarkerStyle = eMarkerStyle.None
    Public Property markerSize As Integer = 10

    ''' <summary>
    ''' Converts the colour with ColorTranslator.ToHtml, which gives a name for known colours and
    ''' #RRGGBB otherwise; the marker settings keep their defaults of no marker and size 10, and the
    ''' line width stays 2.
    ''' </summary>
    Public Sub New(aSeriesName As String, aColour As Drawing.Color, aLineStyle As BeldeVel.Core.NETStandard.Enums.eDashStyle)
        key = aSeriesName
        colour = Drawing.ColorTranslator.ToHtml(aColour)
        lineStyle = aLineStyle
    End Sub

    ''' <summary>
    ''' Takes the colours as ready-made strings and overrides every styling default.
    ''' </summary>
    Public Sub New(aSeriesName As String, aLineColour As String, aLineStyle As BeldeVel.Core.NETStandard.Enums.eDashStyle, aLineWidth As Integer, aMarkerColour As String, aMarkerStyle As eMarkerStyle, aMarkerSize As Integer)
        key = aSeriesName
        colour = aLineColour
        lineStyle = aLineStyle
        lineWidth = aLineWidth

        markerStyle = aMarkerStyle
        markerColour = aMarkerColour
        markerSize = aMarkerSize
    End Sub

End Class
