' Shows a worksheet of best-sector leaderboards, one child control per sector held in the
' inherited myListOfControls, and feeds them from the UI update messages that
' ProcessUIUpdateMessage receives. Lap, theoretical-lap and rolling-lap values go to the controls
' at positions 0, 1 and 2. Sector, speed-trap and X-best values are routed to controls matched by
' sector type, index or name. Every value is passed with the time mode it belongs to, and the
' TimeMode property, bound to the combo box, tells all controls which mode to display. A
' BSSFilterTree shown in a popup decides which controls are visible, and the last visible one
' carries the single scrollbar that drives the others.
Imports System.ComponentModel.DataAnnotations
Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.Controls
Imports BeldeVel.Core.NETStandard.Extensions
Imports BeldeVel.Core.NETStandard.Helpers
Imports BeldeVel.Core.NETStandard.Logging
Imports BeldeVel.ProjectFramework.Definitions
Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Core.Definitions.ScoreboardSelection
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.Core.Definitions.UIUpdate.Interfaces
Imports BrivoVik.WinFormsControls.Scoreboards

''' <summary>
''' Serves both as a project object, with its state kept in project XML, and as a provider of the
''' JSON best-sector report.
''' </summary>
Public Class BestSectorScoreboard
    Inherits BaseBestSectorScoreboard
    Implements IProjectObject
    Implements IBestSectorScoreboardProvider

    Private ReadOnly logger As ExtendedLogger = NLog.LogManager.GetCurrentClassLogger(GetType(ExtendedLogger))

    ''' <summary>
    ''' Lives for the whole life of this control and is parented to the popup only while the popup
    ''' is open, so its filter state survives between openings and is what SaveToXML writes.
    ''' </summary>
    Private myScoreboardSelectionTree As New BSSFilterTree

    Private myCsvExportController As CsvExportController

    ''' <summary>
    ''' Setting the mode redraws every sector control with it. The combo box is bound to this
    ''' property with OnPropertyChanged, so picking an entry sets it at once; LoadFromXML also sets
    ''' it.
    ''' </summary>
    Public Property TimeMode As WinFormsControls.Scoreboards.eBestSectorScoreboardTimeMode
        Get
            Return Me.myTimeMode
        End Get
        Set(value As WinFormsControls.Scoreboards.eBestSectorScoreboardTimeMode)
            Me.myTimeMode = value
            For Each lCurControl In Me.myListOfControls
                lCurControl.RefreshBestSectorTime(Me.myTimeMode)
            Next
        End Set
    End Property

    ''' <summary>
    ''' Backing field read by every message handler as the mode currently displayed, and written to
    ''' XML as its enum name.
    ''' </summary>
    Private myTimeMode As WinFormsControls.Scoreboards.eBestSectorScoreboardTimeMode

    Public Sub New()
        InitializeComponent()
        ' Goes through the shadowed Name below, so it is also the default name used by CSV export,
        ' the JSON report and the add-to-project event.
        Me.Name = "Best Sector Scoreboard"

        Me.Dock = DockStyle.Fill

        ' The filter tree is moved into the drop-down when it opens and taken out again when it
        ' closes.
        AddHandler btn_ScoreboardSelection.PopupContainerLoad, AddressOf HandlePopupContainerLoad
        AddHandler btn_ScoreboardSelection.PopupContainerUnload, AddressOf HandlePopupContainerUnLoad

        cb_TimeMode.DisplayMember = "Name"
        cb_TimeMode.ComboBoxEx.ValueMember = "Value"
        Dim lList = [Enum].GetValues(GetType(WinFormsControls.Scoreboards.eBestSectorScoreboardTimeMode))

        ' Each enum value becomes one combo item whose Name is read from the value's
        ' DisplayAttribute, so the list follows the enum's order and its display text.
        cb_TimeMode.ComboBoxEx.DataSource = lList.Cast(Of [Enum]).Select(Function(x)
                                                                             Dim lDisplayForEnum = x.GetAttribute(Of DisplayAttribute)
                                                                             Return New SessionClock.ClockModeComboBoxItem With {.Name = lDisplayForEnum.Name, .Value = x}
                                                                         End Function).ToList
        ' Binds the combo's SelectedValue to TimeMode in both directions, so loading a mode from
        ' XML also moves the combo selection.
        cb_TimeMode.ComboBoxEx.DataBindings.Add("SelectedValue", Me, "TimeMode", False, DataSourceUpdateMode.OnPropertyChanged)

        ' Any change of selection in the tree reruns the visibility and scrollbar assignment.
        AddHandler myScoreboardSelectionTree.FilterChanged, AddressOf HandleScoreboardSelectionFilterChanged

        ' Both export callbacks point at ExportToCSV. The name is read through a lambda, so a
        ' later rename is picked up at export time.
        myCsvExportController = New CsvExportController(AddressOf ExportToCSV, AddressOf ExportToCSV, Function() Me.Name)
    End Sub

#Region "Handle Messages"
    ''' <summary>
    ''' The base class handles the message first. Each known type is then routed with refresh
    ''' blocking on, whatever isBulk says, and types not listed here are left to the base alone.
    ''' </summary>
    Protected Overrides Sub ProcessUIUpdateMessage(m As IUIUpdateMessage, Optional isBulk As Boolean = False)
        MyBase.ProcessUIUpdateMessage(m, isBulk)
        If TypeOf m Is BestSectorUIUpdateMessage Then
            HandleBestSectorUIUpdateMessage(m, True)
        ElseIf TypeOf m Is BestSpeedTrapUIUpdateMessage Then
            HandleBestSpeedTrapUIUpdateMessage(m, True)
        ElseIf TypeOf m Is BestLapUIUpdateMessage Then
            HandleBestLapUIUpdateMessage(m, True)
        ElseIf TypeOf m Is BestRollingLapUIUpdateMessage Then
            HandleBestRollingLapUIUpdateMessage(m, True)
        ElseIf TypeOf m Is XBestAverageUIUpdateMessage Then
            HandleBestXUIUpdateMessage(m, True)
        ElseIf TypeOf m Is ResetUIUpdateMessage Then
            HandleResetUIUpdateMessage(m, True)
        End If
    End Sub

    Protected Overrides Sub HandleTrackUIUpdateMessage(aMessage As TrackUIUpdateMessage)
        MyBase.HandleTrackUIUpdateMessage(aMessage)
        ' Order matters: the base processes the track message first, then the tree is rebuilt from
        ' the current control names and visibility is reapplied, so the controls present
        ' afterwards follow the filter.
        BuildScoreboardSelectionTree()
        HandleScoreboardSelectionFilterChanged()
    End Sub

    ''' <summary>
    ''' Forwards with refresh not blocked.
    ''' </summary>
    Private Sub HandleBestSectorUIUpdateMessage(aMessage As BestSectorUIUpdateMessage)
        HandleBestSectorUIUpdateMessage(aMessage, False)
    End Sub

    Private Sub HandleBestSectorUIUpdateMessage(aMessage As BestSectorUIUpdateMessage, aBlockRefresh As Boolean)
        ' Only the car's own bests and above reach the boards (a driver's personal best alone is
        ' not the car's); lower levels are dropped without any update.
        If aMessage.BestType > eBestType.PersonalBestLap Then
            ' A track-sector best also carries a theoretical best lap. Element 3 of that array is
            ' written to the control at position 1 under five modes, provided it is not
            ' Double.MaxValue, is above zero and that control exists.
            If aMessage.SectorType = eSectorTypes.Track Then
                If aMessage.NewTheoreticalBestLap(3) <> Double.MaxValue AndAlso aMessage.NewTheoreticalBestLap(3) > 0 AndAlso Me.myListOfControls.Count > 1 Then
                    myListOfControls(1).HandleNewBestSector(aMessage.CarID, aMessage.NewTheoreticalBestLap(3), aBlockRefresh, WinFormsControls.Scoreboards.eBestSectorScoreboardTimeMode.BestTheo, myTimeMode)
                    myListOfControls(1).HandleNewBestSector(aMessage.CarID, aMessage.NewTheoreticalBestLap(3), aBlockRefresh, WinFormsControls.Scoreboards.eBestSectorScoreboardTimeMode.BestLap, myTimeMode)
                    myListOfControls(1).HandleNewBestSector(aMessage.CarID, aMessage.NewTheoreticalBestLap(3), aBlockRefresh, WinFormsControls.Scoreboards.eBestSectorScoreboardTimeMode.XBest, myTimeMode)
                    myListOfControls(1).HandleNewBestSector(aMessage.CarID, aMessage.NewTheoreticalBestLap(3), aBlockRefresh, WinFormsControls.Scoreboards.eBestSectorScoreboardTimeMode.XPercentBest, myTimeMode)
                    myListOfControls(1).HandleNewBestSector(aMessage.CarID, aMessage.NewTheoreticalBestLap(3), aBlockRefresh, WinFormsControls.Scoreboards.eBestSectorScoreboardTimeMode.BestRolling, myTimeMode)
                End If
            End If
            ' Every control with the same sector type and index (not name) receives the sector
            ' time in the BestTheo slot. Several controls can match.
            For Each lCurControl In Me.myListOfControls
                If lCurControl.SectorType = aMessage.SectorType AndAlso lCurControl.SectorIndex = aMessage.SectorIndex Then
                    lCurControl.HandleNewBestSector(aMessage.CarID, aMessage.SectorTime, aBlockRefresh, WinFormsControls.Scoreboards.eBestSectorScoreboardTimeMode.BestTheo, myTimeMode)
                End If
            Next
        End If
    End Sub

    Private Sub HandleBestSpeedTrapUIUpdateMessage(aMessage As BestSpeedTrapUIUpdateMessage)
        HandleBestSpeedTrapUIUpdateMessage(aMessage, False)
    End Sub

    ''' <summary>
    ''' Speed traps are matched by name among SpeedTrap controls, and the trap speed fills the
    ''' BestTheo slot the same way a sector time does.
    ''' </summary>
    Private Sub HandleBestSpeedTrapUIUpdateMessage(aMessage As BestSpeedTrapUIUpdateMessage, aBlockRefresh As Boolean)
        If aMessage.BestSectorType > eBestType.PersonalBestLap Then
            For Each lCurControl In Me.myListOfControls
                If lCurControl.SectorType = eSectorTypes.SpeedTrap AndAlso lCurControl.SectorName = aMessage.TrapName Then
                    lCurControl.HandleNewBestSector(aMessage.CarID, aMessage.TrapSpeed, aBlockRefresh, WinFormsControls.Scoreboards.eBestSectorScoreboardTimeMode.BestTheo, myTimeMode)
                End If
            Next
        End If
    End Sub

