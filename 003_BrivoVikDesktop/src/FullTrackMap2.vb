' Partial, designer-generated declarations for a track-map control that builds on
' BaseTrackMapControl and supplies report JSON charts through IReportJsonChartProvider. The
' disposal override releases the designer's component container before handing off to the base
' control. The toolbar items are created elsewhere in the designer code. The private fields hold
' display switches, heat-map selections, track-status lookups and scaling values, and they start
' at their type defaults unless an initializer is shown.
Imports System.Linq.Expressions
Imports CommandLine
Imports BeldeVel.Core.NETStandard.Logging
Imports BeldeVel.ReportGeneration
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Telemetry
Imports BrivoVik.Desktop.Definitions.Definitions.Enums
Imports BrivoVik.ProjectFramework
Imports BrivoVik.WinFormsControls.TrackMaps.BaseTrackMap.BaseEntities
Imports Newtonsoft.Json.Linq
Imports NLog
Imports BrivoVik.Core
Imports System.Text.Json.Serialization
Imports System.Text.Json
Imports BrivoVik.WinFormsControls.TrackMaps.BaseTrackMap

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class FullTrackMap2
    Inherits WinFormsControls.TrackMaps.BaseTrackMap.BaseTrackMapControl
    Implements Core.IReportJsonChartProvider

    ''' <summary>
    ''' Shared, so every instance writes through one logger named after this class, which is
    ''' requested as an ExtendedLogger.
    ''' </summary>
    Private Shared logger As ExtendedLogger =
        NLog.LogManager.GetCurrentClassLogger(GetType(ExtendedLogger))

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally guarantees the base control is disposed even if releasing the component
        ' container throws.
        Try
            ' When disposing is False, the call came from finalization, so the managed container
            ' is left alone; it is also skipped if the designer never created it.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' WithEvents lets handlers bind to these toolbar items with Handles clauses, and Friend
    ''' exposes them to the rest of the assembly.
    ''' </summary>
    Friend WithEvents ItemContainer29 As DevComponents.DotNetBar.ItemContainer
    Friend WithEvents LabelItem4 As DevComponents.DotNetBar.LabelItem
    Friend WithEvents cmb_CarPositionMode As DevComponents.DotNetBar.ComboBoxItem
    ''' <summary>
    ''' Text boxes and combo boxes alternate here, giving one text box and one combo box for the
    ''' reference car and again for the delta car.
    ''' </summary>
    Friend WithEvents tb_HeatMapReferenceCar As DevComponents.DotNetBar.TextBoxItem
    Friend WithEvents cmb_HeatModeRefCar As DevComponents.DotNetBar.ComboBoxItem
    Friend WithEvents LabelItem5 As DevComponents.DotNetBar.LabelItem
    Friend WithEvents tb_HeatMapDeltaCar As DevComponents.DotNetBar.TextBoxItem
    Friend WithEvents cmb_HeatModeDeltaCar As DevComponents.DotNetBar.ComboBoxItem
    Friend WithEvents ItemContainer1 As DevComponents.DotNetBar.ItemContainer
    Friend WithEvents ItemContainer3 As DevComponents.DotNetBar.ItemContainer
    Friend WithEvents ItemContainer4 As DevComponents.DotNetBar.ItemContainer
    Friend WithEvents ItemContainer22 As DevComponents.DotNetBar.ItemContainer
    Friend WithEvents ItemContainerFocusCar As DevComponents.DotNetBar.ItemContainer
    Friend WithEvents lbl_VirtualCarAvgLT As DevComponents.DotNetBar.LabelItem
    Friend WithEvents tb_VirtualCarAvgLT As DevComponents.DotNetBar.TextBoxItem


#Region "Members"
    Private Const DEFAULT_MIN_DIMENSION As Integer = 600
    Private Const DEFAULT_TRACK_CONTOUR_WIDTH As Integer = 4
    Private Const DEFAULT_SECTOR_LINE_LENGTH As Integer = 20
    ''' <summary>
    ''' Integer state starts at zero, and the container references below start as Nothing until
    ''' assigned.
    ''' </summary>
    Private myTrackMapDataVersion As Integer
    Private myCarPositionMode As eFullTrackMapCarPositionMode
    Private myTrackMapDefinitionContainer As Core.TrackMapDefinitionContainer
    Private myReportTrackMapDefinitionContainer As Core.TrackMapDefinitionContainer
    ''' <summary>
    ''' Created eagerly, so the main contour parameters are never Nothing at construction, while
    ''' additional contours start as an empty list.
    ''' </summary>
    Private myMainContourCalculatedContourParameters As New FullTrackMapCalculatedContourParameters
    Private myAdditionalContourCalculatedParameters As New List(Of FullTrackMapCalculatedContourParameters)
    ''' <summary>
    ''' Protected, so derived controls share this instance rather than creating their own.
    ''' </summary>
    Protected myAutoScaleTranslationTransform As New AutoScaleTranslationTransform
    Private myShowSectorLabels As Boolean
    Private myShowCornerLabels As Boolean
    Private myShowMarshallSectors As Boolean
    Private myShowMarshallSectorLabels As Boolean
    Private myShowSlowZoneSectors As Boolean
    Private myShowSlowZoneSectorLabels As Boolean
    ''' <summary>
    ''' Keys use the default case-sensitive string comparison, and calling Add with an existing key
    ''' throws, so updates should go through the indexer.
    ''' </summary>
    Private myDictionaryOfMarshallSectorStatuses As New Dictionary(Of String, Core.Definitions.Enums.eTrackStatus)
    Private myDictionaryOfSlowZoneSectorStatuses As New Dictionary(Of String, Core.Definitions.Enums.eTrackStatus)
    Private myCurrentTrackStatus As Core.Definitions.Enums.eTrackStatus
    ''' <summary>
    ''' An array field starts as Nothing, not as an empty array, so it must be checked before its
    ''' Length is read.
    ''' </summary>
    Private myExtraCars() As String
    Private myFullTrackMapSectorColourMode As eFullTrackMapSectorColourMode
    Private myHeatMapModeReference As eFullTrackMapHeatMapType
    Private myHeatMapModeDelta As eFullTrackMapHeatMapType
    Private myHeatMapReferenceCar As String
    Private myReferenceCar As String
    Private myHeatMapDeltaCar As String
    Private myShowHeatMapText As Boolean
    Private myShowHeatMapValuesAsPercent As Boolean
    Private myShowHeatMapValuesOnTrack As Boolean
    Private myShowStoppedCarsArrow As Boolean
    Private myShowDeployAndRegen As Boolean
    Private myShowVirtualFinishCar As Boolean
    Private myShowVirtualCarLapOnDot As Boolean
    Private myShowVirtualCarLapTopLeft As Boolean
    ''' <summary>
    ''' Doubles start at 0.0, so they carry no position until they are set.
    ''' </summary>
    Private myRefCarX As Double
    Private myRefCarY As Double
    Private myNeedToUpdateClassHighlight As Boolean
    Private mySessionIsStarted As Boolean
    Private myCurrentTrackLength As Double
    Private myHighlightMyClasses As Boolean
    Private myHighlightClassLeaders As Boolean
    Private myHighlightClasses As String
    Private myXScaleLog As Double
    Private myYScaleLog As Double
    Private myFocusOnCarRef As Boolean

    'Data set by message

    'Statistical sectors data
#End Region


End Class
