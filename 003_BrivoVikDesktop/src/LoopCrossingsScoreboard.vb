' Keeps a live log of timing events in a virtual-mode grid: loop crossings, pit in and pit out,
' track status changes and pit light changes. Each incoming UI update message becomes a
' LoopCrossingRow. The row takes any status it lacks from the last known track status and pit
' lights, gets its cell colours computed once, and is inserted by session time into a master list,
' and also into a filtered list if it passes the car filter. The grid reads only the filtered
' list, on demand and optionally newest first. Two WinForms timers batch the work: one delays
' filter rebuilds and one merges repaints. The reverse-order choice, the user time offset and the
' filter are saved as XML, and the filtered rows can be exported to CSV.
Imports BrivoVik.Core.Definitions.UIUpdate.Interfaces
Imports BrivoVik.Desktop.Definitions.Worksheet
Imports BrivoVik.WinFormsControls.Filtering
Imports BrivoVik.WinFormsControls.Workbook
Imports BeldeVel.ProjectFramework.Definitions
Imports DevComponents.DotNetBar
Imports System.Text
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.Core.Definitions.UIUpdate.Database
Imports BrivoVik.Core.Definitions.UIUpdate
Imports System.Globalization
Imports System.IO
Imports BrivoVik.WinFormsControls

''' <summary>
''' The update framework feeds data in through ReceiveUIUpdateMessage and PaintControl.
''' RunsInUIThread returns True, so the grid and both timers are only touched from the UI thread.
''' </summary>
Public Class LoopCrossingsScoreboard
    Implements IWorksheetControlInternal, IUIUpdateControl, IFilterableControl, IProjectObject

#Region "Constants"

    ''' <summary>
    ''' Size of the window that InsertSortedBySessionTime scans backwards from the end. A row that
    ''' belongs before this window makes the scan carry on through the older rows.
    ''' </summary>
    Private Const numberOfRowsToSort As Integer = 50

#End Region

