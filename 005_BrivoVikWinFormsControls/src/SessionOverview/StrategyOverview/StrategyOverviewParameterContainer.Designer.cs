namespace BrivoVik.WinFormsControls.SessionOverview.StrategyOverview
{
    partial class StrategyOverviewParameterContainer
    {
        private System.ComponentModel.IContainer components = null;

        internal System.Windows.Forms.TableLayoutPanel TableLayoutPanel1;
        internal DevComponents.DotNetBar.ButtonX btn_AddNewChapter;
        internal DevComponents.DotNetBar.PanelEx MainPanel;

        protected override void Dispose(bool disposing)
        {
            try
            {
                if (disposing && components != null)
                {
                    components.Dispose();
                }
            }
            finally
            {
                base.Dispose(disposing);
            }
        }

        [System.Diagnostics.DebuggerStepThrough()]
        private void InitializeComponent()
        {
            TableLayoutPanel1 = new System.Windows.Forms.TableLayoutPanel();
            btn_AddNewChapter = new DevComponents.DotNetBar.ButtonX();
            MainPanel = new DevComponents.DotNetBar.PanelEx();
            TableLayoutPanel1.SuspendLayout();
            SuspendLayout();
            // 
            // TableLayoutPanel1
            // 
            TableLayoutPanel1.BackColor = System.Drawing.Color.Transparent;
            TableLayoutPanel1.ColumnCount = 1;
            TableLayoutPanel1.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0f));
            TableLayoutPanel1.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20.0f));
            TableLayoutPanel1.Controls.Add(btn_AddNewChapter, 0, 1);
            TableLayoutPanel1.Controls.Add(MainPanel, 0, 0);
            TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill;
            TableLayoutPanel1.Location = new System.Drawing.Point(0, 0);
            TableLayoutPanel1.Name = "TableLayoutPanel1";
            TableLayoutPanel1.RowCount = 2;
            TableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0f));
            TableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 40.0f));
            TableLayoutPanel1.Size = new System.Drawing.Size(530, 269);
            TableLayoutPanel1.TabIndex = 1;
            // 
            // btn_AddNewChapter
            // 
            btn_AddNewChapter.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            btn_AddNewChapter.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            btn_AddNewChapter.Dock = System.Windows.Forms.DockStyle.Right;
            btn_AddNewChapter.Location = new System.Drawing.Point(408, 235);
            btn_AddNewChapter.Margin = new System.Windows.Forms.Padding(6);
            btn_AddNewChapter.Name = "btn_AddNewChapter";
            btn_AddNewChapter.Size = new System.Drawing.Size(116, 28);
            btn_AddNewChapter.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            btn_AddNewChapter.TabIndex = 0;
            btn_AddNewChapter.Text = "Add New Parameter";
            btn_AddNewChapter.Click += btn_AddNewChapter_Click;
            // 
            // MainPanel
            // 
            MainPanel.AutoScroll = true;
            MainPanel.CanvasColor = System.Drawing.SystemColors.Control;
            MainPanel.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            MainPanel.DisabledBackColor = System.Drawing.Color.Empty;
            MainPanel.Dock = System.Windows.Forms.DockStyle.Fill;
            MainPanel.Location = new System.Drawing.Point(6, 6);
            MainPanel.Margin = new System.Windows.Forms.Padding(6);
            MainPanel.Name = "MainPanel";
            MainPanel.Size = new System.Drawing.Size(518, 217);
            MainPanel.Style.Alignment = System.Drawing.StringAlignment.Center;
            MainPanel.Style.BackColor1.Color = System.Drawing.Color.Transparent;
            MainPanel.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.BarDockedBorder;
            MainPanel.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemText;
            MainPanel.Style.GradientAngle = 90;
            MainPanel.TabIndex = 1;
            // 
            // StrategyOverviewParameterContainer
            // 
            AutoScaleDimensions = new System.Drawing.SizeF(6.0f, 13.0f);
            AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            BackColor = System.Drawing.Color.White;
            Controls.Add(TableLayoutPanel1);
            Name = "StrategyOverviewParameterContainer";
            Size = new System.Drawing.Size(530, 269);
            TableLayoutPanel1.ResumeLayout(false);
            ResumeLayout(false);
        }
    }
}
