<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class WorkbookToolbar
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
        TableLayoutPanel1 = New TableLayoutPanel()
        lbl_TrackStatus = New Label()
        lbl_SessionStatus = New Label()
        ForceSessionStatus1 = New ForceSessionStatus()
        ReplayControl1 = New ReplayControl()
        ConnectionStatus1 = New ConnectionStatus()
        ReportCreationStatus1 = New ReportCreationStatus()
        TableLayoutPanel1.SuspendLayout()
        SuspendLayout()
        ' 
        ' TableLayoutPanel1
        ' 
        TableLayoutPanel1.ColumnCount = 6
        TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 30F))
        TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50F))
        TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50F))
        TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 120F))
        TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 76F))
        TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 290F))
        TableLayoutPanel1.Controls.Add(lbl_TrackStatus, 3, 0)
        TableLayoutPanel1.Controls.Add(lbl_SessionStatus, 1, 0)
        TableLayoutPanel1.Controls.Add(ForceSessionStatus1, 4, 0)
        TableLayoutPanel1.Controls.Add(ReplayControl1, 5, 0)
        TableLayoutPanel1.Controls.Add(ConnectionStatus1, 0, 0)
        TableLayoutPanel1.Controls.Add(ReportCreationStatus1, 2, 0)
        TableLayoutPanel1.Dock = DockStyle.Fill
        TableLayoutPanel1.Location = New Point(0, 0)
        TableLayoutPanel1.Name = "TableLayoutPanel1"
        TableLayoutPanel1.RowCount = 1
        TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Percent, 100F))
        TableLayoutPanel1.Size = New Size(1001, 23)
        TableLayoutPanel1.TabIndex = 0
        ' 
        ' lbl_TrackStatus
        ' 
        lbl_TrackStatus.AutoSize = True
        lbl_TrackStatus.Dock = DockStyle.Fill
        lbl_TrackStatus.Font = New Font("Microsoft Sans Serif", 8.25F, FontStyle.Bold, GraphicsUnit.Point, CByte(0))
        lbl_TrackStatus.Location = New Point(567, 0)
        lbl_TrackStatus.Name = "lbl_TrackStatus"
        lbl_TrackStatus.Size = New Size(114, 23)
        lbl_TrackStatus.TabIndex = 6
        lbl_TrackStatus.TextAlign = ContentAlignment.MiddleCenter
        ' 
        ' lbl_SessionStatus
        ' 
        lbl_SessionStatus.AutoSize = True
        lbl_SessionStatus.Dock = DockStyle.Fill
        lbl_SessionStatus.Font = New Font("Microsoft Sans Serif", 8.25F, FontStyle.Bold, GraphicsUnit.Point, CByte(0))
        lbl_SessionStatus.Location = New Point(33, 0)
        lbl_SessionStatus.Name = "lbl_SessionStatus"
        lbl_SessionStatus.Size = New Size(261, 23)
        lbl_SessionStatus.TabIndex = 0
        lbl_SessionStatus.Text = "STATUS LABEL"
        lbl_SessionStatus.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' ForceSessionStatus1
        ' 
        ForceSessionStatus1.Dock = DockStyle.Fill
        ForceSessionStatus1.Location = New Point(684, 0)
        ForceSessionStatus1.Margin = New Padding(0)
        ForceSessionStatus1.Name = "ForceSessionStatus1"
        ForceSessionStatus1.Padding = New Padding(0, 1, 0, 1)
        ForceSessionStatus1.Size = New Size(76, 23)
        ForceSessionStatus1.TabIndex = 1
        ' 
        ' ReplayControl1
        ' 
        ReplayControl1.Dock = DockStyle.Fill
        ReplayControl1.Location = New Point(760, 0)
        ReplayControl1.Margin = New Padding(0)
        ReplayControl1.Name = "ReplayControl1"
        ReplayControl1.Padding = New Padding(0, 1, 0, 1)
        ReplayControl1.Size = New Size(290, 23)
        ReplayControl1.TabIndex = 2
        ' 
        ' ConnectionStatus1
        ' 
        ConnectionStatus1.Dock = DockStyle.Fill
        ConnectionStatus1.Location = New Point(3, 3)
        ConnectionStatus1.Name = "ConnectionStatus1"
        ConnectionStatus1.Size = New Size(24, 17)
        ConnectionStatus1.TabIndex = 4
        ' 
        ' ReportCreationStatus1
        ' 
        ReportCreationStatus1.Dock = DockStyle.Fill
        ReportCreationStatus1.Location = New Point(300, 3)
        ReportCreationStatus1.Name = "ReportCreationStatus1"
        ReportCreationStatus1.Size = New Size(261, 17)
        ReportCreationStatus1.TabIndex = 5
        ' 
        ' WorkbookToolbar
        ' 
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = AutoScaleMode.Font
        Controls.Add(TableLayoutPanel1)
        Name = "WorkbookToolbar"
        Size = New Size(1001, 23)
        TableLayoutPanel1.ResumeLayout(False)
        TableLayoutPanel1.PerformLayout()
        ResumeLayout(False)
    End Sub

    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Friend WithEvents ForceSessionStatus1 As ForceSessionStatus
    Friend WithEvents ReplayControl1 As ReplayControl
    Friend WithEvents ConnectionStatus1 As ConnectionStatus
    Friend WithEvents lbl_SessionStatus As System.Windows.Forms.Label
    Friend WithEvents ReportCreationStatus1 As ReportCreationStatus
    Friend WithEvents lbl_TrackStatus As Label

End Class
