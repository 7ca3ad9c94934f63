<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ManualValuesForStrategyPrediction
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
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.tb_SafetyCarFuelFactor = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.StintLengthManualParameterEntryControl1 = New BrivoVik.Desktop.StintLengthManualParameterEntryControl()
        Me.RefuelRateManualParameterEntryControl1 = New BrivoVik.Desktop.RefuelRateManualParameterEntryControl()
        Me.AverageLapTimeManualParameterEntryControl1 = New BrivoVik.Desktop.AverageLapTimeManualParameterEntryControl()
        Me.LapTimeDegradationManualParameterEntryControl1 = New BrivoVik.Desktop.LapTimeDegradationManualParameterEntryControl()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.BackColor = System.Drawing.Color.Transparent
        Me.TableLayoutPanel1.ColumnCount = 3
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 435.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.Panel1, 1, 5)
        Me.TableLayoutPanel1.Controls.Add(Me.StintLengthManualParameterEntryControl1, 1, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.RefuelRateManualParameterEntryControl1, 1, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.AverageLapTimeManualParameterEntryControl1, 1, 3)
        Me.TableLayoutPanel1.Controls.Add(Me.LapTimeDegradationManualParameterEntryControl1, 1, 4)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel1.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 7
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 12.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 237.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 237.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 237.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 237.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 35.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(954, 1154)
        Me.TableLayoutPanel1.TabIndex = 3
        '
        'Panel1
        '
        Me.TableLayoutPanel1.SetColumnSpan(Me.Panel1, 2)
        Me.Panel1.Controls.Add(Me.tb_SafetyCarFuelFactor)
        Me.Panel1.Controls.Add(Me.Label4)
        Me.Panel1.Location = New System.Drawing.Point(263, 963)
        Me.Panel1.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(422, 28)
        Me.Panel1.TabIndex = 5
        '
        'tb_SafetyCarFuelFactor
        '
        Me.tb_SafetyCarFuelFactor.Location = New System.Drawing.Point(217, 2)
        Me.tb_SafetyCarFuelFactor.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.tb_SafetyCarFuelFactor.Name = "tb_SafetyCarFuelFactor"
        Me.tb_SafetyCarFuelFactor.Size = New System.Drawing.Size(69, 23)
        Me.tb_SafetyCarFuelFactor.TabIndex = 1
        Me.tb_SafetyCarFuelFactor.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(80, 7)
        Me.Label4.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(124, 15)
        Me.Label4.TabIndex = 0
        Me.Label4.Text = "Safety Car Fuel Factor:"
        '
        'StintLengthManualParameterEntryControl1
        '
        Me.StintLengthManualParameterEntryControl1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.StintLengthManualParameterEntryControl1.Location = New System.Drawing.Point(264, 15)
        Me.StintLengthManualParameterEntryControl1.Margin = New System.Windows.Forms.Padding(5, 3, 5, 3)
        Me.StintLengthManualParameterEntryControl1.Name = "StintLengthManualParameterEntryControl1"
        Me.StintLengthManualParameterEntryControl1.Size = New System.Drawing.Size(425, 231)
        Me.StintLengthManualParameterEntryControl1.TabIndex = 6
        '
        'RefuelRateManualParameterEntryControl1
        '
        Me.RefuelRateManualParameterEntryControl1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RefuelRateManualParameterEntryControl1.Location = New System.Drawing.Point(264, 252)
        Me.RefuelRateManualParameterEntryControl1.Margin = New System.Windows.Forms.Padding(5, 3, 5, 3)
        Me.RefuelRateManualParameterEntryControl1.Name = "RefuelRateManualParameterEntryControl1"
        Me.RefuelRateManualParameterEntryControl1.Size = New System.Drawing.Size(425, 231)
        Me.RefuelRateManualParameterEntryControl1.TabIndex = 7
        '
        'AverageLapTimeManualParameterEntryControl1
        '
        Me.AverageLapTimeManualParameterEntryControl1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.AverageLapTimeManualParameterEntryControl1.Location = New System.Drawing.Point(264, 489)
        Me.AverageLapTimeManualParameterEntryControl1.Margin = New System.Windows.Forms.Padding(5, 3, 5, 3)
        Me.AverageLapTimeManualParameterEntryControl1.Name = "AverageLapTimeManualParameterEntryControl1"
        Me.AverageLapTimeManualParameterEntryControl1.Size = New System.Drawing.Size(425, 231)
        Me.AverageLapTimeManualParameterEntryControl1.TabIndex = 8
        '
        'LapTimeDegradationManualParameterEntryControl1
        '
        Me.LapTimeDegradationManualParameterEntryControl1.Location = New System.Drawing.Point(264, 726)
        Me.LapTimeDegradationManualParameterEntryControl1.Margin = New System.Windows.Forms.Padding(5, 3, 5, 3)
        Me.LapTimeDegradationManualParameterEntryControl1.Name = "LapTimeDegradationManualParameterEntryControl1"
        Me.LapTimeDegradationManualParameterEntryControl1.Size = New System.Drawing.Size(419, 230)
        Me.LapTimeDegradationManualParameterEntryControl1.TabIndex = 9
        '
        'ManualValuesForStrategyPrediction
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Transparent
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.Name = "ManualValuesForStrategyPrediction"
        Me.Size = New System.Drawing.Size(954, 1154)
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Friend WithEvents Panel1 As Panel
    Friend WithEvents tb_SafetyCarFuelFactor As TextBox
    Friend WithEvents Label4 As Label
    Public WithEvents StintLengthManualParameterEntryControl1 As StintLengthManualParameterEntryControl
    Public WithEvents RefuelRateManualParameterEntryControl1 As RefuelRateManualParameterEntryControl
    Public WithEvents AverageLapTimeManualParameterEntryControl1 As AverageLapTimeManualParameterEntryControl
    Public WithEvents LapTimeDegradationManualParameterEntryControl1 As LapTimeDegradationManualParameterEntryControl
End Class