#Region "Private Properties"

    ''' <summary>
    ''' Backing field for ReinitializationFlag. This class only stores it and returns it.
    ''' </summary>
    Dim _ReinitializationFlag As Boolean

    ''' <summary>
    ''' Every row received since the last reset, kept in ascending SessionTime order. ApplyFilter
    ''' rebuilds the filtered list from it.
    ''' </summary>
    Private myAllRows As New List(Of LoopCrossingRow)
    ''' <summary>
    ''' The rows the grid and the CSV export show, also in ascending SessionTime order. Newest-first
    ''' display is done only by mapping indexes when cells are read, so this list is never
    ''' re-sorted.
    ''' </summary>
    Private myFilteredRows As New List(Of LoopCrossingRow)
    ''' <summary>
    ''' Mirrors chb_ReverseOrder. The constructor checks that box, so a new control lists the newest
    ''' row first.
    ''' </summary>
    Private myReverseOrder As Boolean = True

    ''' <summary>
    ''' Holds keys of the form "&lt;ItemID&gt;_&lt;PitStopIndex&gt;_in" (and "_out" in the next
    ''' set). Repeated pit stop messages then add each Pit In or Pit Out row only once. ClearAll
    ''' empties both sets.
    ''' </summary>
    Private myPitInSeen As New HashSet(Of String)
    Private myPitOutSeen As New HashSet(Of String)
    ''' <summary>
    ''' Last track status taken from PaintControl. AddRow copies it into rows that carry no status
    ''' of their own, and ClearAll sets it back to Unknown.
    ''' </summary>
    Private myLastFullCourseStatus As eTrackStatus = eTrackStatus.Unknown
    ''' <summary>
    ''' Last pit entry and exit light states, updated only by HandlePitLightChangedUIUpdateMessage.
    ''' AddRow copies them into every other row.
    ''' </summary>
    Private myLastPitEntryLight As ePitLightStatus = ePitLightStatus.Unknown
    Private myLastPitExitLight As ePitLightStatus = ePitLightStatus.Unknown

    ' UTC offset hours as reported in the live feed (set in PaintControl).
    Private myUTCOffsetHoursFromFeed As Double = 0
    ' User-settable time offset hours.
    Private myUserOffsetHours As Double = 0

    ' Total offset used for time-of-day log (sum of feed UTC offset + user offset).
    Private ReadOnly Property TotalOffsetHours As Double
        Get
            ' Example: a feed offset of 2 and a user offset of -0.5 give 1.5 hours.
            ' FormatTimeOfDay adds 5400 seconds from this.
            Return myUserOffsetHours + myUTCOffsetHoursFromFeed
        End Get
    End Property

    ''' <summary>
    ''' Holds the car and category visibility state. Car, category, driver-option and reset messages
    ''' are passed to it, and its FilterChanged event starts the delayed rebuild.
    ''' </summary>
    Private myFilterObject As New FilterObject
    ''' <summary>
    ''' Delay timer for filter rebuilds. Each filter change restarts it, so ApplyFilter runs once,
    ''' 200 ms after the last change in a burst.
    ''' </summary>
    Private myFilterTimer As New System.Windows.Forms.Timer With {.Interval = 200}
    ''' <summary>
    ''' One-shot timer that merges new rows into at most one grid refresh per second.
    ''' </summary>
    Private myPaintTimer As New System.Windows.Forms.Timer With {.Interval = 1000}
    ''' <summary>
    ''' True while a paint tick is waiting. SchedulePaintRefresh checks it so that only one tick is
    ''' queued at a time.
    ''' </summary>
    Private myPaintPending As Boolean = False

    ''' <summary>
    ''' Built in code rather than in the designer. SetupDGV puts it in virtual mode, so the grid
    ''' holds no cell values and only its RowCount has to be kept in step.
    ''' </summary>
    Private myDGV As New DataGridView()

    ''' <summary>
    ''' Save is called back to write the file, and RaiseAddObjectToProjectEvent to register this
    ''' control in a project.
    ''' </summary>
    Private mySaveSaveAsController As New SaveSaveAsController(AddressOf Save, AddressOf RaiseAddObjectToProjectEvent)
    ''' <summary>
    ''' Built in the constructor. Both export callbacks go to ExportToCsv, and the name function
    ''' reads Name each time it is called.
    ''' </summary>
    Private myCsvExportController As CsvExportController

#End Region

#Region "Create/Load Control"

    ''' <summary>
    ''' Builds the ribbon from the designer, then the grid, then the event wiring. The grid must
    ''' exist before the ribbon's place among the child controls is set.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        InitializeComponent()

        Dock = System.Windows.Forms.DockStyle.Fill
        Me.Name = "Loop Crossings Scoreboard"
        RibbonBar1.Dock = DockStyle.Top
        SetupDGV()
        Me.Controls.Add(myDGV)
        ' Moves RibbonBar1 to index 0 among the child controls after the grid has been added.
        Me.Controls.SetChildIndex(RibbonBar1, 0)

        myCsvExportController = New CsvExportController(AddressOf ExportToCsv, AddressOf ExportToCsv, Function() Me.Name)

        ' Checking the box raises CheckedChanged, which keeps myReverseOrder in step with the
        ' checkbox. The field already starts as True.
        chb_ReverseOrder.Checked = True

        ' Bind tb_Offset text to the double property.
        tb_Offset.DataBindings.Add("Text", Me, NameOf(TimeZoneOffset), False, DataSourceUpdateMode.OnPropertyChanged)

        ' Filter changes and timer ticks are the only ways the grid gets rebuilt or repainted.
        ' Rows added in between only mark a paint as pending.
        AddHandler myFilterObject.FilterChanged, AddressOf OnFilterChanged
        AddHandler myFilterTimer.Tick, AddressOf OnFilterTimerTick
        AddHandler myPaintTimer.Tick, AddressOf OnPaintTimerTick
    End Sub

    ''' <summary>
    ''' Configures a read-only, dark-themed virtual grid. Every cell value and colour is supplied by
    ''' the CellValueNeeded and CellFormatting handlers.
    ''' </summary>
    Private Sub SetupDGV()
        myDGV.Dock = DockStyle.Fill
        myDGV.VirtualMode = True
        myDGV.AllowUserToAddRows = False
        myDGV.AllowUserToDeleteRows = False
        myDGV.ReadOnly = True
        myDGV.RowHeadersVisible = False
        myDGV.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        myDGV.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        myDGV.BackgroundColor = Color.FromArgb(40, 40, 40)
        myDGV.GridColor = Color.FromArgb(70, 70, 70)
        myDGV.DefaultCellStyle.BackColor = Color.FromArgb(40, 40, 40)
        myDGV.DefaultCellStyle.ForeColor = Color.White
        ' Selection colours match the normal colours. Together with the SelectionChanged handler
        ' that clears the selection, the grid never shows a highlighted row.
        myDGV.DefaultCellStyle.SelectionBackColor = Color.FromArgb(40, 40, 40)
        myDGV.DefaultCellStyle.SelectionForeColor = Color.White
        myDGV.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(30, 30, 30)
        myDGV.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        myDGV.EnableHeadersVisualStyles = False
        myDGV.ColumnHeadersHeight = 22
        myDGV.RowTemplate.Height = 18

        ' Double-buffer the grid to reduce flicker
        Dim dgvType = GetType(DataGridView)
        ' DoubleBuffered is a non-public property of DataGridView, so it can only be set through
        ' reflection.
        dgvType.InvokeMember("DoubleBuffered", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.SetProperty, Nothing, myDGV, New Object() {True})

        ' Column order matters: both cell handlers switch on column indexes 0 to 7 in this order,
        ' and the CSV header uses the same order. Sorting is turned off because rows are always
        ' ordered by session time.
        myDGV.Columns.AddRange(
            New DataGridViewTextBoxColumn() With {.Name = "Type", .HeaderText = "Type", .Width = 80, .SortMode = DataGridViewColumnSortMode.NotSortable},
            New DataGridViewTextBoxColumn() With {.Name = "CarNumber", .HeaderText = "Car #", .Width = 60, .SortMode = DataGridViewColumnSortMode.NotSortable},
            New DataGridViewTextBoxColumn() With {.Name = "Detail", .HeaderText = "Detail", .Width = 140, .SortMode = DataGridViewColumnSortMode.NotSortable},
            New DataGridViewTextBoxColumn() With {.Name = "SessionTime", .HeaderText = "Session Time", .Width = 110, .SortMode = DataGridViewColumnSortMode.NotSortable},
            New DataGridViewTextBoxColumn() With {.Name = "TimeOfDay", .HeaderText = "Time of Day", .Width = 120, .SortMode = DataGridViewColumnSortMode.NotSortable},
            New DataGridViewTextBoxColumn() With {.Name = "TrackStatus", .HeaderText = "Track Status", .Width = 100, .SortMode = DataGridViewColumnSortMode.NotSortable},
            New DataGridViewTextBoxColumn() With {.Name = "PitEntry", .HeaderText = "Pit Entry", .Width = 80, .SortMode = DataGridViewColumnSortMode.NotSortable},
            New DataGridViewTextBoxColumn() With {.Name = "PitExit", .HeaderText = "Pit Exit", .Width = 80, .SortMode = DataGridViewColumnSortMode.NotSortable}
        )
        AddHandler myDGV.CellValueNeeded, AddressOf DGV_CellValueNeeded
        AddHandler myDGV.CellFormatting, AddressOf DGV_CellFormatting
        AddHandler myDGV.SelectionChanged, Sub() myDGV.ClearSelection()
    End Sub

#End Region

#Region "Time Zone Properties"

    ''' <summary>User-settable time offset in hours. Live feed offset is added automatically.</summary>
    Public Property TimeZoneOffset As Double
        Get
            ' Returns only the user part of the offset, never the feed part. The constructor binds
            ' tb_Offset's Text to this property, updating on each text change.
            Return myUserOffsetHours
        End Get
        Set(value As Double)
            ' Setting the same value returns early, which avoids a needless repaint when the
            ' binding writes back.
            If myUserOffsetHours = value Then Exit Property
            myUserOffsetHours = value
            ' Time of day is formatted when each cell is painted, so repainting is enough; no row
            ' is rebuilt.
            myDGV.Invalidate()
        End Set
    End Property

#End Region

#Region "DataGridView Integration"

    ''' <summary>
    ''' Maps a grid row to a list index. With reverse order, a list of 10 rows and grid row 0,
    ''' displayIndex is 9, the newest row.
    ''' </summary>
    Private Sub DGV_CellValueNeeded(sender As Object, e As DataGridViewCellValueEventArgs)
        ' RowCount changes only in SetGridRowCount, so the grid can ask for an index the list does
        ' not cover. Such requests are ignored.
        If e.RowIndex < 0 OrElse e.RowIndex >= myFilteredRows.Count Then Exit Sub
        Dim displayIndex As Integer = If(myReverseOrder, myFilteredRows.Count - 1 - e.RowIndex, e.RowIndex)
        Dim row = myFilteredRows(displayIndex)
        Select Case e.ColumnIndex
            Case 0 : e.Value = row.EventType
            Case 1 : e.Value = row.CarNumber
            Case 2 : e.Value = row.Detail
            ' Both time columns are formatted on each request, so a change of offset shows on the
            ' next repaint.
            Case 3 : e.Value = FormatSessionTime(row.SessionTime)
            Case 4 : e.Value = FormatTimeOfDay(row.TimeOfDay)
            Case 5 : e.Value = row.TrackStatus
            Case 6 : e.Value = row.PitEntryLight
            Case 7 : e.Value = row.PitExitLight
        End Select
    End Sub

    ''' <summary>
    ''' Reads the colours PrecomputeRowColors stored on the row. Columns 0, 5, 6 and 7 have their
    ''' own colour pair, and every other column uses the row default.
    ''' </summary>
    Private Sub DGV_CellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs)
        If e.RowIndex < 0 OrElse e.RowIndex >= myFilteredRows.Count Then Exit Sub
        Dim displayIndex As Integer = If(myReverseOrder, myFilteredRows.Count - 1 - e.RowIndex, e.RowIndex)
        Dim row = myFilteredRows(displayIndex)

        Dim rowBack As Color
        Dim rowFore As Color
        Select Case e.ColumnIndex
            Case 0 : rowBack = row.TypeBack : rowFore = row.TypeFore
            Case 5 : rowBack = row.TrackStatusBack : rowFore = row.TrackStatusFore
            Case 6 : rowBack = row.PitEntryBack : rowFore = row.PitEntryFore
            Case 7 : rowBack = row.PitExitBack : rowFore = row.PitExitFore
            Case Else : rowBack = row.DefaultBack : rowFore = row.DefaultFore
        End Select
        ' A Transparent back colour leaves the grid's default dark style in place.
        If rowBack <> Color.Transparent Then
            e.CellStyle.BackColor = rowBack
            e.CellStyle.ForeColor = rowFore
        End If
    End Sub

    ''' <summary>
    ''' Works out every colour pair once, when the row is added, so cell formatting is only a
    ''' lookup. The default pair is set first, because the status and light columns fall back to it.
    ''' </summary>
    Private Shared Sub PrecomputeRowColors(row As LoopCrossingRow)
        If row.RowBackColor <> Color.Transparent Then
            row.TypeBack = row.RowBackColor
            row.TypeFore = row.RowForeColor
            ' Pit In and Pit Out rows set ColorTypeOnly, so only their Type cell is coloured.
            ' Track status rows colour the whole row.
            If Not row.ColorTypeOnly Then
                row.DefaultBack = row.RowBackColor
                row.DefaultFore = row.RowForeColor
            End If
        End If

        If row.TrackStatusEnum <> eTrackStatus.Unknown Then
            ' Track status colours come from the user options. GetTextColor picks a readable text
            ' colour for each background.
            Dim bgColor = WinFormsControlsUserOptions.GetTrackStatusColour(row.TrackStatusEnum)
            row.TrackStatusBack = bgColor
            row.TrackStatusFore = BeldeVel.Core.WinForms.Helpers.ColorFunctionsWinForms.GetTextColor(bgColor)
        Else
            row.TrackStatusBack = row.DefaultBack
            row.TrackStatusFore = row.DefaultFore
        End If

        If row.PitEntryLightEnum <> ePitLightStatus.Unknown Then
            Dim c = GetPitLightColor(row.PitEntryLightEnum)
            If c <> Color.Transparent Then
                row.PitEntryBack = c
                row.PitEntryFore = BeldeVel.Core.WinForms.Helpers.ColorFunctionsWinForms.GetTextColor(c)
            Else
                row.PitEntryBack = row.DefaultBack
                row.PitEntryFore = row.DefaultFore
            End If
        Else
            row.PitEntryBack = row.DefaultBack
            row.PitEntryFore = row.DefaultFore
        End If

        If row.PitExitLightEnum <> ePitLightStatus.Unknown Then
            Dim c = GetPitLightColor(row.PitExitLightEnum)
            If c <> Color.Transparent Then
                row.PitExitBack = c
                row.PitExitFore = BeldeVel.Core.WinForms.Helpers.ColorFunctionsWinForms.GetTextColor(c)
            Else
                row.PitExitBack = row.DefaultBack
                row.PitExitFore = row.DefaultFore
            End If
        Else
            row.PitExitBack = row.DefaultBack
            row.PitExitFore = row.DefaultFore
        End If
    End Sub

    Private Shared Function GetPitLightColor(status As ePitLightStatus) As Color
        ' Red is checked before Green, and Green before Blue. A combined Red and Green state
        ' therefore shows red, and a state with none of the three returns Transparent, which
        ' callers treat as "use the default colours".
        If (status And ePitLightStatus.Red) <> 0 Then Return Color.Red
        If (status And ePitLightStatus.Green) <> 0 Then Return Color.Green
        If (status And ePitLightStatus.Blue) <> 0 Then Return Color.Blue
        Return Color.Transparent
    End Function

    ''' <summary>
    ''' Joins every set colour with "+", for example Red with Blue gives "Red+Blue". A value that is
    ''' not Unknown but has none of these bits gives an empty string.
    ''' </summary>
    Private Shared Function PitLightStatusLabel(status As ePitLightStatus) As String
        If status = ePitLightStatus.Unknown Then Return "Unknown"
        Dim parts As New List(Of String)
        If (status And ePitLightStatus.Red) <> 0 Then parts.Add("Red")
        If (status And ePitLightStatus.Green) <> 0 Then parts.Add("Green")
        If (status And ePitLightStatus.Blue) <> 0 Then parts.Add("Blue")
        Return String.Join("+", parts)
    End Function

    ''' <summary>
    ''' Gives short labels for the statuses listed here and passes any other status to the shared
    ''' helper.
    ''' </summary>
    Private Shared Function TrackStatusLabel(status As eTrackStatus) As String
        Select Case status
            Case eTrackStatus.Green : Return "Green"
            Case eTrackStatus.Yellow : Return "Yellow"
            Case eTrackStatus.Red : Return "Red"
            Case eTrackStatus.FullCourseYellow : Return "Full Course Yellow"
            Case eTrackStatus.LocalYellow : Return "Local Yellow"
            Case eTrackStatus.VirtualSafetyCar : Return "Virtual SC"
            Case eTrackStatus.PrepareFullCourseYellow : Return "Prepare FCY"
            Case eTrackStatus.Finish : Return "Finish"
            Case eTrackStatus.SlowZone : Return "Slow Zone"
            Case eTrackStatus.SlowZone60 : Return "Slow Zone 60"
            Case eTrackStatus.SlowZone120 : Return "Slow Zone 120"
            Case Else : Return BrivoVik.Core.Definitions.TrackStatusHelpers.GetTrackStatusAsString(status)
        End Select
    End Function


