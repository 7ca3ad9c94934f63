' Declares shared contracts and option enumerations for the desktop screens. A sender registers
' with the live Excel export writer by object, Guid and workbook path, and then passes it elements
' to write. IExcelWriterClient is the callback type that sender must implement for a closed
' workbook. Each enum member carries a DataAnnotations Display name that gives its user-facing
' label apart from the identifier. Members take implicit integer values from zero in declaration
' order, so reordering changes their numbers.
Imports DevComponents.DotNetBar
Imports System.ComponentModel

Imports DevComponents.DotNetBar.Layout
Imports BeldeVel.Core
Imports BeldeVel.Core.WinForms
Imports System.Windows.Forms
Imports BeldeVel.Core.NETCore

Imports BrivoVik.Core.Description
Imports System.Net.Mail

Imports BrivoVik.Core.Definitions
Imports System.Text.Json
Imports System.Text.Json.Serialization

Imports BrivoVik.Core.Collections
Imports BrivoVik.Core.DataTypes
Imports DevComponents.DotNetBar.SuperGrid
Imports DevComponents.DotNetBar.Controls
Imports BrivoVik.Desktop.WPF.Utils.TrackMap
Imports BrivoVik.Core


Public Interface ILiveExcelExportWriter
    Sub AddElementToWrite(anElement As BaseExcelExportElement)

    ''' <summary>
    ''' The sender is passed both as a reference and by Guid, together with the workbook path,
    ''' whether errors go to the user, and the auto-worksheet and template worksheet settings. The
    ''' method returns a Boolean.
    ''' </summary>
    Function RegisterClient(aSender As IExcelWriterClient, aSenderID As Guid, aWorkbookPath As String,
                            aNotifyUserOfError As Boolean, AutoWorksheetEnabled As Boolean,
                            TemplateWorksheetName As String) As Boolean

    ''' <summary>
    ''' Takes a Guid, the same type as the aSenderID given to RegisterClient.
    ''' </summary>
    Sub AddControlToQuit(aSourceControlID As Guid)
    Sub StopProcessing()
End Interface

Public Interface IExcelWriterClient
    ''' <summary>
    ''' The flag tells the client whether the user has already been warned about the closed
    ''' workbook.
    ''' </summary>
    Sub HandleWorkbookClosedError(aUserAlreadyWarned As Boolean)
End Interface

Public Interface IUserInputControl
    Sub SetAppearance()
    ''' <summary>
    ''' Validation and retrieval are separate calls, so a caller can check the input before reading
    ''' it as a String.
    ''' </summary>
    Function ValidateUserInput() As Boolean
    Function GetUserInput() As String
End Interface

Public Interface IReportCommentImageItem
    ''' <summary>
    ''' The image content is held as a String and paired with a name.
    ''' </summary>
    Property ImageName As String
    Property ImageString As String
End Interface

Public Enum eLapAnalysisScoreboardReferenceMode
    <System.ComponentModel.DataAnnotations.Display(Name:="None")>
    None

    <System.ComponentModel.DataAnnotations.Display(Name:="Fastest")>
    Fastest

    <System.ComponentModel.DataAnnotations.Display(Name:="Reference Car")>
    ReferenceCar
End Enum

Public Enum eLapAnalysisScoreboardDisplayMode
    <System.ComponentModel.DataAnnotations.Display(Name:="Overall Position")>
    OverallPosition

    <System.ComponentModel.DataAnnotations.Display(Name:="Visible Position")>
    VisibleCarsPosition

    <System.ComponentModel.DataAnnotations.Display(Name:="Time")>
    Time
End Enum

Public Enum eBestSectorScoreboardTimeMode
    <System.ComponentModel.DataAnnotations.Display(Name:="Best Theo")>
    BestTheo

    <System.ComponentModel.DataAnnotations.Display(Name:="Best Lap")>
    BestLap

    <System.ComponentModel.DataAnnotations.Display(Name:="Best Rolling")>
    BestRolling

    <System.ComponentModel.DataAnnotations.Display(Name:="Best X")>
    XBest

    <System.ComponentModel.DataAnnotations.Display(Name:="Best X%")>
    XPercentBest
End Enum


''' <summary>
''' Shares BestTheo, BestLap, XBest and XPercentBest with eBestSectorScoreboardTimeMode but has no
''' rolling option and adds XInX. Because the members are ordered differently, XBest is 3 in the
''' sector enum but 2 here, so the two types cannot be converted by number.
''' </summary>
Public Enum eLapAnalysisScoreboardTimeMode
    <System.ComponentModel.DataAnnotations.Display(Name:="Best Theo")>
    BestTheo

    <System.ComponentModel.DataAnnotations.Display(Name:="Best Lap")>
    BestLap

    <System.ComponentModel.DataAnnotations.Display(Name:="Best X")>
    XBest

    <System.ComponentModel.DataAnnotations.Display(Name:="Best X%")>
    XPercentBest

    <System.ComponentModel.DataAnnotations.Display(Name:="Best X in X")>
    XInX
End Enum

''' <summary>
''' Identifiers and labels differ, so ExtrapolatedLoops shows as Extrapolated (Loops) and
''' AutoExtrapolated as Auto Extrapolated.
''' </summary>
Public Enum eFullTrackMapCarPositionMode
    <System.ComponentModel.DataAnnotations.Display(Name:="Extrapolated")>
    Extrapolated

    <System.ComponentModel.DataAnnotations.Display(Name:="GPS")>
    GPS

    <System.ComponentModel.DataAnnotations.Display(Name:="Distance")>
    Distance

    <System.ComponentModel.DataAnnotations.Display(Name:="Extrapolated (Loops)")>
    ExtrapolatedLoops

    <System.ComponentModel.DataAnnotations.Display(Name:="Auto Extrapolated")>
    AutoExtrapolated
End Enum

''' <summary>
''' The identifier Theo is shown to the user as Theoretical.
''' </summary>
Public Enum eFullTrackMapHeatMapType
    <System.ComponentModel.DataAnnotations.Display(Name:="Theoretical")>
    Theo

    <System.ComponentModel.DataAnnotations.Display(Name:="Best")>
    Best

    <System.ComponentModel.DataAnnotations.Display(Name:="Rolling")>
    Rolling

    <System.ComponentModel.DataAnnotations.Display(Name:="Last")>
    Last
End Enum

Public Enum eFullTrackMapSectorColourMode
    <System.ComponentModel.DataAnnotations.Display(Name:="None")>
    None

    <System.ComponentModel.DataAnnotations.Display(Name:="Sectors")>
    Sectors

    <System.ComponentModel.DataAnnotations.Display(Name:="Slow Zones")>
    SlowZones

    <System.ComponentModel.DataAnnotations.Display(Name:="Heat Map")>
    HeatMap
End Enum

Public Enum eGapType
    <System.ComponentModel.DataAnnotations.Display(Name:="Overall")>
    Overall

    <System.ComponentModel.DataAnnotations.Display(Name:="Category")>
    Category

    <System.ComponentModel.DataAnnotations.Display(Name:="Track")>
    Track
End Enum

Public Enum eTLWFlashType
    <System.ComponentModel.DataAnnotations.Display(Name:="All")>
    All

    <System.ComponentModel.DataAnnotations.Display(Name:="Reference")>
    Reference

    <System.ComponentModel.DataAnnotations.Display(Name:="None")>
    None
End Enum