#Region "Handle Lap data"

    ''' <summary>
    ''' Forwards with refresh not blocked.
    ''' </summary>
    Private Sub HandleBestLapUIUpdateMessage(aMessage As BestLapUIUpdateMessage)
        HandleBestLapUIUpdateMessage(aMessage, False)
    End Sub

    Private Sub HandleBestLapUIUpdateMessage(aMessage As BestLapUIUpdateMessage, aBlockRefresh As Boolean)
        ' A new car best lap writes the lap time into the first control under BestLap, BestTheo
        ' and BestRolling. X-best lap values arrive through HandleBestXUIUpdateMessage instead.
        If aMessage.BestType > eBestType.PersonalBestLap Then
            If Me.myListOfControls.Count > 0 Then
                myListOfControls(0).HandleNewBestSector(aMessage.CarID, aMessage.LapTime, aBlockRefresh, WinFormsControls.Scoreboards.eBestSectorScoreboardTimeMode.BestLap, myTimeMode)
                myListOfControls(0).HandleNewBestSector(aMessage.CarID, aMessage.LapTime, aBlockRefresh, WinFormsControls.Scoreboards.eBestSectorScoreboardTimeMode.BestTheo, myTimeMode)
                myListOfControls(0).HandleNewBestSector(aMessage.CarID, aMessage.LapTime, aBlockRefresh, WinFormsControls.Scoreboards.eBestSectorScoreboardTimeMode.BestRolling, myTimeMode)
                ' The splits of that same lap are then filed under BestLap in the matching sector
                ' controls, so in that mode sectors show the best lap's splits. Non-track sectors
                ' are looked up as Pit controls, and both speed sectors and speed traps are looked
                ' up as SpeedTrap controls.
                If aMessage.BestLapBestSectorsInformation IsNot Nothing Then
                    For Each lCurSecTime In aMessage.BestLapBestSectorsInformation.SectorTimesFromBestLap
                        GetBestSectorScoreboardControlForSector(lCurSecTime.SectorName, eSectorTypes.Track).HandleNewBestSector(aMessage.CarID, lCurSecTime.SectorTime, aBlockRefresh, WinFormsControls.Scoreboards.eBestSectorScoreboardTimeMode.BestLap, myTimeMode)
                    Next
                    For Each lCurSecTime In aMessage.BestLapBestSectorsInformation.NonTrackSectorsFromBestLap
                        GetBestSectorScoreboardControlForSector(lCurSecTime.SectorName, eSectorTypes.Pit).HandleNewBestSector(aMessage.CarID, lCurSecTime.SectorTime, aBlockRefresh, WinFormsControls.Scoreboards.eBestSectorScoreboardTimeMode.BestLap, myTimeMode)
                    Next
                    For Each lCurSecTime In aMessage.BestLapBestSectorsInformation.SpeedSectorsFromBestLap
                        GetBestSectorScoreboardControlForSector(lCurSecTime.SectorName, eSectorTypes.SpeedTrap).HandleNewBestSector(aMessage.CarID, lCurSecTime.SectorTime, aBlockRefresh, WinFormsControls.Scoreboards.eBestSectorScoreboardTimeMode.BestLap, myTimeMode)
                    Next
                    For Each lCurSecTime In aMessage.BestLapBestSectorsInformation.SpeedTrapsFromBestLap
                        GetBestSectorScoreboardControlForSector(lCurSecTime.SectorName, eSectorTypes.SpeedTrap).HandleNewBestSector(aMessage.CarID, lCurSecTime.SectorTime, aBlockRefresh, WinFormsControls.Scoreboards.eBestSectorScoreboardTimeMode.BestLap, myTimeMode)
                    Next
                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' Returns the first control whose name and type both match, or Nothing if none does. Names are
    ''' compared exactly here, unlike the case-insensitive matching in the rolling-lap and X-best
    ''' handlers.
    ''' </summary>
    Private Function GetBestSectorScoreboardControlForSector(sectorName As String, sectorType As eSectorTypes) As BestSectorScoreboardControl
        For Each lCurControl In Me.myListOfControls
            If lCurControl.SectorName = sectorName AndAlso lCurControl.SectorType = sectorType Then Return lCurControl
        Next
        Return Nothing
    End Function