#End Region

#Region "Filtering"

    Private Sub OnFilterChanged(sender As Object, e As FilterChangedEventArgs)
        ScheduleFilterRefresh()
    End Sub

    ''' <summary>
    ''' Reversing only changes how indexes are mapped. The lists keep their ascending order, so a
    ''' repaint is enough.
    ''' </summary>
    Private Sub OnReverseOrderChanged(sender As Object, e As EventArgs) Handles chb_ReverseOrder.CheckedChanged
        myReverseOrder = chb_ReverseOrder.Checked
        myDGV.Invalidate()
    End Sub

    ''' <summary>
    ''' Stopping and then starting resets the 200 ms countdown, so a burst of filter changes
    ''' produces only one ApplyFilter.
    ''' </summary>
    Private Sub ScheduleFilterRefresh()
        myFilterTimer.Stop()
        myFilterTimer.Start()
    End Sub

    Private Sub OnFilterTimerTick(sender As Object, e As EventArgs)
        ' Stopped first so that a tick runs ApplyFilter only once.
        myFilterTimer.Stop()
        ApplyFilter()
    End Sub

    ''' <summary>
    ''' Rows for the safety car and rows with no car (track status and pit light rows) always pass.
    ''' With no known categories every row passes. ApplyFilter applies the same rules inline, so the
    ''' two must change together.
    ''' </summary>
    Private Function PassesFilter(row As LoopCrossingRow) As Boolean
        If row.IsSafetyCar OrElse String.IsNullOrEmpty(row.CarNumber) Then Return True
        If myFilterObject.ListOfKnownCategories.Count = 0 Then Return True
        Return myFilterObject.ShouldCarBeShown(row.CarNumber, False)
    End Function

    ''' <summary>
    ''' Rebuilds the filtered list by walking myAllRows in order. The filtered list therefore
    ''' inherits its sort order and needs no re-sort.
    ''' </summary>
    Private Sub ApplyFilter()
        myFilteredRows.Clear()
        If myFilterObject.ListOfKnownCategories.Count = 0 Then
            myFilteredRows.AddRange(myAllRows)
        Else
            If myFilteredRows.Capacity < myAllRows.Count Then myFilteredRows.Capacity = myAllRows.Count
            ' Caches the result per car number, so ShouldCarBeShown runs once per car per rebuild.
            ' Keys are compared by exact string, so "7" and "07" count as different cars.
            Dim cache As New Dictionary(Of String, Boolean)(StringComparer.Ordinal)
            For Each row In myAllRows
                If row.IsSafetyCar OrElse String.IsNullOrEmpty(row.CarNumber) Then
                    myFilteredRows.Add(row)
                Else
                    Dim visible As Boolean
                    If Not cache.TryGetValue(row.CarNumber, visible) Then
                        visible = myFilterObject.ShouldCarBeShown(row.CarNumber, False)
                        cache(row.CarNumber) = visible
                    End If
                    If visible Then myFilteredRows.Add(row)
                End If
            Next
        End If
        ' Row count and repaint are applied at once here, not through the paint timer.
        SetGridRowCount(myFilteredRows.Count)
        myDGV.Invalidate()
    End Sub

    ''' <summary>
    ''' Setting the same count does nothing. A smaller count first clears the grid to zero rows and
    ''' then sets the new count, while a larger count is set directly.
    ''' </summary>
    Private Sub SetGridRowCount(count As Integer)
        If myDGV.RowCount = count Then Exit Sub
        If count < myDGV.RowCount Then myDGV.RowCount = 0
        myDGV.RowCount = count
    End Sub

#End Region

#Region "IUIUpdateControl Implementation"

    ''' <summary>
    ''' A new random ID for each instance. It identifies this control in its database request.
    ''' </summary>
    Private myControlID As Guid = Guid.NewGuid()
    Public ReadOnly Property ControlID As Guid Implements Interfaces.IUIUpdateControl.ControlID, IWorksheetControl.ControlID
        Get
            Return myControlID
        End Get
    End Property

    Public Function GetDatabaseRequests() As DatabaseRequest() Implements Interfaces.IUIUpdateControl.GetDatabaseRequests
        ' Asks only for session data, with an empty key list.
        Return New DatabaseRequest() {
            New DatabaseRequest(eDatabaseRequestType.SessionData, New String() {}, myControlID)
        }
    End Function

    ''' <summary>
    ''' Called by the framework with session status. It takes the feed UTC offset and the current
    ''' track status used for later rows.
    ''' </summary>
    Public Sub PaintControl(aSessionUIUpdateMessage As SessionStatusUIUpdateMessage, aFlashFlag As Boolean) Implements Interfaces.IUIUpdateControl.PaintControl
        If aSessionUIUpdateMessage Is Nothing Then Exit Sub
        ' An offset of Double.MaxValue is ignored and the last one is kept. An unchanged offset
        ' also skips the repaint.
        If aSessionUIUpdateMessage.UTCOffset <> Double.MaxValue AndAlso aSessionUIUpdateMessage.UTCOffset <> myUTCOffsetHoursFromFeed Then
            myUTCOffsetHoursFromFeed = aSessionUIUpdateMessage.UTCOffset
            ' Time-of-day values change when the UTC offset changes; repaint.
            myDGV.Invalidate()
        End If

        ' A SafetyCar status is never stored, so rows added meanwhile keep the status seen before
        ' it.
        If aSessionUIUpdateMessage.TrackStatus <> eTrackStatus.SafetyCar AndAlso aSessionUIUpdateMessage.TrackStatus <> myLastFullCourseStatus Then
            myLastFullCourseStatus = aSessionUIUpdateMessage.TrackStatus
        End If
    End Sub

    ''' <summary>
    ''' Dispatches on the runtime type of the message. Any type not listed here is ignored.
    ''' </summary>
    Public Sub ReceiveUIUpdateMessage(anUpdateMessage As IUIUpdateMessage) Implements Interfaces.IUIUpdateControl.ReceiveUIUpdateMessage
        If TypeOf anUpdateMessage Is LoopCrossingUIUpdateMessage Then
            HandleLoopCrossingUIUpdateMessage(CType(anUpdateMessage, LoopCrossingUIUpdateMessage))
        ElseIf TypeOf anUpdateMessage Is PitstopUIUpdateMessage Then
            HandlePitStopUIUpdateMessage(CType(anUpdateMessage, PitstopUIUpdateMessage))
        ElseIf TypeOf anUpdateMessage Is CarUIUpdateMessage OrElse TypeOf anUpdateMessage Is CategoryUIUpdateMessage OrElse TypeOf anUpdateMessage Is DriverOptionsUIUpdateMessage Then
            myFilterObject.ReceiveUIUpdateMessage(anUpdateMessage)
        ElseIf TypeOf anUpdateMessage Is ResetUIUpdateMessage Then
            ' The filter gets the reset before ClearAll empties every list and all the remembered
            ' state.
            myFilterObject.ReceiveUIUpdateMessage(anUpdateMessage)
            ClearAll()
        ElseIf TypeOf anUpdateMessage Is BulkRefreshDataUIUpdateMessage Then
            ' Each message in the bulk refresh goes through this same method in its listed order,
            ' so nested rows are inserted exactly as live ones are.
            For Each msg As BaseUIUpdateMessage In CType(anUpdateMessage, BulkRefreshDataUIUpdateMessage).ListOfUIUpdateMessages
                ReceiveUIUpdateMessage(msg)
            Next
        ElseIf TypeOf anUpdateMessage Is TrackStatusChangedUIUpdateMessage Then
            HandleTrackStatusChangedUIUpdateMessage(CType(anUpdateMessage, TrackStatusChangedUIUpdateMessage))
        ElseIf TypeOf anUpdateMessage Is PitLightChangedUIUpdateMessage Then
            HandlePitLightChangedUIUpdateMessage(CType(anUpdateMessage, PitLightChangedUIUpdateMessage))
        End If
    End Sub

    Private Sub HandlePitLightChangedUIUpdateMessage(anUpdateMessage As PitLightChangedUIUpdateMessage)
        ' The new light is stored before the row is built. The row carries the other light's last
        ' known state, and AddRow fills in its label because that label is left empty here.
        If anUpdateMessage.IsPitEntry Then
            myLastPitEntryLight = anUpdateMessage.PitLightStatus
            AddRow(New LoopCrossingRow With {.EventType = "Pit Entry Light", .CarNumber = "", .Detail = PitLightStatusLabel(anUpdateMessage.PitLightStatus), .SessionTime = anUpdateMessage.SessionTime, .TimeOfDay = anUpdateMessage.TimeOfDay, .PitEntryLight = PitLightStatusLabel(anUpdateMessage.PitLightStatus), .PitEntryLightEnum = anUpdateMessage.PitLightStatus, .PitExitLightEnum = myLastPitExitLight})
        Else
            myLastPitExitLight = anUpdateMessage.PitLightStatus
            AddRow(New LoopCrossingRow With {.EventType = "Pit Exit Light", .CarNumber = "", .Detail = PitLightStatusLabel(anUpdateMessage.PitLightStatus), .SessionTime = anUpdateMessage.SessionTime, .TimeOfDay = anUpdateMessage.TimeOfDay, .PitEntryLightEnum = myLastPitEntryLight, .PitExitLight = PitLightStatusLabel(anUpdateMessage.PitLightStatus), .PitExitLightEnum = anUpdateMessage.PitLightStatus})
        End If
    End Sub

    ''' <summary>
    ''' Builds a row coloured across the whole row in the status colour. This handler does not
    ''' change myLastFullCourseStatus; only PaintControl does.
    ''' </summary>
    Private Sub HandleTrackStatusChangedUIUpdateMessage(anUpdateMessage As TrackStatusChangedUIUpdateMessage)
        Dim bgColor = WinFormsControlsUserOptions.GetTrackStatusColour(anUpdateMessage.TrackStatus)
        Dim row As New LoopCrossingRow With {
            .EventType = TrackStatusLabel(anUpdateMessage.TrackStatus),
            .CarNumber = "",
            .Detail = "",
            .SessionTime = anUpdateMessage.SessionTime,
            .TimeOfDay = anUpdateMessage.TimeOfDay,
            .TrackStatus = TrackStatusLabel(anUpdateMessage.TrackStatus),
            .TrackStatusEnum = anUpdateMessage.TrackStatus,
            .RowBackColor = bgColor,
            .RowForeColor = BeldeVel.Core.WinForms.Helpers.ColorFunctionsWinForms.GetTextColor(bgColor)
        }
        AddRow(row)
    End Sub

    Private Sub HandleLoopCrossingUIUpdateMessage(msg As LoopCrossingUIUpdateMessage)

        ' ItemID becomes the car number and LoopNumber the detail. The track status label stays
        ' empty when the status is Unknown, so AddRow fills it from the last known status.
        Dim row As New LoopCrossingRow With {
            .EventType = "Loop",
            .CarNumber = msg.ItemID,
            .Detail = msg.LoopNumber,
            .SessionTime = msg.LoopCrossingTime,
            .TimeOfDay = msg.CrossingTimeOfDay,
            .TrackStatusEnum = msg.TrackStatus,
            .TrackStatus = If(msg.TrackStatus <> eTrackStatus.Unknown, TrackStatusLabel(msg.TrackStatus), "")
        }
        ' A safety car crossing is shown as "SC Loop" and always passes the filter.
        AddRow(row, msg.IsSafetyCar)
    End Sub

    Private Sub HandlePitStopUIUpdateMessage(msg As PitstopUIUpdateMessage)
        ' Example key: ItemID "12" with PitStopIndex 3 gives "12_3", stored as "12_3_in" and
        ' "12_3_out".
        Dim key = $"{msg.ItemID}_{msg.PitStopIndex}"

        ' Add a Pit In row only when we haven't added one for this pit stop yet.
        If msg.PitInSessionTime > 0 AndAlso Not myPitInSeen.Contains(key & "_in") Then
            myPitInSeen.Add(key & "_in")
            ' Only the Type cell turns red, because ColorTypeOnly is set. The row's own track
            ' status is kept and AddRow does not overwrite it.
            AddRow(New LoopCrossingRow With {.EventType = "Pit In", .CarNumber = msg.ItemID, .Detail = msg.InDriverName, .SessionTime = msg.PitInSessionTime, .TimeOfDay = msg.PitInTimeOfDay, .RowBackColor = Color.Red, .RowForeColor = BeldeVel.Core.WinForms.Helpers.ColorFunctionsWinForms.GetTextColor(Color.Red), .TrackStatus = TrackStatusLabel(msg.TrackStatus), .TrackStatusEnum = msg.TrackStatus, .ColorTypeOnly = True})

        End If

        ' Add a Pit Out row only when we haven't added one for this pit stop yet.
        If msg.PitOutSessionTime > 0 AndAlso Not myPitOutSeen.Contains(key & "_out") Then
            myPitOutSeen.Add(key & "_out")
            AddRow(New LoopCrossingRow With {.EventType = "Pit Out", .CarNumber = msg.ItemID, .Detail = msg.OutDriverName, .SessionTime = msg.PitOutSessionTime, .TimeOfDay = msg.PitOutTimeOfDay, .RowBackColor = Color.Blue, .RowForeColor = BeldeVel.Core.WinForms.Helpers.ColorFunctionsWinForms.GetTextColor(Color.Blue), .TrackStatus = TrackStatusLabel(msg.TrackStatus), .TrackStatusEnum = msg.TrackStatus, .ColorTypeOnly = True})

        End If
    End Sub

    ''' <summary>
    ''' Common path for every new row: it sets the safety car flag, fills empty status columns from
    ''' the last known state, works out the colours, inserts the row in sorted order and schedules a
    ''' repaint.
    ''' </summary>
    Private Sub AddRow(row As LoopCrossingRow, Optional isSafetyCar As Boolean = False)
        row.IsSafetyCar = isSafetyCar
        If isSafetyCar Then
            ' Override the EventType displayed as "SC Loop"
            row.EventType = "SC Loop"
        End If

        ' Inherit UI statuses if they haven't already been explicitly set by the event handler
        If String.IsNullOrEmpty(row.TrackStatus) Then
            ' The test is on the label, not the enum, so a row whose handler left the label empty
            ' always takes the last known status.
            row.TrackStatusEnum = myLastFullCourseStatus
            row.TrackStatus = If(myLastFullCourseStatus <> eTrackStatus.Unknown, TrackStatusLabel(myLastFullCourseStatus), "")
        End If
        If String.IsNullOrEmpty(row.PitEntryLight) Then
            row.PitEntryLightEnum = myLastPitEntryLight
            row.PitEntryLight = If(myLastPitEntryLight <> ePitLightStatus.Unknown, PitLightStatusLabel(myLastPitEntryLight), "")
        End If
        If String.IsNullOrEmpty(row.PitExitLight) Then
            row.PitExitLightEnum = myLastPitExitLight
            row.PitExitLight = If(myLastPitExitLight <> ePitLightStatus.Unknown, PitLightStatusLabel(myLastPitExitLight), "")
        End If

        ' Colours must be set before the row becomes visible, because the cell handlers only read
        ' them.
        PrecomputeRowColors(row)
        ' Every row goes into the master list. Only a row that passes the filter goes into the
        ' visible list and schedules a paint, since the others cannot change the grid.
        InsertSortedBySessionTime(myAllRows, row)
        If PassesFilter(row) Then
            InsertSortedBySessionTime(myFilteredRows, row)
            SchedulePaintRefresh()
        End If
    End Sub

    ''' <summary>
    ''' Walks back from the end because rows usually arrive in time order. Example: times [10,20,30]
    ''' and a new row at 25: 30 &gt; 25 moves i to 1, 20 stops the walk, and the row goes in at
    ''' index 2, giving [10,20,25,30].
    ''' </summary>
    Private Shared Sub InsertSortedBySessionTime(list As List(Of LoopCrossingRow), row As LoopCrossingRow)
        Dim count = list.Count

        ' Scan for the insertion point within the most recent 50 rows.
        ' The list is sorted ascending by SessionTime.
        Dim lo As Integer = Math.Max(0, count - numberOfRowsToSort)  ' lowest candidate insertion index
        Dim hi As Integer = count - 1                               ' highest candidate insertion index

        ' Start from the most recent end and scan downwards until we find a row
        ' whose SessionTime is not greater than the new row (insertion point above it).
        Dim i As Integer = hi
        ' This first scan covers at most the last numberOfRowsToSort rows. Rows with an equal SessionTime
        ' stop the scan, so a new row lands after them and ties keep arrival order. For an empty
        ' list, lo is 0 and hi is -1, the loop is skipped and the row is inserted at index 0.
        While i >= lo AndAlso list(i).SessionTime > row.SessionTime
            i -= 1
        End While

        ' Example: with 60 rows, lo is 10. If all of the last 50 rows are later than the new row,
        ' i ends at 9 and the walk carries on through indexes 9 to 0.
        If i < lo AndAlso lo > 0 Then
            ' All recent rows are later than the new row; keep scanning the older rows.
            While i >= 0 AndAlso list(i).SessionTime > row.SessionTime
                i -= 1
            End While
            list.Insert(i + 1, row)
        Else
            ' Insert right after position i.
            list.Insert(i + 1, row)
        End If
    End Sub

    Private Sub SchedulePaintRefresh()
        ' The first new row starts the one-second timer. Rows added before the tick only join the
        ' same refresh.
        If myPaintPending Then Exit Sub
        myPaintPending = True
        myPaintTimer.Start()
    End Sub

    Private Sub OnPaintTimerTick(sender As Object, e As EventArgs)
        ' The timer is stopped so each tick fires once; the row count and the repaint are applied
        ' together.
        myPaintTimer.Stop()
        myPaintPending = False
        SetGridRowCount(myFilteredRows.Count)
        myDGV.Invalidate()
    End Sub

    ''' <summary>
    ''' Clears the rows, the pit stop keys and the last known statuses, then sets the grid's
    ''' RowCount straight to zero.
    ''' </summary>
    Private Sub ClearAll()
        myAllRows.Clear()
        myFilteredRows.Clear()
        myPitInSeen.Clear()
        myPitOutSeen.Clear()
        myLastFullCourseStatus = eTrackStatus.Unknown
        myLastPitEntryLight = ePitLightStatus.Unknown
        myLastPitExitLight = ePitLightStatus.Unknown
        myDGV.RowCount = 0
    End Sub

    Public ReadOnly Property RequiresPaint As Boolean Implements Interfaces.IUIUpdateControl.RequiresPaint
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Tells the framework to call this control on the UI thread, which the grid and the WinForms
    ''' timers require.
    ''' </summary>
    Public ReadOnly Property RunsInUIThread As Boolean Implements Interfaces.IUIUpdateControl.RunsInUIThread
        Get
            Return True
        End Get
    End Property

    Public Function GetInitializationMessages(aTargetControlID As Guid) As List(Of IUIUpdateMessage) Implements Interfaces.IUIUpdateControl.GetInitializationMessages
        ' This control supplies no initialisation messages; it relies on live and bulk refresh
        ' messages.
        Return Nothing
    End Function

    Public ReadOnly Property UseBulkInitialization As Boolean Implements Interfaces.IUIUpdateControl.UseBulkInitialization
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Only stored and returned here.
    ''' </summary>
    Public Property ReinitializationFlag As Boolean Implements Interfaces.IUIUpdateControl.ReinitializationFlag
        Get
            Return _ReinitializationFlag
        End Get
        Set(value As Boolean)
            _ReinitializationFlag = value
        End Set
    End Property

    Public Function BroadcastUIUpdateMessages() As List(Of IUIUpdateMessage) Implements Interfaces.IUIUpdateControl.BroadcastUIUpdateMessages
        Return Nothing
    End Function

    Public Function GetDatabaseMessages() As List(Of IUIDbMessage) Implements Interfaces.IUIUpdateControl.GetDatabaseMessages
        Return Nothing
    End Function

