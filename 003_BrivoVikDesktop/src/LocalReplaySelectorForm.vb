' Dialog shown when a replay's protocol differs from the active championship's, offering to switch
' championships before loading. The caller supplies the current championship, the replay's
' protocol ID and a callback that activates a championship for that protocol. The activate button
' runs the callback and updates the label and warning text. The dialog reports OK only through
' Load Replay.
Imports BeldeVel.Core.NETStandard.Helpers
Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions

Public Class LocalReplaySelectorForm

#Region " Properties "
    Public Property ActiveChampionship As ChampionshipProjectItem

    Public ReadOnly Property ActiveProtocolId As String
        Get
            ' Lowercased so it can be compared with Guid.ToString(), which yields lowercase hex
            ' text.
            Return ActiveChampionship.ConnectionProtocolID.ToStringInvariant.ToLowerInvariant
        End Get
    End Property

    Public Property ProtocolId As Guid

    Public Property ChangeActiveChampionship As Func(Of Guid, ChampionshipProjectItem)
#End Region


#Region " Public Methods "
    Public Sub New(championship As ChampionshipProjectItem, aProtocolId As Guid, changeChampionshipCmd As Func(Of Guid, ChampionshipProjectItem))

        InitializeComponent()

        ' Hide unnecessary properties
        MaximizeBox = False
        FormBorderStyle = Windows.Forms.FormBorderStyle.FixedSingle

        ' Default result, so closing by Cancel or the window's close box reports Cancel.
        DialogResult = DialogResult.Cancel

        ActiveChampionship = championship

        ChangeActiveChampionship = changeChampionshipCmd
        ProtocolId = aProtocolId

        Dim protocolName = CommunicationInterfaceFactory.GetProtocolDefinition(ProtocolId).Name
        WarningMessageLabel.Text = $"This replay cannot be played with the active championship. Please activate a championship that is using the ""{protocolName}"" protocol to play this replay:"

        ActiveChampionshipLabel.Text = ActiveChampionship.Name

    End Sub
#End Region

#Region " Private Methods "
    Private Sub LoadReplayButton_Click(sender As Object, e As EventArgs) Handles LoadReplayButton.Click
        ResetWarnings()
        DialogResult = DialogResult.OK
        Close()
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As EventArgs) Handles CancelButton.Click
        ResetWarnings()
        Close()
    End Sub

    Private Sub ActivateChampionshipButton_Click(sender As Object, e As EventArgs) Handles ActivateChampionshipButton.Click
        ' If the callback is Nothing or returns Nothing, the previous championship stays active
        ' and is checked again below.
        Dim newChampionship = ChangeActiveChampionship?.Invoke(ProtocolId)
        If newChampionship IsNot Nothing Then
            ActiveChampionship = newChampionship
            ActiveChampionshipLabel.Text = ActiveChampionship.Name
        End If

        ' If the callback returned a championship that still uses another protocol, the second
        ' warning is shown.
        If ActiveProtocolId = ProtocolId.ToString() Then
            WarningMessageLabel.Text = "The active championship supports the selected replay. Click 'Load Replay' to start the replay."
        Else
            Dim protocolName = CommunicationInterfaceFactory.GetProtocolDefinition(ProtocolId).Name
            WarningMessageLabel.Text = $"The new active championship still does not support the selected replay. Please activate a championship that is using the ""{protocolName}"" protocol to play this replay:"
        End If
    End Sub

    ''' <summary>
    ''' Clears the warning and hides the championship label and activate button before the dialog
    ''' closes.
    ''' </summary>
    Private Sub ResetWarnings()
        WarningMessageLabel.Text = ""
        ChampionshipLabel.Visible = False
        ActiveChampionshipLabel.Visible = False
        ActivateChampionshipButton.Visible = False
    End Sub
#End Region

End Class
