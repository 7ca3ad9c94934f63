<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class TestDB
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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
    Me.Button1 = New System.Windows.Forms.Button()
    Me.Button2 = New System.Windows.Forms.Button()
    Me.Button3 = New System.Windows.Forms.Button()
    Me.Button4 = New System.Windows.Forms.Button()
    Me.SuspendLayout()
    '
    'Button1
    '
    Me.Button1.Location = New System.Drawing.Point(52, 46)
    Me.Button1.Name = "Button1"
    Me.Button1.Size = New System.Drawing.Size(127, 23)
    Me.Button1.TabIndex = 0
    Me.Button1.Text = "Import Session"
    Me.Button1.UseVisualStyleBackColor = True
    '
    'Button2
    '
    Me.Button2.Location = New System.Drawing.Point(52, 75)
    Me.Button2.Name = "Button2"
    Me.Button2.Size = New System.Drawing.Size(127, 23)
    Me.Button2.TabIndex = 1
    Me.Button2.Text = "Report Session"
    Me.Button2.UseVisualStyleBackColor = True
    '
    'Button3
    '
    Me.Button3.Location = New System.Drawing.Point(52, 104)
    Me.Button3.Name = "Button3"
    Me.Button3.Size = New System.Drawing.Size(127, 23)
    Me.Button3.TabIndex = 2
    Me.Button3.Text = "Save Web Profile"
    Me.Button3.UseVisualStyleBackColor = True
    '
    'Button4
    '
    Me.Button4.Location = New System.Drawing.Point(52, 151)
    Me.Button4.Name = "Button4"
    Me.Button4.Size = New System.Drawing.Size(127, 23)
    Me.Button4.TabIndex = 3
    Me.Button4.Text = "Driver Raking"
    Me.Button4.UseVisualStyleBackColor = True
    '
    'TestDB
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.ClientSize = New System.Drawing.Size(284, 262)
    Me.Controls.Add(Me.Button4)
    Me.Controls.Add(Me.Button3)
    Me.Controls.Add(Me.Button2)
    Me.Controls.Add(Me.Button1)
    Me.Name = "TestDB"
    Me.Text = "TestDB"
    Me.ResumeLayout(False)

  End Sub

  Friend WithEvents Button1 As Windows.Forms.Button
  Friend WithEvents Button2 As Windows.Forms.Button
  Friend WithEvents Button3 As Windows.Forms.Button
  Friend WithEvents Button4 As Windows.Forms.Button
End Class