#End Region

#Region "IFilterableControl Implementation"

    Public ReadOnly Property FilterObject As FilterObject Implements IFilterableControl.FilterObject
        Get
            Return myFilterObject
        End Get
    End Property

    ''' <summary>
    ''' Rebuilds at once, without the 200 ms delay used for FilterChanged.
    ''' </summary>
    Public Sub RefreshFilter() Implements IFilterableControl.RefreshFilter
        ApplyFilter()
    End Sub

#End Region

#Region "IWorksheetControlInternal Implementation"

    Public ReadOnly Property CanBeSavedInLayout As Boolean Implements IWorksheetControl.CanBeSavedInLayout, IProjectObject.CanBeSavedInLayout
        Get
            Return True
        End Get
    End Property

    Public Function GetRibbonBar() As RibbonBar() Implements IWorksheetControl.GetRibbonBar, IProjectObject.GetRibbonBar
        ' Returns this control's own ribbon first, then the save ribbon and the CSV export ribbon.
        Return {RibbonBar1, mySaveSaveAsController.rbn_1, myCsvExportController.rbn_1}
    End Function

    Public Function GetWorksheetProjectControl() As IProjectObject Implements IWorksheetControl.GetWorksheetProjectControl, IProjectObject.GetWorksheetProjectControl
        Return Me
    End Function

    Public Property IsAddedToProject As Boolean Implements IWorksheetControl.IsAddedToProject, IProjectObject.IsAddedToProject
        Get
            Return mySaveSaveAsController.IsAddedToProject
        End Get
        Set(value As Boolean)
            mySaveSaveAsController.IsAddedToProject = value
        End Set
    End Property

    ''' <summary>
    ''' Each setting is read in its own Try, so one bad value does not stop the others, and a value
    ''' that fails to parse keeps the current setting. Setting Checked raises CheckedChanged, which
    ''' updates myReverseOrder.
    ''' </summary>
    Public Sub LoadFromXML(parentXMLElement As Xml.XmlElement) Implements IWorksheetControl.LoadFromXML, IProjectObject.LoadFromXML
        Try
            Dim node = parentXMLElement.SelectSingleNode("ReverseOrder")
            If node IsNot Nothing Then
                chb_ReverseOrder.Checked = Boolean.Parse(node.InnerText)
            End If
        Catch
        End Try
        Try
            Dim node = parentXMLElement.SelectSingleNode("TimeZoneOffset")
            ' Parsed with the invariant culture to match SaveToXML, so the decimal separator works
            ' under any locale.
            If node IsNot Nothing Then TimeZoneOffset = Double.Parse(node.InnerText, CultureInfo.InvariantCulture)
        Catch
        End Try
        ' The filter is loaded last and applied at once, so the grid matches the loaded filter
        ' straight away.
        If myFilterObject IsNot Nothing Then
            myFilterObject.LoadXML(parentXMLElement)
            ApplyFilter()
        End If
    End Sub

    ''' <summary>
    ''' Writes ReverseOrder and TimeZoneOffset as child elements, then lets the filter add its own
    ''' XML under the same parent. LoadFromXML reads the same element names.
    ''' </summary>
    Public Sub SaveToXML(parentXMLElement As Xml.XmlElement) Implements IWorksheetControl.SaveToXML, IProjectObject.SaveToXML
        Dim xmlDoc = parentXMLElement.OwnerDocument
        Dim reverseElem = xmlDoc.CreateElement("ReverseOrder")
        reverseElem.InnerText = chb_ReverseOrder.Checked.ToString()
        parentXMLElement.AppendChild(reverseElem)
        Dim offsetElem = xmlDoc.CreateElement("TimeZoneOffset")
        offsetElem.InnerText = TimeZoneOffset.ToString(CultureInfo.InvariantCulture)
        parentXMLElement.AppendChild(offsetElem)
        If myFilterObject IsNot Nothing Then
            myFilterObject.SaveXML(parentXMLElement)
        End If
    End Sub

