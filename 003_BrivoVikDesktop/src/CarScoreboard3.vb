' Hosts five tabbed grids for a single car: all laps, best laps, pit stops, stints and drivers. UI
' update messages enter through the public ReceiveUIUpdateMessage and are filtered against the car
' ID. They are then routed either to the laps and bests scoreboard objects or into the pit stop,
' stint and driver binding lists held here. One driver report-name dictionary is shared with both
' scoreboard objects, so a rename reaches every grid. Two outgoing message lists are handed to the
' laps scoreboard at construction and drained by the broadcast methods, while appearance options
' from a view model are fanned out to all five grids and layout round-trips through XML.
Imports System.ComponentModel
Imports System.IO
Imports System.Xml
Imports DevComponents
Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.Controls
Imports DevComponents.DotNetBar.SuperGrid
Imports BeldeVel.Core.Helpers
Imports BeldeVel.Core.NETStandard.Helpers
Imports BeldeVel.Core.NETStandard.Logging
Imports BeldeVel.Core.WinForms.Helpers
Imports BeldeVel.ProjectFramework.Definitions
Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Core.Definitions.UIUpdate
Imports BrivoVik.Core.Definitions.UIUpdate.Database
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.Core.Definitions.UIUpdate.Interfaces
Imports BrivoVik.Core.Definitions.UIUpdate.Structures
Imports BrivoVik.Desktop.Definitions
Imports BrivoVik.Desktop.Definitions.PlugInFramework
Imports BrivoVik.Desktop.Definitions.Worksheet
Imports BrivoVik.WinFormsControls
Imports BrivoVik.WinFormsControls.Scoreboards
Imports BrivoVik.WinFormsControls.Workbook
Imports NLog

Public Class CarScoreboard3
    Implements IUIUpdateControl
    Implements IWorksheetControlInternal
    Implements IReportJsonTableProvider
    Implements IConfigurableScoreboardAppearance