#End Region

    ''' <summary>
    ''' Forwards with refresh not blocked.
    ''' </summary>
    Private Sub HandleBestRollingLapUIUpdateMessage(aMessage As BestRollingLapUIUpdateMessage)
        HandleBestRollingLapUIUpdateMessage(aMessage, False)
    End Sub

    Private Sub HandleBestRollingLapUIUpdateMessage(aMessage As BestRollingLapUIUpdateMessage, aBlockRefresh As Boolean)
        ' Rolling laps use a different threshold from the other handlers: only levels above
        ' CarSession pass. The rolling time then goes to the control at position 2 under five
        ' modes, provided that control exists.
        If aMessage.BestLevel > eBestType.CarSession Then
            If Me.myListOfControls.Count > 2 Then
                myListOfControls(2).HandleNewBestSector(aMessage.ItemID, aMessage.BestRollingLapTime, aBlockRefresh, WinFormsControls.Scoreboards.eBestSectorScoreboardTimeMode.BestLap, myTimeMode)
                myListOfControls(2).HandleNewBestSector(aMessage.ItemID, aMessage.BestRollingLapTime, aBlockRefresh, WinFormsControls.Scoreboards.eBestSectorScoreboardTimeMode.BestTheo, myTimeMode)
                myListOfControls(2).HandleNewBestSector(aMessage.ItemID, aMessage.BestRollingLapTime, aBlockRefresh, WinFormsControls.Scoreboards.eBestSectorScoreboardTimeMode.XBest, myTimeMode)
                myListOfControls(2).HandleNewBestSector(aMessage.ItemID, aMessage.BestRollingLapTime, aBlockRefresh, WinFormsControls.Scoreboards.eBestSectorScoreboardTimeMode.XPercentBest, myTimeMode)
                myListOfControls(2).HandleNewBestSector(aMessage.ItemID, aMessage.BestRollingLapTime, aBlockRefresh, WinFormsControls.Scoreboards.eBestSectorScoreboardTimeMode.BestRolling, myTimeMode)
            End If

            ' Each entry of the keyed sector list is compared with every control by lower-cased
            ' name and filed under BestRolling only. With C controls and S entries this makes C ×
            ' S comparisons, and a name shared by several controls updates all of them.
            If aMessage.ListOfSectorTimes IsNot Nothing Then
                For Each lCurControl In Me.myListOfControls
                    For Each lCurSector In aMessage.ListOfSectorTimes
                        If lCurSector.Key.ToLower = lCurControl.SectorName.ToLower Then lCurControl.HandleNewBestSector(aMessage.ItemID, lCurSector.Value, aBlockRefresh, WinFormsControls.Scoreboards.eBestSectorScoreboardTimeMode.BestRolling, myTimeMode)
                    Next
                Next
            End If

        End If
    End Sub

    ''' <summary>
    ''' Forwards with refresh not blocked.
    ''' </summary>
    Private Sub HandleBestXUIUpdateMessage(aMessage As XBestAverageUIUpdateMessage)
        HandleBestXUIUpdateMessage(aMessage, False)
    End Sub

    ''' <summary>
    ''' Tears down the sector controls from last to first: each one is taken off the form, removed
    ''' from the list and disposed, so the list ends empty. Controls.Clear then removes any children
    ''' still left on the form.
    ''' </summary>
    Private Sub HandleResetUIUpdateMessage(aMessage As ResetUIUpdateMessage, aBlockRefresh As Boolean)
        While Me.myListOfControls.Count > 0
            Me.Controls.Remove(myListOfControls(myListOfControls.Count - 1))
            Dim lCtrl As BestSectorScoreboardControl = myListOfControls(myListOfControls.Count - 1)
            Me.myListOfControls.RemoveAt(myListOfControls.Count - 1)
            lCtrl.Dispose()
        End While
        Me.Controls.Clear()
    End Sub

    ''' <summary>
    ''' Only car-level averages of laps, sectors, speed traps or speed-trap deltas are used. A lap
    ''' average is routed to the control named Lap Time, and the others go by sector name, both
    ''' compared case-insensitively.
    ''' </summary>
    Private Sub HandleBestXUIUpdateMessage(aMessage As XBestAverageUIUpdateMessage, aBlockRefresh As Boolean)
        If aMessage.CompetitorLevel = eCompetitorLevel.Car Then
            If aMessage.ValueType = XBestAverageUIUpdateMessage.ValueTypeEnum.Lap OrElse aMessage.ValueType = XBestAverageUIUpdateMessage.ValueTypeEnum.Sector OrElse aMessage.ValueType = XBestAverageUIUpdateMessage.ValueTypeEnum.SpeedTrap OrElse aMessage.ValueType = XBestAverageUIUpdateMessage.ValueTypeEnum.SpeedTrapDelta Then
                For Each lCurControl In Me.myListOfControls
                    Dim lSectorName As String = aMessage.SectorName
                    If aMessage.ValueType = XBestAverageUIUpdateMessage.ValueTypeEnum.Lap Then
                        lSectorName = "Lap Time"
                    End If
                    If lCurControl.SectorName.ToLower = lSectorName.ToLower Then
                        ' XBest results fill the XBest slot and GeometricMean results fill the
                        ' XPercentBest slot; other calculation types are ignored. For example, a
                        ' Sector message named S2 with GeometricMean updates the control named s2
                        ' or S2 in XPercentBest mode.
                        If aMessage.CalculationType = XBestAverageUIUpdateMessage.CalculationTypeEnum.XBest Then
                            lCurControl.HandleNewBestSector(aMessage.ItemID, aMessage.AverageValue, aBlockRefresh, WinFormsControls.Scoreboards.eBestSectorScoreboardTimeMode.XBest, myTimeMode)
                        ElseIf aMessage.CalculationType = XBestAverageUIUpdateMessage.CalculationTypeEnum.GeometricMean Then
                            lCurControl.HandleNewBestSector(aMessage.ItemID, aMessage.AverageValue, aBlockRefresh, WinFormsControls.Scoreboards.eBestSectorScoreboardTimeMode.XPercentBest, myTimeMode)
                        End If
                    End If
                Next
            End If
        End If
    End Sub

