' Declares the designer-held part of a user control that is a project object, a worksheet control
' and a property-change notifier. The WithEvents fields let handler methods in this class attach
' to the grid, combo box, text box, check box and button controls through Handles clauses. Plain
' private fields hold numeric thresholds, ratios and flags, along with lists of time lines and
' contour selection trees. The public events broadcast changes to any subscriber. Dispose releases
' the components container before the base control, so components registered with it are freed
' with this control.
Imports System.ComponentModel
Imports Newtonsoft.Json

Imports DevComponents.DotNetBar.SuperGrid

Imports BeldeVel.Core.NETStandard.Logging

Imports BeldeVel.StrategySimulation.ProgramConstants
Imports BeldeVel.StrategySimulation.StintSimulation

Imports BrivoVik.Core
Imports BrivoVik.Desktop.Definitions
Imports BrivoVik.Desktop.Definitions.Worksheet
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Desktop.Definitions.TrackAndTrackMetadata
Imports BrivoVik.StrategySimulation.ReplacementSimulation.MapDefinitions
Imports BrivoVik.StrategySimulation

Imports BeldeVel.Core.WinForms
Imports BeldeVel.ReportGeneration
Imports BeldeVel.ProjectFramework.Definitions
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.DAL
Imports BrivoVik.Core.DataProcessing

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class TrackProjectItem : Inherits UserControl : Implements IProjectObject, WinFormsControls.Workbook.IWorksheetControlInternal, INotifyPropertyChanged

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' WithEvents lets methods of this class handle these controls' events through Handles clauses.
    ''' Renaming one of these fields means renaming it in every Handles clause that names it.
    ''' </summary>
    Friend WithEvents lbl_FuelOnlyCutoffTime As Label
    Friend WithEvents tb_FuelOnlyCutoffTime As TextBox
    Friend WithEvents chb_FuelOnlyCutoffTimeEnabled As CheckBox
    Friend WithEvents dgv_ListOfGhostSectors As DevComponents.DotNetBar.Controls.DataGridViewX
    Friend WithEvents btn_AddGhostSector As DevComponents.DotNetBar.ButtonX
    Friend WithEvents cmb_StartTimeLine As DevComponents.DotNetBar.Controls.ComboBoxEx
    Friend WithEvents cmb_EndTimeLine As DevComponents.DotNetBar.Controls.ComboBoxEx
    Friend WithEvents tb_NewGhostSectorName As DevComponents.DotNetBar.Controls.TextBoxX
    Friend WithEvents cmb_ReconstructionSector As DevComponents.DotNetBar.Controls.ComboBoxEx
    Friend WithEvents GroupPanel1 As DevComponents.DotNetBar.Controls.GroupPanel
    Friend WithEvents GroupPanelGhosts As DevComponents.DotNetBar.Controls.GroupPanel
    Friend WithEvents GroupPanelTechnicalPitStops As DevComponents.DotNetBar.Controls.GroupPanel
    Friend WithEvents GroupPanel2 As DevComponents.DotNetBar.Controls.GroupPanel
    Friend WithEvents GroupPanel3 As DevComponents.DotNetBar.Controls.GroupPanel
    Friend WithEvents GroupPanel4 As DevComponents.DotNetBar.Controls.GroupPanel
    Friend WithEvents tb_ClassName As DevComponents.DotNetBar.Controls.TextBoxX
    Friend WithEvents dgv_PitTimeThreshold As DevComponents.DotNetBar.Controls.DataGridViewX
    Friend WithEvents chb_PitstopDetection As CheckBox
    Friend WithEvents tb_YellowLapTimeThreshold As DevComponents.DotNetBar.Controls.TextBoxX
    Friend WithEvents tb_GreenLapTimeThreshold As DevComponents.DotNetBar.Controls.TextBoxX
    Friend WithEvents btn_AddNewPitTimeThreshold As DevComponents.DotNetBar.ButtonX
    ''' <summary>
    ''' Typed as TrackContourSelectionTree rather than a library tree, so events declared on that
    ''' type can be handled here directly.
    ''' </summary>
    Friend WithEvents tre_TrackSelection As TrackContourSelectionTree
    Friend WithEvents NodeConnector1 As DevComponents.AdvTree.NodeConnector
    Friend WithEvents ElementStyle1 As DevComponents.DotNetBar.ElementStyle
    Friend WithEvents grp_StrategyParameters As DevComponents.DotNetBar.Controls.GroupPanel
    Friend WithEvents Panel1 As Panel
    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Friend WithEvents GroupPanel6 As DevComponents.DotNetBar.Controls.GroupPanel
    Friend WithEvents Label2 As Label
    Friend WithEvents tb_ContinuousDrivingTime As TextBox
    Friend WithEvents Label1 As Label
    Friend WithEvents tb_TotalDrivingTime As TextBox
    Friend WithEvents GroupPanel7 As DevComponents.DotNetBar.Controls.GroupPanel
    Friend WithEvents tb_PitLaneDriveThroughTimeLoss As DevComponents.DotNetBar.Controls.TextBoxX
    Friend WithEvents LabelX1 As DevComponents.DotNetBar.LabelX
    Friend WithEvents chb_PitNotAtStartFinish As CheckBox
    Friend WithEvents chb_AllowFirstLapAsBest As CheckBox
    Friend WithEvents chb_UseDefaultMapAverageForExtrapolation As CheckBox
    Friend WithEvents tb_OutLapRatio As DevComponents.DotNetBar.Controls.TextBoxX
    Friend WithEvents LabelX3 As DevComponents.DotNetBar.LabelX
    Friend WithEvents tb_InLapRatio As DevComponents.DotNetBar.Controls.TextBoxX
    Friend WithEvents LabelX2 As DevComponents.DotNetBar.LabelX
    Friend WithEvents tb_PitLaneTime As DevComponents.DotNetBar.Controls.TextBoxX
    Friend WithEvents LabelX4 As DevComponents.DotNetBar.LabelX

    ''' <summary>
    ''' Implements INotifyPropertyChanged. Binding clients listen here, and the name passed in
    ''' PropertyChangedEventArgs must match a public property name for their bindings to refresh.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected myTrackName As String


    Private myPitStopThresholdTimesEnabled As Boolean

    ''' <summary>
    ''' These events can be raised with RaiseEvent only from inside this class, so subscribers can
    ''' listen to them but never trigger them.
    ''' </summary>
    Public Event GhostSectorAdded As GhostSectorAddedEventHandler

    Public Event TrackContourChanged As TrackContourChangedEventHandler

    Public Event TrackContourSelectionChanged As TrackContourSelectionChangedEventHandler

    Public Event TrackOptionsUIMessageBroadcastRequired As EventHandler(Of TrackOptionsUIUpdateMessage)

    Public Event StrategyParametersChanged As EventHandler(Of ManualStrategyParametersChangedEventArgs)

    Public Event CustomGhostsChanged As EventHandler(Of CustomGhostChangedEventArgs)

    Public Event TechnicalPitStopsChanged As EventHandler(Of TechnicalPitStopChangedEventArgs)

    Private myListOfTimeLines As List(Of String)

    ''' <summary>
    ''' These three entry controls are plain fields, not WithEvents. Handles clauses cannot name
    ''' them, so their events can only be wired with AddHandler.
    ''' </summary>
    Private ManualValuesForStrategyPrediction1 As ManualValuesForStrategyPrediction
    Private CustomGhostsEntryForm As CustomGhostsEntryControl
    Private TechnicalPitStopsEntryForm As TechnicalPitStopsEntryControl

    Protected myTrackContourFileName As String

    Private myIsPluginParameter As Boolean

    ''' <summary>
    ''' The Double fields start at 0 and the Boolean fields at False. Code that reads them before
    ''' they are assigned sees those defaults.
    ''' </summary>
    Private myTyreChangePitTimeThreshold As Double
    Private myTyreChangePitTimeThresholdEnabled As Boolean
    Private myMaxTotalDrivingTime As Double
    Private myMaxContinuousDrivingTime As Double
    Private myPitLaneDriveThroughTimeLoss As Double
    Private myPitLaneTime As Double
    Private myPitlaneNotAtStartFinish As Boolean
    Private myAllowFirstLapAsBest As Boolean
    Private myInLapRatio As Double
    Private myOutLapRatio As Double
    Private myUseDefaultMapAverageForExtrapolation As Boolean

    Private _InMemoryId As Guid

    ''' <summary>
    ''' Declared Private but still implements IProjectObject.AddObjectToProject. Subscribers can
    ''' reach it only through an IProjectObject reference, not through this class's own members.
    ''' </summary>
    Private Event AddObjectToProject As EventHandler(Of AddObjectToProjectEventArgs) Implements IProjectObject.AddObjectToProject

    ''' <summary>
    ''' Created with New when the instance is built, so it is never Nothing, unlike
    ''' myListOfTimeLines, which stays Nothing until assigned.
    ''' </summary>
    Private myListOfTrackContourSelectionTrees As New List(Of TrackContourSelectionTree)

    ''' <summary>
    ''' These three events implement IWorksheetControl members. The class only names
    ''' IWorksheetControlInternal in its Implements list, so that interface must carry
    ''' IWorksheetControl for these clauses to compile.
    ''' </summary>
    Public Event RequestCloseWorksheet As RequestCloseWorksheetEventHandler Implements IWorksheetControl.RequestCloseWorksheet

    Public Event WorksheetNameChanged As WorksheetNameChangedEventHandler Implements IWorksheetControl.WorksheetNameChanged

    Public Event AddNewWorksheet As AddNewWorksheetEventHandler Implements IWorksheetControl.AddNewWorksheet

    Private myControlID As Guid

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Try/Finally makes MyBase.Dispose run even if disposing the components container throws.
        Try
            ' Managed components are released only when disposing is True, meaning a call through
            ' Dispose rather than from a finalizer. The Nothing check covers a control whose
            ' container was never created.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' Passing disposing through lets the base UserControl release its own handle and child
            ' controls in the same mode.
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
