<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SaveSaveAsController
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
        Me.rbn_1 = New DevComponents.DotNetBar.RibbonBar()
        Me.btn_SaveToProject = New DevComponents.DotNetBar.ButtonItem()
        Me.btn_Save = New DevComponents.DotNetBar.ButtonItem()
        Me.SuspendLayout()
        '
        'rbn_1
        '
        Me.rbn_1.AutoOverflowEnabled = True
        '
        '
        '
        Me.rbn_1.BackgroundMouseOverStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        '
        '
        Me.rbn_1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.rbn_1.ContainerControlProcessDialogKey = True
        Me.rbn_1.DragDropSupport = True
        Me.rbn_1.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.btn_SaveToProject, Me.btn_Save})
        Me.rbn_1.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F"
        Me.rbn_1.Location = New System.Drawing.Point(106, 68)
        Me.rbn_1.Name = "rbn_1"
        Me.rbn_1.Size = New System.Drawing.Size(119, 100)
        Me.rbn_1.Style = CType(9, DevComponents.DotNetBar.eDotNetBarStyle)
        Me.rbn_1.TabIndex = 6
        Me.rbn_1.Text = "Project"
        '
        '
        '
        Me.rbn_1.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        '
        '
        Me.rbn_1.TitleStyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'btn_SaveToProject
        '
        Me.btn_SaveToProject.Image = My.Resources.Resources.AddNewScoreboard
        Me.btn_SaveToProject.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        Me.btn_SaveToProject.Name = "btn_SaveToProject"
        Me.btn_SaveToProject.SubItemsExpandWidth = 14
        Me.btn_SaveToProject.Text = "Save As"
        '
        'btn_Save
        '
        Me.btn_Save.Image = My.Resources.Resources.SaveScoreboard_48x48
        Me.btn_Save.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        Me.btn_Save.Name = "btn_Save"
        Me.btn_Save.SubItemsExpandWidth = 14
        Me.btn_Save.Text = "Save"
        '
        'SaveSaveAsController
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.rbn_1)
        Me.Name = "SaveSaveAsController"
        Me.Size = New System.Drawing.Size(331, 237)
        Me.ResumeLayout(False)

    End Sub

    Private WithEvents btn_SaveToProject As DevComponents.DotNetBar.ButtonItem
    Private WithEvents btn_Save As DevComponents.DotNetBar.ButtonItem
    Public WithEvents rbn_1 As DevComponents.DotNetBar.RibbonBar

End Class