#End Region

    Public Overrides Function GetRibbonBar() As RibbonBar() Implements IProjectObject.GetRibbonBar
        ' Returned in this order for the host to show: the options bar first, then the CSV
        ' controller's bar.
        Return New RibbonBar() {rbn_Options, myCsvExportController.rbn_1}
    End Function

    ''' <summary>
    ''' Reads child elements by name after the base has read its own state, and skips unknown names.
    ''' For the filter, the steps run in order: load the filter, refresh the tree nodes from it,
    ''' then reapply visibility.
    ''' </summary>
    Public Overrides Sub LoadFromXML(parentXMLElement As Xml.XmlElement) Implements IProjectObject.LoadFromXML
        MyBase.LoadFromXML(parentXMLElement)
        For Each lCurNode As Xml.XmlElement In parentXMLElement.ChildNodes
            Select Case lCurNode.Name
                Case "ScoreboardSelectionFilter"
                    If myScoreboardSelectionTree Is Nothing = False Then
                        Me.myScoreboardSelectionTree.FilterObject.LoadXML(lCurNode)
                        Me.myScoreboardSelectionTree.UpdateTreeNodes()
                        HandleScoreboardSelectionFilterChanged()
                    End If

                Case "TimeMode"
                    Dim lFinalData As WinFormsControls.Scoreboards.eBestSectorScoreboardTimeMode = WinFormsControls.Scoreboards.eBestSectorScoreboardTimeMode.BestTheo
                    ' Enum.TryParse accepts the names SaveToXML writes and also numeric text.
                    ' Anything unparseable falls back to BestTheo, and in both cases the setter
                    ' redraws every control.
                    If [Enum].TryParse(lCurNode.InnerText, lFinalData) Then
                        TimeMode = lFinalData
                    Else
                        TimeMode = WinFormsControls.Scoreboards.eBestSectorScoreboardTimeMode.BestTheo
                    End If
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Shadows the inherited Name so that the IProjectObject name, the JSON report, CSV naming and
    ''' the add-to-project event all read the same value.
    ''' </summary>
    Public Shadows Property Name As String
        Get
            Return MyBase.Name
        End Get
        Set(value As String)
            MyBase.Name = value
        End Set
    End Property

    ''' <summary>
    ''' Writes the time mode as its enum name and the filter inside a ScoreboardSelectionFilter
    ''' element, the two names LoadFromXML looks for.
    ''' </summary>
    Public Overrides Sub SaveToXML(parentXMLElement As Xml.XmlElement) Implements IProjectObject.SaveToXML
        MyBase.SaveToXML(parentXMLElement)
        XMLHelperFunctions.WriteToXML("TimeMode", Me.myTimeMode.ToString, parentXMLElement)

        If Me.myScoreboardSelectionTree Is Nothing = False Then
            Dim lSSelectionFilterElement As Xml.XmlElement = parentXMLElement.OwnerDocument.CreateElement("ScoreboardSelectionFilter")
            Me.myScoreboardSelectionTree.FilterObject.SaveXML(lSSelectionFilterElement)
            parentXMLElement.AppendChild(lSSelectionFilterElement)
        End If

    End Sub

    Public Event AddObjectToProject As EventHandler(Of AddObjectToProjectEventArgs) Implements IProjectObject.AddObjectToProject

    Private _InMemoryId As Guid

    Public Property InMemoryID As Guid Implements IProjectObject.InMemoryID
        Get
            Return _InMemoryId
        End Get
        Set(value As Guid)
            _InMemoryId = value
        End Set
    End Property

    ''' <summary>
    ''' Load reports False without reading anything, and Save writes nothing. State is kept through
    ''' the XML methods instead.
    ''' </summary>
    Public Function Load(filePath As String) As Boolean Implements IProjectObject.Load
        Return False
    End Function

    Public Sub Save(filePath As String) Implements IProjectObject.Save
    End Sub

    ''' <summary>
    ''' Always reports True, and assigned values are ignored.
    ''' </summary>
    Public Property UpdatedSinceOpen As Boolean Implements IProjectObject.UpdatedSinceOpen
        Get
            Return True
        End Get
        Set(value As Boolean)
        End Set
    End Property


    ''' <summary>
    ''' Returns Nothing when there are no controls or when no visible control yields a table. One
    ''' random ID is made per call and given to every table and to the result. Car colours and
    ''' highlighted cars are taken from the first control even if that control is hidden.
    ''' </summary>
    Public Function GetJSONBestSectorScoreboard() As JSONBestSectorScoreboard Implements IBestSectorScoreboardProvider.GetJSONBestSectorScoreboard
        If Me.myListOfControls.Count < 1 Then Return Nothing
        Dim lTimeModeID As String = Core.Globals.GetRandomID
        Dim lCarColourDictionary As Dictionary(Of String, String) = myListOfControls(0).GetCarColourDictionaryForReport
        Dim lHighlightedCars As List(Of String) = myListOfControls(0).GetHighlightedCars()
        Dim lListOfScoreboardTypeIDPairs As New List(Of JSONBestSectorScoreboardTable)
        For Each lCurType In myListOfControls
            If lCurType.IsVisible Then
                Dim lSBT = lCurType.GetBestSectorScoreboardTable(lTimeModeID)
                If lSBT Is Nothing = False Then
                    lListOfScoreboardTypeIDPairs.Add(lSBT)
                End If
            End If
        Next
        If lListOfScoreboardTypeIDPairs.Count < 1 Then Return Nothing
        Return New JSONBestSectorScoreboard(Me.Name, lTimeModeID, lCarColourDictionary, lHighlightedCars, lListOfScoreboardTypeIDPairs)
    End Function

    ''' <summary>
    ''' Adds the shared tree to the popup at a fixed 200 by 300 pixels each time the popup opens.
    ''' The client size is set last so it matches the tree.
    ''' </summary>
    Public Sub HandlePopupContainerLoad(sender As Object, e As EventArgs)
        Dim lPopUp = CType(sender, ButtonItem).PopupContainerControl
        lPopUp.Controls.Add(myScoreboardSelectionTree)
        myScoreboardSelectionTree.Location = lPopUp.ClientRectangle.Location
        myScoreboardSelectionTree.Size = New Size(200, 300)
        lPopUp.Size = New Size(200, 300)
        lPopUp.ClientSize = myScoreboardSelectionTree.Size
    End Sub

    ''' <summary>
    ''' Controls.Clear detaches the tree without disposing it, so the next load can add the same
    ''' instance back.
    ''' </summary>
    Public Sub HandlePopupContainerUnLoad(sender As Object, e As EventArgs)
        Dim lPopUp = CType(sender, ButtonItem).PopupContainerControl
        lPopUp.Controls.Clear()
    End Sub

    ''' <summary>
    ''' Node names follow the order of the controls, and duplicate sector names are passed on as
    ''' they are.
    ''' </summary>
    Public Sub BuildScoreboardSelectionTree()
        Dim lNames As New List(Of String)
        For Each lCurControl In Me.myListOfControls
            lNames.Add(lCurControl.SectorName)
        Next
        Me.myScoreboardSelectionTree.UpdateNodes(lNames)
    End Sub

    ''' <summary>
    ''' Every control first loses its scrollbar and scroll handler and takes its visibility from the
    ''' filter by sector name. RemoveHandler on a handler that is not attached does nothing, so this
    ''' reset can run any number of times.
    ''' </summary>
    Private Sub HandleScoreboardSelectionFilterChanged()
        For Each lCurControl In myListOfControls
            lCurControl.ScrollBars = ScrollBars.None
            RemoveHandler lCurControl.Scroll, AddressOf HandleSingleScrollbar
            If myScoreboardSelectionTree.FilterObject.IsObjectSelected(lCurControl.SectorName) Then
                lCurControl.IsVisible = True
            Else
                lCurControl.IsVisible = False
            End If
        Next
        ' The backward scan gives only the last visible control a vertical scrollbar and scroll
        ' handler. For four controls with only 0 and 2 visible, control 2 gets it; if none is
        ' visible, no control gets one.
        For index = myListOfControls.Count - 1 To 0 Step -1
            Dim lCurControl As BestSectorScoreboardControl = myListOfControls(index)
            If lCurControl.IsVisible Then
                lCurControl.ScrollBars = ScrollBars.Vertical
                AddHandler lCurControl.Scroll, AddressOf HandleSingleScrollbar
                Exit For
            End If
        Next
        ' Layout is recalculated because visibility may have changed.
        HandleResizeRequired(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Copies the scrolled control's first displayed row to every other control, hidden ones
    ''' included, so all tables move together under the one scrollbar.
    ''' </summary>
    Private Sub HandleSingleScrollbar(sender As Object, e As ScrollEventArgs)
        With CType(sender, BestSectorScoreboardControl)
            For Each lCurControl In myListOfControls.Where(Function(x) x Is sender = False)
                lCurControl.FirstDisplayedScrollingRowIndex = .FirstDisplayedScrollingRowIndex
            Next
        End With
    End Sub

    ''' <summary>
    ''' The base closes first, then the options ribbon bar is disposed. True is returned whatever
    ''' the base returned.
    ''' </summary>
    Public Overrides Function CloseWorksheet() As Boolean Implements IProjectObject.CloseWorksheet
        MyBase.CloseWorksheet()
        Me.rbn_Options.Dispose()
        Return True
    End Function

    Public ReadOnly Property KeepOpen As Boolean Implements IProjectObject.KeepOpen
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' The interface name maps onto the shadowed Name, so renaming through either path changes the
    ''' same value.
    ''' </summary>
    Private Property ProjectObjectName As String Implements IProjectObject.Name
        Get
            Return Name
        End Get
        Set(value As String)
            Name = value
        End Set
    End Property

    Public Event ObjectNameChanged As ObjectNameChangedEventHandler Implements IProjectObject.ObjectNameChanged
    Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' MemberwiseClone is shallow: the copy shares the control list, the filter tree and the CSV
    ''' controller with this instance.
    ''' </summary>
    Private Function ProjectObjectClone() As IProjectObject Implements IProjectObject.Clone
        Return DirectCast(MemberwiseClone(), IProjectObject)
    End Function

    ''' <summary>
    ''' This member and the IProjectObject members below it pass straight through to the base class.
    ''' </summary>
    Private Function ProjectObjectGetWorksheetProjectControl() As IProjectObject Implements IProjectObject.GetWorksheetProjectControl
        Return MyBase.GetWorksheetProjectControl()
    End Function

    Private Property ProjectObjectIsAddedToProject As Boolean Implements IProjectObject.IsAddedToProject
        Get
            Return MyBase.IsAddedToProject
        End Get
        Set(value As Boolean)
            MyBase.IsAddedToProject = value
        End Set
    End Property

    Private Property ProjectObjectWorksheetName As String Implements IProjectObject.WorksheetName
        Get
            Return MyBase.WorksheetName
        End Get
        Set(value As String)
            MyBase.WorksheetName = value
        End Set
    End Property

    Private ReadOnly Property ProjectObjectCanBeSavedInLayout As Boolean Implements IProjectObject.CanBeSavedInLayout
        Get
            Return MyBase.CanBeSavedInLayout
        End Get
    End Property

    Private ReadOnly Property ProjectObjectRenameAllowed As Boolean Implements IProjectObject.RenameAllowed
        Get
            Return MyBase.RenameAllowed
        End Get
    End Property

    Private ReadOnly Property ProjectObjectWorksheetIcon As Icon Implements IProjectObject.WorksheetIcon
        Get
            Return MyBase.WorksheetIcon
        End Get
    End Property

    ''' <summary>
    ''' Announces this object to the project under its current Name.
    ''' </summary>
    Public Sub RaiseAddObjectToProjectEvent() Implements IProjectObject.RaiseAddObjectToProjectEvent
        RaiseEvent AddObjectToProject(Me, New AddObjectToProjectEventArgs(Me, Me.Name))
    End Sub

End Class
