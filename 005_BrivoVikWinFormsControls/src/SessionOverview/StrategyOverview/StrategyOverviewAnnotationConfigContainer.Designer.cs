using System.Windows.Forms;

namespace BrivoVik.WinFormsControls.SessionOverview.StrategyOverview;

partial class StrategyOverviewAnnotationConfigContainer
{
    /// <summary> 
    /// Erforderliche Designervariable.
    /// </summary>
    private System.ComponentModel.IContainer components = null;

    /// <summary> 
    /// Verwendete Ressourcen bereinigen.
    /// </summary>
    /// <param name="disposing">True, wenn verwaltete Ressourcen gelöscht werden sollen; andernfalls False.</param>
    [System.Diagnostics.DebuggerNonUserCode]
    protected override void Dispose(bool disposing)
    {
        try
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
        }
        finally
        {
            base.Dispose(disposing);
        }
    }

    #region Vom Komponenten-Designer generierter Code

    /// <summary> 
    /// Erforderliche Methode für die Designerunterstützung.
    /// Der Inhalt der Methode darf nicht mit dem Code-Editor geändert werden.
    /// </summary>
    [System.Diagnostics.DebuggerStepThrough]
    private void InitializeComponent()
    {
        TableLayoutPanel1 = new TableLayoutPanel();
        btn_AddNewChapter = new DevComponents.DotNetBar.ButtonX();
        MainPanel = new DevComponents.DotNetBar.PanelEx();
        tableLayoutPanel2 = new TableLayoutPanel();
        labelX1 = new DevComponents.DotNetBar.LabelX();
        labelX2 = new DevComponents.DotNetBar.LabelX();
        labelX3 = new DevComponents.DotNetBar.LabelX();
        labelX4 = new DevComponents.DotNetBar.LabelX();
        TableLayoutPanel1.SuspendLayout();
        tableLayoutPanel2.SuspendLayout();
        SuspendLayout();
        // TableLayoutPanel1
        TableLayoutPanel1.BackColor = System.Drawing.Color.Transparent;
        TableLayoutPanel1.ColumnCount = 1;
        TableLayoutPanel1.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100F));
        TableLayoutPanel1.Controls.Add(btn_AddNewChapter, 0, 2);
        TableLayoutPanel1.Controls.Add(MainPanel, 0, 1);
        TableLayoutPanel1.Controls.Add(tableLayoutPanel2, 0, 0);
        TableLayoutPanel1.Dock = DockStyle.Fill;
        TableLayoutPanel1.Location = new System.Drawing.Point(0, 0);
        TableLayoutPanel1.Name = "TableLayoutPanel1";
        TableLayoutPanel1.RowCount = 3;
        TableLayoutPanel1.RowStyles.Add(new RowStyle(SizeType.Absolute, 30F));
        TableLayoutPanel1.RowStyles.Add(new RowStyle(SizeType.Percent, 100F));
        TableLayoutPanel1.RowStyles.Add(new RowStyle(SizeType.Absolute, 40F));
        TableLayoutPanel1.Size = new System.Drawing.Size(583, 215);
        TableLayoutPanel1.TabIndex = 1;
        // btn_AddNewChapter
        btn_AddNewChapter.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
        btn_AddNewChapter.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
        btn_AddNewChapter.Dock = DockStyle.Right;
        btn_AddNewChapter.Location = new System.Drawing.Point(461, 181);
        btn_AddNewChapter.Margin = new Padding(6, 6, 6, 6);
        btn_AddNewChapter.Name = "btn_AddNewChapter";
        btn_AddNewChapter.Size = new System.Drawing.Size(116, 28);
        btn_AddNewChapter.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2010;
        btn_AddNewChapter.TabIndex = 0;
        btn_AddNewChapter.Text = "Add New Annotation";
        btn_AddNewChapter.Click += btn_AddNewChapter_Click;
        // MainPanel
        MainPanel.AutoScroll = true;
        MainPanel.CanvasColor = System.Drawing.SystemColors.Control;
        MainPanel.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2010;
        MainPanel.DisabledBackColor = System.Drawing.Color.Empty;
        MainPanel.Dock = DockStyle.Fill;
        MainPanel.Location = new System.Drawing.Point(6, 36);
        MainPanel.Margin = new Padding(6, 6, 6, 6);
        MainPanel.Name = "MainPanel";
        MainPanel.Size = new System.Drawing.Size(571, 133);
        MainPanel.Style.Alignment = System.Drawing.StringAlignment.Center;
        MainPanel.Style.BackColor1.Color = System.Drawing.Color.Transparent;
        MainPanel.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.BarDockedBorder;
        MainPanel.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemText;
        MainPanel.Style.GradientAngle = 90;
        MainPanel.TabIndex = 1;
        // tableLayoutPanel2
        tableLayoutPanel2.ColumnCount = 6;
        tableLayoutPanel2.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 100F));
        tableLayoutPanel2.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 33.33333F));
        tableLayoutPanel2.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 33.33333F));
        tableLayoutPanel2.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 33.33333F));
        tableLayoutPanel2.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 50F));
        tableLayoutPanel2.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 30F));
        tableLayoutPanel2.Controls.Add(labelX1, 1, 0);
        tableLayoutPanel2.Controls.Add(labelX2, 2, 0);
        tableLayoutPanel2.Controls.Add(labelX3, 3, 0);
        tableLayoutPanel2.Controls.Add(labelX4, 4, 0);
        tableLayoutPanel2.Dock = DockStyle.Fill;
        tableLayoutPanel2.Location = new System.Drawing.Point(3, 3);
        tableLayoutPanel2.Name = "tableLayoutPanel2";
        tableLayoutPanel2.RowCount = 1;
        tableLayoutPanel2.RowStyles.Add(new RowStyle(SizeType.Percent, 100F));
        tableLayoutPanel2.RowStyles.Add(new RowStyle(SizeType.Absolute, 20F));
        tableLayoutPanel2.Size = new System.Drawing.Size(577, 24);
        tableLayoutPanel2.TabIndex = 5;
        // labelX1
        labelX1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
        labelX1.Dock = DockStyle.Fill;
        labelX1.Location = new System.Drawing.Point(103, 3);
        labelX1.Name = "labelX1";
        labelX1.Size = new System.Drawing.Size(102, 18);
        labelX1.TabIndex = 0;
        labelX1.Text = "Text";
        labelX1.TextAlignment = System.Drawing.StringAlignment.Center;
        // labelX2
        labelX2.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
        labelX2.Dock = DockStyle.Fill;
        labelX2.Location = new System.Drawing.Point(211, 3);
        labelX2.Name = "labelX2";
        labelX2.Size = new System.Drawing.Size(102, 18);
        labelX2.TabIndex = 1;
        labelX2.Text = "Start time (hh:mm)";
        labelX2.TextAlignment = System.Drawing.StringAlignment.Center;
        // labelX3
        labelX3.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
        labelX3.Dock = DockStyle.Fill;
        labelX3.Location = new System.Drawing.Point(319, 3);
        labelX3.Name = "labelX3";
        labelX3.Size = new System.Drawing.Size(102, 18);
        labelX3.TabIndex = 2;
        labelX3.Text = "End time (hh:mm)";
        labelX3.TextAlignment = System.Drawing.StringAlignment.Center;
        // labelX4
        labelX4.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
        labelX4.Dock = DockStyle.Fill;
        labelX4.Location = new System.Drawing.Point(427, 3);
        labelX4.Name = "labelX4";
        labelX4.Size = new System.Drawing.Size(44, 18);
        labelX4.TabIndex = 3;
        labelX4.Text = "Color";
        labelX4.TextAlignment = System.Drawing.StringAlignment.Center;
        // StrategyOverviewAnnotationConfigContainer
        AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
        AutoScaleMode = AutoScaleMode.Font;
        BackColor = System.Drawing.Color.White;
        Controls.Add(TableLayoutPanel1);
        Name = "StrategyOverviewAnnotationConfigContainer";
        Size = new System.Drawing.Size(583, 215);
        TableLayoutPanel1.ResumeLayout(false);
        tableLayoutPanel2.ResumeLayout(false);
        ResumeLayout(false);
    }
    internal TableLayoutPanel TableLayoutPanel1;
    internal DevComponents.DotNetBar.ButtonX btn_AddNewChapter;
    internal DevComponents.DotNetBar.PanelEx MainPanel;
    private TableLayoutPanel tableLayoutPanel2;
    private DevComponents.DotNetBar.LabelX labelX1;
    private DevComponents.DotNetBar.LabelX labelX2;
    private DevComponents.DotNetBar.LabelX labelX3;
    private DevComponents.DotNetBar.LabelX labelX4;
    #endregion
}
