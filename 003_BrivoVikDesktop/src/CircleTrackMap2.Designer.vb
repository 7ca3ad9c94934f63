<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class CircleTrackMap2
    Inherits WinFormsControls.TrackMaps.BaseTrackMap.BaseTrackMapControl

    'Control overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    ' It can be modified using the Component Designer.  
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.itc_GapCarRow = New DevComponents.DotNetBar.ItemContainer()
        Me.itc_GapTypeRow = New DevComponents.DotNetBar.ItemContainer()
        Me.itc_GapOptionsRow = New DevComponents.DotNetBar.ItemContainer()
        Me.lbl_GapCarNumber = New DevComponents.DotNetBar.LabelItem()
        Me.tb_GapReferenceCar = New DevComponents.DotNetBar.TextBoxItem()
        Me.lbl_GapType = New DevComponents.DotNetBar.LabelItem()
        Me.cmb_GapType = New DevComponents.DotNetBar.ComboBoxItem()
        Me.chb_ShowGapOverlay = New DevComponents.DotNetBar.CheckBoxItem()
        Me.chb_GapHideLapDown = New DevComponents.DotNetBar.CheckBoxItem()
        Me.SuspendLayout()
        '
        'RibbonBar2
        '
        Me.RibbonBar2.BackgroundMouseOverStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.RibbonBar2.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.RibbonBar2.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.RibbonBar2.TitleStyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'ItemContainer5
        '
        Me.ItemContainer5.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer5.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'ItemContainer6
        '
        Me.ItemContainer6.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer6.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'ItemContainer7
        '
        Me.ItemContainer7.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer7.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'ItemContainer12
        '
        Me.ItemContainer12.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer12.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.itc_GapCarRow, Me.itc_GapTypeRow, Me.itc_GapOptionsRow})
        Me.ItemContainer12.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'ItemContainer14
        '
        Me.ItemContainer14.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer14.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'itc_RadarLine
        '
        Me.itc_RadarLine.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.itc_RadarLine.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'itc_GapCarRow
        '
        Me.itc_GapCarRow.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.itc_GapCarRow.Name = "itc_GapCarRow"
        Me.itc_GapCarRow.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.lbl_GapCarNumber, Me.tb_GapReferenceCar})
        Me.itc_GapCarRow.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'lbl_GapCarNumber
        '
        Me.lbl_GapCarNumber.Name = "lbl_GapCarNumber"
        Me.lbl_GapCarNumber.Text = "Gap Car:"
        Me.lbl_GapCarNumber.Width = 70
        '
        'tb_GapReferenceCar
        '
        Me.tb_GapReferenceCar.GlobalItem = False
        Me.tb_GapReferenceCar.Name = "tb_GapReferenceCar"
        Me.tb_GapReferenceCar.Text = ""
        Me.tb_GapReferenceCar.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.tb_GapReferenceCar.WatermarkColor = System.Drawing.SystemColors.GrayText
        '
        'itc_GapTypeRow
        '
        Me.itc_GapTypeRow.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.itc_GapTypeRow.Name = "itc_GapTypeRow"
        Me.itc_GapTypeRow.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.lbl_GapType, Me.cmb_GapType})
        Me.itc_GapTypeRow.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'lbl_GapType
        '
        Me.lbl_GapType.Name = "lbl_GapType"
        Me.lbl_GapType.Text = "Gap Type:"
        Me.lbl_GapType.Width = 70
        '
        'cmb_GapType
        '
        Me.cmb_GapType.ComboWidth = 120
        Me.cmb_GapType.DropDownHeight = 110
        Me.cmb_GapType.GlobalItem = False
        Me.cmb_GapType.Name = "cmb_GapType"
        Me.cmb_GapType.Text = "Track"
        '
        'itc_GapOptionsRow
        '
        Me.itc_GapOptionsRow.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.itc_GapOptionsRow.Name = "itc_GapOptionsRow"
        Me.itc_GapOptionsRow.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.chb_ShowGapOverlay, Me.chb_GapHideLapDown})
        Me.itc_GapOptionsRow.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'chb_ShowGapOverlay
        '
        Me.chb_ShowGapOverlay.GlobalItem = False
        Me.chb_ShowGapOverlay.Name = "chb_ShowGapOverlay"
        Me.chb_ShowGapOverlay.Text = "Show Gap Overlay"
        '
        'chb_GapHideLapDown
        '
        Me.chb_GapHideLapDown.GlobalItem = False
        Me.chb_GapHideLapDown.Name = "chb_GapHideLapDown"
        Me.chb_GapHideLapDown.Text = "Hide Lap Down"
        '
        'CircleTrackMap2
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Name = "CircleTrackMap2"
        Me.Size = New System.Drawing.Size(1551, 645)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents itc_GapCarRow As DevComponents.DotNetBar.ItemContainer
    Friend WithEvents itc_GapTypeRow As DevComponents.DotNetBar.ItemContainer
    Friend WithEvents itc_GapOptionsRow As DevComponents.DotNetBar.ItemContainer

    Friend WithEvents lbl_GapCarNumber As DevComponents.DotNetBar.LabelItem
    Friend WithEvents tb_GapReferenceCar As DevComponents.DotNetBar.TextBoxItem
    Friend WithEvents lbl_GapType As DevComponents.DotNetBar.LabelItem
    Friend WithEvents cmb_GapType As DevComponents.DotNetBar.ComboBoxItem
    Friend WithEvents chb_ShowGapOverlay As DevComponents.DotNetBar.CheckBoxItem
    Friend WithEvents chb_GapHideLapDown As DevComponents.DotNetBar.CheckBoxItem
End Class