#Region "Declarations"

    Private ReadOnly logger As ExtendedLogger = LogManager.GetCurrentClassLogger(GetType(ExtendedLogger))

    Public PropertyTrackDefinition As TrackDefinition

    ''' <summary>
    ''' Generated once per instance. It is given to the laps scoreboard and returned as ControlID,
    ''' which GetDatabaseRequests stamps on every request it builds.
    ''' </summary>
    Private myID As Guid = Guid.NewGuid

    ''' <summary>
    ''' Every car filter in this class compares a message's ItemID or CarID with this value. While
    ''' it is empty, GetDatabaseRequests returns Nothing.
    ''' </summary>
    Private myCarID As String = ""

    ''' <summary>
    ''' Color.Empty means no car colour is known yet. In that state the tabs keep their designer
    ''' colours and SaveToXML writes no CarColour element.
    ''' </summary>
    Private myCarColour As System.Drawing.Color = Drawing.Color.Empty
    ''' <summary>
    ''' Learned only from this car's CarUIUpdateMessage. It is compared with the CategoryID of other
    ''' cars' bests to flag same-category bests, and it stays empty until such a message arrives.
    ''' </summary>
    Private myCategoryID As String = ""
    ''' <summary>
    ''' Starts at 0, so the first track message with a non-zero sector count always counts as a
    ''' change and triggers the laps and bests reset.
    ''' </summary>
    Private myNumberOfSectors As Integer = 0

    ''' <summary>
    ''' Maps driver ID to report name. The same instance is passed to both scoreboard constructors.
    ''' GetDriverReportNameFromID falls back to the ID itself when there is no entry.
    ''' </summary>
    Private myDriverReportNameDictionary As New Dictionary(Of String, String)

    ''' <summary>
    ''' Both lists are given to the laps scoreboard in Initialize. This class itself only copies and
    ''' clears them, in BroadcastUIUpdateMessages and GetDatabaseMessages.
    ''' </summary>
    Private myListOfUIUpdateMessagesForBroadcast As New List(Of IUIUpdateMessage)
    Private myListOfDbMessagesForBroadcast As New List(Of IUIDbMessage)

    Private myLapScoreboard As LapsScoreboardControl
    Private myBestsScoreboard As BestsScoreboardControl

    ''' <summary>
    ''' Field initializers run before the constructor body, so each list and the grid bound to it
    ''' exist before Initialize places the grids in their panels. The string passed to each list
    ''' names the row property used as its key.
    ''' </summary>
    Private myListOfPitstops As New AdvBindingList(Of PitStopScoreboardDataContainer)("PitStopIndex")
    Private myPitstopDGV As New ScoreboardDGVInternal(Of PitStopScoreboardDataContainer)(myListOfPitstops, "", Nothing, True, False, True)

    Private myListOfDrivers As New AdvBindingList(Of DriverScoreboardDataContainer)("DriverName")
    Private myDriverDGV As New ScoreboardDGVInternal(Of DriverScoreboardDataContainer)(myListOfDrivers, "", Nothing, True, False, True)

    Private myListOfStints As New AdvBindingList(Of StintScoreboardDataContainer)("StintNumber")
    Private myStintDGV As New StintScoreboardDGV(myListOfStints, "", Nothing, True, False, True)

    ''' <summary>
    ''' Built in Initialize around a lambda that returns the column options of whichever tab is
    ''' currently selected.
    ''' </summary>
    Private myScoreboardAppearanceViewModel As ScoreboardAppearanceViewModel

    Public Event RequestCloseWorksheet As RequestCloseWorksheetEventHandler Implements IWorksheetControl.RequestCloseWorksheet
    Public Event WorksheetNameChanged As WorksheetNameChangedEventHandler Implements IWorksheetControl.WorksheetNameChanged
    Public Event AddNewWorksheet As AddNewWorksheetEventHandler Implements IWorksheetControl.AddNewWorksheet

    Private myCsvExportController As CsvExportController

#End Region

#Region "Properties"

    ''' <summary>
    ''' Acts only on a real change. It pushes the new ID to the laps scoreboard, raises
    ''' WorksheetNameChanged with the ID as the name, and sets ReinitializationFlag. It is bound to
    ''' tb_CarNumber with OnValidation, so typing only takes effect once the text box validates.
    ''' </summary>
    Public Property CarID() As String
        Set(ByVal value As String)

            If myCarID <> value Then
                myCarID = value
                myLapScoreboard.CarID = myCarID
                RaiseEvent WorksheetNameChanged(Me, myCarID)
                ReinitializationFlag = True
            End If

        End Set
        Get
            Return myCarID
        End Get
    End Property

    ''' <summary>
    ''' Holds no state of its own: it reads and writes the laps scoreboard's flag. It is bound to
    ''' chb_ShowFutureLaps with OnPropertyChanged, so each click applies at once.
    ''' </summary>
    Public Property ShowFutureLaps() As Boolean
        Get
            Return myLapScoreboard.ShowFutureLaps
        End Get
        Set(ByVal Value As Boolean)
            myLapScoreboard.ShowFutureLaps = Value
        End Set
    End Property

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Leaves the car ID empty. The ID can be supplied later through CarID or LoadFromXML.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        InitializeComponent()
        Initialize()
    End Sub

    ''' <summary>
    ''' Sets the car ID before Initialize, so the laps scoreboard built there starts with this car.
    ''' </summary>
    Public Sub New(ByVal aCarID As String)

        MyBase.New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        myCarID = aCarID
        myCarColour = Drawing.Color.Empty
        ' Must follow InitializeComponent, because Initialize adds the grids to designer panels
        ' and reads SuperTabControl1.
        Initialize()

    End Sub

#End Region

#Region "Initialize"

    ''' <summary>
    ''' Order matters here. The scoreboards are built first, sharing the message lists and name
    ''' dictionary. The grids are then docked into panels and their binding sources reset, the tabs
    ''' coloured, and the view model created with every handler attached before PushOptions runs, so
    ''' any events it raises already reach the grids. The data bindings are added last, once CarID
    ''' and ShowFutureLaps have a laps scoreboard to read from.
    ''' </summary>
    Private Sub Initialize()
        Me.Dock = DockStyle.Fill

        myLapScoreboard = New LapsScoreboardControl(myID, myListOfUIUpdateMessagesForBroadcast, myListOfDbMessagesForBroadcast, myDriverReportNameDictionary)
        myBestsScoreboard = New BestsScoreboardControl(myDriverReportNameDictionary)

        myLapScoreboard.CarID = myCarID

        pan_AllLaps.Controls.Add(myLapScoreboard.ScoreboardDGV)
        pan_BestLaps.Controls.Add(myBestsScoreboard.ScoreboardDGV)
        pan_PitStops.Controls.Add(myPitstopDGV)
        ' Each grid's binding source is reset only after the grid has been added to its panel.
        myPitstopDGV.ResetBS()
        pan_Drivers.Controls.Add(myDriverDGV)
        myDriverDGV.ResetBS()
        pan_Stints.Controls.Add(myStintDGV)
        myStintDGV.ResetBS()
        SuperTabControl1.SelectedTabIndex = 0

        InitializeTabColours()

        ' Chooses the grid by the selected tab's caption, so these strings must match the tab
        ' texts exactly. Any other caption yields Nothing.
        myScoreboardAppearanceViewModel = New ScoreboardAppearanceViewModel(
            Function()
                Dim columnOptionsFormParameters As ColumnOptionsFormParameters
                Select Case SuperTabControl1.SelectedTab.Text
                    Case "All Laps"
                        columnOptionsFormParameters = myLapScoreboard.ScoreboardDGV.GetColumnOptionsFormParameters()
                    Case "Best Laps"
                        columnOptionsFormParameters = myBestsScoreboard.ScoreboardDGV.GetColumnOptionsFormParameters()
                    Case "Pit Stops"
                        columnOptionsFormParameters = myPitstopDGV.GetColumnOptionsFormParameters()
                    Case "Stints"
                        columnOptionsFormParameters = myStintDGV.GetColumnOptionsFormParameters()
                    Case "Drivers"
                        columnOptionsFormParameters = myDriverDGV.GetColumnOptionsFormParameters()
                    Case Else
                        columnOptionsFormParameters = Nothing
                End Select
                Return columnOptionsFormParameters
            End Function
        )
        ' Only the laps grid reacts to the track-status colouring option (see
        ' HandleColorWithTrackStatusChanged). The two highlight options have no handler wired
        ' below and are hidden.
        With myScoreboardAppearanceViewModel
            .HighlightAllRowsVisible = False
            .UnhighlightAllRowsVisible = False
            .ColorWithTrackStatusVisible = True
        End With

        AddHandler myScoreboardAppearanceViewModel.ChangeBlackBackground, AddressOf UpdateBlackBackground
        AddHandler myScoreboardAppearanceViewModel.ChangeLaptimeInSeconds, AddressOf UpdateLapTimeInSeconds
        AddHandler myScoreboardAppearanceViewModel.ScoreboardAppearanceOptionsChanged, AddressOf HandleScoreboardAppearanceOptionsChanged
        AddHandler myScoreboardAppearanceViewModel.AutosizeColumnsToggleChanged, AddressOf UpdateAutosizeColumns
        AddHandler myScoreboardAppearanceViewModel.ShowHeaderRowChanged, AddressOf HandleShowHeaderRowChanged
        AddHandler myScoreboardAppearanceViewModel.ShowRowNumberChanged, AddressOf HandleShowRowNumberChanged
        AddHandler myScoreboardAppearanceViewModel.AutosizeColumns, AddressOf AutosizeColumns
        AddHandler myScoreboardAppearanceViewModel.AutosizeRows, AddressOf AutosizeRows
        AddHandler myScoreboardAppearanceViewModel.CopyToClipboard, AddressOf HandleCopyToClipboard
        AddHandler myScoreboardAppearanceViewModel.ChangeDGVFont, AddressOf HandleChangeFont
        AddHandler myScoreboardAppearanceViewModel.UpdateScoreboardColumns, AddressOf HandleUpdateScoreboardColumns
        AddHandler myScoreboardAppearanceViewModel.ColorWithTrackStatusChanged, AddressOf HandleColorWithTrackStatusChanged

        ' Runs after every AddHandler above, so the grids receive the view model's current
        ' settings.
        myScoreboardAppearanceViewModel.PushOptions()

        ' Both export callbacks go to SaveCSV, which writes all five grids. The base file name
        ' comes from WorksheetName, which is the car ID.
        myCsvExportController = New CsvExportController(
            AddressOf SaveCSV,
            AddressOf SaveCSV,
            Function() WorksheetName
            )

        myCsvExportController.CheckFile = False

        ' The third argument turns formatting on for the text box but off for the check box. The
        ' second binding uses the checkbox's CheckedBindable property.
        tb_CarNumber.DataBindings.Add("Text", Me, "CarID", True, DataSourceUpdateMode.OnValidation)
        chb_ShowFutureLaps.DataBindings.Add("CheckedBindable", Me, "ShowFutureLaps", False, DataSourceUpdateMode.OnPropertyChanged)
    End Sub

    ''' <summary>
    ''' Copies the view model's LaptimeInSpeed flag into all five grids. The laps and bests grids
    ''' are reached through their scoreboard objects.
    ''' </summary>
    Private Sub HandleScoreboardAppearanceOptionsChanged(sender As Object, e As EventArgs)
        myBestsScoreboard.ScoreboardDGV.IsInSpeed = myScoreboardAppearanceViewModel.LaptimeInSpeed
        myDriverDGV.IsInSpeed = myScoreboardAppearanceViewModel.LaptimeInSpeed
        myPitstopDGV.IsInSpeed = myScoreboardAppearanceViewModel.LaptimeInSpeed
        myLapScoreboard.ScoreboardDGV.IsInSpeed = myScoreboardAppearanceViewModel.LaptimeInSpeed
        myStintDGV.IsInSpeed = myScoreboardAppearanceViewModel.LaptimeInSpeed
    End Sub

    ''' <summary>
    ''' Applies header visibility to all five grids together, so the tabs stay consistent.
    ''' </summary>
    Private Sub HandleShowHeaderRowChanged(showHeaderRow As Boolean)
        myBestsScoreboard.ScoreboardDGV.ColumnHeadersVisible = showHeaderRow
        myDriverDGV.ColumnHeadersVisible = showHeaderRow
        myPitstopDGV.ColumnHeadersVisible = showHeaderRow
        myLapScoreboard.ScoreboardDGV.ColumnHeadersVisible = showHeaderRow
        myStintDGV.ColumnHeadersVisible = showHeaderRow
    End Sub

    ''' <summary>
    ''' Applies row-number visibility to all five grids together.
    ''' </summary>
    Private Sub HandleShowRowNumberChanged(showRowNumber As Boolean)
        myBestsScoreboard.ScoreboardDGV.ShowRowNumbers = showRowNumber
        myDriverDGV.ShowRowNumbers = showRowNumber
        myPitstopDGV.ShowRowNumbers = showRowNumber
        myLapScoreboard.ScoreboardDGV.ShowRowNumbers = showRowNumber
        myStintDGV.ShowRowNumbers = showRowNumber
    End Sub

    ''' <summary>
    ''' Does nothing while the colour is Color.Empty, so receiving an empty colour later leaves
    ''' whatever borders were last applied.
    ''' </summary>
    Private Sub InitializeTabColours()
        If myCarColour <> Drawing.Color.Empty Then
            SetTabColour(SuperTabItem1, myCarColour)
            SetTabColour(SuperTabItem2, myCarColour)
            SetTabColour(SuperTabItem3, myCarColour)
            SetTabColour(SuperTabItem4, myCarColour)
            SetTabColour(SuperTabItem5, myCarColour)
        End If
    End Sub

    ''' <summary>
    ''' Writes the car colour to the inner and outer borders for the normal, selected, mouse-over
    ''' and selected-mouse-over states of one tab.
    ''' </summary>
    Private Sub SetTabColour(tab As SuperTabItem, colour As Color)
        tab.TabColor.Default.Normal.InnerBorder = myCarColour
        tab.TabColor.Default.Normal.OuterBorder = myCarColour
        tab.TabColor.Default.Selected.InnerBorder = myCarColour
        tab.TabColor.Default.Selected.OuterBorder = myCarColour
        tab.TabColor.Default.MouseOver.InnerBorder = myCarColour
        tab.TabColor.Default.MouseOver.OuterBorder = myCarColour
        tab.TabColor.Default.SelectedMouseOver.InnerBorder = myCarColour
        tab.TabColor.Default.SelectedMouseOver.OuterBorder = myCarColour
    End Sub

    ''' <summary>
    ''' Laps and bests change font through their scoreboard objects; the other three grids change it
    ''' directly.
    ''' </summary>
    Private Sub HandleChangeFont(aFont As Font)
        myLapScoreboard.UpdateScoreboardFont(aFont)
        myBestsScoreboard.UpdateScoreboardFont(aFont)
        myPitstopDGV.UpdateScoreboardFont(aFont)
        myDriverDGV.UpdateScoreboardFont(aFont)
        myStintDGV.UpdateScoreboardFont(aFont)
    End Sub

    ''' <summary>
    ''' Example: for driver ID "D7" with no dictionary entry, the result is "D7"; once a
    ''' DriverOptions message maps it, the report name is returned instead.
    ''' </summary>
    Private Function GetDriverReportNameFromID(aDriverID As String) As String
        Return If(myDriverReportNameDictionary.ContainsKey(aDriverID),
               myDriverReportNameDictionary(aDriverID),
               aDriverID)
    End Function

    ''' <summary>
    ''' Uses the same caption matching as the view model lambda, so column options edited for one
    ''' tab apply only to that tab's grid.
    ''' </summary>
    Private Sub HandleUpdateScoreboardColumns(sender As Object, e As UpdateScoreboardColumnsEventArgs)
        Select Case SuperTabControl1.SelectedTab.Text
            Case "All Laps"
                myLapScoreboard.ScoreboardDGV.UpdateColumnOptions(e.ColumnOptionsFormParameters)
            Case "Best Laps"
                myBestsScoreboard.ScoreboardDGV.UpdateColumnOptions(e.ColumnOptionsFormParameters)
            Case "Pit Stops"
                myPitstopDGV.UpdateColumnOptions(e.ColumnOptionsFormParameters)
            Case "Stints"
                myStintDGV.UpdateColumnOptions(e.ColumnOptionsFormParameters)
            Case "Drivers"
                myDriverDGV.UpdateColumnOptions(e.ColumnOptionsFormParameters)
            Case Else
                ' No scoreboard to update
        End Select
    End Sub

    ''' <summary>
    ''' Removes every trailing copy of the extension, then writes one file per grid with a suffix.
    ''' Example: "Car7.csv.csv" becomes base "Car7", and the first file is "Car7 - All Laps.csv"
    ''' before IncrementFileName. The DirectCasts throw InvalidCastException if the laps or bests
    ''' grid is not of the named type.
    ''' </summary>
    Private Sub SaveCSV(aFilePath As String)
        Dim extension = Path.GetExtension(aFilePath)
        While aFilePath.EndsWith(extension)
            aFilePath = aFilePath.Substring(0, aFilePath.Length - extension.Length)
        End While
        Dim newFilePath = aFilePath & " - All Laps" & extension
        newFilePath = FileHelperFunctionsWinForms.IncrementFileName(newFilePath)
        DirectCast(myLapScoreboard.ScoreboardDGV, CarScoreboardDGV).ExportScoreboardToCsv(newFilePath)

        newFilePath = aFilePath & " - Best Laps" & extension
        newFilePath = FileHelperFunctionsWinForms.IncrementFileName(newFilePath)
        DirectCast(myBestsScoreboard.ScoreboardDGV, ScoreboardDGVInternal(Of BestLapsScoreboardDataContainer)).ExportScoreboardToCsv(newFilePath)

        newFilePath = aFilePath & " - Pit Stops" & extension
        newFilePath = FileHelperFunctionsWinForms.IncrementFileName(newFilePath)
        myPitstopDGV.ExportScoreboardToCsv(newFilePath)

        newFilePath = aFilePath & " - Stints" & extension
        newFilePath = FileHelperFunctionsWinForms.IncrementFileName(newFilePath)
        myStintDGV.ExportScoreboardToCsv(newFilePath)

        newFilePath = aFilePath & " - Drivers" & extension
        newFilePath = FileHelperFunctionsWinForms.IncrementFileName(newFilePath)
        myDriverDGV.ExportScoreboardToCsv(newFilePath)
    End Sub

    ''' <summary>
    ''' Applies the seconds display flag to all five grids.
    ''' </summary>
    Private Sub UpdateLapTimeInSeconds(aLapTimeInSeconds As Boolean)
        myBestsScoreboard.ScoreboardDGV.IsInSeconds = aLapTimeInSeconds
        myDriverDGV.IsInSeconds = aLapTimeInSeconds
        myPitstopDGV.IsInSeconds = aLapTimeInSeconds
        myLapScoreboard.ScoreboardDGV.IsInSeconds = aLapTimeInSeconds
        myStintDGV.IsInSeconds = aLapTimeInSeconds
    End Sub

    ''' <summary>
    ''' Applies the black background flag to all five grids.
    ''' </summary>
    Private Sub UpdateBlackBackground(anIsBlackBackground As Boolean)
        myBestsScoreboard.ScoreboardDGV.BlackBackground = anIsBlackBackground
        myDriverDGV.BlackBackground = anIsBlackBackground
        myPitstopDGV.BlackBackground = anIsBlackBackground
        myLapScoreboard.ScoreboardDGV.BlackBackground = anIsBlackBackground
        myStintDGV.BlackBackground = anIsBlackBackground
    End Sub

    ''' <summary>
    ''' Only the laps grid supports this option. It is refreshed at once so existing rows recolour
    ''' without waiting for new data.
    ''' </summary>
    Private Sub HandleColorWithTrackStatusChanged(colorWithTrackStatus As Boolean)
        DirectCast(myLapScoreboard.ScoreboardDGV, CarScoreboardDGV).ColorWithTrackStatus = colorWithTrackStatus
        myLapScoreboard.ScoreboardDGV.RefreshDGV()
    End Sub

    ''' <summary>
    ''' Sets whether each of the five grids re-autosizes its columns on every refresh, as opposed to
    ''' the one-off AutosizeColumns.
    ''' </summary>
    Private Sub UpdateAutosizeColumns(anAutoSizeColumnsToggle As Boolean)
        myBestsScoreboard.ScoreboardDGV.AutoSizeColumnsEachRefresh = anAutoSizeColumnsToggle
        myDriverDGV.AutoSizeColumnsEachRefresh = anAutoSizeColumnsToggle
        myPitstopDGV.AutoSizeColumnsEachRefresh = anAutoSizeColumnsToggle
        myLapScoreboard.ScoreboardDGV.AutoSizeColumnsEachRefresh = anAutoSizeColumnsToggle
        myStintDGV.AutoSizeColumnsEachRefresh = anAutoSizeColumnsToggle
    End Sub

