<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AutoReplayExportForm
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        lbl_Folder = New Label()
        txt_FolderPath = New TextBox()
        btn_Browse = New Button()
        lbl_Status = New Label()
        rbn_AutoReplayExport = New DevComponents.DotNetBar.RibbonBar()
        btn_StartExport = New DevComponents.DotNetBar.ButtonItem()
        btn_StopExport = New DevComponents.DotNetBar.ButtonItem()
        SuspendLayout()
        '
        ' lbl_Folder
        '
        lbl_Folder.AutoSize = True
        lbl_Folder.Location = New Point(12, 15)
        lbl_Folder.Name = "lbl_Folder"
        lbl_Folder.Size = New Size(80, 13)
        lbl_Folder.TabIndex = 0
        lbl_Folder.Text = "Export folder:"
        '
        ' txt_FolderPath
        '
        txt_FolderPath.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        txt_FolderPath.Location = New Point(100, 12)
        txt_FolderPath.Name = "txt_FolderPath"
        txt_FolderPath.Size = New Size(343, 20)
        txt_FolderPath.TabIndex = 1
        '
        ' btn_Browse
        '
        btn_Browse.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        btn_Browse.Location = New Point(449, 10)
        btn_Browse.Name = "btn_Browse"
        btn_Browse.Size = New Size(36, 23)
        btn_Browse.TabIndex = 2
        btn_Browse.Text = "..."
        '
        ' lbl_Status
        '
        lbl_Status.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        lbl_Status.ForeColor = Color.Gray
        lbl_Status.Location = New Point(12, 42)
        lbl_Status.Name = "lbl_Status"
        lbl_Status.Size = New Size(461, 20)
        lbl_Status.TabIndex = 3
        lbl_Status.Text = "Stopped."
        '
        ' rbn_AutoReplayExport
        '
        rbn_AutoReplayExport.AutoOverflowEnabled = True
        rbn_AutoReplayExport.BackgroundMouseOverStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        rbn_AutoReplayExport.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        rbn_AutoReplayExport.ContainerControlProcessDialogKey = True
        rbn_AutoReplayExport.DragDropSupport = True
        rbn_AutoReplayExport.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {btn_StartExport, btn_StopExport})
        rbn_AutoReplayExport.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F"
        rbn_AutoReplayExport.Location = New Point(0, 70)
        rbn_AutoReplayExport.Name = "rbn_AutoReplayExport"
        rbn_AutoReplayExport.Size = New Size(300, 98)
        rbn_AutoReplayExport.Style = DevComponents.DotNetBar.eDotNetBarStyle.OfficeMobile2014
        rbn_AutoReplayExport.TabIndex = 4
        rbn_AutoReplayExport.Text = "Auto Replay Export"
        rbn_AutoReplayExport.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        rbn_AutoReplayExport.TitleStyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        ' btn_StartExport
        '
        btn_StartExport.Image = My.Resources.Resources.QuickReport_48
        btn_StartExport.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        btn_StartExport.Name = "btn_StartExport"
        btn_StartExport.SubItemsExpandWidth = 14
        btn_StartExport.Text = "Start Export"
        '
        ' btn_StopExport
        '
        btn_StopExport.Image = My.Resources.Resources.QuickReport_48
        btn_StopExport.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        btn_StopExport.Name = "btn_StopExport"
        btn_StopExport.SubItemsExpandWidth = 14
        btn_StopExport.Text = "Stop Export"
        '
        ' AutoReplayExportForm
        '
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = AutoScaleMode.Font
        BackColor = Color.White
        Controls.Add(lbl_Folder)
        Controls.Add(txt_FolderPath)
        Controls.Add(btn_Browse)
        Controls.Add(lbl_Status)
        Controls.Add(rbn_AutoReplayExport)
        Name = "AutoReplayExportForm"
        Size = New Size(485, 170)
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents lbl_Folder As Label
    Friend WithEvents txt_FolderPath As TextBox
    Friend WithEvents btn_Browse As Button
    Friend WithEvents lbl_Status As Label
    Friend WithEvents rbn_AutoReplayExport As DevComponents.DotNetBar.RibbonBar
    Friend WithEvents btn_StartExport As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents btn_StopExport As DevComponents.DotNetBar.ButtonItem

End Class
