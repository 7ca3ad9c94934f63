<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class WeatherDisplay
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
        Me.components = New System.ComponentModel.Container()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.lbl_Humidity = New BeldeVel.Core.WinForms.Controls.LabelWithAutoSizeText(Me.components)
        Me.LabelWithAutoSizeText3 = New BeldeVel.Core.WinForms.Controls.LabelWithAutoSizeText(Me.components)
        Me.LabelWithAutoSizeText1 = New BeldeVel.Core.WinForms.Controls.LabelWithAutoSizeText(Me.components)
        Me.lbl_AirTemp = New BeldeVel.Core.WinForms.Controls.LabelWithAutoSizeText(Me.components)
        Me.CompassDisplay1 = New BrivoVik.Desktop.CompassDisplay()
        Me.lbl_TrackTemp = New BeldeVel.Core.WinForms.Controls.LabelWithAutoSizeText(Me.components)
        Me.LabelWithAutoSizeText4 = New BeldeVel.Core.WinForms.Controls.LabelWithAutoSizeText(Me.components)
        Me.lbl_AirPressure = New BeldeVel.Core.WinForms.Controls.LabelWithAutoSizeText(Me.components)
        Me.LabelWithAutoSizeText2 = New BeldeVel.Core.WinForms.Controls.LabelWithAutoSizeText(Me.components)
        Me.TrackTemperaturesDisplay1 = New BrivoVik.Desktop.TrackTemperaturesDisplay()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.BackColor = System.Drawing.Color.White
        Me.TableLayoutPanel1.ColumnCount = 4
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 16.5!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 16.5!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 34.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.lbl_Humidity, 1, 3)
        Me.TableLayoutPanel1.Controls.Add(Me.LabelWithAutoSizeText3, 0, 3)
        Me.TableLayoutPanel1.Controls.Add(Me.LabelWithAutoSizeText1, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.lbl_AirTemp, 1, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.CompassDisplay1, 3, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.lbl_TrackTemp, 1, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.LabelWithAutoSizeText4, 0, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.lbl_AirPressure, 1, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.LabelWithAutoSizeText2, 0, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.TrackTemperaturesDisplay1, 2, 0)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 4
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(541, 161)
        Me.TableLayoutPanel1.TabIndex = 0
        '
        'lbl_Humidity
        '
        Me.lbl_Humidity.AutoSize = True
        Me.lbl_Humidity.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lbl_Humidity.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.68107!)
        Me.lbl_Humidity.Location = New System.Drawing.Point(92, 120)
        Me.lbl_Humidity.Name = "lbl_Humidity"
        Me.lbl_Humidity.ReferenceText = "TRACK"
        Me.lbl_Humidity.Size = New System.Drawing.Size(83, 41)
        Me.lbl_Humidity.TabIndex = 10
        Me.lbl_Humidity.Text = "0.00"
        Me.lbl_Humidity.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'LabelWithAutoSizeText3
        '
        Me.LabelWithAutoSizeText3.AutoSize = True
        Me.LabelWithAutoSizeText3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LabelWithAutoSizeText3.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.68107!)
        Me.LabelWithAutoSizeText3.Location = New System.Drawing.Point(3, 120)
        Me.LabelWithAutoSizeText3.Name = "LabelWithAutoSizeText3"
        Me.LabelWithAutoSizeText3.ReferenceText = "TRACK"
        Me.LabelWithAutoSizeText3.Size = New System.Drawing.Size(83, 41)
        Me.LabelWithAutoSizeText3.TabIndex = 9
        Me.LabelWithAutoSizeText3.Text = "HUM"
        Me.LabelWithAutoSizeText3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'LabelWithAutoSizeText1
        '
        Me.LabelWithAutoSizeText1.AutoSize = True
        Me.LabelWithAutoSizeText1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LabelWithAutoSizeText1.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.68107!)
        Me.LabelWithAutoSizeText1.Location = New System.Drawing.Point(3, 0)
        Me.LabelWithAutoSizeText1.Name = "LabelWithAutoSizeText1"
        Me.LabelWithAutoSizeText1.ReferenceText = "TRACK"
        Me.LabelWithAutoSizeText1.Size = New System.Drawing.Size(83, 40)
        Me.LabelWithAutoSizeText1.TabIndex = 0
        Me.LabelWithAutoSizeText1.Text = "AIR"
        Me.LabelWithAutoSizeText1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lbl_AirTemp
        '
        Me.lbl_AirTemp.AutoSize = True
        Me.lbl_AirTemp.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lbl_AirTemp.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.68107!)
        Me.lbl_AirTemp.Location = New System.Drawing.Point(92, 0)
        Me.lbl_AirTemp.Name = "lbl_AirTemp"
        Me.lbl_AirTemp.ReferenceText = "TRACK"
        Me.lbl_AirTemp.Size = New System.Drawing.Size(83, 40)
        Me.lbl_AirTemp.TabIndex = 2
        Me.lbl_AirTemp.Text = "0.00"
        Me.lbl_AirTemp.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'CompassDisplay1
        '
        Me.CompassDisplay1.BackColor = System.Drawing.Color.White
        Me.CompassDisplay1.CurrentBearing = CType(45.0R, Double?)
        Me.CompassDisplay1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CompassDisplay1.Location = New System.Drawing.Point(359, 3)
        Me.CompassDisplay1.Name = "CompassDisplay1"
        Me.TableLayoutPanel1.SetRowSpan(Me.CompassDisplay1, 4)
        Me.CompassDisplay1.Size = New System.Drawing.Size(179, 155)
        Me.CompassDisplay1.TabIndex = 6
        Me.CompassDisplay1.WindSpeedKMH = CType(10.0R, Double?)
        '
        'lbl_TrackTemp
        '
        Me.lbl_TrackTemp.AutoSize = True
        Me.lbl_TrackTemp.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lbl_TrackTemp.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.68107!)
        Me.lbl_TrackTemp.Location = New System.Drawing.Point(92, 40)
        Me.lbl_TrackTemp.Name = "lbl_TrackTemp"
        Me.lbl_TrackTemp.ReferenceText = "TRACK"
        Me.lbl_TrackTemp.Size = New System.Drawing.Size(83, 40)
        Me.lbl_TrackTemp.TabIndex = 1
        Me.lbl_TrackTemp.Text = "0.00"
        Me.lbl_TrackTemp.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'LabelWithAutoSizeText4
        '
        Me.LabelWithAutoSizeText4.AutoSize = True
        Me.LabelWithAutoSizeText4.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LabelWithAutoSizeText4.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.68107!)
        Me.LabelWithAutoSizeText4.Location = New System.Drawing.Point(3, 40)
        Me.LabelWithAutoSizeText4.Name = "LabelWithAutoSizeText4"
        Me.LabelWithAutoSizeText4.ReferenceText = "TRACK"
        Me.LabelWithAutoSizeText4.Size = New System.Drawing.Size(83, 40)
        Me.LabelWithAutoSizeText4.TabIndex = 3
        Me.LabelWithAutoSizeText4.Text = "TRACK"
        Me.LabelWithAutoSizeText4.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lbl_AirPressure
        '
        Me.lbl_AirPressure.AutoSize = True
        Me.lbl_AirPressure.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lbl_AirPressure.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.68107!)
        Me.lbl_AirPressure.Location = New System.Drawing.Point(92, 80)
        Me.lbl_AirPressure.Name = "lbl_AirPressure"
        Me.lbl_AirPressure.ReferenceText = "TRACK"
        Me.lbl_AirPressure.Size = New System.Drawing.Size(83, 40)
        Me.lbl_AirPressure.TabIndex = 8
        Me.lbl_AirPressure.Text = "0.00"
        Me.lbl_AirPressure.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'LabelWithAutoSizeText2
        '
        Me.LabelWithAutoSizeText2.AutoSize = True
        Me.LabelWithAutoSizeText2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LabelWithAutoSizeText2.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.68107!)
        Me.LabelWithAutoSizeText2.Location = New System.Drawing.Point(3, 80)
        Me.LabelWithAutoSizeText2.Name = "LabelWithAutoSizeText2"
        Me.LabelWithAutoSizeText2.ReferenceText = "TRACK"
        Me.LabelWithAutoSizeText2.Size = New System.Drawing.Size(83, 40)
        Me.LabelWithAutoSizeText2.TabIndex = 7
        Me.LabelWithAutoSizeText2.Text = "PRES"
        Me.LabelWithAutoSizeText2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'TrackTemperaturesDisplay1
        '
        Me.TrackTemperaturesDisplay1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TrackTemperaturesDisplay1.Location = New System.Drawing.Point(181, 3)
        Me.TrackTemperaturesDisplay1.Name = "TrackTemperaturesDisplay1"
        Me.TableLayoutPanel1.SetRowSpan(Me.TrackTemperaturesDisplay1, 4)
        Me.TrackTemperaturesDisplay1.Size = New System.Drawing.Size(172, 155)
        Me.TrackTemperaturesDisplay1.TabIndex = 11
        '
        'WeatherDisplay
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Name = "WeatherDisplay"
        Me.Size = New System.Drawing.Size(541, 161)
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents LabelWithAutoSizeText1 As BeldeVel.Core.WinForms.Controls.LabelWithAutoSizeText
    Friend WithEvents lbl_TrackTemp As BeldeVel.Core.WinForms.Controls.LabelWithAutoSizeText
    Friend WithEvents LabelWithAutoSizeText4 As BeldeVel.Core.WinForms.Controls.LabelWithAutoSizeText
    Friend WithEvents lbl_AirTemp As BeldeVel.Core.WinForms.Controls.LabelWithAutoSizeText
    Friend WithEvents CompassDisplay1 As CompassDisplay
    Friend WithEvents LabelWithAutoSizeText2 As BeldeVel.Core.WinForms.Controls.LabelWithAutoSizeText
    Friend WithEvents lbl_AirPressure As BeldeVel.Core.WinForms.Controls.LabelWithAutoSizeText
    Friend WithEvents LabelWithAutoSizeText3 As BeldeVel.Core.WinForms.Controls.LabelWithAutoSizeText
    Friend WithEvents lbl_Humidity As BeldeVel.Core.WinForms.Controls.LabelWithAutoSizeText
    Friend WithEvents TrackTemperaturesDisplay1 As TrackTemperaturesDisplay

End Class