#End Region

#Region "Update Functions"

    ''' <summary>
    ''' Ignores other cars. Lap-type ghost sectors go to the laps grid, Overall ones to the bests
    ''' grid, and Mixed ones to both. Any other type is dropped.
    ''' </summary>
    Private Sub HandleGhostSectorMessage(ByVal aMessage As GhostSectorUIUpdateMessage)
        If aMessage.ItemID = myCarID Then
            If aMessage.GhostSectorMessageType = GhostSectorUIUpdateMessage.GhostSectorType.Lap Then
                myLapScoreboard.HandleGhostSectorMessage(aMessage)
            ElseIf aMessage.GhostSectorMessageType = GhostSectorUIUpdateMessage.GhostSectorType.Overall Then
                myBestsScoreboard.HandleGhostSectorMessage(aMessage)
            ElseIf aMessage.GhostSectorMessageType = GhostSectorUIUpdateMessage.GhostSectorType.Mixed Then
                myLapScoreboard.HandleGhostSectorMessage(aMessage)
                myBestsScoreboard.HandleGhostSectorMessage(aMessage)
            End If
        End If
    End Sub

    ''' <summary>
    ''' A bulk batch turns off the laps grid's per-message refresh, feeds each contained message
    ''' through the private overload with refresh disallowed, then refreshes once. The private
    ''' overload has no bulk branch, so a bulk message nested inside a batch matches no type and is
    ''' ignored.
    ''' </summary>
    Public Sub ReceiveUIUpdateMessage(ByVal anUpdateMessage As IUIUpdateMessage) Implements IUIUpdateControl.ReceiveUIUpdateMessage
        If TypeOf anUpdateMessage Is BulkRefreshDataUIUpdateMessage Then
            Dim bulkImportMessage = CType(anUpdateMessage, BulkRefreshDataUIUpdateMessage)

            myLapScoreboard.ScoreboardDGV.MyIsBulkImport = True
            For Each aMessage In bulkImportMessage.ListOfUIUpdateMessages
                ReceiveUIUpdateMessage(aMessage, False)
            Next
            myLapScoreboard.ScoreboardDGV.MyIsBulkImport = False
            myLapScoreboard.ScoreboardDGV.RefreshDGV()
        Else
            ReceiveUIUpdateMessage(anUpdateMessage, True)
        End If
    End Sub

    ''' <summary>
    ''' Messages about this car fill its grids; a best of another car only degrades this car's
    ''' bests (same class when the categories match). anAllowRefresh is False inside a bulk batch,
    ''' where the laps grid is refreshed once afterwards.
    ''' </summary>
    Private Sub ReceiveUIUpdateMessage(ByVal anUpdateMessage As IUIUpdateMessage, ByVal anAllowRefresh As Boolean)
        ' Most branches filter with this ItemID check. The best lap, sector and speed-trap
        ' branches compare their own CarID field instead, because other cars' bests are also used.
        Dim lIsThisCar As Boolean = anUpdateMessage.ItemID = myCarID
        If TypeOf anUpdateMessage Is CarUIUpdateMessage Then
            Dim lCarMessage = CType(anUpdateMessage, CarUIUpdateMessage)
            If lIsThisCar Then
                ' A category string equal to the marker shown leaves the stored category
                ' unchanged.
                If lCarMessage.CategoryString <> "%^&*&^%" Then myCategoryID = lCarMessage.CategoryString
                ' Tabs are recoloured only when the colour actually differs, avoiding repeated
                ' border writes on every car message.
                If lCarMessage.CarColor <> myCarColour Then
                    myCarColour = lCarMessage.CarColor
                    InitializeTabColours()
                End If
            End If
        ElseIf TypeOf anUpdateMessage Is LapUIUpdateMessage Then
            ' The refresh permission is passed only to lap and best-sector handling. Everything
            ' else in a bulk batch is handled the same as a live message.
            If lIsThisCar Then myLapScoreboard.HandleLapUIUpdateMessage(anUpdateMessage, anAllowRefresh)
        ElseIf TypeOf anUpdateMessage Is SectorUIUpdateMessage Then
            If lIsThisCar Then
                myLapScoreboard.HandleSectorUIUpdateMessage(anUpdateMessage)
                myBestsScoreboard.HandleSectorUIUpdateMessage(anUpdateMessage)
            End If
        ElseIf TypeOf anUpdateMessage Is BestLapUIUpdateMessage Then
            ' This car's best lap updates both the laps and bests grids. Another car's best goes
            ' only to the laps scoreboard, with a flag that is True when its category equals this
            ' car's stored category.
            Dim lBestLap = CType(anUpdateMessage, BestLapUIUpdateMessage)
            If lBestLap.CarID = myCarID Then
                myLapScoreboard.HandleNewBestLapForThisCar(lBestLap, True)
                myBestsScoreboard.HandleBestLapUIUpdateMessage(lBestLap)
            Else
                myLapScoreboard.HandleNewBestLapForOtherCar(lBestLap, lBestLap.CategoryID = myCategoryID)
            End If
        ElseIf TypeOf anUpdateMessage Is BestSectorUIUpdateMessage Then
            ' Same split as best laps. The refresh permission is forwarded only on this car's
            ' path.
            Dim lBestSector = CType(anUpdateMessage, BestSectorUIUpdateMessage)
            If lBestSector.CarID = myCarID Then
                myLapScoreboard.HandleNewBestSectorForThisCar(lBestSector, anAllowRefresh)
                myBestsScoreboard.HandleBestSectorUIUpdateMessage(lBestSector)
            Else
                myLapScoreboard.HandleNewBestSectorForOtherCar(lBestSector, lBestSector.CategoryID = myCategoryID)
            End If
        ElseIf TypeOf anUpdateMessage Is BestSpeedTrapUIUpdateMessage Then
            ' Same split for speed-trap bests. This car's best also lands in the bests grid
            ' through HandleSpeedTrapMessage.
            Dim lBestTrap = CType(anUpdateMessage, BestSpeedTrapUIUpdateMessage)
            If lBestTrap.CarID = myCarID Then
                myLapScoreboard.HandleNewBestSpeedTrapForThisCar(lBestTrap)
                myBestsScoreboard.HandleSpeedTrapMessage(lBestTrap)
            Else
                myLapScoreboard.HandleNewBestSpeedTrapForOtherCar(lBestTrap, lBestTrap.CategoryID = myCategoryID)
            End If
        ElseIf TypeOf anUpdateMessage Is SpeedTrapUIUpdateMessage Then
            If lIsThisCar Then myLapScoreboard.HandleSpeedTrapMessage(anUpdateMessage)
        ElseIf TypeOf anUpdateMessage Is PitstopUIUpdateMessage Then
            ' HandlePitStopUIUpdateMessage repeats the car check itself. For NewStop and PitIn
            ' messages it also calls the laps scoreboard's HandlePitMessage.
            If lIsThisCar Then myLapScoreboard.HandlePitMessage(anUpdateMessage)
            HandlePitStopUIUpdateMessage(anUpdateMessage)
        ElseIf TypeOf anUpdateMessage Is InOutLapUIUpdateMessage Then
            ' The handlers called from here to the driver options branch do their own ItemID
            ' filtering. The track and ghost-reset branches apply to every car.
            HandleInOutLapMessage(anUpdateMessage)
        ElseIf TypeOf anUpdateMessage Is StintUIUpdateMessage Then
            HandleStintUIUpdateMessage(anUpdateMessage)
        ElseIf TypeOf anUpdateMessage Is StintTyresUIUpdateMessage Then
            HandleStintTyresUIUpdateMessage(anUpdateMessage)
        ElseIf TypeOf anUpdateMessage Is DriverUIUpdateMessage Then
            HandleDriverUIUpdateMessage(anUpdateMessage)
        ElseIf TypeOf anUpdateMessage Is DriverOptionsUIUpdateMessage Then
            HandleDriverOptionsUIUpdateMessage(anUpdateMessage)
        ElseIf TypeOf anUpdateMessage Is TrackUIUpdateMessage Then
            HandleTrackUIUpdateMessage(anUpdateMessage)
        ElseIf TypeOf anUpdateMessage Is XBestAverageUIUpdateMessage Then
            HandleBestXUIUpdateMessage(anUpdateMessage)
        ElseIf TypeOf anUpdateMessage Is GhostSectorUIUpdateMessage Then
            HandleGhostSectorMessage(anUpdateMessage)
        ElseIf TypeOf anUpdateMessage Is GhostSectorResetUIUpdateMessage Then
            ' Not filtered by car: a ghost reset clears both scoreboards whatever its ItemID.
            myLapScoreboard.HandleResetGhostSectors()
            myBestsScoreboard.HandleResetGhostSectors()
        ElseIf TypeOf anUpdateMessage Is LapCommentsUIUpdateMessage Then
            If lIsThisCar Then myLapScoreboard.HandleLapCommentsUIUpdateMessage(anUpdateMessage)
        ElseIf TypeOf anUpdateMessage Is EstimatedTimeRemainingUIUpdateMessage Then
            If lIsThisCar Then myLapScoreboard.HandleEstimatedTimeRemainingUIUpdateMessage(anUpdateMessage)
        ElseIf TypeOf anUpdateMessage Is TowLapGapUIUpdateMessage Then
            If lIsThisCar Then myLapScoreboard.HandleTowGapUIUpdateMessage(anUpdateMessage)
        ElseIf TypeOf anUpdateMessage Is LapValidationUIUpdateMessage Then
            If lIsThisCar Then myLapScoreboard.HandleLapValidationUIUpdateMessage(anUpdateMessage)
        ElseIf TypeOf anUpdateMessage Is LapNumericTagUIUpdateMessage Then
            If lIsThisCar Then myLapScoreboard.HandleLapNumericTagUIUpdateMessage(anUpdateMessage)
        ElseIf TypeOf anUpdateMessage Is UserOptionsUIUpdateMessage Then
            ' User options apply to every car, so there is no ItemID check.
            myLapScoreboard.HandleUserOptionsUIUpdateMessage(anUpdateMessage)
            myBestsScoreboard.HandleUserOptionsUIUpdateMessage(anUpdateMessage)
        ElseIf TypeOf anUpdateMessage Is ResetUIUpdateMessage Then
            ' Clears the grids' data only. The category, sector count, colour and driver name
            ' dictionary survive a reset.
            myLapScoreboard.HandleResetUIUpdateMessage()
            myBestsScoreboard.HandleResetUIUpdateMessage()
            myListOfPitstops.Clear()
            myListOfDrivers.Clear()
            myListOfStints.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Ignores other cars and the marker report name. A rename is propagated only when the
    ''' dictionary entry is new or differs, so repeated identical messages cost nothing.
    ''' </summary>
    Private Sub HandleDriverOptionsUIUpdateMessage(ByVal aMessage As DriverOptionsUIUpdateMessage)
        If aMessage.ItemID = myCarID AndAlso aMessage.ReportName <> "%^&*&^%" Then

            Dim namedChanged = False
            If myDriverReportNameDictionary.ContainsKey(aMessage.DriverID) Then
                If myDriverReportNameDictionary(aMessage.DriverID) <> aMessage.ReportName Then
                    myDriverReportNameDictionary(aMessage.DriverID) = aMessage.ReportName
                    namedChanged = True
                End If
            Else
                myDriverReportNameDictionary.Add(aMessage.DriverID, aMessage.ReportName)
                namedChanged = True
            End If

            If namedChanged Then

                myLapScoreboard.UpdateAllDriverNames(aMessage.DriverID, aMessage.ReportName)
                myBestsScoreboard.UpdateAllDriverNames(aMessage.DriverID, aMessage.ReportName)

                ' Rows are matched on their Full names, which hold driver IDs, because the
                ' displayed names may already be report names.
                For Each aDriver As DriverScoreboardDataContainer In myListOfDrivers
                    If aDriver.FullDriverName = aMessage.DriverID Then
                        aDriver.DriverName = aMessage.ReportName
                    End If
                Next
                ' One pit stop can match on both the in-driver and the out-driver side, so both
                ' checks run for every row.
                For Each aPitstop As PitStopScoreboardDataContainer In myListOfPitstops
                    If aPitstop.FullInDriverName = aMessage.DriverID Then
                        aPitstop.InDriverName = aMessage.ReportName
                    End If
                    If aPitstop.FullOutDriverName = aMessage.DriverID Then
                        aPitstop.OutDriverName = aMessage.ReportName
                    End If
                Next

                For Each aStint In myListOfStints
                    If aStint.FullDriverName = aMessage.DriverID Then
                        aStint.DriverName = aMessage.ReportName
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Updates the laps scoreboard first, then the stint row with the same StintID. Only the
    ''' front-left tyre's type is shown for the stint, and no stint row means only the laps grid
    ''' changes.
    ''' </summary>
    Private Sub HandleStintTyresUIUpdateMessage(anUpdateMessage As StintTyresUIUpdateMessage)
        If anUpdateMessage.ItemID = myCarID Then
            myLapScoreboard.HandleStintTyresUIUpdateMessage(anUpdateMessage)

            Dim stint = myListOfStints.FirstOrDefault(Function(x) x.StintID = anUpdateMessage.StintID)
            If stint IsNot Nothing Then
                stint.StintTyres = anUpdateMessage.StintTyreSet.FLTyre.TyreType
            End If
        End If
    End Sub

    ''' <summary>
    ''' Message StintNumber is zero-based while rows are numbered from 1, so message stint 2 updates
    ''' row 3. An existing row is updated in place and the method returns. Otherwise placeholder
    ''' rows are added until the count reaches the message number, and the new row is appended,
    ''' keeping row k at list position k-1.
    ''' </summary>
    Private Sub HandleStintUIUpdateMessage(ByVal aMessage As StintUIUpdateMessage)
        If aMessage.ItemID = myCarID Then
            For index = 0 To myListOfStints.Count - 1
                If aMessage.StintNumber + 1 = myListOfStints(index).StintNumber Then
                    Dim aStint = myListOfStints(index)

                    ' Time columns go through the grid's UpdateTimeDataTypeValue rather than
                    ' direct assignment, with the column name passed alongside.
                    myStintDGV.UpdateTimeDataTypeValue(aStint.LaptimeDegradation, aStint, "LaptimeDegradation", aMessage.LaptimeDegradation)
                    myStintDGV.UpdateTimeDataTypeValue(aStint.SanitizedAverageLaptime, aStint, "SanitizedAverageLaptime", aMessage.SanitizedAverageLaptime)
                    myStintDGV.UpdateTimeDataTypeValue(aStint.AverageLaptime, aStint, "AverageLaptime", aMessage.AverageLaptime)
                    aStint.NumberOfGreenLaps = aMessage.NumberOfGreenLaps
                    aStint.TotalNumberOfLaps = aMessage.TotalNumberOfLaps
                    aStint.StartingLap = aMessage.StartingLap
                    aStint.DriverName = GetDriverReportNameFromID(aMessage.DriverID)
                    ' Double.MaxValue marks a time the message does not carry, so the existing
                    ' cell value is kept.
                    If aMessage.StartTime <> Double.MaxValue Then
                        myStintDGV.UpdateTimeDataTypeValue(aStint.StartTime, aStint, "StartTime", aMessage.StartTime)
                    End If
                    If aMessage.EndTime <> Double.MaxValue Then
                        myStintDGV.UpdateTimeDataTypeValue(aStint.EndTime, aStint, "EndTime", aMessage.EndTime)
                    End If
                    ' An EndLap of 0 or below means the stint has no end lap yet.
                    If aMessage.EndLap > 0 Then
                        myStintDGV.UpdateTimeDataTypeValue(aStint.EndLap, aStint, "EndLap", aMessage.EndLap)
                    End If
                    If aMessage.DrivingTime <> Double.MaxValue Then
                        myStintDGV.UpdateTimeDataTypeValue(aStint.DrivingTime, aStint, "DrivingTime", aMessage.DrivingTime)
                        ' Continuous time in car depends on earlier stints of the same driver, so
                        ' every row is recomputed rather than just this one.
                        RefreshDrivingTime()
                    End If
                    If aMessage.StintTheoreticalBestLapTime <> Double.MaxValue Then
                        myStintDGV.UpdateTimeDataTypeValue(aStint.TheoreticalBestLap, aStint, "TheoreticalBestLap", aMessage.StintTheoreticalBestLapTime)
                    End If

                    aStint.SetEnergyAtPitOut(aMessage.EnergyAtStintStart)
                    aStint.SetEnergyConsumedInStint(aMessage.EnergyConsumedInStint)

                    ' Forces a repaint of the changed row, as several values were set directly on
                    ' the container.
                    myStintDGV.InvalidateRow(index)

                    ' Also called on the in-place path, so late or repeated stint messages still
                    ' fill the neighbouring pit stops' energy.
                    UpdatePitStopEnergyFromStintMessage(aMessage)

                    Return

                End If

            Next

            ' Example: message StintNumber 3 with one row present adds placeholders 2 and 3, then
            ' appends row 4. A later message for stint 1 or 2 finds its placeholder in the loop
            ' above.
            While myListOfStints.Count < aMessage.StintNumber
                Dim aNewStint As New StintScoreboardDataContainer(myListOfStints.Count + 1)
                AddHandler aNewStint.NotifyColumnChangedEvent, AddressOf NotifyStintColumnChanged
                myListOfStints.Add(aNewStint)
            End While

            Dim newStint As New StintScoreboardDataContainer(aMessage.StintID, aMessage.StintNumber + 1, aMessage.StartingLap, aMessage.TotalNumberOfLaps, aMessage.NumberOfGreenLaps, aMessage.AverageLaptime, aMessage.SanitizedAverageLaptime, aMessage.LaptimeDegradation, aMessage.DriverID, GetDriverReportNameFromID(aMessage.DriverID), aMessage.StartTime, aMessage.EndLap, aMessage.EndTime, aMessage.DrivingTime, aMessage.StintTheoreticalBestLapTime)
            newStint.SetEnergyAtPitOut(aMessage.EnergyAtStintStart)
            newStint.SetEnergyConsumedInStint(aMessage.EnergyConsumedInStint)
            AddHandler newStint.NotifyColumnChangedEvent, AddressOf NotifyStintColumnChanged
            myListOfStints.Add(newStint)

            ' If stint n ends on this lap, stint n+1 starts on this lap, and the pit between the two stints does not have the energy at
            ' pit in. It will be '0' for most tyre changes because the pit in code goes off the lap flag but doesn't actually track lap
            ' positions exactly as they cross the s/f line. If one car has a lap flag just before a rival car's pit in line, the rival
            ' will have his 'pit in' for the preceding lap determined by the lap flag of his rival. His pit in will thus be on the lap
            ' when he crosses the pit in line just after his rival's lap flag, and his car will not be counted when his team-mate arrives
            ' on his lap (and logs the LAP message as his lap). This situation will be addressed immediately in the following code but if 
            ' there are any stint messages missed or processed out-of-sequence, we may not have correctly allocated the energy used in each
            ' stint to the pit stop between the two stints. The following section of code a) allocates energy used in the pit stop that
            ' should have been allocated to the preceding pit stop to that one and b) allocates energy used to the current pit stop if
            ' it has not already been done

            UpdatePitStopEnergyFromStintMessage(aMessage)

            ' Runs after the append so the new row gets its continuous time along with the rest.
            RefreshDrivingTime()

        End If
    End Sub

    ''' <summary>
    ''' Pit stop k sits between message stints k-1 and k. A stint's start energy therefore becomes
    ''' pit-out energy of pit StintNumber, with stint 0 having no preceding pit. On an end-of-stint
    ''' message, pit StintNumber+1 gets pit-in energy equal to start minus consumed, e.g. 100 - 37 =
    ''' 63. Missing pit rows are skipped; BackfillPitStopEnergyFromStints covers the reverse order.
    ''' </summary>
    Private Sub UpdatePitStopEnergyFromStintMessage(aMessage As StintUIUpdateMessage)

        If aMessage.EnergyAtStintStart IsNot Nothing Then
            If aMessage.StintNumber > 0 Then
                Dim previousPitStop = myListOfPitstops.FirstOrDefault(Function(x) x.PitStopIndex = aMessage.StintNumber)
                If previousPitStop IsNot Nothing Then
                    previousPitStop.SetEnergyAtPitOut(aMessage.EnergyAtStintStart)
                End If
            End If
        End If

        ' We keep a separate variable for 'energy consumed in stint' so that we don't have to do
        ' continue to do notify property events if 'energy at stint start' doesn't change but
        ' 'energy consumed in stint' does
        If aMessage.EnergyAtStintStart IsNot Nothing AndAlso aMessage.EnergyConsumedInStint IsNot Nothing Then
            If aMessage.StintMessageType = StintUIUpdateMessage.StintMessageTypeEnum.EndOfStint Then
                Dim thisPitStop = myListOfPitstops.FirstOrDefault(Function(x) x.PitStopIndex = aMessage.StintNumber + 1)
                If thisPitStop IsNot Nothing Then
                    thisPitStop.SetEnergyAtPitIn(aMessage.EnergyAtStintStart.Value - aMessage.EnergyConsumedInStint.Value)
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Fills a pit stop from stints that arrived before it. Pit k takes pit-out energy from row
    ''' k+1's start energy and pit-in energy from row k's start minus consumed. Example: pit 2 reads
    ''' row 3 for pit-out and row 2 for pit-in. Index 0 and below is skipped. Unlike the message
    ''' path, the pit-in step does not check that the stint has ended.
    ''' </summary>
    Private Sub BackfillPitStopEnergyFromStints(aPitStop As PitStopScoreboardDataContainer)
        If aPitStop IsNot Nothing AndAlso aPitStop.PitStopIndex > 0 Then
            Dim stint = myListOfStints.FirstOrDefault(Function(s) s.StintNumber = aPitStop.PitStopIndex + 1)
            If stint IsNot Nothing Then
                If stint.EnergyAtPitOutValue IsNot Nothing Then
                    aPitStop.SetEnergyAtPitOut(stint.EnergyAtPitOutValue)
                End If
            End If
            stint = myListOfStints.FirstOrDefault(Function(s) s.StintNumber = aPitStop.PitStopIndex)
            If stint IsNot Nothing Then
                If stint.EnergyAtPitOutValue IsNot Nothing Then
                    If stint.EnergyConsumedInStintValue IsNot Nothing Then
                        aPitStop.SetEnergyAtPitIn(stint.EnergyAtPitOutValue.Value - stint.EnergyConsumedInStintValue.Value)
                    End If
                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' Rows are walked in list order and driver identity is the displayed DriverName. When the name
    ''' changes, the offset becomes that stint's start time, or 0 if the start is Double.MaxValue.
    ''' Every row gets start + driving - offset. Example: B's first stint starts at 1800 and drives
    ''' 1700, giving 1700; B's next stint starts at 3600 and drives 1600, giving 3400.
    ''' </summary>
    Private Sub RefreshDrivingTime()
        Dim currentStintDriver As String = ""
        ' start time may be 0 for a single driver car and double.maxvalue for a two driver (i.e. the normal case) car
        ' prefer 0 to double.maxvalue to avoid overflow when we set contious drive time to start time plus drive time minus normalization offset
        ' 0 is effectively no normalization, because if the start time (i.e. when we first started the new driver's car) is 0 then continous drive
        ' time is just drive time
        Dim driverNormalizationOffset As Double = 0.0
        For Each stint In myListOfStints
            If stint.DriverName <> currentStintDriver Then
                currentStintDriver = stint.DriverName
                If stint.StartTime.Value <> Double.MaxValue Then
                    driverNormalizationOffset = stint.StartTime.Value
                Else
                    driverNormalizationOffset = 0.0
                End If
                stint.ContinuousTimeInCar.SetValue(stint.StartTime.Value + stint.DrivingTime.Value - driverNormalizationOffset)
            Else
                stint.ContinuousTimeInCar.SetValue(stint.StartTime.Value + stint.DrivingTime.Value - driverNormalizationOffset)
            End If
        Next
    End Sub

    ''' <summary>
    ''' The message's DriverName holds a driver ID. It is converted to its report name before
    ''' comparing with each row's displayed name. An existing row gets lap count, corrected time and
    ''' rest time, but DrivingTime is only set when the row is created.
    ''' </summary>
    Private Sub HandleDriverUIUpdateMessage(ByVal aMessage As DriverUIUpdateMessage)
        If aMessage.ItemID = myCarID Then
            For Index As Integer = 0 To myListOfDrivers.Count - 1
                Dim aDriver As DriverScoreboardDataContainer = myListOfDrivers(Index)
                If aDriver.DriverName = GetDriverReportNameFromID(aMessage.DriverName) Then
                    aDriver.NumberOfLapsCompleted = aMessage.NumberOfLaps

                    myDriverDGV.UpdateTimeDataTypeValue(aDriver.TimeInCarCorrected, aDriver, "TimeInCarCorrected", aMessage.CorrectedDrivingTime)
                    myDriverDGV.UpdateTimeDataTypeValue(aDriver.DriverRestTime, aDriver, "DriverRestTime", aMessage.RestTime)
                    myDriverDGV.InvalidateRow(Index)
                    Return
                End If
            Next
            ' The two driving times are formatted to three decimals for the constructor, and the
            ' row keeps both the ID and the report name.
            Dim newDriver As New DriverScoreboardDataContainer(aMessage.DriverName, GetDriverReportNameFromID(aMessage.DriverName), aMessage.NumberOfLaps, aMessage.DrivingTime.ToString("0.000"), aMessage.CorrectedDrivingTime.ToString("0.000"), aMessage.RestTime)
            AddHandler newDriver.NotifyColumnChangedEvent, AddressOf NotifyDriverColumnChanged
            myListOfDrivers.Add(newDriver)
        End If
    End Sub

    ''' <summary>
    ''' Acts only when the sector count changes. The laps and bests scoreboards are updated before
    ''' their binding sources are reset, and the other three grids are untouched.
    ''' </summary>
    Private Sub HandleTrackUIUpdateMessage(ByVal aMessage As TrackUIUpdateMessage)
        If myNumberOfSectors <> aMessage.NumberOfSectors Then
            myNumberOfSectors = aMessage.NumberOfSectors
            myLapScoreboard.HandleTrackUIUpdateMessage(aMessage)
            myBestsScoreboard.HandleTrackUIUpdateMessage(aMessage)

            ResetAllBindingSources()
        End If
    End Sub

    ''' <summary>
    ''' An in or out lap can arrive before its pit stop, so placeholder rows are first added up to
    ''' PitStopIndex. Example: index 2 on an empty list creates rows 1 and 2, and row 2 receives the
    ''' lap time. In-lap type fills InLapTime; any other type fills OutLapTime.
    ''' </summary>
    Private Sub HandleInOutLapMessage(ByVal aMessage As InOutLapUIUpdateMessage)
        If aMessage.ItemID = myCarID Then
            While myListOfPitstops.Count < aMessage.PitStopIndex
                Dim newPitstop As New PitStopScoreboardDataContainer(myListOfPitstops.Count + 1)
                AddHandler newPitstop.NotifyColumnChangedEvent, AddressOf NotifyPitStopColumnChanged
                myListOfPitstops.Add(newPitstop)
            End While

            myLapScoreboard.HandleInOutLapUIUpdateMessage(aMessage)

            For index = 0 To myListOfPitstops.Count - 1
                If myListOfPitstops(index).PitStopIndex = aMessage.PitStopIndex Then
                    If aMessage.InOutLapType = eInOutLapType.In_Lap_Type Then
                        myPitstopDGV.UpdateTimeDataTypeValue(myListOfPitstops(index).InLapTime, myListOfPitstops(index), "InLapTime", aMessage.LapTime)
                    Else
                        myPitstopDGV.UpdateTimeDataTypeValue(myListOfPitstops(index).OutLapTime, myListOfPitstops(index), "OutLapTime", aMessage.LapTime)
                    End If

                    Return
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Ignores other cars. Rows keep the invariant that list position k-1 holds pit stop k. NewStop
    ''' fills or creates the whole row, UpdateOutDriver and UpdateFuelOnly patch an existing row,
    ''' and PitIn fills or creates a partial row.
    ''' </summary>
    Private Sub HandlePitStopUIUpdateMessage(ByVal aMessage As PitstopUIUpdateMessage)
        If aMessage.ItemID = myCarID Then
            Select Case aMessage.MessageType
                Case PitstopUIUpdateMessage.PitStopMessageType.NewStop
                    Dim resetBS = False
                    ' A NewStop with index 0 or below changes no row, but still reaches the laps
                    ' scoreboard after this block.
                    If aMessage.PitStopIndex > 0 Then
                        ' The binding source is reset only when this stop creates the first row of
                        ' an empty list.
                        If myListOfPitstops.Count = 0 Then
                            resetBS = True
                        End If
                        ' When the row already exists, typically as a placeholder from an in/out
                        ' lap or a PitIn, it is overwritten in place. Otherwise control jumps to
                        ' the creation block.
                        If myListOfPitstops.Count < aMessage.PitStopIndex Then
                            ' We need this check because we need to make sure that we have an
                            ' in message before an out message has been received and appended.
                            GoTo CreateNewPitStop
                        End If
                        myListOfPitstops(aMessage.PitStopIndex - 1).PitStopIndex = aMessage.PitStopIndex
                        myListOfPitstops(aMessage.PitStopIndex - 1).LapNumber = aMessage.LapNumber

                        myPitstopDGV.UpdateTimeDataTypeValue(myListOfPitstops(aMessage.PitStopIndex - 1).StopTime, myListOfPitstops(aMessage.PitStopIndex - 1), "StopTime", aMessage.StopTime)
                        myPitstopDGV.UpdateTimeDataTypeValue(myListOfPitstops(aMessage.PitStopIndex - 1).StopSessionElapsedTime, myListOfPitstops(aMessage.PitStopIndex - 1), "StopSessionElapsedTime", aMessage.PitInSessionTime)
                        myPitstopDGV.UpdateTimeDataTypeValue(myListOfPitstops(aMessage.PitStopIndex - 1).PitOutSessionElapsedTime, myListOfPitstops(aMessage.PitStopIndex - 1), "PitOutSessionElapsedTime", aMessage.PitOutSessionTime)

                        myListOfPitstops(aMessage.PitStopIndex - 1).InDriverName = GetDriverReportNameFromID(aMessage.InDriverName)
                        myListOfPitstops(aMessage.PitStopIndex - 1).FullInDriverName = aMessage.InDriverName
                        myListOfPitstops(aMessage.PitStopIndex - 1).OutDriverName = GetDriverReportNameFromID(aMessage.OutDriverName)
                        myListOfPitstops(aMessage.PitStopIndex - 1).FullOutDriverName = aMessage.OutDriverName
                        myListOfPitstops(aMessage.PitStopIndex - 1).SetFuelOnly(aMessage.IsFuelOnly)
                        ' Picks up energy from stints that arrived before this stop.
                        BackfillPitStopEnergyFromStints(myListOfPitstops(aMessage.PitStopIndex - 1))
                        ' Skips the creation block after an in-place update.
                        GoTo ResetPitStopBindingSource
' Pads with placeholders up to index-1, then appends the full row. Example: with one row and index
' 3, row 2 is a placeholder and row 3 is created from the message.
CreateNewPitStop:
                        While myListOfPitstops.Count < aMessage.PitStopIndex - 1
                            Dim newPitstop As New PitStopScoreboardDataContainer(myListOfPitstops.Count + 1)
                            AddHandler newPitstop.NotifyColumnChangedEvent, AddressOf NotifyPitStopColumnChanged
                            myListOfPitstops.Add(newPitstop)
                        End While
                        Dim newPitstop2 As New PitStopScoreboardDataContainer(aMessage.PitStopIndex, aMessage.LapNumber, aMessage.StopTime.ToString("0.000"), aMessage.PitInSessionTime.ToString("0.000"), aMessage.InDriverName, GetDriverReportNameFromID(aMessage.InDriverName), aMessage.OutDriverName, GetDriverReportNameFromID(aMessage.OutDriverName), aMessage.TrackStatus, aMessage.IsFuelOnly, aMessage.PitOutSessionTime)
                        AddHandler newPitstop2.NotifyColumnChangedEvent, AddressOf NotifyPitStopColumnChanged
                        myListOfPitstops.Add(newPitstop2)
                        BackfillPitStopEnergyFromStints(newPitstop2)
' Reached from both the update path and the creation path.
ResetPitStopBindingSource:
                        If resetBS Then
                            myPitstopDGV.ResetBS()
                        End If
                    End If

                    myLapScoreboard.HandlePitMessage(aMessage)
                ' Updates only the first row with this index. The explicit property-changed call
                ' ensures the grid shows the new name.
                Case PitstopUIUpdateMessage.PitStopMessageType.UpdateOutDriver
                    For index = 0 To myListOfPitstops.Count - 1
                        If myListOfPitstops(index).PitStopIndex = aMessage.PitStopIndex Then
                            myListOfPitstops(index).OutDriverName = GetDriverReportNameFromID(aMessage.OutDriverName)
                            myListOfPitstops(index).FullOutDriverName = aMessage.OutDriverName
                            myListOfPitstops(index).RaisePropertyChangedEvent("OutDriverName")
                            Return
                        End If
                    Next
                ' No early return here, so every row carrying this index is updated.
                Case PitstopUIUpdateMessage.PitStopMessageType.UpdateFuelOnly
                    For index = 0 To myListOfPitstops.Count - 1
                        If myListOfPitstops(index).PitStopIndex = aMessage.PitStopIndex Then
                            myListOfPitstops(index).SetFuelOnly(aMessage.IsFuelOnly)
                            myListOfPitstops(index).RaisePropertyChangedEvent("FuelOnly")
                        End If
                    Next
                ' Fills an existing row with the pit-in lap, session time, in driver and fuel
                ' flag, leaving stop time and out driver for the NewStop that follows. Without a
                ' row, placeholders are added and a partial row is appended with Double.MaxValue
                ' stop and pit-out times and an empty out driver.
                Case PitstopUIUpdateMessage.PitStopMessageType.PitIn
                    If aMessage.PitStopIndex > 0 AndAlso myListOfPitstops.Count >= aMessage.PitStopIndex Then
                        ' An in or out lap that came first already made this stop's row at
                        ' position PitStopIndex-1; the pit-in values go into that row.
                        Dim aPitstop = myListOfPitstops(aMessage.PitStopIndex - 1)
                        aPitstop.LapNumber = aMessage.LapNumber
                        myPitstopDGV.UpdateTimeDataTypeValue(aPitstop.StopSessionElapsedTime, aPitstop, "StopSessionElapsedTime", aMessage.PitInSessionTime)
                        aPitstop.InDriverName = GetDriverReportNameFromID(aMessage.InDriverName)
                        aPitstop.FullInDriverName = aMessage.InDriverName
                        aPitstop.SetFuelOnly(aMessage.IsFuelOnly)
                        BackfillPitStopEnergyFromStints(aPitstop)
                        myLapScoreboard.HandlePitMessage(aMessage)
                        Return
                    End If
                    While myListOfPitstops.Count < aMessage.PitStopIndex - 1
                        Dim newPitstop As New PitStopScoreboardDataContainer(myListOfPitstops.Count + 1)
                        AddHandler newPitstop.NotifyColumnChangedEvent, AddressOf NotifyPitStopColumnChanged
                        myListOfPitstops.Add(newPitstop)
                    End While
                    Dim newPitstop2 As PitStopScoreboardDataContainer
                    ' Double.MaxValue marks the stop time and pit-out time as not yet known, to be
                    ' overwritten when the NewStop message arrives.
                    newPitstop2 = New PitStopScoreboardDataContainer(aMessage.PitStopIndex, aMessage.LapNumber, Double.MaxValue, aMessage.PitInSessionTime.ToString("0.000"), aMessage.InDriverName, GetDriverReportNameFromID(aMessage.InDriverName), "", "", aMessage.TrackStatus, aMessage.IsFuelOnly, Double.MaxValue)
                    AddHandler newPitstop2.NotifyColumnChangedEvent, AddressOf NotifyPitStopColumnChanged
                    myListOfPitstops.Add(newPitstop2)
                    BackfillPitStopEnergyFromStints(newPitstop2)
                    myLapScoreboard.HandlePitMessage(aMessage)
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Attached to each pit stop row as it is created, so a row's column change reaches its grid.
    ''' </summary>
    Private Sub NotifyPitStopColumnChanged(ByVal aName As String)
        myPitstopDGV.NotifyColumnChanged(aName)
    End Sub

    ''' <summary>
    ''' Attached to each driver row as it is created, so a row's column change reaches its grid.
    ''' </summary>
    Private Sub NotifyDriverColumnChanged(ByVal aName As String)
        myDriverDGV.NotifyColumnChanged(aName)
    End Sub

    ''' <summary>
    ''' Attached to each stint row, placeholders included, as it is created.
    ''' </summary>
    Private Sub NotifyStintColumnChanged(ByVal aName As String)
        myStintDGV.NotifyColumnChanged(aName)
    End Sub

    ''' <summary>
    ''' Acts only on this car's stint-level XBest averages. DriverID carries a zero-based stint
    ''' number as text and is matched to row number + 1, as stint messages are. Integer.Parse throws
    ''' on a non-numeric value, and every matching row is updated.
    ''' </summary>
    Private Sub HandleBestXUIUpdateMessage(ByVal aMessage As XBestAverageUIUpdateMessage)
        If aMessage.ItemID = myCarID AndAlso aMessage.CompetitorLevel = eCompetitorLevel.Stint AndAlso aMessage.CalculationType = XBestAverageUIUpdateMessage.CalculationTypeEnum.XBest Then
            For index = 0 To myListOfStints.Count - 1
                If Integer.Parse(aMessage.DriverID) + 1 = myListOfStints(index).StintNumber Then
                    Dim aStint = myListOfStints(index)

                    myStintDGV.UpdateTimeDataTypeValue(aStint.XBestLapsAverage, aStint, "XBestLapsAverage", aMessage.AverageValue)
                End If
            Next
        End If
    End Sub

#End Region

#Region "IWorksheetControl"

    ''' <summary>
    ''' Always True, so every car scoreboard is written to saved layouts.
    ''' </summary>
    ReadOnly Property CanBeSavedInLayout() As Boolean Implements IWorksheetControl.CanBeSavedInLayout
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' The CSV export controller's ribbon bar comes first, then this control's own.
    ''' </summary>
    Public Function GetRibbonBar() As RibbonBar() Implements IWorksheetControl.GetRibbonBar
        Return New RibbonBar() {myCsvExportController.rbn_1, RibbonBar1}
    End Function

    ''' <summary>
    ''' Not backed by a project object.
    ''' </summary>
    Public Function GetWorksheetProjectControl() As IProjectObject Implements IWorksheetControl.GetWorksheetProjectControl
        Return Nothing
    End Function

    ''' <summary>
    ''' Always False; the setter discards its value.
    ''' </summary>
    Public Property IsAddedToProject() As Boolean Implements IWorksheetControl.IsAddedToProject
        Get
            Return False
        End Get
        Set(ByVal Value As Boolean)

        End Set
    End Property

    ''' <summary>
    ''' Reads child elements by name in document order. The CarID change is applied directly,
    ''' without the property's WorksheetNameChanged event, and ReinitializationFlag is set only
    ''' once, after everything has been read. The view model then loads from the parent element
    ''' itself and pushes its options to the grids.
    ''' </summary>
    Public Sub LoadFromXML(ByVal parentXMLElement As XmlElement) Implements IWorksheetControl.LoadFromXML

        Dim carIDChanged As Boolean = False

        For index = 0 To parentXMLElement.ChildNodes.Count - 1
            If parentXMLElement.ChildNodes(index).Name = "CarID" Then
                Dim newCarID = parentXMLElement.ChildNodes(index).InnerText
                If newCarID <> myCarID Then
                    myCarID = newCarID
                    myLapScoreboard.CarID = myCarID
                    carIDChanged = True
                End If
            ElseIf parentXMLElement.ChildNodes(index).Name = "CarColour" Then
                ' CarColour is stored as a signed ARGB integer. CInt throws if the text is not
                ' numeric.
                Dim newCarColour = System.Drawing.Color.FromArgb(CInt(parentXMLElement.ChildNodes(index).InnerText))
                If newCarColour <> myCarColour Then
                    myCarColour = newCarColour
                    InitializeTabColours()
                End If
            ElseIf parentXMLElement.ChildNodes(index).Name = "AllLaps" Then
                myLapScoreboard.LoadFromXML(CType(parentXMLElement.ChildNodes(index), XmlElement))
            ElseIf parentXMLElement.ChildNodes(index).Name = "Bests" Then
                myBestsScoreboard.LoadFromXML(CType(parentXMLElement.ChildNodes(index), XmlElement))
            ElseIf parentXMLElement.ChildNodes(index).Name = "PitStops" Then
                myPitstopDGV.LoadFromXML(CType(parentXMLElement.ChildNodes(index), XmlElement))
            ElseIf parentXMLElement.ChildNodes(index).Name = "Stints" Then
                myStintDGV.LoadFromXML(CType(parentXMLElement.ChildNodes(index), XmlElement))
            ElseIf parentXMLElement.ChildNodes(index).Name = "Drivers" Then
                myDriverDGV.LoadFromXML(CType(parentXMLElement.ChildNodes(index), XmlElement))
            End If
        Next

        ' The view model reads its settings from the parent element, where SaveToXML writes them
        ' beside the grid sections.
        If myScoreboardAppearanceViewModel IsNot Nothing Then
            myScoreboardAppearanceViewModel.LoadFromXML(parentXMLElement)
            myScoreboardAppearanceViewModel.PushOptions()
        End If

        If carIDChanged Then
            ReinitializationFlag = True
        End If

    End Sub

    ''' <summary>
    ''' The worksheet name is always the car ID. The setter ignores writes, matching RenameAllowed
    ''' being False.
    ''' </summary>
    Public Property WorksheetName() As String Implements IWorksheetControl.WorksheetName
        Get
            Return myCarID
        End Get
        Set(ByVal Value As String)
        End Set
    End Property

    ''' <summary>
    ''' Element names here must match those LoadFromXML looks for. CarColour is written only when a
    ''' colour is known, so loading leaves the colour unchanged when it is absent.
    ''' </summary>
    Public Sub SaveToXML(ByVal parentXMLElement As XmlElement) Implements IWorksheetControl.SaveToXML

        Dim xmlDoc As XmlDocument = parentXMLElement.OwnerDocument

        XMLHelperFunctions.WriteToXML(xmlDoc, "CarID", myCarID, parentXMLElement)
        If myCarColour <> Drawing.Color.Empty Then
            XMLHelperFunctions.WriteToXML(xmlDoc, "CarColour", CStr(myCarColour.ToArgb()), parentXMLElement)
        End If
        myScoreboardAppearanceViewModel.SaveToXML(parentXMLElement)
        Dim allLapsElement As XmlElement = xmlDoc.CreateElement("AllLaps")
        parentXMLElement.AppendChild(allLapsElement)
        myLapScoreboard.SaveToXML(allLapsElement)
        Dim bestsElement As XmlElement = xmlDoc.CreateElement("Bests")
        parentXMLElement.AppendChild(bestsElement)
        myBestsScoreboard.SaveToXML(bestsElement)
        Dim pitstopsElement As XmlElement = xmlDoc.CreateElement("PitStops")
        parentXMLElement.AppendChild(pitstopsElement)
        myPitstopDGV.SaveToXML(pitstopsElement)
        Dim stintsElement As XmlElement = xmlDoc.CreateElement("Stints")
        parentXMLElement.AppendChild(stintsElement)
        myStintDGV.SaveToXML(stintsElement)
        Dim driversElement As XmlElement = xmlDoc.CreateElement("Drivers")
        parentXMLElement.AppendChild(driversElement)
        myDriverDGV.SaveToXML(driversElement)
    End Sub

    ''' <summary>
    ''' Captures the selected tab before resetting the laps and bests binding sources and restores
    ''' it afterwards, so the user stays on the same tab.
    ''' </summary>
    Private Sub ResetAllBindingSources()
        Dim selectedTabIndex = SuperTabControl1.SelectedTabIndex
        myLapScoreboard.ResetBS()
        myBestsScoreboard.ResetBS()
        SuperTabControl1.SelectedTabIndex = selectedTabIndex
    End Sub

    Private Sub btn_AutosizeColumns_Click(sender As Object, e As EventArgs)
        AutosizeColumns()
    End Sub

    ''' <summary>
    ''' One-off column autosize across all five grids. Every-refresh autosizing is controlled
    ''' separately by UpdateAutosizeColumns.
    ''' </summary>
    Private Sub AutosizeColumns()
        myBestsScoreboard.ScoreboardDGV.AutoResizeColumns()
        myDriverDGV.AutoResizeColumns()
        myPitstopDGV.AutoResizeColumns()
        myLapScoreboard.ScoreboardDGV.AutoResizeColumns()
        myStintDGV.AutoResizeColumns()
    End Sub

    ''' <summary>
    ''' One-off row autosize across all five grids.
    ''' </summary>
    Private Sub AutosizeRows()
        myBestsScoreboard.ScoreboardDGV.AutoResizeRows()
        myDriverDGV.AutoResizeRows()
        myPitstopDGV.AutoResizeRows()
        myLapScoreboard.ScoreboardDGV.AutoResizeRows()
        myStintDGV.AutoResizeRows()
    End Sub

    ''' <summary>
    ''' Draws the whole control into a bitmap of its current size, then puts it on the clipboard. A
    ''' failure in either step is logged and returns without the alert, so the alert appears only on
    ''' success.
    ''' </summary>
    Private Sub HandleCopyToClipboard()
        Dim offScreenBitmap As New Bitmap(Me.Width, Me.Height)
        Try
            Me.DrawToBitmap(offScreenBitmap, Me.ClientRectangle)
        Catch ex As Exception
            logger.Error(ex, "{1EA53F9A-F4C3-4826-B32F-248459402FB8}",
                            "Error drawing car scoreboard to a bitmap")

            Return
        End Try

        Try
            Clipboard.SetImage(offScreenBitmap)
        Catch ex As Exception
            logger.Error(ex, "{98D3241B-0D08-45CF-AC71-000BFC93F51A}",
                            "Error copying car scoreboard bitmap to the Clipboard")

            Return
        End Try

        DesktopAlert.Show("The car scoreboard has been copied to your clipboard",
                          eDesktopAlertColor.White,
                          eAlertPosition.BottomLeft)
    End Sub


    ''' <summary>
    ''' Selects each tab in turn before autosizing, then returns to the first tab. Errors are logged
    ''' and swallowed so a failure cannot stop the control from loading.
    ''' </summary>
    Private Sub CarScoreboard3_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            For Each tab As SuperTabItem In SuperTabControl1.Tabs
                SuperTabControl1.SelectedTab = tab
                AutosizeColumns()
            Next
            SuperTabControl1.SelectedTabIndex = 0
        Catch ex As Exception
            logger.Error(ex, "{8797C3D0-9F92-420D-985A-7EE882FE11E0}",
                         "Error in CarScoreboard3_Load")
        End Try
    End Sub


#End Region

#Region "IUIUpdateControl"

    ''' <summary>
    ''' One ID serves all three interfaces, so update routing, the worksheet and appearance
    ''' configuration all refer to the same instance.
    ''' </summary>
    ReadOnly Property ControlID() As System.Guid Implements IUIUpdateControl.ControlID, IWorksheetControl.ControlID, IConfigurableScoreboardAppearance.ControlID
        Get
            Return myID
        End Get
    End Property

    ''' <summary>
    ''' True: the handlers here touch grids and binding lists directly.
    ''' </summary>
    ReadOnly Property RunsInUIThread() As Boolean Implements IUIUpdateControl.RunsInUIThread
        Get
            Return True
        End Get
    End Property

    Public Function GetInitializationMessages(ByVal aTargetControlID As System.Guid) As List(Of IUIUpdateMessage) Implements IUIUpdateControl.GetInitializationMessages

    End Function

    ''' <summary>
    ''' Nothing is painted here, and RequiresPaint below returns False.
    ''' </summary>
    Public Sub PaintControl(aSessionUIUpdateMessage As SessionStatusUIUpdateMessage, aFlashFlag As Boolean) Implements IUIUpdateControl.PaintControl
        'Do nothing.
    End Sub

    ReadOnly Property RequiresPaint() As Boolean Implements IUIUpdateControl.RequiresPaint
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing while no car is set. Otherwise it requests this car's laps, the session
    ''' status, and historic numeric tags for the energy-remaining and energy-consumed tag IDs, each
    ''' stamped with this control's ID.
    ''' </summary>
    Public Function GetDatabaseRequests() As DatabaseRequest() Implements IUIUpdateControl.GetDatabaseRequests
        If myCarID = "" Then
            Return Nothing
        End If
        Dim request1 As New DatabaseRequest(eDatabaseRequestType.Get_Car_Laps, New String() {myCarID}, ControlID)
        Dim request2 As New DatabaseRequest(eDatabaseRequestType.Get_Session_Status, New String() {}, ControlID)
        Dim request3 As New DatabaseRequest(eDatabaseRequestType.Get_Historic_Numeric_Tags_By_Competitor_And_Category, New String() {BrivoVik.Core.Globals.ENERGY_REMAINING_LAP_NUMERIC_TAG_INFO.IDString, BrivoVik.Core.Globals.ENERGY_CONSUMED_LAP_NUMERIC_TAG_INFO.IDString}, ControlID)

        Return {request1, request2, request3}
    End Function

