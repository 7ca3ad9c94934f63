<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class OneDriveProjectDialog
    Inherits BrivoVik.WinFormsControls.BaseHHForm

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(800, 450)
        Me.Text = "OneDriveProjectDialog"
        ' Initialize warning dialog
        Me.Text = "Project Location Warning"
        Me.Size = New System.Drawing.Size(500, 300)
        Me.StartPosition = Windows.Forms.FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.FixedDialog  ' Makes the dialog non-resizable
        Me.MaximizeBox = False
        Me.MinimizeBox = False

        ' Warning icon in the corner
        pbWarning = New PictureBox()
        pbWarning.Image = SystemIcons.Warning.ToBitmap()
        pbWarning.SizeMode = PictureBoxSizeMode.AutoSize
        pbWarning.Location = New Point(20, 20)

        ' Warning label with formatted explanation
        lblWarning = New Label()
        lblWarning.Location = New Point(60, 20)
        lblWarning.Size = New System.Drawing.Size(410, 160)
        lblWarning.Text = "Your project is currently saved on OneDrive. This may cause:" & vbCrLf &
            "• Sync conflicts" & vbCrLf &
            "• Performance issues" & vbCrLf &
            "• File locking problems" & vbCrLf &
            vbCrLf &
            "Please choose how you would like to resolve this:"

        ' Copy project button
        btnCopy = New Button()
        btnCopy.Text = "Copy Project"
        btnCopy.Size = New System.Drawing.Size(120, 50)
        btnCopy.Location = New Point(60, 190)
        btnCopy.DialogResult = DialogResult.Yes
        btnCopy.UseVisualStyleBackColor = True
        AddHandler btnCopy.Click, AddressOf Button_Click

        ' Move project button
        btnMove = New Button()
        btnMove.Text = "Move Project"
        btnMove.Size = New System.Drawing.Size(120, 50)
        btnMove.Location = New Point(190, 190)
        btnMove.DialogResult = DialogResult.No
        btnMove.UseVisualStyleBackColor = True
        AddHandler btnMove.Click, AddressOf Button_Click

        ' Keep in OneDrive button
        btnCancel = New Button()
        btnCancel.Text = "Keep in OneDrive"
        btnCancel.Size = New System.Drawing.Size(120, 50)
        btnCancel.Location = New Point(320, 190)
        btnCancel.DialogResult = DialogResult.Cancel
        btnCancel.UseVisualStyleBackColor = True

        Dim knowledgeToolTip As New ToolTip(Me.components) With {
            .UseAnimation = False,
            .UseFading = False,
            .ShowAlways = False
        }
        knowledgeToolTip.SetToolTip(btnCopy, "Create a copy in " & _targetFolder & vbCrLf & "Original files will remain in OneDrive")
        knowledgeToolTip.SetToolTip(btnMove, "Move the project to " & _targetFolder & vbCrLf & "Files will be removed from OneDrive")
        knowledgeToolTip.SetToolTip(btnCancel, "Keep the project in OneDrive" & vbCrLf & "No changes will be made")

        ' Add controls to form
        Me.Controls.AddRange(New Control() {pbWarning, lblWarning, btnCopy, btnMove, btnCancel})

        Me.AcceptButton = btnCopy
        Me.CancelButton = btnCancel

    End Sub

    Dim btnCopy As Button
    Dim btnMove As Button
    Dim btnCancel As Button
    Dim lblWarning As Label
    Dim pbWarning As PictureBox
End Class
