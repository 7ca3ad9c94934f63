<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ReplaySelectorForm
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
        components = New ComponentModel.Container()
        Dim resources As ComponentModel.ComponentResourceManager = New ComponentModel.ComponentResourceManager(GetType(ReplaySelectorForm))
        LoadReplayButton = New Button()
        CancelButton = New Button()
        ActivateChampionshipButton = New Button()
        TableLayoutPanel1 = New TableLayoutPanel()
        SeriesHeaderLabel = New BeldeVel.Core.WinForms.Controls.AntiAliasedLabel(components)
        YearHeaderLabel = New BeldeVel.Core.WinForms.Controls.AntiAliasedLabel(components)
        EventHeaderLabel = New BeldeVel.Core.WinForms.Controls.AntiAliasedLabel(components)
        SessionHeaderLabel = New BeldeVel.Core.WinForms.Controls.AntiAliasedLabel(components)
        ProtocolHeaderLabel = New BeldeVel.Core.WinForms.Controls.AntiAliasedLabel(components)
        lstSeries = New ListBox()
        lstYears = New ListBox()
        lstEvents = New ListBox()
        lstSessions = New ListBox()
        lstProtocols = New ListBox()
        WarningMessageLabel = New BeldeVel.Core.WinForms.Controls.AntiAliasedLabel(components)
        ChampionshipLabel = New BeldeVel.Core.WinForms.Controls.AntiAliasedLabel(components)
        ActiveChampionshipLabel = New BeldeVel.Core.WinForms.Controls.AntiAliasedLabel(components)
        ReplayNameLabel = New BeldeVel.Core.WinForms.Controls.AntiAliasedLabel(components)
        ReplayNameValueLabel = New Label()
        RefreshButton = New DevComponents.DotNetBar.ButtonX()
        TableLayoutPanel1.SuspendLayout()
        SuspendLayout()
        ' 
        ' LoadReplayButton
        ' 
        LoadReplayButton.Font = New Font("Segoe UI", 9.75F, FontStyle.Regular, GraphicsUnit.Point)
        LoadReplayButton.Location = New Point(665, 284)
        LoadReplayButton.Name = "LoadReplayButton"
        LoadReplayButton.Size = New Size(107, 26)
        LoadReplayButton.TabIndex = 3
        LoadReplayButton.Text = "Load Replay"
        LoadReplayButton.UseVisualStyleBackColor = True
        ' 
        ' CancelButton
        ' 
        CancelButton.Font = New Font("Segoe UI", 9.75F, FontStyle.Regular, GraphicsUnit.Point)
        CancelButton.Location = New Point(552, 284)
        CancelButton.Name = "CancelButton"
        CancelButton.Size = New Size(80, 26)
        CancelButton.TabIndex = 4
        CancelButton.Text = "Cancel"
        CancelButton.UseVisualStyleBackColor = True
        ' 
        ' ActivateChampionshipButton
        ' 
        ActivateChampionshipButton.Anchor = AnchorStyles.Left
        ActivateChampionshipButton.Font = New Font("Segoe UI", 9.75F, FontStyle.Regular, GraphicsUnit.Point)
        ActivateChampionshipButton.Location = New Point(648, 229)
        ActivateChampionshipButton.Name = "ActivateChampionshipButton"
        ActivateChampionshipButton.Size = New Size(75, 26)
        ActivateChampionshipButton.TabIndex = 9
        ActivateChampionshipButton.Text = "Change"
        ' 
        ' TableLayoutPanel1
        ' 
        TableLayoutPanel1.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        TableLayoutPanel1.BackColor = Color.Transparent
        TableLayoutPanel1.ColumnCount = 5
        TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 150F))
        TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 90F))
        TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 210F))
        TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 140F))
        TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 100F))
        TableLayoutPanel1.Controls.Add(SeriesHeaderLabel, 0, 0)
        TableLayoutPanel1.Controls.Add(YearHeaderLabel, 1, 0)
        TableLayoutPanel1.Controls.Add(EventHeaderLabel, 2, 0)
        TableLayoutPanel1.Controls.Add(SessionHeaderLabel, 3, 0)
        TableLayoutPanel1.Controls.Add(ProtocolHeaderLabel, 4, 0)
        TableLayoutPanel1.Controls.Add(lstSeries, 0, 1)
        TableLayoutPanel1.Controls.Add(lstYears, 1, 1)
        TableLayoutPanel1.Controls.Add(lstEvents, 2, 1)
        TableLayoutPanel1.Controls.Add(lstSessions, 3, 1)
        TableLayoutPanel1.Controls.Add(lstProtocols, 4, 1)
        TableLayoutPanel1.Controls.Add(WarningMessageLabel, 0, 2)
        TableLayoutPanel1.Controls.Add(ChampionshipLabel, 0, 4)
        TableLayoutPanel1.Controls.Add(ActiveChampionshipLabel, 1, 4)
        TableLayoutPanel1.Controls.Add(ActivateChampionshipButton, 4, 4)
        TableLayoutPanel1.Controls.Add(ReplayNameLabel, 0, 3)
        TableLayoutPanel1.Controls.Add(ReplayNameValueLabel, 1, 3)
        TableLayoutPanel1.SetColumnSpan(WarningMessageLabel, 5)
        TableLayoutPanel1.SetColumnSpan(ActiveChampionshipLabel, 3)
        TableLayoutPanel1.SetColumnSpan(ReplayNameValueLabel, 4)
        TableLayoutPanel1.Location = New Point(12, 12)
        TableLayoutPanel1.Name = "TableLayoutPanel1"
        TableLayoutPanel1.RowCount = 5
        TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Absolute, 18F))
        TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Percent, 100F))
        TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Absolute, 40F))
        TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Absolute, 26F))
        TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Absolute, 32F))
        TableLayoutPanel1.Size = New Size(760, 250)
        TableLayoutPanel1.TabIndex = 5
        ' 
        ' SeriesHeaderLabel
        ' 
        SeriesHeaderLabel.Anchor = AnchorStyles.None
        SeriesHeaderLabel.AutoSize = True
        SeriesHeaderLabel.Text = "Series"
        SeriesHeaderLabel.TextAlign = ContentAlignment.MiddleCenter
        ' 
        ' YearHeaderLabel
        ' 
        YearHeaderLabel.Anchor = AnchorStyles.None
        YearHeaderLabel.AutoSize = True
        YearHeaderLabel.Text = "Year"
        YearHeaderLabel.TextAlign = ContentAlignment.MiddleCenter
        ' 
        ' EventHeaderLabel
        ' 
        EventHeaderLabel.Anchor = AnchorStyles.None
        EventHeaderLabel.AutoSize = True
        EventHeaderLabel.Text = "Event"
        EventHeaderLabel.TextAlign = ContentAlignment.MiddleCenter
        ' 
        ' SessionHeaderLabel
        ' 
        SessionHeaderLabel.Anchor = AnchorStyles.None
        SessionHeaderLabel.AutoSize = True
        SessionHeaderLabel.Text = "Session"
        SessionHeaderLabel.TextAlign = ContentAlignment.MiddleCenter
        ' 
        ' ProtocolHeaderLabel
        ' 
        ProtocolHeaderLabel.Anchor = AnchorStyles.None
        ProtocolHeaderLabel.AutoSize = True
        ProtocolHeaderLabel.Text = "Protocol"
        ProtocolHeaderLabel.TextAlign = ContentAlignment.MiddleCenter
        ' 
        ' lstSeries
        ' 
        lstSeries.Dock = DockStyle.Fill
        lstSeries.FormattingEnabled = True
        lstSeries.IntegralHeight = False
        lstSeries.ItemHeight = 15
        lstSeries.Name = "lstSeries"
        ' 
        ' lstYears
        ' 
        lstYears.Dock = DockStyle.Fill
        lstYears.FormattingEnabled = True
        lstYears.IntegralHeight = False
        lstYears.ItemHeight = 15
        lstYears.Name = "lstYears"
        ' 
        ' lstEvents
        ' 
        lstEvents.Dock = DockStyle.Fill
        lstEvents.FormattingEnabled = True
        lstEvents.IntegralHeight = False
        lstEvents.ItemHeight = 15
        lstEvents.Name = "lstEvents"
        ' 
        ' lstSessions
        ' 
        lstSessions.Dock = DockStyle.Fill
        lstSessions.FormattingEnabled = True
        lstSessions.IntegralHeight = False
        lstSessions.ItemHeight = 15
        lstSessions.Name = "lstSessions"
        ' 
        ' lstProtocols
        ' 
        lstProtocols.Dock = DockStyle.Fill
        lstProtocols.FormattingEnabled = True
        lstProtocols.IntegralHeight = False
        lstProtocols.ItemHeight = 15
        lstProtocols.Name = "lstProtocols"
        ' 
        ' WarningMessageLabel
        ' 
        WarningMessageLabel.Dock = DockStyle.Fill
        WarningMessageLabel.Location = New Point(3, 183)
        WarningMessageLabel.Name = "WarningMessageLabel"
        WarningMessageLabel.Size = New Size(754, 40)
        WarningMessageLabel.TabIndex = 6
        WarningMessageLabel.TextAlign = ContentAlignment.MiddleCenter
        ' 
        ' ChampionshipLabel
        ' 
        ChampionshipLabel.Anchor = AnchorStyles.Left
        ChampionshipLabel.AutoSize = True
        ChampionshipLabel.Location = New Point(3, 235)
        ChampionshipLabel.Name = "ChampionshipLabel"
        ChampionshipLabel.Size = New Size(118, 13)
        ChampionshipLabel.TabIndex = 7
        ChampionshipLabel.Text = "Active Championship:"
        ChampionshipLabel.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' ActiveChampionshipLabel
        ' 
        ActiveChampionshipLabel.AccessibleRole = AccessibleRole.StaticText
        ActiveChampionshipLabel.Anchor = AnchorStyles.Left Or AnchorStyles.Right
        ActiveChampionshipLabel.AutoSize = True
        ActiveChampionshipLabel.Font = New Font("Segoe UI", 8.25F, FontStyle.Bold, GraphicsUnit.Point)
        ActiveChampionshipLabel.Location = New Point(129, 235)
        ActiveChampionshipLabel.Name = "ActiveChampionshipLabel"
        ActiveChampionshipLabel.Size = New Size(372, 13)
        ActiveChampionshipLabel.TabIndex = 10
        ActiveChampionshipLabel.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' ReplayNameLabel
        ' 
        ReplayNameLabel.Anchor = AnchorStyles.Left
        ReplayNameLabel.AutoSize = True
        ReplayNameLabel.Location = New Point(3, 209)
        ReplayNameLabel.Name = "ReplayNameLabel"
        ReplayNameLabel.Size = New Size(73, 13)
        ReplayNameLabel.TabIndex = 12
        ReplayNameLabel.Text = "Replay Name"
        ReplayNameLabel.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' ReplayNameValueLabel
        ' 
        ReplayNameValueLabel.Anchor = AnchorStyles.Left Or AnchorStyles.Right
        ReplayNameValueLabel.AutoSize = True
        ReplayNameValueLabel.Location = New Point(129, 209)
        ReplayNameValueLabel.Name = "ReplayNameValueLabel"
        ReplayNameValueLabel.Size = New Size(628, 13)
        ReplayNameValueLabel.TabIndex = 13
        ReplayNameValueLabel.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' RefreshButton
        ' 
        RefreshButton.AccessibleRole = AccessibleRole.PushButton
        RefreshButton.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        RefreshButton.BackColor = Color.Transparent
        RefreshButton.BackgroundImageLayout = ImageLayout.Center
        RefreshButton.ColorTable = CType(8, DevComponents.DotNetBar.eButtonColor)
        RefreshButton.Image = CType(resources.GetObject("RefreshButton.Image"), Image)
        RefreshButton.ImageFixedSize = New Size(32, 32)
        RefreshButton.Location = New Point(12, 280)
        RefreshButton.Name = "RefreshButton"
        RefreshButton.Size = New Size(32, 32)
        RefreshButton.Style = CType(9, DevComponents.DotNetBar.eDotNetBarStyle)
        RefreshButton.TabIndex = 11
        ' 
        ' ReplaySelectorForm
        ' 
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(784, 330)
        Controls.Add(RefreshButton)
        Controls.Add(TableLayoutPanel1)
        Controls.Add(CancelButton)
        Controls.Add(LoadReplayButton)
        Name = "ReplaySelectorForm"
        Text = "Select Replay From Repository"
        TableLayoutPanel1.ResumeLayout(False)
        TableLayoutPanel1.PerformLayout()
        ResumeLayout(False)
    End Sub
    Friend WithEvents LoadReplayButton As System.Windows.Forms.Button
    Friend WithEvents CancelButton As System.Windows.Forms.Button
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents SeriesHeaderLabel As BeldeVel.Core.WinForms.Controls.AntiAliasedLabel
    Friend WithEvents YearHeaderLabel As BeldeVel.Core.WinForms.Controls.AntiAliasedLabel
    Friend WithEvents EventHeaderLabel As BeldeVel.Core.WinForms.Controls.AntiAliasedLabel
    Friend WithEvents SessionHeaderLabel As BeldeVel.Core.WinForms.Controls.AntiAliasedLabel
    Friend WithEvents ProtocolHeaderLabel As BeldeVel.Core.WinForms.Controls.AntiAliasedLabel
    Friend WithEvents lstSeries As System.Windows.Forms.ListBox
    Friend WithEvents lstYears As System.Windows.Forms.ListBox
    Friend WithEvents lstEvents As System.Windows.Forms.ListBox
    Friend WithEvents lstSessions As System.Windows.Forms.ListBox
    Friend WithEvents lstProtocols As System.Windows.Forms.ListBox
    Friend WithEvents WarningMessageLabel As BeldeVel.Core.WinForms.Controls.AntiAliasedLabel
    Friend WithEvents ChampionshipLabel As BeldeVel.Core.WinForms.Controls.AntiAliasedLabel
    Friend WithEvents ActivateChampionshipButton As System.Windows.Forms.Button
    Friend WithEvents RefreshButton As DevComponents.DotNetBar.ButtonX
    Friend WithEvents ActiveChampionshipLabel As BeldeVel.Core.WinForms.Controls.AntiAliasedLabel
    Friend WithEvents ReplayNameLabel As BeldeVel.Core.WinForms.Controls.AntiAliasedLabel
    Friend WithEvents ReplayNameValueLabel As Label
End Class
