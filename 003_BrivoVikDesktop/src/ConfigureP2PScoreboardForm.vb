Imports System.ComponentModel

''' <summary>
''' Dialog of the push-to-pass scoreboard: edits, in a grid, the list of sectors the scoreboard
''' watches. The grid is bound to the scoreboard's own list, so edits take effect at once.
''' </summary>
Public Class ConfigureP2PScoreboardForm
    Inherits System.Windows.Forms.Form

    Private dgv_Sectors As New System.Windows.Forms.DataGridView()
    Private btn_Close As New System.Windows.Forms.Button()

    Public Sub New(aListOfSectors As BindingList(Of PushToPassSectorItem))
        Text = "Push to pass sectors"
        Size = New System.Drawing.Size(420, 320)
        StartPosition = System.Windows.Forms.FormStartPosition.CenterParent

        dgv_Sectors.Dock = System.Windows.Forms.DockStyle.Fill
        dgv_Sectors.AllowUserToAddRows = True
        dgv_Sectors.AllowUserToDeleteRows = True
        dgv_Sectors.DataSource = aListOfSectors

        btn_Close.Text = "Close"
        btn_Close.Dock = System.Windows.Forms.DockStyle.Bottom
        btn_Close.DialogResult = System.Windows.Forms.DialogResult.OK
        AcceptButton = btn_Close

        Controls.Add(dgv_Sectors)
        Controls.Add(btn_Close)
    End Sub

End Class
