<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DriverScoreboard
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
        Me.ItemContainer1 = New DevComponents.DotNetBar.ItemContainer()
        Me.chb_Platinum = New DevComponents.DotNetBar.CheckBoxItem()
        Me.chb_Gold = New DevComponents.DotNetBar.CheckBoxItem()
        Me.chb_Silver = New DevComponents.DotNetBar.CheckBoxItem()
        Me.chb_Bronze = New DevComponents.DotNetBar.CheckBoxItem()
        Me.SuspendLayout()
        '
        'ItemContainer1
        '
        Me.ItemContainer1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer1.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical
        Me.ItemContainer1.Name = "ItemContainer1"
        Me.ItemContainer1.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.chb_Platinum, Me.chb_Gold, Me.chb_Silver, Me.chb_Bronze})
        Me.ItemContainer1.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'chb_Platinum
        '
        Me.chb_Platinum.GlobalItem = False
        Me.chb_Platinum.Name = "chb_Platinum"
        Me.chb_Platinum.Text = "Show Platinum"
        '
        'chb_Gold
        '
        Me.chb_Gold.GlobalItem = False
        Me.chb_Gold.Name = "chb_Gold"
        Me.chb_Gold.Text = "Show Gold"
        '
        'chb_Silver
        '
        Me.chb_Silver.GlobalItem = False
        Me.chb_Silver.Name = "chb_Silver"
        Me.chb_Silver.Text = "Show Silver"
        '
        'chb_Bronze
        '
        Me.chb_Bronze.GlobalItem = False
        Me.chb_Bronze.Name = "chb_Bronze"
        Me.chb_Bronze.Text = "Show Bronze"
        '
        'DriverScoreboard
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.Name = "DriverScoreboard"
        Me.Size = New System.Drawing.Size(671, 355)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents ItemContainer1 As DevComponents.DotNetBar.ItemContainer
    Friend WithEvents chb_Platinum As DevComponents.DotNetBar.CheckBoxItem
    Friend WithEvents chb_Gold As DevComponents.DotNetBar.CheckBoxItem
    Friend WithEvents chb_Silver As DevComponents.DotNetBar.CheckBoxItem
    Friend WithEvents chb_Bronze As DevComponents.DotNetBar.CheckBoxItem

End Class