#End Region

#Region "IWorksheetControl implementation"

    Public Property Name As String Implements IFilterableControl.Name, IProjectObject.Name, IWorksheetControl.WorksheetName, IProjectObject.WorksheetName
        Get
            Return MyBase.Name
        End Get
        Set(value As String)
            ' Setting an unchanged name returns early, so WorksheetNameChanged is raised only on a
            ' real rename.
            If value = MyBase.Name Then Return
            MyBase.Name = value
            RaiseEvent WorksheetNameChanged(Me, value)
        End Set
    End Property

    Public ReadOnly Property RenameAllowed As Boolean Implements IWorksheetControl.RenameAllowed, IProjectObject.RenameAllowed
        Get
            Return True
        End Get
    End Property

    Public Event RequestCloseWorksheet As RequestCloseWorksheetEventHandler Implements IWorksheetControl.RequestCloseWorksheet
    Public Event WorksheetNameChanged As WorksheetNameChangedEventHandler Implements IWorksheetControl.WorksheetNameChanged
    Public Event ObjectNameChanged As ObjectNameChangedEventHandler Implements IProjectObject.ObjectNameChanged
    Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged
    Public Event AddNewWorksheet As AddNewWorksheetEventHandler Implements IWorksheetControl.AddNewWorksheet

    ''' <summary>
    ''' Stops and disposes both timers and the filter object, and always returns True. After this
    ''' the timers must not be started again.
    ''' </summary>
    Public Function CloseWorksheet() As Boolean Implements IWorksheetControl.CloseWorksheet, IProjectObject.CloseWorksheet
        myFilterTimer.Stop()
        myFilterTimer.Dispose()
        myPaintTimer.Stop()
        myPaintTimer.Dispose()
        myFilterObject.Dispose()
        Return True
    End Function

    Public Function GetRibbonBars() As Definitions.PlugInFramework.HHRibbonBar() Implements IWorksheetControl.GetRibbonBars
        Return Nothing
    End Function

    Public ReadOnly Property WorksheetIcon As Icon Implements IWorksheetControl.WorksheetIcon, IProjectObject.WorksheetIcon
        Get
            Return My.Resources.Resources.ScoreboardIcon
        End Get
    End Property

    Public ReadOnly Property WorksheetControl As Control Implements IWorksheetControl.WorksheetControl
        Get
            Return Me
        End Get
    End Property

