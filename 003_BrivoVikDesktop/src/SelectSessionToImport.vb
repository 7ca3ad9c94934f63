Imports BrivoVik.Core

''' <summary>
''' Lists the sessions of a replay database so the user picks the one to replay. After OK,
''' SelectedSessionID is the chosen session's ID; OK stays disabled until a session is chosen.
''' </summary>
Public Class SelectSessionToImport
    Inherits Form

    Private myListBox As ListBox
    Private myOKButton As Button

    Public Sub New(aListOfSessions As List(Of SessionInformation.SessionSelectionInformationClass))
        Text = "Select Session"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(360, 260)

        myListBox = New ListBox With {.Location = New Point(12, 12), .Size = New Size(336, 200), .DisplayMember = "SessionName"}
        For Each aSession As SessionInformation.SessionSelectionInformationClass In aListOfSessions
            myListBox.Items.Add(aSession)
        Next
        myOKButton = New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Location = New Point(192, 224), .Size = New Size(75, 25), .Enabled = False}
        Dim aCancelButton As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Location = New Point(273, 224), .Size = New Size(75, 25)}
        Controls.Add(myListBox)
        Controls.Add(myOKButton)
        Controls.Add(aCancelButton)
        AcceptButton = myOKButton
        CancelButton = aCancelButton
        AddHandler myListBox.SelectedIndexChanged, Sub() myOKButton.Enabled = myListBox.SelectedItem IsNot Nothing
    End Sub

    ''' <summary>
    ''' Guid.Empty while no session is chosen.
    ''' </summary>
    Public ReadOnly Property SelectedSessionID As Guid
        Get
            Dim aSession As SessionInformation.SessionSelectionInformationClass = TryCast(myListBox.SelectedItem, SessionInformation.SessionSelectionInformationClass)
            If aSession Is Nothing Then Return Guid.Empty
            Return aSession.SessionID
        End Get
    End Property

End Class
