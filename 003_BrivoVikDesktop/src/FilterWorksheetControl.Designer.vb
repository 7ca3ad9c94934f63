<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FilterWorksheetControl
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
		Me.ComboItem1 = New DevComponents.Editors.ComboItem()
		Me.ComboItem2 = New DevComponents.Editors.ComboItem()
		Me.ComboItem3 = New DevComponents.Editors.ComboItem()
		Me.RibbonBar2 = New DevComponents.DotNetBar.RibbonBar()
        Me.btn_FilterManagement = New DevComponents.DotNetBar.ButtonItem()
        Me.SuspendLayout()
        '
        'ComboItem1
        '
        Me.ComboItem1.Text = "Category"
        '
        'ComboItem2
        '
        Me.ComboItem2.Text = "Car"
        '
        'ComboItem3
        '
        Me.ComboItem3.Text = "Tyre Manufacturer"
        '
        'RibbonBar2
        '
        Me.RibbonBar2.AutoOverflowEnabled = True
        Me.RibbonBar2.BackgroundMouseOverStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.RibbonBar2.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.RibbonBar2.ContainerControlProcessDialogKey = True
        Me.RibbonBar2.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.btn_FilterManagement})
        Me.RibbonBar2.ItemSpacing = 3
        Me.RibbonBar2.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F"
        Me.RibbonBar2.Location = New System.Drawing.Point(117, 225)
        Me.RibbonBar2.Name = "RibbonBar2"
        Me.RibbonBar2.Size = New System.Drawing.Size(590, 98)
        Me.RibbonBar2.Style = DevComponents.DotNetBar.eDotNetBarStyle.Windows7
        Me.RibbonBar2.TabIndex = 10
        Me.RibbonBar2.Text = "Options"
        Me.RibbonBar2.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.RibbonBar2.TitleStyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'btn_FilterManagement
        '
        Me.btn_FilterManagement.Image = Global.BrivoVik.Desktop.My.Resources.Resources.CarFilterOptions_48
        Me.btn_FilterManagement.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        Me.btn_FilterManagement.Name = "btn_FilterManagement"
        Me.btn_FilterManagement.SubItemsExpandWidth = 14
        Me.btn_FilterManagement.Text = "Filter Management"
        '
        'FilterWorksheetControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.RibbonBar2)
        Me.Name = "FilterWorksheetControl"
        Me.Size = New System.Drawing.Size(824, 548)
        Me.ResumeLayout(False)

End Sub

	Friend WithEvents ComboItem1 As DevComponents.Editors.ComboItem
	Friend WithEvents ComboItem2 As DevComponents.Editors.ComboItem
	Friend WithEvents ComboItem3 As DevComponents.Editors.ComboItem
	Friend WithEvents RibbonBar2 As DevComponents.DotNetBar.RibbonBar
	Friend WithEvents btn_FilterManagement As DevComponents.DotNetBar.ButtonItem

End Class