#End Region

#Region "ISaveableContainerToProjectFolder"

    Public Sub RaiseAddObjectToProjectEvent() Implements IProjectObject.RaiseAddObjectToProjectEvent
        ' Sends the current Name with the event arguments.
        RaiseEvent AddObjectToProject(Me, New AddObjectToProjectEventArgs(Me, Name))
    End Sub

    Public Event AddObjectToProject As EventHandler(Of AddObjectToProjectEventArgs) Implements IProjectObject.AddObjectToProject
    Public Property InMemoryID As Guid Implements IProjectObject.InMemoryID

    Public Function Clone() As IProjectObject Implements IProjectObject.Clone
        ' MemberwiseClone is a shallow copy, so the clone shares the row lists, timers, grid and
        ' controllers with this instance.
        Return DirectCast(MemberwiseClone(), IProjectObject)
    End Function

    ''' <summary>
    ''' Records the path first, then reads the root element "Scoreboard" that Save writes and passes
    ''' it to LoadFromXML. Load always returns True.
    ''' </summary>
    Public Function Load(filePath As String) As Boolean Implements IProjectObject.Load
        mySaveSaveAsController.SetValues(filePath)

        Dim xmlDoc As New Xml.XmlDocument()
        xmlDoc.Load(filePath)
        Dim scoreboardNode = xmlDoc.SelectSingleNode("Scoreboard")
        LoadFromXML(CType(scoreboardNode, Xml.XmlElement))
        Return True
    End Function

    ''' <summary>
    ''' Builds the whole document in memory under a "Scoreboard" root, then writes it indented.
    ''' CloseOutput closes the file when the Using block ends.
    ''' </summary>
    Public Sub Save(filePath As String) Implements IProjectObject.Save
        mySaveSaveAsController.SetValues(filePath)
        Dim spreadXmlWriterSettings As New Xml.XmlWriterSettings With {.Indent = True, .CloseOutput = True}
        Using writer As Xml.XmlWriter = Xml.XmlWriter.Create(filePath, spreadXmlWriterSettings)
            Dim xmlDoc As New Xml.XmlDocument()
            Dim scoreboardElem = xmlDoc.CreateElement("Scoreboard")
            xmlDoc.AppendChild(scoreboardElem)
            SaveToXML(scoreboardElem)
            xmlDoc.WriteTo(writer)
        End Using
    End Sub

    Public Property UpdatedSinceOpen As Boolean Implements IProjectObject.UpdatedSinceOpen
        Get
            ' Always reports the control as changed, and the setter ignores its value.
            Return True
        End Get
        Set(value As Boolean)

        End Set
    End Property

    Public ReadOnly Property KeepOpen As Boolean Implements IProjectObject.KeepOpen
        Get
            Return False
        End Get
    End Property

