' Implements a dialog for picking a recorded replay by drilling down through series, year, event,
' session and protocol lists. Each level's selection fills the next list, and the chosen protocol
' filters the session's replays down to one selected replay. On open and after a refresh, the
' lists are rebuilt from top to bottom by name, so the previous choice is kept where it still
' exists. The form then checks that the replay's protocol matches the active championship and
' offers to switch championships through a supplied callback. On close, the selection is written
' to user settings for the next time the dialog opens.
Imports BrivoVik.Core
Imports BeldeVel.Core.NETCore
Imports Helpers = BeldeVel.Core.NETStandard.Helpers

Public Class ReplaySelectorForm
    Inherits BrivoVik.WinFormsControls.BaseHHForm

#Region "Properties"
    Public Property Replays As ReplaysResult
    Public Property ActiveChampionship As ChampionshipProjectItem
    Public ReadOnly Property ActiveProtocolId As String
        Get
            ' Lower-cased so that it can be compared with SelectedReplay.ProtocolId. That
            ' comparison is case-sensitive, so a replay matches only if its ProtocolId is already
            ' lower-case. Throws if ActiveChampionship is Nothing.
            Return Helpers.PropertyHelper.ToStringInvariant(ActiveChampionship.ConnectionProtocolID).ToLowerInvariant
        End Get
    End Property
    Public Property SelectedSeries As SeriesReplay
    Public Property SelectedYear As YearReplay
    Public Property SelectedEvent As EventReplay
    Public Property SelectedSession As SessionReplay
    Public Property SelectedReplay As ReplayFile
    ''' <summary>
    ''' Supplied by the caller and awaited by the Refresh button to fetch a new ReplaysResult. When
    ''' it is Nothing, the button does nothing.
    ''' </summary>
    Public Property RefreshReplays As Func(Of Task(Of ReplaysResult))
    ''' <summary>
    ''' Called with the replay's protocol parsed as a Guid. It returns the championship that is now
    ''' active, or Nothing if no switch happened.
    ''' </summary>
    Public Property ChangeActiveChampionship As Func(Of Guid, ChampionshipProjectItem)

    ''' <summary>
    ''' Holds the lists in left-to-right screen order. Arrow-key navigation uses the index into this
    ''' list to find a neighbour.
    ''' </summary>
    Private orderedListBoxes As List(Of ListBox)
    ''' <summary>
    ''' Kept index-aligned with orderedListBoxes, so the header at position i belongs to the list at
    ''' position i.
    ''' </summary>
    Private headerLabels As List(Of Label)
    Private defaultListBackColor As Color
    Private defaultHeaderForeColor As Color
    ''' <summary>
    ''' While True, the SelectedIndexChanged handlers return at once. This stops one Populate call
    ''' from cascading into the next level while a saved selection is being restored.
    ''' </summary>
    Private isRestoring As Boolean = False
    ''' <summary>
    ''' These hold the names restored from settings in the constructor. They are used only once, by
    ''' InitializeLists. PopulateProtocols also overwrites savedProtocol.
    ''' </summary>
    Private savedSeriesName As String
    Private savedYear As String
    Private savedEvent As String
    Private savedSession As String
    Private savedProtocol As String
    Private savedReplay As String

    ' Which list currently owns the keyboard highlight (Enter/arrow navigation)?
    Private currentHighlightedList As ListBox
#End Region

