' Replay controls for a host form: a play/pause toggle, a speed slider and two seek buttons, each
' reported to the host only through events. A private mode field decides which icon the toggle
' shows. A click flips the mode and raises Play or Pause. UpdateSoftwareState lets the host
' overwrite that mode from the application status, and it disables the whole control for any other
' status.
Imports BrivoVik.Core.Definitions.Enums

Public Class ReplayControl
    Private Enum eReplayMode
        Playing
        Paused
    End Enum

    Public Sub New()
        InitializeComponent()
        lbl_ReplaySpeed.DataBindings.Add(New Binding("Text", sli_ReplaySpeed, "Value", True, DataSourceUpdateMode.OnPropertyChanged))
        ' Field initializers have already set the mode to Playing, so the toggle starts with the
        ' pause icon.
        UpdateButton()
    End Sub

    Private myReplayMode As eReplayMode = eReplayMode.Playing
    Public Event Play()
    Public Event Pause()
    Public Event SeekToEnd()
    Public Event SeekToSessionTime()
    Public Event ReplaySpeedChanged(aSpeed As Integer)

    Private Sub sli_ReplaySpeed_ValueChanged(sender As Object, e As EventArgs) Handles sli_ReplaySpeed.ValueChanged
        RaiseEvent ReplaySpeedChanged(sli_ReplaySpeed.Value)
    End Sub

    ''' <summary>
    ''' The icon shows the action a click will take: the pause icon while playing, the play icon
    ''' while paused.
    ''' </summary>
    Private Sub UpdateButton()
        Select Case myReplayMode
            Case eReplayMode.Playing
                btn_PlayPause.Image = My.Resources.Pause_Yellow_16
            Case eReplayMode.Paused
                btn_PlayPause.Image = My.Resources.Play2_Green_16
        End Select
    End Sub

    Private Sub SwitchMode()
        Select Case myReplayMode
            Case eReplayMode.Playing
                myReplayMode = eReplayMode.Paused
            Case eReplayMode.Paused
                myReplayMode = eReplayMode.Playing
        End Select
    End Sub

    ''' <summary>
    ''' The mode is flipped before the event is chosen, so the event names the new state; for
    ''' example, a click while Playing raises Pause.
    ''' </summary>
    Private Sub btn_PlayPause_Click(sender As Object, e As EventArgs) Handles btn_PlayPause.Click
        SwitchMode()
        UpdateButton()
        Select Case myReplayMode
            Case eReplayMode.Playing
                RaiseEvent Play()
            Case eReplayMode.Paused
                RaiseEvent Pause()
        End Select
    End Sub

    ''' <summary>
    ''' Only the status is read here; aSoftwareState goes unused. Any status other than Playing or
    ''' Paused disables the control and leaves the mode and icon as they were.
    ''' </summary>
    Public Sub UpdateSoftwareState(aSoftwareState As eSoftwareState, aSoftwareStatus As eSoftwareStatus)
        Select Case aSoftwareStatus
            Case eSoftwareStatus.Playing
                ' Setting the mode directly raises neither Play nor Pause, so a host-driven update
                ' is not echoed back to the host.
                myReplayMode = eReplayMode.Playing
                Me.Enabled = True
                UpdateButton()
            Case eSoftwareStatus.Paused
                myReplayMode = eReplayMode.Paused
                Me.Enabled = True
                UpdateButton()
            Case Else
                Me.Enabled = False
        End Select
    End Sub

    Private Sub btn_Seek_Click(sender As Object, e As EventArgs) Handles btn_Seek.Click
        RaiseEvent SeekToEnd()
    End Sub

    Private Sub btn_SeekSessionTime_Click(sender As Object, e As EventArgs) Handles btn_SeekSessionTime.Click
        RaiseEvent SeekToSessionTime()
    End Sub
End Class
