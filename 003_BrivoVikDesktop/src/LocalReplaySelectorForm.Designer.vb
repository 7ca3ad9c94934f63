<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class LocalReplaySelectorForm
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
        Me.components = New System.ComponentModel.Container()
        Me.LoadReplayButton = New System.Windows.Forms.Button()
        Me.CancelButton = New System.Windows.Forms.Button()
        Me.ActivateChampionshipButton = New System.Windows.Forms.Button()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.WarningMessageLabel = New BeldeVel.Core.WinForms.Controls.AntiAliasedLabel(Me.components)
        Me.ChampionshipLabel = New BeldeVel.Core.WinForms.Controls.AntiAliasedLabel(Me.components)
        Me.ActiveChampionshipLabel = New BeldeVel.Core.WinForms.Controls.AntiAliasedLabel(Me.components)
        Me.TableLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'LoadReplayButton
        '
        Me.LoadReplayButton.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.LoadReplayButton.Location = New System.Drawing.Point(465, 138)
        Me.LoadReplayButton.Name = "LoadReplayButton"
        Me.LoadReplayButton.Size = New System.Drawing.Size(107, 26)
        Me.LoadReplayButton.TabIndex = 3
        Me.LoadReplayButton.Text = "Load Replay"
        Me.LoadReplayButton.UseVisualStyleBackColor = True
        '
        'CancelButton
        '
        Me.CancelButton.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.CancelButton.Location = New System.Drawing.Point(370, 138)
        Me.CancelButton.Name = "CancelButton"
        Me.CancelButton.Size = New System.Drawing.Size(80, 26)
        Me.CancelButton.TabIndex = 4
        Me.CancelButton.Text = "Cancel"
        Me.CancelButton.UseVisualStyleBackColor = True
        '
        'ActivateChampionshipButton
        '
        Me.ActivateChampionshipButton.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.ActivateChampionshipButton.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.ActivateChampionshipButton.Location = New System.Drawing.Point(344, 47)
        Me.ActivateChampionshipButton.Name = "ActivateChampionshipButton"
        Me.ActivateChampionshipButton.Size = New System.Drawing.Size(75, 26)
        Me.ActivateChampionshipButton.TabIndex = 9
        Me.ActivateChampionshipButton.Text = "Change"
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.TableLayoutPanel1.BackColor = System.Drawing.Color.Transparent
        Me.TableLayoutPanel1.ColumnCount = 3
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 37.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 40.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 23.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.WarningMessageLabel, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.ChampionshipLabel, 0, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.ActivateChampionshipButton, 2, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.ActiveChampionshipLabel, 1, 1)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(61, 24)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 3
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 16.66667!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(444, 100)
        Me.TableLayoutPanel1.TabIndex = 5
        '
        'WarningMessageLabel
        '
        Me.TableLayoutPanel1.SetColumnSpan(Me.WarningMessageLabel, 3)
        Me.WarningMessageLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.WarningMessageLabel.Location = New System.Drawing.Point(3, 0)
        Me.WarningMessageLabel.Name = "WarningMessageLabel"
        Me.WarningMessageLabel.Size = New System.Drawing.Size(438, 40)
        Me.WarningMessageLabel.TabIndex = 6
        Me.WarningMessageLabel.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        '
        'ChampionshipLabel
        '
        Me.ChampionshipLabel.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.ChampionshipLabel.AutoSize = True
        Me.ChampionshipLabel.Location = New System.Drawing.Point(43, 53)
        Me.ChampionshipLabel.Name = "ChampionshipLabel"
        Me.ChampionshipLabel.Size = New System.Drawing.Size(118, 13)
        Me.ChampionshipLabel.TabIndex = 7
        Me.ChampionshipLabel.Text = "Active Championship:"
        Me.ChampionshipLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'ActiveChampionshipLabel
        '
        Me.ActiveChampionshipLabel.AccessibleRole = System.Windows.Forms.AccessibleRole.StaticText
        Me.ActiveChampionshipLabel.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ActiveChampionshipLabel.AutoSize = True
        Me.ActiveChampionshipLabel.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point)
        Me.ActiveChampionshipLabel.Location = New System.Drawing.Point(167, 53)
        Me.ActiveChampionshipLabel.Name = "ActiveChampionshipLabel"
        Me.ActiveChampionshipLabel.Size = New System.Drawing.Size(171, 13)
        Me.ActiveChampionshipLabel.TabIndex = 10
        Me.ActiveChampionshipLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'LocalReplaySelectorForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(584, 196)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Controls.Add(Me.CancelButton)
        Me.Controls.Add(Me.LoadReplayButton)
        Me.Name = "LocalReplaySelectorForm"
        Me.Text = "Change Active Protocol"
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents LoadReplayButton As System.Windows.Forms.Button
    Friend WithEvents CancelButton As System.Windows.Forms.Button
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents WarningMessageLabel As BeldeVel.Core.WinForms.Controls.AntiAliasedLabel
    Friend WithEvents ChampionshipLabel As BeldeVel.Core.WinForms.Controls.AntiAliasedLabel
    Friend WithEvents ActivateChampionshipButton As System.Windows.Forms.Button
    Friend WithEvents ActiveChampionshipLabel As BeldeVel.Core.WinForms.Controls.AntiAliasedLabel
End Class
