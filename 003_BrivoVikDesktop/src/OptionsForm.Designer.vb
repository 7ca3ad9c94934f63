<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class OptionsForm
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
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(OptionsForm))
        Me.DataGridViewX1 = New DevComponents.DotNetBar.Controls.DataGridViewX()
        Me.btn_Cancel = New DevComponents.DotNetBar.ButtonX()
        Me.btn_OK = New DevComponents.DotNetBar.ButtonX()
        Me.chb_EnableSmartColumnNames = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.btn_CheckUncheckAll = New DevComponents.DotNetBar.ButtonX()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.btn_SortList = New DevComponents.DotNetBar.ButtonX()
        Me.btn_AllDelta = New DevComponents.DotNetBar.ButtonX()
        Me.btn_AllReference = New DevComponents.DotNetBar.ButtonX()
        Me.cmb_ReferenceList = New DevComponents.DotNetBar.Controls.ComboBoxEx()
        Me.LabelX1 = New DevComponents.DotNetBar.LabelX()
        Me.tb_SearchColumns = New DevComponents.DotNetBar.Controls.TextBoxX()
        CType(Me.DataGridViewX1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'DataGridViewX1
        '
        Me.DataGridViewX1.BackgroundColor = System.Drawing.Color.White
        Me.DataGridViewX1.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.TableLayoutPanel1.SetColumnSpan(Me.DataGridViewX1, 10)
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.DataGridViewX1.DefaultCellStyle = DataGridViewCellStyle1
        Me.DataGridViewX1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DataGridViewX1.GridColor = System.Drawing.Color.FromArgb(CType(CType(170, Byte), Integer), CType(CType(170, Byte), Integer), CType(CType(170, Byte), Integer))
        Me.DataGridViewX1.Location = New System.Drawing.Point(3, 3)
        Me.DataGridViewX1.Name = "DataGridViewX1"
        Me.DataGridViewX1.Size = New System.Drawing.Size(790, 344)
        Me.DataGridViewX1.TabIndex = 0
        '
        'btn_Cancel
        '
        Me.btn_Cancel.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btn_Cancel.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueWithBackground
        Me.TableLayoutPanel1.SetColumnSpan(Me.btn_Cancel, 2)
        Me.btn_Cancel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btn_Cancel.Location = New System.Drawing.Point(537, 437)
        Me.btn_Cancel.Name = "btn_Cancel"
        Me.btn_Cancel.Size = New System.Drawing.Size(74, 22)
        Me.btn_Cancel.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.btn_Cancel.TabIndex = 1
        Me.btn_Cancel.Text = "Cancel"
        '
        'btn_OK
        '
        Me.btn_OK.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btn_OK.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueWithBackground
        Me.TableLayoutPanel1.SetColumnSpan(Me.btn_OK, 2)
        Me.btn_OK.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btn_OK.Location = New System.Drawing.Point(457, 437)
        Me.btn_OK.Name = "btn_OK"
        Me.btn_OK.Size = New System.Drawing.Size(74, 22)
        Me.btn_OK.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.btn_OK.TabIndex = 2
        Me.btn_OK.Text = "OK"
        '
        'chb_EnableSmartColumnNames
        '
        Me.chb_EnableSmartColumnNames.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chb_EnableSmartColumnNames.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.TableLayoutPanel1.SetColumnSpan(Me.chb_EnableSmartColumnNames, 2)
        Me.chb_EnableSmartColumnNames.Location = New System.Drawing.Point(3, 384)
        Me.chb_EnableSmartColumnNames.Name = "chb_EnableSmartColumnNames"
        Me.chb_EnableSmartColumnNames.Size = New System.Drawing.Size(173, 19)
        Me.chb_EnableSmartColumnNames.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.chb_EnableSmartColumnNames.TabIndex = 4
        Me.chb_EnableSmartColumnNames.Text = "Enable smart column names"
        '
        'btn_CheckUncheckAll
        '
        Me.btn_CheckUncheckAll.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btn_CheckUncheckAll.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueWithBackground
        Me.btn_CheckUncheckAll.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btn_CheckUncheckAll.Location = New System.Drawing.Point(367, 353)
        Me.btn_CheckUncheckAll.Name = "btn_CheckUncheckAll"
        Me.btn_CheckUncheckAll.Size = New System.Drawing.Size(56, 22)
        Me.btn_CheckUncheckAll.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.btn_CheckUncheckAll.TabIndex = 3
        Me.btn_CheckUncheckAll.Text = "All"
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.BackColor = System.Drawing.Color.Transparent
        Me.TableLayoutPanel1.ColumnCount = 10
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 45.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 190.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 62.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 28.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 32.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 48.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 60.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.btn_SortList, 4, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.btn_AllDelta, 6, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.DataGridViewX1, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.btn_Cancel, 7, 4)
        Me.TableLayoutPanel1.Controls.Add(Me.btn_OK, 5, 4)
        Me.TableLayoutPanel1.Controls.Add(Me.btn_CheckUncheckAll, 3, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.btn_AllReference, 8, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.cmb_ReferenceList, 8, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.chb_EnableSmartColumnNames, 0, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.LabelX1, 0, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.tb_SearchColumns, 1, 1)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 5
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 28.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 28.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 28.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 28.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(634, 462)
        Me.TableLayoutPanel1.TabIndex = 5
        '
        'btn_SortList
        '
        Me.btn_SortList.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btn_SortList.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueWithBackground
        Me.TableLayoutPanel1.SetColumnSpan(Me.btn_SortList, 2)
        Me.btn_SortList.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btn_SortList.Location = New System.Drawing.Point(429, 353)
        Me.btn_SortList.Name = "btn_SortList"
        Me.btn_SortList.Size = New System.Drawing.Size(54, 22)
        Me.btn_SortList.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.btn_SortList.TabIndex = 6
        Me.btn_SortList.Text = "Sort"
        '
        'btn_AllDelta
        '
        Me.btn_AllDelta.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btn_AllDelta.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueWithBackground
        Me.TableLayoutPanel1.SetColumnSpan(Me.btn_AllDelta, 2)
        Me.btn_AllDelta.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btn_AllDelta.Location = New System.Drawing.Point(489, 353)
        Me.btn_AllDelta.Name = "btn_AllDelta"
        Me.btn_AllDelta.Size = New System.Drawing.Size(62, 22)
        Me.btn_AllDelta.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.btn_AllDelta.TabIndex = 5
        Me.btn_AllDelta.Text = "All"
        '
        'btn_AllReference
        '
        Me.btn_AllReference.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btn_AllReference.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueWithBackground
        Me.btn_AllReference.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btn_AllReference.Location = New System.Drawing.Point(557, 381)
        Me.btn_AllReference.Name = "btn_AllReference"
        Me.btn_AllReference.Size = New System.Drawing.Size(54, 22)
        Me.btn_AllReference.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.btn_AllReference.TabIndex = 8
        Me.btn_AllReference.Text = "All"
        '
        'cmb_ReferenceList
        '
        Me.cmb_ReferenceList.DisplayMember = "Text"
        Me.cmb_ReferenceList.Dock = System.Windows.Forms.DockStyle.Fill
        Me.cmb_ReferenceList.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.cmb_ReferenceList.ForeColor = System.Drawing.Color.Black
        Me.cmb_ReferenceList.FormattingEnabled = True
        Me.cmb_ReferenceList.ItemHeight = 16
        Me.cmb_ReferenceList.Location = New System.Drawing.Point(557, 353)
        Me.cmb_ReferenceList.Name = "cmb_ReferenceList"
        Me.cmb_ReferenceList.Size = New System.Drawing.Size(54, 22)
        Me.cmb_ReferenceList.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.cmb_ReferenceList.TabIndex = 9
        '
        'LabelX1
        '
        Me.LabelX1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX1.Location = New System.Drawing.Point(3, 353)
        Me.LabelX1.Name = "LabelX1"
        Me.LabelX1.Size = New System.Drawing.Size(39, 22)
        Me.LabelX1.TabIndex = 10
        Me.LabelX1.Text = "Search:"
        '
        'tb_SearchColumns
        '
        Me.tb_SearchColumns.BackColor = System.Drawing.Color.White
        Me.tb_SearchColumns.Border.Class = "TextBoxBorder"
        Me.tb_SearchColumns.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.tb_SearchColumns.DisabledBackColor = System.Drawing.Color.White
        Me.tb_SearchColumns.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tb_SearchColumns.ForeColor = System.Drawing.Color.Black
        Me.tb_SearchColumns.Location = New System.Drawing.Point(48, 353)
        Me.tb_SearchColumns.Name = "tb_SearchColumns"
        Me.tb_SearchColumns.PreventEnterBeep = True
        Me.tb_SearchColumns.Size = New System.Drawing.Size(184, 22)
        Me.tb_SearchColumns.TabIndex = 11
        '
        'OptionsForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(796, 462)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "OptionsForm"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.Text = "Scoreboard Column Configuration"
        CType(Me.DataGridViewX1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents DataGridViewX1 As DevComponents.DotNetBar.Controls.DataGridViewX
    Friend WithEvents btn_Cancel As DevComponents.DotNetBar.ButtonX
    Friend WithEvents btn_OK As DevComponents.DotNetBar.ButtonX
    Friend WithEvents btn_CheckUncheckAll As DevComponents.DotNetBar.ButtonX
    Friend WithEvents chb_EnableSmartColumnNames As DevComponents.DotNetBar.Controls.CheckBoxX
    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Friend WithEvents btn_SortList As DevComponents.DotNetBar.ButtonX
    Friend WithEvents btn_AllDelta As DevComponents.DotNetBar.ButtonX
    Friend WithEvents btn_AllReference As DevComponents.DotNetBar.ButtonX
    Friend WithEvents cmb_ReferenceList As DevComponents.DotNetBar.Controls.ComboBoxEx
    Friend WithEvents LabelX1 As DevComponents.DotNetBar.LabelX
    Friend WithEvents tb_SearchColumns As DevComponents.DotNetBar.Controls.TextBoxX
End Class
