<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class ObjectPlotAppearanceControl
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ObjectPlotAppearanceControl))
        Me.LayoutControlItem3 = New DevComponents.DotNetBar.Layout.LayoutControlItem()
        Me.LayoutControlItem4 = New DevComponents.DotNetBar.Layout.LayoutControlItem()
        Me.LayoutControlItem7 = New DevComponents.DotNetBar.Layout.LayoutControlItem()
        Me.LayoutControlItem1 = New DevComponents.DotNetBar.Layout.LayoutControlItem()
        Me.ini_MarkerSize = New DevComponents.Editors.IntegerInput()
        Me.LabelX1 = New DevComponents.DotNetBar.LabelX()
        Me.cpb_MarkerColour = New DevComponents.DotNetBar.ColorPickerButton()
        Me.cpb_Colour = New DevComponents.DotNetBar.ColorPickerButton()
        Me.ini_LineWidth = New DevComponents.Editors.IntegerInput()
        Me.LabelX3 = New DevComponents.DotNetBar.LabelX()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.LabelX6 = New DevComponents.DotNetBar.LabelX()
        Me.LabelX5 = New DevComponents.DotNetBar.LabelX()
        Me.LabelX4 = New DevComponents.DotNetBar.LabelX()
        Me.LabelX2 = New DevComponents.DotNetBar.LabelX()
        Me.markerPreviewPanel = New System.Windows.Forms.Panel()
        Me.cmb_LineStyle = New BrivoVik.WinFormsControls.LineStyleComboBoxEx(Me.components)
        Me.cmb_MarkerStyle = New BrivoVik.WinFormsControls.MarkerStyleComboBoxEx(Me.components)
        Me.btn_ApplyMarkerStyle = New DevComponents.DotNetBar.ButtonX()
        Me.btn_ApplyMarkerSize = New DevComponents.DotNetBar.ButtonX()
        CType(Me.ini_MarkerSize, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ini_LineWidth, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'LayoutControlItem3
        '
        Me.LayoutControlItem3.Height = 28
        Me.LayoutControlItem3.MinSize = New System.Drawing.Size(114, 0)
        Me.LayoutControlItem3.Name = "LayoutControlItem3"
        Me.LayoutControlItem3.Text = "Line Colour:"
        Me.LayoutControlItem3.TextPadding = New System.Windows.Forms.Padding(0, 1, 0, 0)
        Me.LayoutControlItem3.Width = 101
        Me.LayoutControlItem3.WidthType = DevComponents.DotNetBar.Layout.eLayoutSizeType.Percent
        '
        'LayoutControlItem4
        '
        Me.LayoutControlItem4.Height = 28
        Me.LayoutControlItem4.MinSize = New System.Drawing.Size(32, 0)
        Me.LayoutControlItem4.Name = "LayoutControlItem4"
        Me.LayoutControlItem4.Text = "Marker Colour:"
        Me.LayoutControlItem4.Width = 101
        Me.LayoutControlItem4.WidthType = DevComponents.DotNetBar.Layout.eLayoutSizeType.Percent
        '
        'LayoutControlItem7
        '
        Me.LayoutControlItem7.Height = 29
        Me.LayoutControlItem7.MinSize = New System.Drawing.Size(64, 18)
        Me.LayoutControlItem7.Name = "LayoutControlItem7"
        Me.LayoutControlItem7.Text = "Marker Type:"
        Me.LayoutControlItem7.Width = 101
        Me.LayoutControlItem7.WidthType = DevComponents.DotNetBar.Layout.eLayoutSizeType.Percent
        '
        'LayoutControlItem1
        '
        Me.LayoutControlItem1.Height = 32
        Me.LayoutControlItem1.MinSize = New System.Drawing.Size(64, 18)
        Me.LayoutControlItem1.Name = "LayoutControlItem1"
        Me.LayoutControlItem1.Text = "Label:"
        Me.LayoutControlItem1.Width = 102
        '
        'ini_MarkerSize
        '
        '
        '
        '
        Me.ini_MarkerSize.BackgroundStyle.Class = "DateTimeInputBackground"
        Me.ini_MarkerSize.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ini_MarkerSize.ButtonFreeText.Shortcut = DevComponents.DotNetBar.eShortcut.F2
        Me.ini_MarkerSize.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ini_MarkerSize.Location = New System.Drawing.Point(266, 66)
        Me.ini_MarkerSize.Margin = New System.Windows.Forms.Padding(6)
        Me.ini_MarkerSize.MaxValue = 14
        Me.ini_MarkerSize.MinValue = 1
        Me.ini_MarkerSize.Name = "ini_MarkerSize"
        Me.ini_MarkerSize.ShowUpDown = True
        Me.ini_MarkerSize.Size = New System.Drawing.Size(72, 20)
        Me.ini_MarkerSize.TabIndex = 0
        Me.ini_MarkerSize.Value = 5
        '
        'LabelX1
        '
        Me.LabelX1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LabelX1.Location = New System.Drawing.Point(3, 3)
        Me.LabelX1.Name = "LabelX1"
        Me.LabelX1.Size = New System.Drawing.Size(74, 24)
        Me.LabelX1.TabIndex = 2
        Me.LabelX1.Text = "Line Style:"
        '
        'cpb_MarkerColour
        '
        Me.cpb_MarkerColour.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.cpb_MarkerColour.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.cpb_MarkerColour.Dock = System.Windows.Forms.DockStyle.Left
        Me.cpb_MarkerColour.Image = CType(resources.GetObject("cpb_MarkerColour.Image"), System.Drawing.Image)
        Me.cpb_MarkerColour.Location = New System.Drawing.Point(266, 34)
        Me.cpb_MarkerColour.Margin = New System.Windows.Forms.Padding(6, 4, 4, 4)
        Me.cpb_MarkerColour.Name = "cpb_MarkerColour"
        Me.cpb_MarkerColour.SelectedColorImageRectangle = New System.Drawing.Rectangle(2, 2, 12, 12)
        Me.cpb_MarkerColour.Size = New System.Drawing.Size(40, 22)
        Me.cpb_MarkerColour.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.cpb_MarkerColour.TabIndex = 0
        '
        'cpb_Colour
        '
        Me.cpb_Colour.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.cpb_Colour.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.cpb_Colour.Dock = System.Windows.Forms.DockStyle.Left
        Me.cpb_Colour.Image = CType(resources.GetObject("cpb_Colour.Image"), System.Drawing.Image)
        Me.cpb_Colour.Location = New System.Drawing.Point(86, 34)
        Me.cpb_Colour.Margin = New System.Windows.Forms.Padding(6, 4, 4, 4)
        Me.cpb_Colour.Name = "cpb_Colour"
        Me.cpb_Colour.SelectedColorImageRectangle = New System.Drawing.Rectangle(2, 2, 12, 12)
        Me.cpb_Colour.Size = New System.Drawing.Size(45, 22)
        Me.cpb_Colour.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.cpb_Colour.TabIndex = 0
        '
        'ini_LineWidth
        '
        '
        '
        '
        Me.ini_LineWidth.BackgroundStyle.Class = "DateTimeInputBackground"
        Me.ini_LineWidth.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ini_LineWidth.ButtonFreeText.Shortcut = DevComponents.DotNetBar.eShortcut.F2
        Me.ini_LineWidth.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ini_LineWidth.Location = New System.Drawing.Point(86, 66)
        Me.ini_LineWidth.Margin = New System.Windows.Forms.Padding(6)
        Me.ini_LineWidth.MaxValue = 12
        Me.ini_LineWidth.MinValue = 1
        Me.ini_LineWidth.Name = "ini_LineWidth"
        Me.ini_LineWidth.ShowUpDown = True
        Me.ini_LineWidth.Size = New System.Drawing.Size(70, 20)
        Me.ini_LineWidth.TabIndex = 0
        Me.ini_LineWidth.Value = 1
        '
        'LabelX3
        '
        Me.LabelX3.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LabelX3.Location = New System.Drawing.Point(183, 3)
        Me.LabelX3.Name = "LabelX3"
        Me.LabelX3.Size = New System.Drawing.Size(74, 24)
        Me.LabelX3.TabIndex = 3
        Me.LabelX3.Text = "Marker Style:"
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.BackColor = System.Drawing.Color.Transparent
        Me.TableLayoutPanel1.ColumnCount = 6
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 80.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 45.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 80.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 78.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 22.5!))
        Me.TableLayoutPanel1.Controls.Add(Me.btn_ApplyMarkerSize, 5, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.btn_ApplyMarkerStyle, 5, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.markerPreviewPanel, 5, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.LabelX6, 3, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.LabelX5, 0, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.LabelX4, 3, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.LabelX2, 0, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.LabelX3, 3, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.ini_LineWidth, 1, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.cpb_Colour, 1, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.cpb_MarkerColour, 4, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.cmb_LineStyle, 1, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.cmb_MarkerStyle, 4, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.LabelX1, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.ini_MarkerSize, 4, 2)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 4
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(344, 163)
        Me.TableLayoutPanel1.TabIndex = 2
        '
        'LabelX6
        '
        Me.LabelX6.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX6.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LabelX6.Location = New System.Drawing.Point(183, 63)
        Me.LabelX6.Name = "LabelX6"
        Me.LabelX6.Size = New System.Drawing.Size(74, 24)
        Me.LabelX6.TabIndex = 7
        Me.LabelX6.Text = "Marker Size:"
        '
        'LabelX5
        '
        Me.LabelX5.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX5.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LabelX5.Location = New System.Drawing.Point(3, 33)
        Me.LabelX5.Name = "LabelX5"
        Me.LabelX5.Size = New System.Drawing.Size(74, 24)
        Me.LabelX5.TabIndex = 6
        Me.LabelX5.Text = "Line Colour:"
        '
        'LabelX4
        '
        Me.LabelX4.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX4.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LabelX4.Location = New System.Drawing.Point(183, 33)
        Me.LabelX4.Name = "LabelX4"
        Me.LabelX4.Size = New System.Drawing.Size(74, 24)
        Me.LabelX4.TabIndex = 5
        Me.LabelX4.Text = "Marker Colour:"
        '
        'LabelX2
        '
        Me.LabelX2.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LabelX2.Location = New System.Drawing.Point(3, 63)
        Me.LabelX2.Name = "LabelX2"
        Me.LabelX2.Size = New System.Drawing.Size(74, 24)
        Me.LabelX2.TabIndex = 4
        Me.LabelX2.Text = "Line Width:"
        '
        'markerPreviewPanel
        '
        Me.markerPreviewPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.markerPreviewPanel.Location = New System.Drawing.Point(312, 63)
        Me.markerPreviewPanel.Name = "markerPreviewPanel"
        Me.markerPreviewPanel.Size = New System.Drawing.Size(29, 24)
        Me.markerPreviewPanel.TabIndex = 8
        '
        'cmb_LineStyle
        '
        Me.cmb_LineStyle.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmb_LineStyle.DisplayMember = "Text"
        Me.cmb_LineStyle.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.cmb_LineStyle.ForeColor = System.Drawing.Color.Black
        Me.cmb_LineStyle.FormattingEnabled = True
        Me.cmb_LineStyle.ItemHeight = 14
        Me.cmb_LineStyle.LineColour = System.Drawing.Color.Empty
        Me.cmb_LineStyle.LineWidth = 4
        Me.cmb_LineStyle.Location = New System.Drawing.Point(86, 6)
        Me.cmb_LineStyle.Margin = New System.Windows.Forms.Padding(6)
        Me.cmb_LineStyle.Name = "cmb_LineStyle"
        Me.cmb_LineStyle.Size = New System.Drawing.Size(70, 20)
        Me.cmb_LineStyle.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.cmb_LineStyle.TabIndex = 0
        '
        'cmb_MarkerStyle
        '
        Me.cmb_MarkerStyle.DisplayMember = "Text"
        Me.cmb_MarkerStyle.Dock = System.Windows.Forms.DockStyle.Fill
        Me.cmb_MarkerStyle.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.cmb_MarkerStyle.ForeColor = System.Drawing.Color.Black
        Me.cmb_MarkerStyle.FormattingEnabled = True
        Me.cmb_MarkerStyle.ItemHeight = 14
        Me.cmb_MarkerStyle.Location = New System.Drawing.Point(266, 6)
        Me.cmb_MarkerStyle.Margin = New System.Windows.Forms.Padding(6)
        Me.cmb_MarkerStyle.MarkerColour = System.Drawing.Color.Red
        Me.cmb_MarkerStyle.MarkerSize = 10
        Me.cmb_MarkerStyle.Name = "cmb_MarkerStyle"
        Me.cmb_MarkerStyle.Size = New System.Drawing.Size(72, 20)
        Me.cmb_MarkerStyle.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.cmb_MarkerStyle.TabIndex = 0
        '
        'btn_ApplyMarkerStyle
        '
        Me.btn_ApplyMarkerStyle.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btn_ApplyMarkerStyle.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.btn_ApplyMarkerStyle.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btn_ApplyMarkerStyle.Location = New System.Drawing.Point(312, 6)
        Me.btn_ApplyMarkerStyle.Name = "btn_ApplyMarkerStyle"
        Me.btn_ApplyMarkerStyle.Size = New System.Drawing.Size(72, 20)
        Me.btn_ApplyMarkerStyle.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.btn_ApplyMarkerStyle.TabIndex = 9
        Me.btn_ApplyMarkerStyle.Text = "Apply to All"
        Me.btn_ApplyMarkerStyle.Tooltip = "Apply marker style to all plots"
        '
        'btn_ApplyMarkerSize
        '
        Me.btn_ApplyMarkerSize.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btn_ApplyMarkerSize.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.btn_ApplyMarkerSize.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btn_ApplyMarkerSize.Location = New System.Drawing.Point(312, 66)
        Me.btn_ApplyMarkerSize.Name = "btn_ApplyMarkerSize"
        Me.btn_ApplyMarkerSize.Size = New System.Drawing.Size(72, 20)
        Me.btn_ApplyMarkerSize.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.btn_ApplyMarkerSize.TabIndex = 10
        Me.btn_ApplyMarkerSize.Text = "Apply to All"
        Me.btn_ApplyMarkerSize.Tooltip = "Apply marker size to all plots"
        '
        'ObjectPlotAppearanceControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoScroll = True
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Name = "ObjectPlotAppearanceControl"
        Me.Size = New System.Drawing.Size(344, 163)
        CType(Me.ini_MarkerSize, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ini_LineWidth, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents LayoutControlItem3 As DevComponents.DotNetBar.Layout.LayoutControlItem
    Friend WithEvents LayoutControlItem4 As DevComponents.DotNetBar.Layout.LayoutControlItem
    Friend WithEvents LayoutControlItem7 As DevComponents.DotNetBar.Layout.LayoutControlItem
    Friend WithEvents LayoutControlItem1 As DevComponents.DotNetBar.Layout.LayoutControlItem
    Friend WithEvents ini_MarkerSize As DevComponents.Editors.IntegerInput
    Friend WithEvents LabelX1 As DevComponents.DotNetBar.LabelX
    Friend WithEvents cmb_MarkerStyle As BrivoVik.WinFormsControls.MarkerStyleComboBoxEx
    Friend WithEvents cmb_LineStyle As BrivoVik.WinFormsControls.LineStyleComboBoxEx
    Friend WithEvents cpb_MarkerColour As DevComponents.DotNetBar.ColorPickerButton
    Friend WithEvents cpb_Colour As DevComponents.DotNetBar.ColorPickerButton
    Friend WithEvents ini_LineWidth As DevComponents.Editors.IntegerInput
    Friend WithEvents LabelX3 As DevComponents.DotNetBar.LabelX
    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Friend WithEvents LabelX6 As DevComponents.DotNetBar.LabelX
    Friend WithEvents LabelX5 As DevComponents.DotNetBar.LabelX
    Friend WithEvents LabelX4 As DevComponents.DotNetBar.LabelX
    Friend WithEvents LabelX2 As DevComponents.DotNetBar.LabelX
    Friend WithEvents markerPreviewPanel As Panel
    Friend WithEvents btn_ApplyMarkerStyle As DevComponents.DotNetBar.ButtonX
    Friend WithEvents btn_ApplyMarkerSize As DevComponents.DotNetBar.ButtonX
End Class
