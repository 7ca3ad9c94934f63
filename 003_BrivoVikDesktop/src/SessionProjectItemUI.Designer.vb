<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SessionProjectItemUI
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
        dti_SessionStartTime = New DevComponents.Editors.DateTimeAdv.DateTimeInput()
        TableLayoutPanel1 = New TableLayoutPanel()
        tb_SessionReportName = New DevComponents.DotNetBar.Controls.TextBoxX()
        LabelX1 = New DevComponents.DotNetBar.LabelX()
        LabelX2 = New DevComponents.DotNetBar.LabelX()
        ObjectPlotAppearanceControl1 = New ObjectPlotAppearanceControl()
        CType(dti_SessionStartTime, System.ComponentModel.ISupportInitialize).BeginInit()
        TableLayoutPanel1.SuspendLayout()
        SuspendLayout()
        ' 
        ' dti_SessionStartTime
        ' 
        dti_SessionStartTime.BackgroundStyle.Class = "DateTimeInputBackground"
        dti_SessionStartTime.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        dti_SessionStartTime.ButtonClear.Tooltip = ""
        dti_SessionStartTime.ButtonCustom.Tooltip = ""
        dti_SessionStartTime.ButtonCustom2.Tooltip = ""
        dti_SessionStartTime.ButtonDropDown.Shortcut = DevComponents.DotNetBar.eShortcut.AltDown
        dti_SessionStartTime.ButtonDropDown.Tooltip = ""
        dti_SessionStartTime.ButtonDropDown.Visible = True
        dti_SessionStartTime.ButtonFreeText.Tooltip = ""
        dti_SessionStartTime.CustomFormat = "dd, MMMM yyyy - HH:mm "
        dti_SessionStartTime.DateTimeSelectorVisibility = DevComponents.Editors.DateTimeAdv.eDateTimeSelectorVisibility.Both
        dti_SessionStartTime.Dock = DockStyle.Fill
        dti_SessionStartTime.Format = DevComponents.Editors.eDateTimePickerFormat.Custom
        dti_SessionStartTime.IsPopupCalendarOpen = False
        dti_SessionStartTime.Location = New Point(337, 62)
        dti_SessionStartTime.Margin = New Padding(6)
        dti_SessionStartTime.MonthCalendar.AnnuallyMarkedDates = New Date(-1) {}
        dti_SessionStartTime.MonthCalendar.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        dti_SessionStartTime.MonthCalendar.CalendarDimensions = New Size(1, 1)
        dti_SessionStartTime.MonthCalendar.ClearButtonVisible = True
        dti_SessionStartTime.MonthCalendar.CommandsBackgroundStyle.BackColor2SchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground2
        dti_SessionStartTime.MonthCalendar.CommandsBackgroundStyle.BackColorGradientAngle = 90
        dti_SessionStartTime.MonthCalendar.CommandsBackgroundStyle.BackColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground
        dti_SessionStartTime.MonthCalendar.CommandsBackgroundStyle.BorderTop = DevComponents.DotNetBar.eStyleBorderType.Solid
        dti_SessionStartTime.MonthCalendar.CommandsBackgroundStyle.BorderTopColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.BarDockedBorder
        dti_SessionStartTime.MonthCalendar.CommandsBackgroundStyle.BorderTopWidth = 1
        dti_SessionStartTime.MonthCalendar.CommandsBackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        dti_SessionStartTime.MonthCalendar.DayClickAutoClosePopup = False
        dti_SessionStartTime.MonthCalendar.DisplayMonth = New Date(2015, 4, 1, 0, 0, 0, 0)
        dti_SessionStartTime.MonthCalendar.MarkedDates = New Date(-1) {}
        dti_SessionStartTime.MonthCalendar.MonthlyMarkedDates = New Date(-1) {}
        dti_SessionStartTime.MonthCalendar.NavigationBackgroundStyle.BackColor2SchemePart = DevComponents.DotNetBar.eColorSchemePart.BarBackground2
        dti_SessionStartTime.MonthCalendar.NavigationBackgroundStyle.BackColorGradientAngle = 90
        dti_SessionStartTime.MonthCalendar.NavigationBackgroundStyle.BackColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.BarBackground
        dti_SessionStartTime.MonthCalendar.NavigationBackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        dti_SessionStartTime.MonthCalendar.TodayButtonVisible = True
        dti_SessionStartTime.MonthCalendar.WeeklyMarkedDays = New DayOfWeek(-1) {}
        dti_SessionStartTime.Name = "dti_SessionStartTime"
        dti_SessionStartTime.Size = New Size(163, 20)
        dti_SessionStartTime.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        dti_SessionStartTime.TabIndex = 0
        ' 
        ' TableLayoutPanel1
        ' 
        TableLayoutPanel1.ColumnCount = 5
        TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50F))
        TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 110F))
        TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 175F))
        TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 80F))
        TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50F))
        TableLayoutPanel1.Controls.Add(ObjectPlotAppearanceControl1, 1, 5)
        TableLayoutPanel1.Controls.Add(dti_SessionStartTime, 2, 3)
        TableLayoutPanel1.Controls.Add(tb_SessionReportName, 2, 1)
        TableLayoutPanel1.Controls.Add(LabelX1, 1, 3)
        TableLayoutPanel1.Controls.Add(LabelX2, 1, 1)
        TableLayoutPanel1.Dock = DockStyle.Fill
        TableLayoutPanel1.Location = New Point(0, 0)
        TableLayoutPanel1.Name = "TableLayoutPanel1"
        TableLayoutPanel1.RowCount = 7
        TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Absolute, 20F))
        TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Absolute, 30F))
        TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Absolute, 6F))
        TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Absolute, 30F))
        TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Absolute, 6F))
        TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Absolute, 103F))
        TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Percent, 100F))
        TableLayoutPanel1.Size = New Size(808, 452)
        TableLayoutPanel1.TabIndex = 3
        ' 
        ' tb_SessionReportName
        ' 
        tb_SessionReportName.Border.Class = "TextBoxBorder"
        tb_SessionReportName.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        tb_SessionReportName.ButtonCustom.Tooltip = ""
        tb_SessionReportName.ButtonCustom2.Tooltip = ""
        tb_SessionReportName.Dock = DockStyle.Fill
        tb_SessionReportName.Location = New Point(337, 26)
        tb_SessionReportName.Margin = New Padding(6)
        tb_SessionReportName.Name = "tb_SessionReportName"
        tb_SessionReportName.PreventEnterBeep = True
        tb_SessionReportName.Size = New Size(163, 20)
        tb_SessionReportName.TabIndex = 4
        ' 
        ' LabelX1
        ' 
        LabelX1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        LabelX1.Dock = DockStyle.Fill
        LabelX1.Location = New Point(224, 59)
        LabelX1.Name = "LabelX1"
        LabelX1.Size = New Size(104, 24)
        LabelX1.TabIndex = 5
        LabelX1.Text = "Session Start Time"
        ' 
        ' LabelX2
        ' 
        LabelX2.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        LabelX2.Dock = DockStyle.Fill
        LabelX2.Location = New Point(224, 23)
        LabelX2.Name = "LabelX2"
        LabelX2.Size = New Size(104, 24)
        LabelX2.TabIndex = 6
        LabelX2.Text = "Report Name"
        ' 
        ' ObjectPlotAppearanceControl1
        ' 
        ObjectPlotAppearanceControl1.AutoScroll = True
        ObjectPlotAppearanceControl1.ClientObject = Nothing
        TableLayoutPanel1.SetColumnSpan(ObjectPlotAppearanceControl1, 3)
        ObjectPlotAppearanceControl1.Dock = DockStyle.Fill
        ObjectPlotAppearanceControl1.Font = New Font("Microsoft Sans Serif", 8.25F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        ObjectPlotAppearanceControl1.Location = New Point(224, 95)
        ObjectPlotAppearanceControl1.Name = "ObjectPlotAppearanceControl1"
        ObjectPlotAppearanceControl1.Size = New Size(359, 97)
        ObjectPlotAppearanceControl1.TabIndex = 2
        ' 
        ' SessionProjectItem
        ' 
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = AutoScaleMode.Font
        BackColor = Color.White
        Controls.Add(TableLayoutPanel1)
        Name = "SessionProjectItem"
        Size = New Size(808, 452)
        CType(dti_SessionStartTime, System.ComponentModel.ISupportInitialize).EndInit()
        TableLayoutPanel1.ResumeLayout(False)
        ResumeLayout(False)
    End Sub

    Friend WithEvents dti_SessionStartTime As DevComponents.Editors.DateTimeAdv.DateTimeInput
    Friend WithEvents ObjectPlotAppearanceControl1 As ObjectPlotAppearanceControl
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents tb_SessionReportName As DevComponents.DotNetBar.Controls.TextBoxX
    Friend WithEvents LabelX1 As DevComponents.DotNetBar.LabelX
    Friend WithEvents LabelX2 As DevComponents.DotNetBar.LabelX

End Class
