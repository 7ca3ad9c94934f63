<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class BestSectorScoreboard
    Inherits BrivoVik.WinFormsControls.Scoreboards.BaseBestSectorScoreboard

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

    'Required by the Control Designer 
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.  Do not modify it
    ' using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.rbn_Options = New DevComponents.DotNetBar.RibbonBar()
        Me.btn_ScoreboardSelection = New DevComponents.DotNetBar.ButtonItem()
        Me.ItemContainer = New DevComponents.DotNetBar.ItemContainer()
        Me.ItemContainer1 = New DevComponents.DotNetBar.ItemContainer()
        Me.LabelItemSelection = New DevComponents.DotNetBar.LabelItem()
        Me.cb_TimeMode = New DevComponents.DotNetBar.ComboBoxItem()
        Me.SuspendLayout()
        '
        'rbn_Options
        '
        Me.rbn_Options.AutoOverflowEnabled = True
        '
        '
        '
        Me.rbn_Options.BackgroundMouseOverStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.rbn_Options.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.rbn_Options.ContainerControlProcessDialogKey = True
        Me.rbn_Options.DragDropSupport = True
        Me.rbn_Options.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.btn_ScoreboardSelection, Me.ItemContainer})
        Me.rbn_Options.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F"
        Me.rbn_Options.Location = New System.Drawing.Point(165, 185)
        Me.rbn_Options.Name = "rbn_Options"
        Me.rbn_Options.Size = New System.Drawing.Size(350, 107)
        Me.rbn_Options.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2013
        Me.rbn_Options.TabIndex = 1
        Me.rbn_Options.Text = "Options"
        '
        '
        '
        Me.rbn_Options.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.rbn_Options.TitleStyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'btn_ScoreboardSelection
        '
        Me.btn_ScoreboardSelection.AutoExpandOnClick = True
        Me.btn_ScoreboardSelection.Image = My.Resources.Resources.FilterTree_48x48
        Me.btn_ScoreboardSelection.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        Me.btn_ScoreboardSelection.Name = "btn_ScoreboardSelection"
        Me.btn_ScoreboardSelection.PopupType = DevComponents.DotNetBar.ePopupType.Container
        Me.btn_ScoreboardSelection.SplitButton = True
        Me.btn_ScoreboardSelection.SubItemsExpandWidth = 14
        Me.btn_ScoreboardSelection.Text = "Select" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Scoreboards"
        '
        'ItemContainer
        '
        '
        '
        '
        Me.ItemContainer.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical
        Me.ItemContainer.Name = "ItemContainer"
        Me.ItemContainer.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.ItemContainer1})
        '
        '
        '
        Me.ItemContainer.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'ItemContainer1
        '
        '
        '
        '
        Me.ItemContainer1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer1.Name = "ItemContainer1"
        Me.ItemContainer1.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.LabelItemSelection, Me.cb_TimeMode})
        '
        '
        '
        Me.ItemContainer1.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'LabelItemSelection
        '
        Me.LabelItemSelection.Name = "LabelItemSelection"
        Me.LabelItemSelection.Text = "Time:"
        Me.LabelItemSelection.Width = 40
        '
        'cb_TimeMode
        '
        Me.cb_TimeMode.ComboWidth = 120
        Me.cb_TimeMode.DropDownHeight = 110
        Me.cb_TimeMode.GlobalItem = False
        Me.cb_TimeMode.Name = "cb_TimeMode"
        Me.cb_TimeMode.Text = "Best"
        '
        'BestSectorScoreboard
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoScroll = True
        Me.BackColor = System.Drawing.Color.White
        Me.Controls.Add(Me.rbn_Options)
        Me.Name = "BestSectorScoreboard"
        Me.Size = New System.Drawing.Size(1504, 608)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents rbn_Options As DevComponents.DotNetBar.RibbonBar
    Friend WithEvents btn_ScoreboardSelection As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents ItemContainer As DevComponents.DotNetBar.ItemContainer
    Friend WithEvents ItemContainer1 As DevComponents.DotNetBar.ItemContainer
    Friend WithEvents LabelItemSelection As DevComponents.DotNetBar.LabelItem
    Friend WithEvents cb_TimeMode As DevComponents.DotNetBar.ComboBoxItem
End Class