#End Region

#Region "CSV Export"

    ''' <summary>
    ''' Writes the filtered rows in the same order the grid shows them, with the header in the
    ''' grid's column order. The time columns use the current total offset. File.WriteAllText writes
    ''' UTF-8 without a byte order mark.
    ''' </summary>
    Private Sub ExportToCsv(aFilePath As String)
        Dim sb As New StringBuilder()
        sb.AppendLine("Type,Car #,Detail,Session Time,Time of Day,Track Status,Pit Entry,Pit Exit")
        If myReverseOrder Then
            For i = myFilteredRows.Count - 1 To 0 Step -1
                Dim r = myFilteredRows(i)
                sb.AppendLine($"{EscapeCsv(r.EventType)},{EscapeCsv(r.CarNumber)},{EscapeCsv(r.Detail)},{EscapeCsv(FormatSessionTime(r.SessionTime))},{EscapeCsv(FormatTimeOfDay(r.TimeOfDay))},{EscapeCsv(r.TrackStatus)},{EscapeCsv(r.PitEntryLight)},{EscapeCsv(r.PitExitLight)}")
            Next
        Else
            For Each r In myFilteredRows
                sb.AppendLine($"{EscapeCsv(r.EventType)},{EscapeCsv(r.CarNumber)},{EscapeCsv(r.Detail)},{EscapeCsv(FormatSessionTime(r.SessionTime))},{EscapeCsv(FormatTimeOfDay(r.TimeOfDay))},{EscapeCsv(r.TrackStatus)},{EscapeCsv(r.PitEntryLight)},{EscapeCsv(r.PitExitLight)}")
            Next
        End If
        IO.File.WriteAllText(aFilePath, sb.ToString())
    End Sub

    ''' <summary>
    ''' Session time in seconds as m:ss.fff, or h:mm:ss.fff from one hour on.
    ''' </summary>
    Private Shared Function FormatSessionTime(seconds As Double) As String
        ' Turns session seconds into text through the shared lap time helper.
        Return BeldeVel.Core.NETStandard.Helpers.LapTimeStrings.GetTimeString(seconds)
    End Function

    ''' <summary>
    ''' Time of day in seconds, shifted by the total offset and wrapped into one day, as
    ''' HH:mm:ss.fff. Example: 3600 s with a total offset of -2 h gives "23:00:00.000".
    ''' </summary>
    Private Function FormatTimeOfDay(seconds As Double) As String
        ' VB's Mod keeps the sign of the dividend, so 86400 is added and Mod applied again to
        ' bring negative values into 0 to 86399. Example: 90000 s with a zero offset gives 3600,
        ' shown as "01:00:00.000".
        Dim lShifted As Double = ((seconds + TotalOffsetHours * 3600) Mod 86400 + 86400) Mod 86400
        ' Rounds to whole milliseconds before making the TimeSpan. A value of 86399.9996 rounds to
        ' a full day, and since "hh" shows only the hours part it prints "00:00:00.000".
        Return TimeSpan.FromMilliseconds(Math.Round(lShifted * 1000)).ToString("hh\:mm\:ss\.fff")
    End Function

    ''' <summary>
    ''' Null becomes an empty field. A value containing a comma, a quote or a line break is wrapped
    ''' in quotes with inner quotes doubled, so Smith, "J" becomes "Smith, ""J""".
    ''' </summary>
    Private Shared Function EscapeCsv(s As String) As String
        If s Is Nothing Then Return ""
        If s.Contains(",") OrElse s.Contains("""") OrElse s.Contains(vbCr) OrElse s.Contains(vbLf) Then
            Return """" & s.Replace("""", """""") & """"
        End If
        Return s
    End Function

#End Region


End Class
