<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CarInfoPanel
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
        components = New ComponentModel.Container()
        TableLayoutPanel1 = New TableLayoutPanel()
        lbl_CarNumber = New BeldeVel.Core.WinForms.Controls.LabelWithAutoSizeText(components)
        lbl_CurrentDriver = New BeldeVel.Core.WinForms.Controls.LabelWithAutoSizeText(components)
        lbl_StintTimer = New BeldeVel.Core.WinForms.Controls.LabelWithAutoSizeText(components)
        TableLayoutPanel1.SuspendLayout()
        SuspendLayout()
        ' 
        ' TableLayoutPanel1
        ' 
        TableLayoutPanel1.ColumnCount = 2
        TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50F))
        TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50F))
        TableLayoutPanel1.Controls.Add(lbl_CarNumber, 0, 0)
        TableLayoutPanel1.Controls.Add(lbl_CurrentDriver, 0, 1)
        TableLayoutPanel1.Controls.Add(lbl_StintTimer, 1, 1)
        TableLayoutPanel1.Dock = DockStyle.Fill
        TableLayoutPanel1.Location = New Point(0, 0)
        TableLayoutPanel1.Name = "TableLayoutPanel1"
        TableLayoutPanel1.RowCount = 2
        TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Percent, 60F))
        TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Percent, 40F))
        TableLayoutPanel1.Size = New Size(275, 236)
        TableLayoutPanel1.TabIndex = 0
        ' 
        ' lbl_CarNumber
        ' 
        lbl_CarNumber.AutoSize = True
        TableLayoutPanel1.SetColumnSpan(lbl_CarNumber, 2)
        lbl_CarNumber.Dock = DockStyle.Fill
        lbl_CarNumber.Font = New Font("Microsoft Sans Serif", 75.72589F, FontStyle.Regular, GraphicsUnit.Point)
        lbl_CarNumber.Location = New Point(3, 0)
        lbl_CarNumber.Name = "lbl_CarNumber"
        lbl_CarNumber.Size = New Size(269, 141)
        lbl_CarNumber.TabIndex = 0
        lbl_CarNumber.Text = "8"
        lbl_CarNumber.TextAlign = ContentAlignment.MiddleCenter
        ' 
        ' lbl_CurrentDriver
        ' 
        lbl_CurrentDriver.AutoSize = True
        lbl_CurrentDriver.Dock = DockStyle.Fill
        lbl_CurrentDriver.Font = New Font("Microsoft Sans Serif", 10.04425F, FontStyle.Regular, GraphicsUnit.Point)
        lbl_CurrentDriver.Location = New Point(3, 141)
        lbl_CurrentDriver.Name = "lbl_CurrentDriver"
        lbl_CurrentDriver.Size = New Size(131, 95)
        lbl_CurrentDriver.TabIndex = 1
        lbl_CurrentDriver.Text = "ExampleRacing"
        lbl_CurrentDriver.TextAlign = ContentAlignment.MiddleCenter
        ' 
        ' lbl_StintTimer
        ' 
        lbl_StintTimer.AutoSize = True
        lbl_StintTimer.Dock = DockStyle.Fill
        lbl_StintTimer.Font = New Font("Microsoft Sans Serif", 18.79138F, FontStyle.Regular, GraphicsUnit.Point)
        lbl_StintTimer.Location = New Point(140, 141)
        lbl_StintTimer.Name = "lbl_StintTimer"
        lbl_StintTimer.Size = New Size(132, 95)
        lbl_StintTimer.TabIndex = 2
        lbl_StintTimer.Text = "0:10:15"
        lbl_StintTimer.TextAlign = ContentAlignment.MiddleCenter
        ' 
        ' CarInfoPanel
        ' 
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = AutoScaleMode.Font
        Controls.Add(TableLayoutPanel1)
        Name = "CarInfoPanel"
        Size = New Size(275, 236)
        TableLayoutPanel1.ResumeLayout(False)
        TableLayoutPanel1.PerformLayout()
        ResumeLayout(False)
    End Sub

    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Friend WithEvents lbl_CarNumber As BeldeVel.Core.WinForms.Controls.LabelWithAutoSizeText
    Friend WithEvents lbl_CurrentDriver As BeldeVel.Core.WinForms.Controls.LabelWithAutoSizeText
    Friend WithEvents lbl_StintTimer As BeldeVel.Core.WinForms.Controls.LabelWithAutoSizeText
End Class
