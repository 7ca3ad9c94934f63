<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class TimingAndScoringBulkDataImportForm
    Inherits BrivoVik.WinFormsControls.BaseHHForm

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.btn_TimedSession = New DevComponents.DotNetBar.ButtonX()
        Me.btn_RaceSession = New DevComponents.DotNetBar.ButtonX()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.btn_Ok = New DevComponents.DotNetBar.ButtonX()
        Me.btn_Cancel = New DevComponents.DotNetBar.ButtonX()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.cmb_Protocols = New BrivoVik.WinFormsControls.BindableComboBoxEx()
        Me.chb_MergeFiles = New System.Windows.Forms.CheckBox()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'btn_TimedSession
        '
        Me.btn_TimedSession.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btn_TimedSession.AutoCheckOnClick = True
        Me.btn_TimedSession.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.btn_TimedSession.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btn_TimedSession.Location = New System.Drawing.Point(304, 3)
        Me.btn_TimedSession.Name = "btn_TimedSession"
        Me.TableLayoutPanel1.SetRowSpan(Me.btn_TimedSession, 2)
        Me.btn_TimedSession.Size = New System.Drawing.Size(101, 35)
        Me.btn_TimedSession.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2003
        Me.btn_TimedSession.TabIndex = 1
        Me.btn_TimedSession.Text = "Timed"
        '
        'btn_RaceSession
        '
        Me.btn_RaceSession.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btn_RaceSession.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.btn_RaceSession.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btn_RaceSession.Location = New System.Drawing.Point(411, 3)
        Me.btn_RaceSession.Name = "btn_RaceSession"
        Me.TableLayoutPanel1.SetRowSpan(Me.btn_RaceSession, 2)
        Me.btn_RaceSession.Size = New System.Drawing.Size(101, 35)
        Me.btn_RaceSession.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2003
        Me.btn_RaceSession.TabIndex = 2
        Me.btn_RaceSession.Text = "Race"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label1.Location = New System.Drawing.Point(3, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(74, 25)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "File format:"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'btn_Ok
        '
        Me.btn_Ok.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btn_Ok.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.btn_Ok.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btn_Ok.Location = New System.Drawing.Point(304, 78)
        Me.btn_Ok.Name = "btn_Ok"
        Me.btn_Ok.Size = New System.Drawing.Size(101, 35)
        Me.btn_Ok.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2003
        Me.btn_Ok.TabIndex = 3
        Me.btn_Ok.Text = "OK"
        '
        'btn_Cancel
        '
        Me.btn_Cancel.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btn_Cancel.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.btn_Cancel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btn_Cancel.Location = New System.Drawing.Point(411, 78)
        Me.btn_Cancel.Name = "btn_Cancel"
        Me.btn_Cancel.Size = New System.Drawing.Size(101, 35)
        Me.btn_Cancel.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2003
        Me.btn_Cancel.TabIndex = 4
        Me.btn_Cancel.Text = "Cancel"
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.BackColor = System.Drawing.Color.Transparent
        Me.TableLayoutPanel1.ColumnCount = 4
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 80.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 107.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 107.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.btn_Cancel, 3, 3)
        Me.TableLayoutPanel1.Controls.Add(Me.btn_Ok, 2, 3)
        Me.TableLayoutPanel1.Controls.Add(Me.cmb_Protocols, 1, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.btn_TimedSession, 2, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.btn_RaceSession, 3, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.Label1, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.chb_MergeFiles, 1, 3)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 4
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 25.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 16.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 41.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(515, 116)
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
        Me.cmb_Protocols.Location = New System.Drawing.Point(83, 3)
        Me.cmb_Protocols.Name = "cmb_Protocols"
        Me.cmb_Protocols.Size = New System.Drawing.Size(215, 22)
        Me.cmb_Protocols.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2003
        Me.cmb_Protocols.TabIndex = 0
        '
        'chb_MergeFiles
        '
        Me.chb_MergeFiles.AutoSize = True
        Me.chb_MergeFiles.Location = New System.Drawing.Point(83, 78)
        Me.chb_MergeFiles.Name = "chb_MergeFiles"
        Me.chb_MergeFiles.Size = New System.Drawing.Size(85, 17)
        Me.chb_MergeFiles.TabIndex = 5
        Me.chb_MergeFiles.Text = "Merge Files"
        Me.chb_MergeFiles.UseVisualStyleBackColor = True
        '
        'TimingAndScoringBulkDataImportForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(515, 116)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "TimingAndScoringBulkDataImportForm"
        Me.Text = "Bulk Import T&S Data"
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents btn_TimedSession As DevComponents.DotNetBar.ButtonX
    Friend WithEvents btn_RaceSession As DevComponents.DotNetBar.ButtonX
    Friend WithEvents Label1 As Label
    Friend WithEvents cmb_Protocols As WinFormsControls.BindableComboBoxEx
    Friend WithEvents btn_Ok As DevComponents.DotNetBar.ButtonX
    Friend WithEvents btn_Cancel As DevComponents.DotNetBar.ButtonX
    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Friend WithEvents chb_MergeFiles As CheckBox
End Class