#End Region

#Region "IReportJsonTableProvider"

    ''' <summary>
    ''' Builds one table per grid, titled with the car ID and a suffix. Only the laps table is built
    ''' with True as the second argument. Tables that come back Nothing are left out, and Nothing is
    ''' returned if none remain.
    ''' </summary>
    Public Function GetJSONTableItem() As JSONTableItem() Implements IReportJsonTableProvider.GetJSONTableItem

        Dim lapJSONTable As JSONTableItem = DirectCast(myLapScoreboard.ScoreboardDGV, CarScoreboardDGV).GetJSONTableItem(myCarID + " - All Laps", True)
        Dim bestJSONTable As JSONTableItem = DirectCast(myBestsScoreboard.ScoreboardDGV, ScoreboardDGVInternal(Of BestLapsScoreboardDataContainer)).GetJSONTableItem(myCarID + " - Best Laps", False)
        Dim pitStopJSONTable As JSONTableItem = myPitstopDGV.GetJSONTableItem(myCarID + " - Pit Stops", False)
        Dim stintJSONTable As JSONTableItem = myStintDGV.GetJSONTableItem(myCarID + " - Stints", False)
        Dim driverJSONTable As JSONTableItem = myDriverDGV.GetJSONTableItem(myCarID + " - Drivers", False)

        Dim returnValue As New List(Of JSONTableItem)

        If lapJSONTable IsNot Nothing Then returnValue.Add(lapJSONTable)
        If bestJSONTable IsNot Nothing Then returnValue.Add(bestJSONTable)
        If pitStopJSONTable IsNot Nothing Then returnValue.Add(pitStopJSONTable)
        If stintJSONTable IsNot Nothing Then returnValue.Add(stintJSONTable)
        If driverJSONTable IsNot Nothing Then returnValue.Add(driverJSONTable)

        If returnValue.Count = 0 Then
            Return Nothing
        Else

            ' Users who want to include more than one window in a file are probably doing that they can control the layout of their
            ' reports within Excel. They want all the windows on the same page. But they can suppress page breaks if they
            returnValue(0).PageBreakBefore = True
            ' With a single table, the same item gets both PageBreakBefore and PageBreakAfter.
            returnValue(returnValue.Count - 1).PageBreakAfter = True

            Return returnValue.ToArray

        End If

    End Function

#End Region

#Region "Cleanup"

    ''' <summary>
    ''' Closes the two scoreboard objects and calls Destructor on the three binding lists, then
    ''' always reports that the worksheet may close.
    ''' </summary>
    Public Function CloseWorksheet() As Boolean Implements IWorksheetControl.CloseWorksheet

        myLapScoreboard.CloseControl()
        myBestsScoreboard.CloseControl()

        myListOfPitstops.Destructor()
        myListOfDrivers.Destructor()
        myListOfStints.Destructor()

        Return True

    End Function

#End Region

#Region "IObject with RibbonBars"

    Public Function GetRibbonBars() As HHRibbonBar() Implements IWorksheetControl.GetRibbonBars

    End Function

#End Region


#Region "IWorksheetControlInternal"
    ''' <summary>
    ''' Always False; the worksheet name is tied to the car ID.
    ''' </summary>
    Public ReadOnly Property RenameAllowed As Boolean Implements IWorksheetControlInternal.RenameAllowed
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' True; BulkRefreshDataUIUpdateMessage batches are handled by the bulk branch of
    ''' ReceiveUIUpdateMessage.
    ''' </summary>
    Public ReadOnly Property UseBulkInitialization As Boolean Implements IUIUpdateControl.UseBulkInitialization
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Set to True by the CarID setter and by LoadFromXML when the car changes; nothing in this
    ''' class clears it.
    ''' </summary>
    Public Property ReinitializationFlag As Boolean Implements IUIUpdateControl.ReinitializationFlag
