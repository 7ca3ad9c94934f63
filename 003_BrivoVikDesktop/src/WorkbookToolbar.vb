' Lays out a toolbar whose panel columns are shown or collapsed according to the software state
' and whether reports are being generated. The toolbar also picks which cached status text the
' session label displays, and it relays replay-control events to its owner. UpdateSoftwareState
' stores the state and status, resizes the columns, forwards the state to the child controls,
' caches the network and database strings, and then refreshes the label. Report start and finish
' calls are counted, so overlapping reports keep the report indicator visible until the last one
' ends.
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations

Public Class WorkbookToolbar

    Private myIsGeneratingReport As Boolean = False
    ''' <summary>
    ''' Number of report generations still running. Each start increments it, and each finish
    ''' decrements it, with a floor of zero.
    ''' </summary>
    Private myReportGenerationCounter% = 0

    Private mySoftwareState As Enums.eSoftwareState = Enums.eSoftwareState.[New]
    Private mySoftwareStatus As Enums.eSoftwareStatus = Enums.eSoftwareStatus.CompetitorEditor

    ''' <summary>
    ''' Column positions in TableLayoutPanel1. Column 3 has no name here and is never resized by
    ''' this class.
    ''' </summary>
    Private Const SOFTWARE_STATUS_INDEX% = 0
    Private Const STATUS_LABEL_INDEX% = 1
    Private Const REPORT_CREATION_STATUS_INDEX% = 2
    Private Const FORCE_SESSION_STATUS_INDEX% = 4
    Private Const REPLAY_CONTROL_INDEX% = 5

    Private mySessionString$ = ""
    Private myCommunicationString$ = ""
    Private myDatabaseString$ = ""

    Public Sub New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Runs with the field defaults (state New, no report), so the toolbar starts with the
        ' software status, force session and replay columns collapsed and the status label at
        ' width 100.
        UpdateToolbarBasedOnMode()

        'Add any initialization after the InitializeComponent() call.
        AddHandler ReplayControl1.Play, AddressOf HandleReplayControlPlay
        AddHandler ReplayControl1.Pause, AddressOf HandleReplayControlPause
        AddHandler ReplayControl1.SeekToEnd, AddressOf HandleReplayControlSeekToEnd
        AddHandler ReplayControl1.SeekToSessionTime, AddressOf HandleReplayControlSeekToSessionTime
        AddHandler ReplayControl1.ReplaySpeedChanged, AddressOf HandleReplayControlSpeedChanged

    End Sub

    ''' <summary>
    ''' New and Archive collapse the same three columns. Simulation shows software status (30) and
    ''' force session (76). Replay also shows the replay control (295).
    ''' </summary>
    Private Sub UpdateToolbarBasedOnMode()

        Select Case mySoftwareState

            Case Enums.eSoftwareState.[New]

                TableLayoutPanel1.ColumnStyles(0).Width = 0 'Hide software status
                TableLayoutPanel1.ColumnStyles(FORCE_SESSION_STATUS_INDEX).Width = 0 'Hide force session status
                TableLayoutPanel1.ColumnStyles(REPLAY_CONTROL_INDEX).Width = 0 'Hide replay control

            Case Enums.eSoftwareState.Archive

                TableLayoutPanel1.ColumnStyles(0).Width = 0 'Hide software status
                TableLayoutPanel1.ColumnStyles(FORCE_SESSION_STATUS_INDEX).Width = 0 'Hide force session status
                TableLayoutPanel1.ColumnStyles(REPLAY_CONTROL_INDEX).Width = 0 'Hide replay control

            Case Enums.eSoftwareState.Simulation

                TableLayoutPanel1.ColumnStyles(0).Width = 30 'Show software status
                TableLayoutPanel1.ColumnStyles(FORCE_SESSION_STATUS_INDEX).Width = 76 'Show force session status
                TableLayoutPanel1.ColumnStyles(REPLAY_CONTROL_INDEX).Width = 0 'Hide replay control

            Case Enums.eSoftwareState.Replay

                TableLayoutPanel1.ColumnStyles(0).Width = 30 'Show software status
                TableLayoutPanel1.ColumnStyles(FORCE_SESSION_STATUS_INDEX).Width = 76 'Show force session status
                TableLayoutPanel1.ColumnStyles(REPLAY_CONTROL_INDEX).Width = 295 'Show replay control

        End Select


        ' The report indicator and the status label share space. While generating in Simulation
        ' they split 50/50. While generating in New the report column takes 100 and the label gets
        ' 0. When no report is running, the label gets 100.
        If myIsGeneratingReport AndAlso mySoftwareState <> Enums.eSoftwareState.[New] Then
            TableLayoutPanel1.ColumnStyles(REPORT_CREATION_STATUS_INDEX).Width = 50
            TableLayoutPanel1.ColumnStyles(STATUS_LABEL_INDEX).Width = 50
        ElseIf myIsGeneratingReport Then
            TableLayoutPanel1.ColumnStyles(REPORT_CREATION_STATUS_INDEX).Width = 100
            TableLayoutPanel1.ColumnStyles(STATUS_LABEL_INDEX).Width = 0
        Else
            TableLayoutPanel1.ColumnStyles(REPORT_CREATION_STATUS_INDEX).Width = 0
            TableLayoutPanel1.ColumnStyles(STATUS_LABEL_INDEX).Width = 100
        End If

    End Sub

    ''' <summary>
    ''' The fields must be assigned before UpdateToolbarBasedOnMode and GetStatusStringTypeToShow
    ''' read them. Both strings are stored before UpdateStatusLabel so the label reflects this
    ''' message.
    ''' </summary>
    Public Sub UpdateSoftwareState(aMessage As Messages.SoftwareStatusUIUpdateMessage)

        mySoftwareState = aMessage.SoftwareState
        mySoftwareStatus = aMessage.SoftwareStatus
        UpdateToolbarBasedOnMode()

        ConnectionStatus1.UpdateSoftwareState(aMessage.SoftwareState, aMessage.SoftwareStatus)
        ReplayControl1.UpdateSoftwareState(aMessage.SoftwareState, aMessage.SoftwareStatus)

        UpdateCommunicationInterfaceStatusString(aMessage.CommunicationInterfaceString)
        UpdateDatabaseInterfaceStatusString(aMessage.DatabaseInterfaceStatusString)

        UpdateStatusLabel()

    End Sub

#Region "Replay Control handling"

    ''' <summary>
    ''' Raised only by relaying ReplayControl1 events through the handlers attached in the
    ''' constructor, so owners subscribe to the toolbar instead of the inner control.
    ''' </summary>
    Public Event PlayReplay()
    Public Event PauseReplay()
    Public Event SeekToEndOfReplay()
    Public Event SeekToSessionTime()
    Public Event ReplaySpeedChanged(aSpeed As Integer)

    Private Sub HandleReplayControlSpeedChanged(aSpeed As Integer)
        RaiseEvent ReplaySpeedChanged(aSpeed)
    End Sub

    Private Sub HandleReplayControlPlay()
        RaiseEvent PlayReplay()
    End Sub

    Private Sub HandleReplayControlPause()
        RaiseEvent PauseReplay()
    End Sub

    Private Sub HandleReplayControlSeekToEnd()
        RaiseEvent SeekToEndOfReplay()
    End Sub

    Private Sub HandleReplayControlSeekToSessionTime()
        RaiseEvent SeekToSessionTime()
    End Sub

#End Region 'Replay Control handling

#Region "Status String handling"

    ''' <summary>
    ''' Only caches the text. The label changes when UpdateSoftwareState calls UpdateStatusLabel
    ''' afterwards.
    ''' </summary>
    Private Sub UpdateCommunicationInterfaceStatusString(aString As String)
        myCommunicationString = aString
    End Sub

    Private Sub UpdateDatabaseInterfaceStatusString(aString As String)
        myDatabaseString = aString
    End Sub


    ''' <summary>
    ''' Refreshes the label at once, but the session text appears only when the current state and
    ''' status select the Session type.
    ''' </summary>
    Public Sub UpdateSessionStatusString(aString As String)
        mySessionString = aString
        UpdateStatusLabel()
    End Sub

    Public Sub UpdateTrackStatusString(aString As String)
        ' In the New state, track updates are dropped and the label keeps whatever text it had.
        If mySoftwareState = Enums.eSoftwareState.[New] Then Exit Sub
        lbl_TrackStatus.Text = aString
    End Sub

    Private Sub UpdateStatusLabel()

        Select Case GetStatusStringTypeToShow()

            Case eStatusStringTypes.Database
                lbl_SessionStatus.Text = myDatabaseString

            Case eStatusStringTypes.Network
                lbl_SessionStatus.Text = myCommunicationString

            Case eStatusStringTypes.None
                lbl_SessionStatus.Text = ""

            Case eStatusStringTypes.Session
                lbl_SessionStatus.Text = mySessionString

        End Select

    End Sub

    Private Enum eStatusStringTypes
        Session
        Network
        Database
        None
    End Enum

    ''' <summary>
    ''' Archive shows Session. Simulation shows Session only for RaceEditor status, otherwise
    ''' Network. Replay shows Session for Replay or Simulation status, otherwise Network. New and
    ''' any other state show None, which blanks the label.
    ''' </summary>
    Private Function GetStatusStringTypeToShow() As eStatusStringTypes

        Select Case mySoftwareState

            Case Enums.eSoftwareState.Archive
                Return eStatusStringTypes.Session

            Case Enums.eSoftwareState.Simulation
                Select Case mySoftwareStatus
                    Case Enums.eSoftwareStatus.RaceEditor
                        Return eStatusStringTypes.Session
                    Case Else
                        Return eStatusStringTypes.Network
                End Select

            Case Enums.eSoftwareState.[New]
                Return eStatusStringTypes.None

            Case Enums.eSoftwareState.Replay
                Select Case mySoftwareStatus
                    Case Enums.eSoftwareStatus.Replay, Enums.eSoftwareStatus.Simulation
                        Return eStatusStringTypes.Session
                    Case Else
                        Return eStatusStringTypes.Network
                End Select

            Case Else
                Return eStatusStringTypes.None

        End Select

    End Function

#End Region 'Status String handling

#Region "Report Creation"

    ''' <summary>
    ''' The flag is set and the layout redrawn on every start, even when a report is already
    ''' running. Each start needs a matching HandleReportCreationFinished call.
    ''' </summary>
    Public Sub HandleReportCreationStart()
        myIsGeneratingReport = True
        UpdateToolbarBasedOnMode()
        myReportGenerationCounter += 1
    End Sub

    Public Sub HandleReportCreationFinished()

        ' Example: two starts leave the count at 2. The first finish brings it to 1 and the
        ' indicator stays. The second brings it to 0, clears the flag and restores the label
        ' column. An unmatched extra finish is clamped back to 0.
        myReportGenerationCounter -= 1
        If myReportGenerationCounter <= 0 Then
            myReportGenerationCounter = 0
            myIsGeneratingReport = False
            UpdateToolbarBasedOnMode()
        End If

    End Sub

#End Region 'Report Creation

End Class
