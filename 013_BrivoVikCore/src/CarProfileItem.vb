' Extends the car model with line and marker drawing settings. Colours are kept as HTML strings,
' and the car colour is also held as a Color structure. The full constructor converts the supplied
' Color into both the base Color string and LineColour, and converts the marker colour separately.
' ColourHTML is the path that keeps the string and the structure in step.
Imports System.Drawing
Imports BeldeVel.Core.NETStandard.Enums
Imports BrivoVik.DAL.Models
Imports BeldeVel.ReportGeneration.Globals
Imports BeldeVel.Core.WinForms.Helpers

Public Class CarProfileItem
    Inherits CarModel

#Region "Implementation Details"
    Public Property LineColour As String
    Public Property LineStyle As eDashStyle
    Public Property LineWidth As Integer
    Public Property MarkerColour As String
    Public Property MarkerStyle As eMarkerStyle
    Public Property MarkerSize As Integer
#End Region

    Public Sub New()

    End Sub

    Public Sub New(aCarID As String, aCategory As String, aColour As Color, aReportName As String, aManufacturer As String, aTeam As String, anImage As String, aLineStyle As eDashStyle, aLineWidth As Integer, aMarkerColour As Color, aMarkerStyle As eMarkerStyle, aMarkerSize As Integer)
        Number = aCarID
        Category = aCategory
        ColourStruct = aColour
        ReportName = aReportName
        Manufacturer = aManufacturer
        Team = aTeam
        CarImage = anImage
        MyBase.Color = ColorFunctionsWinForms.GetHTMLOfColour(aColour)
        LineColour = ColorFunctionsWinForms.GetHTMLOfColour(aColour)

        LineWidth = aLineWidth
        LineStyle = aLineStyle
        MarkerColour = ColorFunctionsWinForms.GetHTMLOfColour(aMarkerColour)
        MarkerStyle = aMarkerStyle
        MarkerSize = aMarkerSize
    End Sub


    ''' <summary>
    ''' Setting ColourStruct directly leaves the base Color string unchanged.
    ''' </summary>
    Private _ColourStruct As Color
    Public Property ColourStruct As Color
        Get
            Return _ColourStruct
        End Get
        Set(value As Color)
            _ColourStruct = value
        End Set
    End Property

    Public WriteOnly Property ColourHTML As String
        Set(value As String)
            ' The structure is set from the parsed text, and the base string is set from the text
            ' as given.
            ColourStruct = ColorTranslator.FromHtml(value)
            MyBase.Color = value
        End Set
    End Property
End Class
