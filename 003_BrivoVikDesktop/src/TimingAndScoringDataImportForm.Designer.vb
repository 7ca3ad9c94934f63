<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TimingAndScoringDataImportForm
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
        Me.btn_TimedSession = New DevComponents.DotNetBar.ButtonX()
        Me.btn_RaceSession = New DevComponents.DotNetBar.ButtonX()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.btn_Ok = New DevComponents.DotNetBar.ButtonX()
        Me.btn_Cancel = New DevComponents.DotNetBar.ButtonX()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.cmb_Protocols = New BrivoVik.WinFormsControls.BindableComboBoxEx()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.tlp_FileInputControls = New System.Windows.Forms.TableLayoutPanel()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'btn_TimedSession
        '
        Me.btn_TimedSession.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btn_TimedSession.AutoCheckOnClick = True
        Me.btn_TimedSession.ColorTable = DevComponents.DotNetBar.eButtonColor.Flat
        Me.btn_TimedSession.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btn_TimedSession.Location = New System.Drawing.Point(374, 3)
        Me.btn_TimedSession.Name = "btn_TimedSession"
        Me.btn_TimedSession.Size = New System.Drawing.Size(74, 22)
        Me.btn_TimedSession.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.btn_TimedSession.TabIndex = 1
        Me.btn_TimedSession.Text = "Timed"
        '
        'btn_RaceSession
        '
        Me.btn_RaceSession.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btn_RaceSession.ColorTable = DevComponents.DotNetBar.eButtonColor.Flat
        Me.btn_RaceSession.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btn_RaceSession.Location = New System.Drawing.Point(454, 3)
        Me.btn_RaceSession.Name = "btn_RaceSession"
        Me.btn_RaceSession.Size = New System.Drawing.Size(74, 22)
        Me.btn_RaceSession.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.btn_RaceSession.TabIndex = 2
        Me.btn_RaceSession.Text = "Race"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label1.Location = New System.Drawing.Point(3, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(74, 28)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "File format:"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'btn_Ok
        '
        Me.btn_Ok.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btn_Ok.ColorTable = DevComponents.DotNetBar.eButtonColor.Flat
        Me.btn_Ok.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btn_Ok.Location = New System.Drawing.Point(374, 117)
        Me.btn_Ok.Name = "btn_Ok"
        Me.btn_Ok.Size = New System.Drawing.Size(74, 22)
        Me.btn_Ok.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.btn_Ok.TabIndex = 3
        Me.btn_Ok.Text = "OK"
        '
        'btn_Cancel
        '
        Me.btn_Cancel.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btn_Cancel.ColorTable = DevComponents.DotNetBar.eButtonColor.Flat
        Me.btn_Cancel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btn_Cancel.Location = New System.Drawing.Point(454, 117)
        Me.btn_Cancel.Name = "btn_Cancel"
        Me.btn_Cancel.Size = New System.Drawing.Size(74, 22)
        Me.btn_Cancel.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.btn_Cancel.TabIndex = 4
        Me.btn_Cancel.Text = "Cancel"
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.BackColor = System.Drawing.Color.Transparent
        Me.TableLayoutPanel1.ColumnCount = 4
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 80.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 80.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 80.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.btn_Ok, 2, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.Label1, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.cmb_Protocols, 1, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.btn_Cancel, 3, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.btn_TimedSession, 2, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.btn_RaceSession, 3, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.Panel1, 0, 1)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel1.Margin = New System.Windows.Forms.Padding(2)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 3
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 28.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 28.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(531, 142)
        Me.TableLayoutPanel1.TabIndex = 5
        '
        'cmb_Protocols
        '
        Me.cmb_Protocols.CausesValidation = False
        Me.cmb_Protocols.DisplayMember = "Text"
        Me.cmb_Protocols.Dock = System.Windows.Forms.DockStyle.Fill
        Me.cmb_Protocols.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.cmb_Protocols.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmb_Protocols.ForeColor = System.Drawing.Color.Black
        Me.cmb_Protocols.FormattingEnabled = True
        Me.cmb_Protocols.ItemHeight = 16
        Me.cmb_Protocols.Location = New System.Drawing.Point(84, 4)
        Me.cmb_Protocols.Margin = New System.Windows.Forms.Padding(4)
        Me.cmb_Protocols.Name = "cmb_Protocols"
        Me.cmb_Protocols.Size = New System.Drawing.Size(283, 22)
        Me.cmb_Protocols.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.cmb_Protocols.TabIndex = 0
        '
        'Panel1
        '
        Me.TableLayoutPanel1.SetColumnSpan(Me.Panel1, 4)
        Me.Panel1.Controls.Add(Me.tlp_FileInputControls)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel1.Location = New System.Drawing.Point(2, 30)
        Me.Panel1.Margin = New System.Windows.Forms.Padding(2)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(527, 82)
        Me.Panel1.TabIndex = 5
        '
        'tlp_FileInputControls
        '
        Me.tlp_FileInputControls.ColumnCount = 1
        Me.tlp_FileInputControls.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlp_FileInputControls.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_FileInputControls.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_FileInputControls.Location = New System.Drawing.Point(0, 0)
        Me.tlp_FileInputControls.Name = "tlp_FileInputControls"
        Me.tlp_FileInputControls.RowCount = 1
        Me.tlp_FileInputControls.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlp_FileInputControls.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 82.0!))
        Me.tlp_FileInputControls.Size = New System.Drawing.Size(527, 82)
        Me.tlp_FileInputControls.TabIndex = 0
        '
        'TimingAndScoringDataImportForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(531, 142)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "TimingAndScoringDataImportForm"
        Me.Text = "Import T&S Data"
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.Panel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents btn_TimedSession As DevComponents.DotNetBar.ButtonX
    Friend WithEvents btn_RaceSession As DevComponents.DotNetBar.ButtonX
    Friend WithEvents Label1 As Label
    Friend WithEvents cmb_Protocols As WinFormsControls.BindableComboBoxEx
    Friend WithEvents btn_Ok As DevComponents.DotNetBar.ButtonX
    Friend WithEvents btn_Cancel As DevComponents.DotNetBar.ButtonX
    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Friend WithEvents Panel1 As Panel
    Friend WithEvents tlp_FileInputControls As TableLayoutPanel
End Class
