<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ControlExportConfiguration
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
        Me.ControllerRibbonBar = New DevComponents.DotNetBar.RibbonBar()
        Me.ItemContainer3 = New DevComponents.DotNetBar.ItemContainer()
        Me.btn_StartExport = New DevComponents.DotNetBar.ButtonItem()
        Me.btn_StopExport = New DevComponents.DotNetBar.ButtonItem()
        Me.btn_Configuration = New DevComponents.DotNetBar.ButtonItem()
        Me.SuspendLayout()
        '
        'ControllerRibbonBar
        '
        Me.ControllerRibbonBar.AutoOverflowEnabled = True
        '
        '
        '
        Me.ControllerRibbonBar.BackgroundMouseOverStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        '
        '
        Me.ControllerRibbonBar.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ControllerRibbonBar.ContainerControlProcessDialogKey = True
        Me.ControllerRibbonBar.DragDropSupport = True
        Me.ControllerRibbonBar.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.ItemContainer3, Me.btn_Configuration})
        Me.ControllerRibbonBar.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F"
        Me.ControllerRibbonBar.Location = New System.Drawing.Point(162, 94)
        Me.ControllerRibbonBar.Name = "ControllerRibbonBar"
        Me.ControllerRibbonBar.Size = New System.Drawing.Size(201, 100)
        Me.ControllerRibbonBar.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.ControllerRibbonBar.TabIndex = 7
        Me.ControllerRibbonBar.Text = "Live Excel Export"
        '
        '
        '
        Me.ControllerRibbonBar.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        '
        '
        Me.ControllerRibbonBar.TitleStyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'ItemContainer3
        '
        '
        '
        '
        Me.ItemContainer3.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer3.ItemSpacing = 4
        Me.ItemContainer3.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical
        Me.ItemContainer3.Name = "ItemContainer3"
        Me.ItemContainer3.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.btn_StartExport, Me.btn_StopExport})
        '
        '
        '
        Me.ItemContainer3.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer3.VerticalItemAlignment = DevComponents.DotNetBar.eVerticalItemsAlignment.Middle
        '
        'btn_StartExport
        '
        Me.btn_StartExport.ButtonStyle = DevComponents.DotNetBar.eButtonStyle.ImageAndText
        Me.btn_StartExport.GlobalItem = False
        Me.btn_StartExport.Image = My.Resources.Resources.Play2_Green_16
        Me.btn_StartExport.Name = "btn_StartExport"
        Me.btn_StartExport.Text = "Start Export"
        '
        'btn_StopExport
        '
        Me.btn_StopExport.ButtonStyle = DevComponents.DotNetBar.eButtonStyle.ImageAndText
        Me.btn_StopExport.GlobalItem = False
        Me.btn_StopExport.Image = My.Resources.Resources.Stop2_Red_16
        Me.btn_StopExport.Name = "btn_StopExport"
        Me.btn_StopExport.Text = "Stop Export"
        '
        'btn_Configuration
        '
        Me.btn_Configuration.Image = My.Resources.Resources.Configuration_48
        Me.btn_Configuration.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        Me.btn_Configuration.Name = "btn_Configuration"
        Me.btn_Configuration.SubItemsExpandWidth = 14
        Me.btn_Configuration.Text = "Configuration"
        '
        'ControlExportConfiguration
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.ControllerRibbonBar)
        Me.Name = "ControlExportConfiguration"
        Me.Size = New System.Drawing.Size(496, 377)
        Me.ResumeLayout(False)

    End Sub
    Public WithEvents ControllerRibbonBar As DevComponents.DotNetBar.RibbonBar
    Private WithEvents ItemContainer3 As DevComponents.DotNetBar.ItemContainer
    Private WithEvents btn_StartExport As DevComponents.DotNetBar.ButtonItem
    Private WithEvents btn_StopExport As DevComponents.DotNetBar.ButtonItem
    Private WithEvents btn_Configuration As DevComponents.DotNetBar.ButtonItem

End Class