#End Region

#Region "IConfigurableScoreboardAppearance"

    ''' <summary>
    ''' Overridable, so a derived control can supply another icon.
    ''' </summary>
    Public Overridable ReadOnly Property WorksheetIcon As Icon _
        Implements IWorksheetControl.WorksheetIcon
        Get
            Return My.Resources.CarIcon
        End Get
    End Property

    Public ReadOnly Property WorksheetControl As Control _
        Implements IWorksheetControl.WorksheetControl
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property ScoreboardAppearanceViewModel As ScoreboardAppearanceViewModel _
        Implements IConfigurableScoreboardAppearance.ScoreboardAppearanceViewModel
        Get
            Return myScoreboardAppearanceViewModel
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Returns Nothing when the queue is empty, so callers must check for Nothing. Otherwise each
    ''' call returns a new list holding the queued messages and empties the shared queue, so no
    ''' message is returned twice.
    ''' </summary>
    Public Function BroadcastUIUpdateMessages() As List(Of IUIUpdateMessage) Implements IUIUpdateControl.BroadcastUIUpdateMessages
        'We must use a separate list here or we end up with memory leak as the WriteProcessorLoop outside this class does not remove references to the objects in the
        'list that we give it. It assumes that the objects are recreated each time BroadcastUIUpdateMessage is called. If we pass it the same objects over and over again,
        'the WriteProcessorLoop doesn't drop its references to the messages created the first time, so those items cannot be garbage collected.
        If myListOfUIUpdateMessagesForBroadcast.Count = 0 Then
            Return Nothing
        Else
            Dim returnValue As New List(Of IUIUpdateMessage)
            returnValue.AddRange(myListOfUIUpdateMessagesForBroadcast)
            myListOfUIUpdateMessagesForBroadcast.Clear()
            Return returnValue
        End If
    End Function

    ''' <summary>
    ''' Same pattern as BroadcastUIUpdateMessages: Nothing when empty, otherwise a fresh copy with
    ''' the shared database queue emptied.
    ''' </summary>
    Public Function GetDatabaseMessages() As List(Of IUIDbMessage) Implements IUIUpdateControl.GetDatabaseMessages
        'We must use a separate list here or we end up with memory leak as the WriteProcessorLoop outside this class does not remove references to the objects in the
        'list that we give it. It assumes that the objects are recreated each time BroadcastUIUpdateMessage is called. If we pass it the same objects over and over again,
        'the WriteProcessorLoop doesn't drop its references to the messages created the first time, so those items cannot be garbage collected.
        If myListOfDbMessagesForBroadcast.Count = 0 Then
            Return Nothing
        Else
            Dim returnValue As New List(Of IUIDbMessage)
            returnValue.AddRange(myListOfDbMessagesForBroadcast)
            myListOfDbMessagesForBroadcast.Clear()
            Return returnValue
        End If
    End Function

End Class
