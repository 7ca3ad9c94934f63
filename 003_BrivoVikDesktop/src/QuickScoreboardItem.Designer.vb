<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class QuickScoreboardItem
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
        Me.pnl_BottomLeft = New System.Windows.Forms.Panel()
        Me.lbl_BottomLeft = New System.Windows.Forms.Label()
        Me.pnl_Right = New System.Windows.Forms.Panel()
        Me.lbl_Right = New System.Windows.Forms.Label()
        Me.pnl_TopLeft = New System.Windows.Forms.Panel()
        Me.lbl_TopLeft = New System.Windows.Forms.Label()
        Me.pnl_BottomLeft.SuspendLayout()
        Me.pnl_Right.SuspendLayout()
        Me.pnl_TopLeft.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnl_BottomLeft
        '
        Me.pnl_BottomLeft.Controls.Add(Me.lbl_BottomLeft)
        Me.pnl_BottomLeft.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnl_BottomLeft.Location = New System.Drawing.Point(0, 142)
        Me.pnl_BottomLeft.Name = "pnl_BottomLeft"
        Me.pnl_BottomLeft.Size = New System.Drawing.Size(364, 217)
        Me.pnl_BottomLeft.TabIndex = 0
        '
        'lbl_BottomLeft
        '
        Me.lbl_BottomLeft.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lbl_BottomLeft.Location = New System.Drawing.Point(0, 0)
        Me.lbl_BottomLeft.Name = "lbl_BottomLeft"
        Me.lbl_BottomLeft.Size = New System.Drawing.Size(364, 217)
        Me.lbl_BottomLeft.TabIndex = 0
        Me.lbl_BottomLeft.Text = "Label1"
        Me.lbl_BottomLeft.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'pnl_Right
        '
        Me.pnl_Right.Controls.Add(Me.lbl_Right)
        Me.pnl_Right.Dock = System.Windows.Forms.DockStyle.Right
        Me.pnl_Right.Location = New System.Drawing.Point(364, 0)
        Me.pnl_Right.Name = "pnl_Right"
        Me.pnl_Right.Size = New System.Drawing.Size(277, 359)
        Me.pnl_Right.TabIndex = 1
        '
        'lbl_Right
        '
        Me.lbl_Right.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lbl_Right.Location = New System.Drawing.Point(0, 0)
        Me.lbl_Right.Name = "lbl_Right"
        Me.lbl_Right.Size = New System.Drawing.Size(277, 359)
        Me.lbl_Right.TabIndex = 0
        Me.lbl_Right.Text = "Label2"
        Me.lbl_Right.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'pnl_TopLeft
        '
        Me.pnl_TopLeft.Controls.Add(Me.lbl_TopLeft)
        Me.pnl_TopLeft.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnl_TopLeft.Location = New System.Drawing.Point(0, 0)
        Me.pnl_TopLeft.Name = "pnl_TopLeft"
        Me.pnl_TopLeft.Size = New System.Drawing.Size(364, 142)
        Me.pnl_TopLeft.TabIndex = 2
        '
        'lbl_TopLeft
        '
        Me.lbl_TopLeft.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lbl_TopLeft.Location = New System.Drawing.Point(0, 0)
        Me.lbl_TopLeft.Name = "lbl_TopLeft"
        Me.lbl_TopLeft.Size = New System.Drawing.Size(364, 142)
        Me.lbl_TopLeft.TabIndex = 0
        Me.lbl_TopLeft.Text = "Label1"
        Me.lbl_TopLeft.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'QuickScoreboardItem
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.pnl_BottomLeft)
        Me.Controls.Add(Me.pnl_TopLeft)
        Me.Controls.Add(Me.pnl_Right)
        Me.Name = "QuickScoreboardItem"
        Me.Size = New System.Drawing.Size(641, 359)
        Me.pnl_BottomLeft.ResumeLayout(False)
        Me.pnl_Right.ResumeLayout(False)
        Me.pnl_TopLeft.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents pnl_BottomLeft As Panel
    Friend WithEvents pnl_Right As Panel
    Friend WithEvents lbl_BottomLeft As Label
    Friend WithEvents lbl_Right As Label
    Friend WithEvents pnl_TopLeft As Panel
    Friend WithEvents lbl_TopLeft As Label
End Class
