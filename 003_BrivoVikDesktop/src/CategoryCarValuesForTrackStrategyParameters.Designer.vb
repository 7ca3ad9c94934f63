<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class CategoryCarValuesForTrackStrategyParameters(Of T)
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
		Dim DataGridViewCellStyle1 As DataGridViewCellStyle = New DataGridViewCellStyle()
		Dim DataGridViewCellStyle2 As DataGridViewCellStyle = New DataGridViewCellStyle()
		TableLayoutPanel1 = New TableLayoutPanel()
		Label2 = New Label()
		Label1 = New Label()
		dgv_CategoryValues = New DevComponents.DotNetBar.Controls.DataGridViewX()
		dgv_CarValues = New DevComponents.DotNetBar.Controls.DataGridViewX()
		lbl_Title = New Label()
		TableLayoutPanel1.SuspendLayout()
		CType(dgv_CategoryValues, ComponentModel.ISupportInitialize).BeginInit()
		CType(dgv_CarValues, ComponentModel.ISupportInitialize).BeginInit()
		SuspendLayout()
		' 
		' TableLayoutPanel1
		' 
		TableLayoutPanel1.ColumnCount = 5
		TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50F))
		TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 180F))
		TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 8F))
		TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 180F))
		TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50F))
		TableLayoutPanel1.Controls.Add(Label2, 3, 1)
		TableLayoutPanel1.Controls.Add(Label1, 1, 1)
		TableLayoutPanel1.Controls.Add(dgv_CategoryValues, 1, 2)
		TableLayoutPanel1.Controls.Add(dgv_CarValues, 3, 2)
		TableLayoutPanel1.Controls.Add(lbl_Title, 1, 0)
		TableLayoutPanel1.Dock = DockStyle.Fill
		TableLayoutPanel1.Location = New Point(0, 0)
		TableLayoutPanel1.Name = "TableLayoutPanel1"
		TableLayoutPanel1.RowCount = 4
		TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Absolute, 25F))
		TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Absolute, 25F))
		TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Absolute, 150F))
		TableLayoutPanel1.RowStyles.Add(New RowStyle())
		TableLayoutPanel1.Size = New Size(584, 224)
		TableLayoutPanel1.TabIndex = 0
		' 
		' Label2
		' 
		Label2.Location = New Point(299, 25)
		Label2.Name = "Label2"
		Label2.Size = New Size(174, 25)
		Label2.TabIndex = 4
		Label2.Text = "Car Values"
		Label2.TextAlign = ContentAlignment.MiddleCenter
		' 
		' Label1
		' 
		Label1.Dock = DockStyle.Fill
		Label1.Location = New Point(111, 25)
		Label1.Name = "Label1"
		Label1.Size = New Size(174, 25)
		Label1.TabIndex = 5
		Label1.Text = "Category Values"
		Label1.TextAlign = ContentAlignment.MiddleCenter
		' 
		' dgv_CategoryValues
		' 
		dgv_CategoryValues.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
		dgv_CategoryValues.BackgroundColor = Color.White
		dgv_CategoryValues.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
		DataGridViewCellStyle1.Alignment = DataGridViewContentAlignment.MiddleLeft
		DataGridViewCellStyle1.BackColor = SystemColors.Window
		DataGridViewCellStyle1.Font = New Font("Microsoft Sans Serif", 8.25F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
		DataGridViewCellStyle1.ForeColor = SystemColors.ControlText
		DataGridViewCellStyle1.SelectionBackColor = SystemColors.Highlight
		DataGridViewCellStyle1.SelectionForeColor = SystemColors.ControlText
		DataGridViewCellStyle1.WrapMode = DataGridViewTriState.False
		dgv_CategoryValues.DefaultCellStyle = DataGridViewCellStyle1
		dgv_CategoryValues.Dock = DockStyle.Fill
		dgv_CategoryValues.GridColor = Color.FromArgb(CByte(208), CByte(215), CByte(229))
		dgv_CategoryValues.Location = New Point(111, 53)
		dgv_CategoryValues.Name = "dgv_CategoryValues"
		dgv_CategoryValues.RowHeadersVisible = False
		dgv_CategoryValues.Size = New Size(174, 144)
		dgv_CategoryValues.TabIndex = 6
		' 
		' dgv_CarValues
		' 
		dgv_CarValues.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
		dgv_CarValues.BackgroundColor = Color.White
		dgv_CarValues.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
		DataGridViewCellStyle2.Alignment = DataGridViewContentAlignment.MiddleLeft
		DataGridViewCellStyle2.BackColor = SystemColors.Window
		DataGridViewCellStyle2.Font = New Font("Microsoft Sans Serif", 8.25F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
		DataGridViewCellStyle2.ForeColor = SystemColors.ControlText
		DataGridViewCellStyle2.SelectionBackColor = SystemColors.Highlight
		DataGridViewCellStyle2.SelectionForeColor = SystemColors.ControlText
		DataGridViewCellStyle2.WrapMode = DataGridViewTriState.False
		dgv_CarValues.DefaultCellStyle = DataGridViewCellStyle2
		dgv_CarValues.Dock = DockStyle.Fill
		dgv_CarValues.GridColor = Color.FromArgb(CByte(208), CByte(215), CByte(229))
		dgv_CarValues.Location = New Point(299, 53)
		dgv_CarValues.Name = "dgv_CarValues"
		dgv_CarValues.RowHeadersVisible = False
		dgv_CarValues.Size = New Size(174, 144)
		dgv_CarValues.TabIndex = 7
		' 
		' lbl_Title
		' 
		TableLayoutPanel1.SetColumnSpan(lbl_Title, 3)
		lbl_Title.Dock = DockStyle.Fill
		lbl_Title.Location = New Point(111, 0)
		lbl_Title.Name = "lbl_Title"
		lbl_Title.Size = New Size(362, 25)
		lbl_Title.TabIndex = 8
		lbl_Title.Text = "Number of Laps in Stint"
		lbl_Title.TextAlign = ContentAlignment.MiddleCenter
		' 
		' CategoryCarValuesForTrackStrategyParameters
		' 
		AutoScaleDimensions = New SizeF(6F, 13F)
		AutoScaleMode = AutoScaleMode.Font
		Controls.Add(TableLayoutPanel1)
		Name = "CategoryCarValuesForTrackStrategyParameters"
		Size = New Size(584, 224)
		TableLayoutPanel1.ResumeLayout(False)
		CType(dgv_CategoryValues, ComponentModel.ISupportInitialize).EndInit()
		CType(dgv_CarValues, ComponentModel.ISupportInitialize).EndInit()
		ResumeLayout(False)
	End Sub

	Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
	Friend WithEvents Label2 As Label
	Friend WithEvents Label1 As Label
	Friend WithEvents dgv_CategoryValues As DevComponents.DotNetBar.Controls.DataGridViewX
	Friend WithEvents dgv_CarValues As DevComponents.DotNetBar.Controls.DataGridViewX
	Friend WithEvents lbl_Title As Label
End Class
