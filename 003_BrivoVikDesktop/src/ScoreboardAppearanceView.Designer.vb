<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ScoreboardAppearanceView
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
        Me.rbn_2 = New DevComponents.DotNetBar.RibbonBar()
        Me.btn_SelectColumns = New DevComponents.DotNetBar.ButtonItem()
        Me.btn_HighlightAllRows = New DevComponents.DotNetBar.ButtonItem()
        Me.btn_UnhighlightAllRows = New DevComponents.DotNetBar.ButtonItem()
        Me.btn_font = New DevComponents.DotNetBar.ButtonItem()
        Me.ItemContainer1 = New DevComponents.DotNetBar.ItemContainer()
        Me.chb_LaptimeInSeconds = New DevComponents.DotNetBar.CheckBoxItem()
        Me.chb_BlackBackground = New DevComponents.DotNetBar.CheckBoxItem()
        Me.chb_AutoSizeColumns = New DevComponents.DotNetBar.CheckBoxItem()
        Me.ItemContainer3 = New DevComponents.DotNetBar.ItemContainer()
        Me.btn_AutosizeColumns = New DevComponents.DotNetBar.ButtonItem()
        Me.btn_AutosizeRows = New DevComponents.DotNetBar.ButtonItem()
        Me.chb_ShowHeaderRow = New DevComponents.DotNetBar.CheckBoxItem()
        Me.chb_ShowRowNumber = New DevComponents.DotNetBar.CheckBoxItem()
        Me.btn_CopyToClipboard = New DevComponents.DotNetBar.ButtonItem()
        Me.chb_ShowSpeeds = New DevComponents.DotNetBar.CheckBoxItem()
        Me.chb_ColorWithTrackStatus = New DevComponents.DotNetBar.CheckBoxItem()
        Me.SuspendLayout()
        'rbn_2
        Me.rbn_2.AutoOverflowEnabled = True
        Me.rbn_2.BackgroundMouseOverStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.rbn_2.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.rbn_2.ContainerControlProcessDialogKey = True
        Me.rbn_2.DragDropSupport = True
        Me.rbn_2.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.btn_SelectColumns, Me.btn_HighlightAllRows, Me.btn_UnhighlightAllRows, Me.btn_font, Me.ItemContainer1, Me.ItemContainer3, Me.btn_CopyToClipboard})
        Me.rbn_2.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F"
        Me.rbn_2.Location = New System.Drawing.Point(29, 89)
        Me.rbn_2.Name = "rbn_2"
        Me.rbn_2.Size = New System.Drawing.Size(528, 100)
        Me.rbn_2.Style = DevComponents.DotNetBar.eDotNetBarStyle.OfficeMobile2014
        Me.rbn_2.TabIndex = 4
        Me.rbn_2.Text = "Appearance"
        Me.rbn_2.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.rbn_2.TitleStyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square
        'btn_SelectColumns
        Me.btn_SelectColumns.Image = Global.BrivoVik.Desktop.My.Resources.Resources.ConfigScoreboard_48
        Me.btn_SelectColumns.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        Me.btn_SelectColumns.Name = "btn_SelectColumns"
        Me.btn_SelectColumns.SubItemsExpandWidth = 14
        Me.btn_SelectColumns.Text = "Column Config"
        'btn_HighlightAllRows
        Me.btn_HighlightAllRows.Image = Global.BrivoVik.Desktop.My.Resources.Resources.HighlightAllRows_48
        Me.btn_HighlightAllRows.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        Me.btn_HighlightAllRows.Name = "btn_HighlightAllRows"
        Me.btn_HighlightAllRows.SubItemsExpandWidth = 14
        Me.btn_HighlightAllRows.Text = "Highlight All Rows"
        'btn_UnhighlightAllRows
        Me.btn_UnhighlightAllRows.Image = Global.BrivoVik.Desktop.My.Resources.Resources.UnhighlightAllRows2_48
        Me.btn_UnhighlightAllRows.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        Me.btn_UnhighlightAllRows.Name = "btn_UnhighlightAllRows"
        Me.btn_UnhighlightAllRows.SubItemsExpandWidth = 14
        Me.btn_UnhighlightAllRows.Text = "Unhighlight" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "All Rows"
        'btn_font
        Me.btn_font.Image = Global.BrivoVik.Desktop.My.Resources.Resources.Font_48x48
        Me.btn_font.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        Me.btn_font.Name = "btn_font"
        Me.btn_font.SubItemsExpandWidth = 14
        Me.btn_font.Text = "Font"
        'ItemContainer1
        Me.ItemContainer1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer1.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical
        Me.ItemContainer1.Name = "ItemContainer1"
        Me.ItemContainer1.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.chb_LaptimeInSeconds, Me.chb_BlackBackground, Me.chb_AutoSizeColumns, Me.chb_ShowSpeeds, Me.chb_ColorWithTrackStatus})
        Me.ItemContainer1.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        'chb_LaptimeInSeconds
        Me.chb_LaptimeInSeconds.GlobalItem = False
        Me.chb_LaptimeInSeconds.Name = "chb_LaptimeInSeconds"
        Me.chb_LaptimeInSeconds.Text = "Time In Seconds"
        'chb_BlackBackground
        Me.chb_BlackBackground.GlobalItem = False
        Me.chb_BlackBackground.Name = "chb_BlackBackground"
        Me.chb_BlackBackground.Text = "Black Background"
        'chb_AutoSizeColumns
        Me.chb_AutoSizeColumns.GlobalItem = False
        Me.chb_AutoSizeColumns.Name = "chb_AutoSizeColumns"
        Me.chb_AutoSizeColumns.Text = "Autosize Columns"
        'ItemContainer3
        Me.ItemContainer3.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer3.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical
        Me.ItemContainer3.Name = "ItemContainer3"
        Me.ItemContainer3.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.btn_AutosizeColumns, Me.btn_AutosizeRows, Me.chb_ShowHeaderRow, Me.chb_ShowRowNumber})
        Me.ItemContainer3.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        'btn_AutosizeColumns
        Me.btn_AutosizeColumns.ButtonStyle = DevComponents.DotNetBar.eButtonStyle.ImageAndText
        Me.btn_AutosizeColumns.Image = Global.BrivoVik.Desktop.My.Resources.Resources.ColumnWidth_16
        Me.btn_AutosizeColumns.Name = "btn_AutosizeColumns"
        Me.btn_AutosizeColumns.Text = "Autosize Columns"
        'btn_AutosizeRows
        Me.btn_AutosizeRows.ButtonStyle = DevComponents.DotNetBar.eButtonStyle.ImageAndText
        Me.btn_AutosizeRows.Image = Global.BrivoVik.Desktop.My.Resources.Resources.RowHeight_16
        Me.btn_AutosizeRows.Name = "btn_AutosizeRows"
        Me.btn_AutosizeRows.Text = "Autosize Rows"
        'chb_ShowHeaderRow
        Me.chb_ShowHeaderRow.GlobalItem = False
        Me.chb_ShowHeaderRow.Name = "chb_ShowHeaderRow"
        Me.chb_ShowHeaderRow.Text = "Show Header Row"
        'chb_ShowRowNumber
        Me.chb_ShowRowNumber.GlobalItem = False
        Me.chb_ShowRowNumber.Name = "chb_ShowHeaderColumn"
        Me.chb_ShowRowNumber.Text = "Show Row Number"
        'btn_CopyToClipboard
        Me.btn_CopyToClipboard.GlobalItem = False
        Me.btn_CopyToClipboard.Image = Global.BrivoVik.Desktop.My.Resources.Resources.Camera_48
        Me.btn_CopyToClipboard.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        Me.btn_CopyToClipboard.Name = "btn_CopyToClipboard"
        Me.btn_CopyToClipboard.SubItemsExpandWidth = 14
        Me.btn_CopyToClipboard.Text = "Copy to Clipboard"
        'chb_ShowSpeeds
        Me.chb_ShowSpeeds.GlobalItem = False
        Me.chb_ShowSpeeds.Name = "chb_ShowSpeeds"
        Me.chb_ShowSpeeds.Text = "Times As Avg Speeds"
        'chb_ColorWithTrackStatus
        Me.chb_ColorWithTrackStatus.GlobalItem = False
        Me.chb_ColorWithTrackStatus.Name = "chb_ColorWithTrackStatus"
        Me.chb_ColorWithTrackStatus.Text = "Colour With Track Status"
        'ScoreboardAppearanceView
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.rbn_2)
        Me.Name = "ScoreboardAppearanceView"
        Me.Size = New System.Drawing.Size(666, 333)
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents rbn_2 As DevComponents.DotNetBar.RibbonBar
    Private WithEvents btn_SelectColumns As DevComponents.DotNetBar.ButtonItem
    Private WithEvents btn_HighlightAllRows As DevComponents.DotNetBar.ButtonItem
    Private WithEvents btn_UnhighlightAllRows As DevComponents.DotNetBar.ButtonItem
    Private WithEvents btn_font As DevComponents.DotNetBar.ButtonItem
    Private WithEvents ItemContainer1 As DevComponents.DotNetBar.ItemContainer
    Private WithEvents chb_LaptimeInSeconds As DevComponents.DotNetBar.CheckBoxItem
    Private WithEvents chb_BlackBackground As DevComponents.DotNetBar.CheckBoxItem
    Private WithEvents ItemContainer3 As DevComponents.DotNetBar.ItemContainer
    Private WithEvents btn_AutosizeColumns As DevComponents.DotNetBar.ButtonItem
    Private WithEvents btn_AutosizeRows As DevComponents.DotNetBar.ButtonItem
    Private WithEvents chb_AutoSizeColumns As DevComponents.DotNetBar.CheckBoxItem
    Friend WithEvents btn_CopyToClipboard As DevComponents.DotNetBar.ButtonItem
    Private WithEvents chb_ShowHeaderRow As DevComponents.DotNetBar.CheckBoxItem
    Private WithEvents chb_ShowRowNumber As DevComponents.DotNetBar.CheckBoxItem
    Private WithEvents chb_ShowSpeeds As DevComponents.DotNetBar.CheckBoxItem
    Private WithEvents chb_ColorWithTrackStatus As DevComponents.DotNetBar.CheckBoxItem
End Class