#Region "Constructor/Init"
    Public Sub New(allReplays As ReplaysResult, championship As ChampionshipProjectItem, refreshReplaysCmd As Func(Of Task(Of ReplaysResult)), changeChampionshipCmd As Func(Of Guid, ChampionshipProjectItem))
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        MaximizeBox = False
        FormBorderStyle = FormBorderStyle.Fixed3D
        ' This is the default result, so closing through Cancel or the window frame reports
        ' Cancel. Only a successful load sets OK.
        DialogResult = DialogResult.Cancel

        Me.Replays = allReplays
        Me.ActiveChampionship = championship
        RefreshReplays = refreshReplaysCmd
        ChangeActiveChampionship = changeChampionshipCmd

        'build a list in the left-to-right order of controls so we know, for example, where to go if left or right arrow is pressed
        orderedListBoxes = New List(Of ListBox) From {lstSeries, lstYears, lstEvents, lstSessions, lstProtocols}
        headerLabels = New List(Of Label) From {SeriesHeaderLabel, YearHeaderLabel, EventHeaderLabel, SessionHeaderLabel, ProtocolHeaderLabel}
        defaultListBackColor = lstSeries.BackColor
        defaultHeaderForeColor = SeriesHeaderLabel.ForeColor
        ' Owner-drawn variable height lets long event and session names wrap onto several lines.
        ' The MeasureItem and DrawItem handlers below do this.
        lstEvents.DrawMode = DrawMode.OwnerDrawVariable
        lstSessions.DrawMode = DrawMode.OwnerDrawVariable
        ActiveChampionshipLabel.Text = ActiveChampionship.Name

        ' These settings must be read before InitializeLists, which passes them down the chain of
        ' Populate calls.
        savedSeriesName = My.Settings.LastReplaySeriesName
        savedYear = My.Settings.LastReplayYear
        savedEvent = My.Settings.LastReplayEvent
        savedSession = My.Settings.LastReplaySession
        savedProtocol = My.Settings.LastReplayProtocol
        savedReplay = My.Settings.LastReplayName

        InitializeLists()

        ResetWarnings()

        'set current highlighted list so that we can differentiate that list from the others on focus
        HighlightCurrentList(lstSeries)
    End Sub

    ''' <summary>
    ''' Each level is filled in order because every Populate call reads the Selected* property set
    ''' by the call before it. For example, PopulateEvents uses SelectedYear, which PopulateYears
    ''' has just set.
    ''' </summary>
    Private Sub InitializeLists()
        isRestoring = True
        PopulateSeries(savedSeriesName)
        PopulateYears(savedYear)
        PopulateEvents(savedEvent)
        PopulateSessions(savedSession)
        PopulateProtocols(savedProtocol)
        PopulateReplays(savedReplay)
        isRestoring = False

        ' Chooses the list that gets focus after restoring, so keyboard input starts in the
        ' deepest list that has a selection.
        Dim targetListBox As ListBox = lstProtocols
        If targetListBox.SelectedItem Is Nothing Then
            If lstProtocols.SelectedItem IsNot Nothing Then
                targetListBox = lstProtocols
            ElseIf lstSessions.SelectedItem IsNot Nothing Then
                targetListBox = lstSessions
            ElseIf lstEvents.SelectedItem IsNot Nothing Then
                targetListBox = lstEvents
            ElseIf lstYears.SelectedItem IsNot Nothing Then
                targetListBox = lstYears
            Else
                targetListBox = lstSeries
            End If
        End If
        targetListBox.Focus()
        HighlightCurrentList(targetListBox)

    End Sub
#End Region

#Region "Methods"
    ''' <summary>
    ''' The list is unbound first, then rebound, so the control reloads even when it receives the
    ''' same collection instance. The saved name is matched by exact string equality. If nothing
    ''' matches, the first series is used.
    ''' </summary>
    Private Sub PopulateSeries(Optional previousSeriesName As String = Nothing)
        lstSeries.DataSource = Nothing
        lstSeries.DataSource = Replays?.Series
        lstSeries.DisplayMember = "Name"

        If previousSeriesName IsNot Nothing AndAlso Replays?.Series IsNot Nothing Then
            lstSeries.SelectedItem = Replays.Series.FirstOrDefault(Function(x) x.Name = previousSeriesName)
        End If
        'if nothing selected, force select the first one (otherwise we lose our years, events, etc)
        If lstSeries.SelectedItem Is Nothing AndAlso lstSeries.Items.Count > 0 Then
            lstSeries.SelectedIndex = 0
        End If

        ' This is set explicitly because, during restore, the SelectedIndexChanged handler has
        ' returned early and has not set it.
        SelectedSeries = TryCast(lstSeries.SelectedItem, SeriesReplay)
    End Sub

    ''' <summary>
    ''' When the series has no years, every level below is cleared, so no stale events, sessions or
    ''' protocols remain from an earlier series.
    ''' </summary>
    Private Sub PopulateYears(Optional previousYear As String = Nothing)
        lstYears.DataSource = Nothing
        lstYears.DataSource = SelectedSeries?.Years
        lstYears.DisplayMember = "Year"

        If previousYear IsNot Nothing AndAlso SelectedSeries?.Years IsNot Nothing Then
            lstYears.SelectedItem = SelectedSeries.Years.FirstOrDefault(Function(x) x.Year = previousYear)
        End If
        'if nothing selected, force select the first one (otherwise we lose our events, sessions, protocols)
        If lstYears.SelectedItem Is Nothing AndAlso lstYears.Items.Count > 0 Then
            lstYears.SelectedIndex = 0
        ElseIf lstYears.Items.Count = 0 Then
            ClearEventsSessionsProtocolsReplays()
        End If

        SelectedYear = TryCast(lstYears.SelectedItem, YearReplay)
    End Sub

    ''' <summary>
    ''' Follows the same pattern as PopulateYears, one level down. No events clears sessions,
    ''' protocols and the replay.
    ''' </summary>
    Private Sub PopulateEvents(Optional previousEvent As String = Nothing)
        lstEvents.DataSource = Nothing
        lstEvents.DataSource = SelectedYear?.Events
        lstEvents.DisplayMember = "Name"

        If previousEvent IsNot Nothing AndAlso SelectedYear?.Events IsNot Nothing Then
            lstEvents.SelectedItem = SelectedYear.Events.FirstOrDefault(Function(x) x.Name = previousEvent)
        End If
        'if nothing selected, force select the first one (otherwise we lose our events, sessions, protocols)
        If lstEvents.SelectedItem Is Nothing AndAlso lstEvents.Items.Count > 0 Then
            lstEvents.SelectedIndex = 0
        ElseIf lstEvents.Items.Count = 0 Then
            ClearSessionsProtocolsReplays()
        End If

        SelectedEvent = TryCast(lstEvents.SelectedItem, EventReplay)
    End Sub

    ''' <summary>
    ''' No sessions clears the protocol list and the replay.
    ''' </summary>
    Private Sub PopulateSessions(Optional previousSession As String = Nothing)
        lstSessions.DataSource = Nothing
        lstSessions.DataSource = SelectedEvent?.Sessions
        lstSessions.DisplayMember = "Name"

        If previousSession IsNot Nothing AndAlso SelectedEvent?.Sessions IsNot Nothing Then
            lstSessions.SelectedItem = SelectedEvent.Sessions.FirstOrDefault(Function(x) x.Name = previousSession)
        End If
        'if nothing selected, force select the first one (otherwise we lose our protocols and replays)
        If lstSessions.SelectedItem Is Nothing AndAlso lstSessions.Items.Count > 0 Then
            lstSessions.SelectedIndex = 0
        ElseIf lstSessions.Items.Count = 0 Then
            ClearProtocolsReplays()
        End If

        SelectedSession = TryCast(lstSessions.SelectedItem, SessionReplay)
    End Sub

    Private Sub PopulateProtocols(Optional previousProtocol As String = Nothing)
        lstProtocols.DataSource = Nothing
        ' Builds the unique protocol strings of the session's replays. For example, replays with
        ' protocols A, A, B give the list [A, B]. When there is no session or no replays, this is
        ' Nothing and the list is unbound.
        Dim distinctProtocols = SelectedSession?.Replays?.Select(Function(r) r.BrivoVikProtocol).Distinct.ToList
        lstProtocols.DataSource = distinctProtocols

        If previousProtocol IsNot Nothing AndAlso distinctProtocols IsNot Nothing Then
            'need to find protocol by matching string so we don't change the protocol selection to something different
            lstProtocols.SelectedItem = distinctProtocols.FirstOrDefault(Function(x) x = previousProtocol)
        End If

        'if nothing selected, force select the first one
        If lstProtocols.SelectedItem Is Nothing AndAlso lstProtocols.Items.Count > 0 Then
            lstProtocols.SelectedIndex = 0
        ElseIf lstProtocols.Items.Count = 0 Then
            'clear replays if no protocols are found
            ClearReplays()
        End If
        ' Records the shown protocol, or Nothing when the list is empty.
        savedProtocol = TryCast(lstProtocols.SelectedItem, String)
    End Sub

    ''' <summary>
    ''' Does not fill a list. It only picks SelectedReplay and shows its name.
    ''' </summary>
    Private Sub PopulateReplays(Optional previousReplayName As String = Nothing)
        ' Takes the protocol from the list control rather than a property, so it must run after
        ' PopulateProtocols.
        Dim selectedProtocol As String = TryCast(lstProtocols.SelectedItem, String)
        ' A Nothing protocol means no filtering, so all of the session's replays are kept. With
        ' protocols [A, A, B] and B selected, one replay remains.
        Dim filteredReplays = SelectedSession?.Replays?.Where(Function(r) selectedProtocol Is Nothing OrElse r.BrivoVikProtocol = selectedProtocol).ToList

        ' Cleared first, so a session without replays leaves no replay from an earlier session.
        SelectedReplay = Nothing
        If filteredReplays IsNot Nothing AndAlso filteredReplays.Count > 0 Then
            If previousReplayName IsNot Nothing AndAlso filteredReplays.Count > 0 Then
                SelectedReplay = filteredReplays.FirstOrDefault(Function(r) r.Name = previousReplayName)
            End If
            ' Falls back to the first filtered replay when the saved name is Nothing or no longer
            ' present.
            If SelectedReplay Is Nothing Then SelectedReplay = filteredReplays.FirstOrDefault
        End If
        ReplayNameValueLabel.Text = SelectedReplay?.Name
        ' Any earlier protocol-mismatch warning refers to the old replay, so it is hidden once the
        ' replay may have changed.
        ResetWarnings()
    End Sub

    ''' <summary>
    ''' The Clear methods chain downward, so each one clears its own level and every level below it.
    ''' </summary>
    Private Sub ClearEventsSessionsProtocolsReplays()
        lstEvents.DataSource = Nothing
        ClearSessionsProtocolsReplays()
    End Sub

    Private Sub ClearSessionsProtocolsReplays()
        lstSessions.DataSource = Nothing
        ClearProtocolsReplays()
    End Sub

    Private Sub ClearProtocolsReplays()
        lstProtocols.DataSource = Nothing
        ClearReplays()
    End Sub

    ''' <summary>
    ''' Clearing the replay also blanks its label, so the Load button sees no selection.
    ''' </summary>
    Private Sub ClearReplays()
        SelectedReplay = Nothing
        ReplayNameValueLabel.Text = ""
    End Sub

    ''' <summary>
    ''' Each user selection change refills only the next level. That level's Populate call then
    ''' selects its own first item, which raises that list's SelectedIndexChanged in turn and
    ''' cascades on down to the replay.
    ''' </summary>
    Private Sub lstSeries_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles lstSeries.SelectedIndexChanged
        If isRestoring Then Exit Sub
        SelectedSeries = TryCast(lstSeries.SelectedItem, SeriesReplay)
        PopulateYears()
    End Sub

    Private Sub lstYears_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles lstYears.SelectedIndexChanged
        If isRestoring Then Exit Sub
        SelectedYear = TryCast(lstYears.SelectedItem, YearReplay)
        PopulateEvents()
    End Sub

    Private Sub lstEvents_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles lstEvents.SelectedIndexChanged
        If isRestoring Then Exit Sub
        SelectedEvent = TryCast(lstEvents.SelectedItem, EventReplay)
        PopulateSessions()
    End Sub

    Private Sub lstSessions_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles lstSessions.SelectedIndexChanged
        If isRestoring Then Exit Sub
        SelectedSession = TryCast(lstSessions.SelectedItem, SessionReplay)
        PopulateProtocols()
    End Sub

    ''' <summary>
    ''' Measures the wrapped text height at the list's inner width, less a margin. For example, with
    ''' a ClientSize width of 200, the text wraps at 194. If it measures 30 pixels high, the row
    ''' becomes 34, but never shorter than one font line.
    ''' </summary>
    Private Sub lstSessions_MeasureItem(sender As Object, e As MeasureItemEventArgs) Handles lstSessions.MeasureItem
        If e.Index < 0 OrElse e.Index >= lstSessions.Items.Count Then
            e.ItemHeight = lstSessions.Font.Height
            Return
        End If
        Dim text As String = lstSessions.GetItemText(lstSessions.Items(e.Index))
        Dim availWidth As Integer = Math.Max(10, lstSessions.ClientSize.Width - 6)
        Dim proposed As Size = New Size(availWidth, Integer.MaxValue)
        Dim measured As Size = TextRenderer.MeasureText(e.Graphics, text, lstSessions.Font, proposed, TextFormatFlags.Left Or TextFormatFlags.WordBreak)
        e.ItemHeight = Math.Max(lstSessions.Font.Height, measured.Height + 4)
        e.ItemWidth = measured.Width
    End Sub

    Private Sub lstSessions_DrawItem(sender As Object, e As DrawItemEventArgs) Handles lstSessions.DrawItem
        ' The background is drawn before the index check, so an empty list or an out-of-range
        ' index still gets a cleared row.
        e.DrawBackground()
        If e.Index < 0 OrElse e.Index >= lstSessions.Items.Count Then
            Return
        End If
        Dim text As String = lstSessions.GetItemText(lstSessions.Items(e.Index))
        Dim foreColor As Color = If((e.State And DrawItemState.Selected) = DrawItemState.Selected, SystemColors.HighlightText, lstSessions.ForeColor)
        Dim backColor As Color = If((e.State And DrawItemState.Selected) = DrawItemState.Selected, SystemColors.Highlight, lstSessions.BackColor)
        Using b = New SolidBrush(backColor)
            e.Graphics.FillRectangle(b, e.Bounds)
        End Using
        ' The text rectangle is inset by 2 pixels on each side to match the margin reserved in
        ' MeasureItem. Its width follows the client width rather than e.Bounds, so wrapping uses
        ' the same width that was measured.
        Dim textRect As Rectangle = New Rectangle(e.Bounds.X + 2, e.Bounds.Y + 2, Math.Max(2, lstSessions.ClientSize.Width - 4), e.Bounds.Height - 4)
        TextRenderer.DrawText(e.Graphics, text, lstSessions.Font, textRect, foreColor, TextFormatFlags.Left Or TextFormatFlags.WordBreak)
        e.DrawFocusRectangle()
    End Sub

    ''' <summary>
    ''' Uses the same measuring as lstSessions_MeasureItem, applied to the events list.
    ''' </summary>
    Private Sub lstEvents_MeasureItem(sender As Object, e As MeasureItemEventArgs) Handles lstEvents.MeasureItem
        If e.Index < 0 OrElse e.Index >= lstEvents.Items.Count Then
            e.ItemHeight = lstEvents.Font.Height
            Return
        End If
        Dim text As String = lstEvents.GetItemText(lstEvents.Items(e.Index))
        Dim availWidth As Integer = Math.Max(10, lstEvents.ClientSize.Width - 6)
        Dim proposed As Size = New Size(availWidth, Integer.MaxValue)
        Dim measured As Size = TextRenderer.MeasureText(e.Graphics, text, lstEvents.Font, proposed, TextFormatFlags.Left Or TextFormatFlags.WordBreak)
        e.ItemHeight = Math.Max(lstEvents.Font.Height, measured.Height + 4)
        e.ItemWidth = measured.Width
    End Sub

    ''' <summary>
    ''' Uses the same drawing as lstSessions_DrawItem, applied to the events list.
    ''' </summary>
    Private Sub lstEvents_DrawItem(sender As Object, e As DrawItemEventArgs) Handles lstEvents.DrawItem
        e.DrawBackground()
        If e.Index < 0 OrElse e.Index >= lstEvents.Items.Count Then
            Return
        End If
        Dim text As String = lstEvents.GetItemText(lstEvents.Items(e.Index))
        Dim foreColor As Color = If((e.State And DrawItemState.Selected) = DrawItemState.Selected, SystemColors.HighlightText, lstEvents.ForeColor)
        Dim backColor As Color = If((e.State And DrawItemState.Selected) = DrawItemState.Selected, SystemColors.Highlight, lstEvents.BackColor)
        Using b = New SolidBrush(backColor)
            e.Graphics.FillRectangle(b, e.Bounds)
        End Using
        Dim textRect As Rectangle = New Rectangle(e.Bounds.X + 2, e.Bounds.Y + 2, Math.Max(2, lstEvents.ClientSize.Width - 4), e.Bounds.Height - 4)
        TextRenderer.DrawText(e.Graphics, text, lstEvents.Font, textRect, foreColor, TextFormatFlags.Left Or TextFormatFlags.WordBreak)
        e.DrawFocusRectangle()
    End Sub

    ''' <summary>
    ''' Changing the protocol only refilters the replays. The lists above it are unaffected.
    ''' </summary>
    Private Sub lstProtocols_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles lstProtocols.SelectedIndexChanged
        If isRestoring Then Exit Sub
        PopulateReplays()
    End Sub

    ''' <summary>
    ''' Handles focus entering any of the five lists, whether by mouse, Tab or code, so the red
    ''' highlight always follows focus.
    ''' </summary>
    Private Sub lstSeries_Enter(sender As Object, e As EventArgs) Handles lstSeries.Enter, lstYears.Enter, lstEvents.Enter, lstSessions.Enter, lstProtocols.Enter
        Dim list As ListBox = TryCast(sender, ListBox)
        HighlightCurrentList(list)
    End Sub

    ''' <summary>
    ''' Left and Right keys are consumed so the ListBox does not treat them as its own navigation.
    ''' Up, Down and other keys fall through to the default behaviour.
    ''' </summary>
    Private Sub HandleListKeyDown(sender As Object, e As KeyEventArgs) Handles lstSeries.KeyDown, lstYears.KeyDown, lstEvents.KeyDown, lstSessions.KeyDown, lstProtocols.KeyDown
        Dim list As ListBox = TryCast(sender, ListBox)
        If list Is Nothing Then Return
        Select Case e.KeyCode
            Case Keys.Left
                MoveFocusToSibling(list, -1)
                e.Handled = True
                e.SuppressKeyPress = True
            Case Keys.Right
                MoveFocusToSibling(list, +1)
                e.Handled = True
                e.SuppressKeyPress = True
        End Select
    End Sub

    ''' <summary>
    ''' The target index is clamped to the ends of orderedListBoxes. For example, Left on lstSeries
    ''' gives max(0, -1) = 0, which is the same index, so nothing happens. Right on lstProtocols
    ''' clamps to 4, which also does nothing. A list that is not in orderedListBoxes is ignored.
    ''' </summary>
    Private Sub MoveFocusToSibling(current As ListBox, delta As Integer)
        Dim idx As Integer = orderedListBoxes.IndexOf(current)
        If idx < 0 Then Return
        Dim newIdx As Integer = Math.Max(0, Math.Min(orderedListBoxes.Count - 1, idx + delta))
        If newIdx = idx Then Return
        Dim target As ListBox = orderedListBoxes(newIdx)
        target.Focus()
        ' A newly focused list with items but no selection gets its first item selected. That
        ' raises SelectedIndexChanged and refills the levels below it.
        If target.SelectedIndex < 0 AndAlso target.Items.Count > 0 Then target.SelectedIndex = 0
        HighlightCurrentList(target)
    End Sub

    ''' <summary>
    ''' Records which list is highlighted, turns its header red and resets the other headers. It
    ''' does not touch any list's selection.
    ''' </summary>
    Private Sub HighlightCurrentList(current As ListBox)
        currentHighlightedList = current
        For i As Integer = 0 To orderedListBoxes.Count - 1
            Dim lb As ListBox = orderedListBoxes(i)
            Dim header As Label = headerLabels(i)
            Dim isTarget As Boolean = Object.ReferenceEquals(lb, current)
            ' For Enter/arrow-driven selection, do not modify SelectedIndex.
            ' Simply draw the box outline on the current list and reset others.
            lb.BackColor = defaultListBackColor
            header.ForeColor = If(isTarget, Color.Red, defaultHeaderForeColor)
            ' Invalidate forces a repaint, so HandleListPaint draws or removes the red border on
            ' every list.
            lb.Invalidate()
        Next
    End Sub

    Private Sub HandleListPaint(sender As Object, e As PaintEventArgs) Handles lstSeries.Paint, lstYears.Paint, lstEvents.Paint, lstSessions.Paint, lstProtocols.Paint
        Dim lb As ListBox = TryCast(sender, ListBox)
        If lb Is Nothing Then Return
        ' Only the list recorded by HighlightCurrentList gets the border. All other lists paint
        ' normally.
        If Not Object.ReferenceEquals(lb, currentHighlightedList) Then Return
        ' Draw a slightly inset rectangle around the entire control
        Dim rect As Rectangle = lb.ClientRectangle
        ' Inset by one pixel so the 2-pixel pen stays inside the client area and is not clipped at
        ' the edges.
        rect.Inflate(-1, -1)
        Using p As New Pen(Color.Red, 2.0F)
            e.Graphics.DrawRectangle(p, rect)
        End Using
    End Sub

    Private Sub LoadReplayButton_Click(sender As System.Object, e As System.EventArgs) Handles LoadReplayButton.Click
        If SelectedReplay Is Nothing Then
            WarningMessageLabel.Text = "No replay is selected. Please select a replay to load"
            Return
        End If
        ' A replay can be loaded only when its ProtocolId equals the active championship's
        ' lower-cased protocol id. Otherwise, the switch-championship controls are revealed and
        ' the dialog stays open.
        If ActiveProtocolId <> SelectedReplay.ProtocolId Then
            WarningMessageLabel.Text = $"This replay cannot be played with the active championship. Please activate a championship that is using the ""{SelectedReplay.BrivoVikProtocol}"" protocol to play this replay:"
            ChampionshipLabel.Visible = True
            ActiveChampionshipLabel.Visible = True
            ActivateChampionshipButton.Visible = True
            Return
        End If
        ResetWarnings()
        ' Setting DialogResult before Close makes the dialog report OK. The caller can then read
        ' SelectedReplay and ActiveChampionship.
        DialogResult = DialogResult.OK
        Close()
    End Sub

    Private Sub CancelButton_Click(sender As System.Object, e As System.EventArgs) Handles CancelButton.Click
        ResetWarnings()
        Close()
    End Sub

    Private Sub ActivateChampionshipButton_Click(sender As System.Object, e As System.EventArgs) Handles ActivateChampionshipButton.Click
        If SelectedReplay Is Nothing Then
            WarningMessageLabel.Text = "No replay is selected. Please select a replay to load."
            Return
        End If
        ' Guid.Parse throws a FormatException if the replay's ProtocolId is not in a GUID format.
        ' If the callback is missing or returns Nothing, the active championship stays as it was.
        Dim h = ChangeActiveChampionship?.Invoke(Guid.Parse(SelectedReplay.ProtocolId))
        If h IsNot Nothing Then
            ActiveChampionship = h
            ActiveChampionshipLabel.Text = ActiveChampionship.Name
        End If
        ' The match is checked again after the attempted switch, because the returned championship
        ' may still use a different protocol.
        If ActiveProtocolId = SelectedReplay.ProtocolId Then
            WarningMessageLabel.Text = "The active championship supports the selected replay. Click 'Load Replay' to start the replay."
        Else
            WarningMessageLabel.Text = $"The new active championship still does not support the selected replay. Please activate a championship that is using the ""{SelectedReplay.BrivoVikProtocol}"" protocol to play this replay:"
        End If
    End Sub

    ''' <summary>
    ''' Hides the mismatch message together with the championship label and the activate button,
    ''' which are shown only together.
    ''' </summary>
    Private Sub ResetWarnings()
        WarningMessageLabel.Text = ""
        ChampionshipLabel.Visible = False
        ActiveChampionshipLabel.Visible = False
        ActivateChampionshipButton.Visible = False
    End Sub

    ''' <summary>
    ''' Runs on every close, whether by OK or Cancel, so the last browsed position is saved even
    ''' when no replay was loaded. Nothing values are stored when a level is empty.
    ''' </summary>
    Private Sub ReplaySelectorForm_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Save the current selection to user settings for later restoration
        My.Settings.LastReplaySeriesName = SelectedSeries?.Name
        My.Settings.LastReplayYear = SelectedYear?.Year
        My.Settings.LastReplayEvent = SelectedEvent?.Name
        My.Settings.LastReplaySession = SelectedSession?.Name
        ' Read from the list rather than savedProtocol so that it reflects the user's latest
        ' protocol choice.
        My.Settings.LastReplayProtocol = TryCast(lstProtocols.SelectedItem, String)
        My.Settings.LastReplayName = SelectedReplay?.Name
        My.Settings.Save()
    End Sub

    ''' <summary>
    ''' Names are captured before the await because the refreshed ReplaysResult holds new objects.
    ''' The selection can then be restored only by matching names and strings, not by reference.
    ''' </summary>
    Private Async Sub RefreshButton_Click(sender As System.Object, e As System.EventArgs) Handles RefreshButton.Click
        If RefreshReplays IsNot Nothing Then
            ' Capture the current selection BEFORE refreshing
            Dim previousSeriesName As String = SelectedSeries?.Name
            Dim previousYear As String = SelectedYear?.Year
            Dim previousEvent As String = SelectedEvent?.Name
            Dim previousSession As String = SelectedSession?.Name
            Dim previousProtocol As String = TryCast(lstProtocols.SelectedItem, String)
            Dim previousReplayName As String = SelectedReplay?.Name

            ' Now refresh
            Replays = Await RefreshReplays.Invoke()

            ' Repopulate the lists and try to preserve the last selection
            PopulateSeries(previousSeriesName)
            PopulateYears(previousYear)
            PopulateEvents(previousEvent)
            PopulateSessions(previousSession)
            PopulateProtocols(previousProtocol)
            PopulateReplays(previousReplayName)
        End If
    End Sub
#End Region

End Class
