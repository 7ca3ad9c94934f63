namespace BrivoVik.StrategySimulation.Planner
{
    partial class StrategyPlannerWorksheetControl
    {
        private System.ComponentModel.IContainer components = null;

        private void InitializeComponent()
        {
            this.tab_Scenarios = new DevComponents.DotNetBar.TabControl();
            this.ribbonBar1 = new DevComponents.DotNetBar.RibbonBar();
            this.btn_AddScenario = new DevComponents.DotNetBar.ButtonItem();
            this.btn_OpenParameters = new DevComponents.DotNetBar.ButtonItem();
            ((System.ComponentModel.ISupportInitialize)(this.tab_Scenarios)).BeginInit();
            this.SuspendLayout();
            // 
            // tab_Scenarios
            // 
            this.tab_Scenarios.BackColor = System.Drawing.Color.White;
            this.tab_Scenarios.CanReorderTabs = true;
            this.tab_Scenarios.CloseButtonOnTabsVisible = true;
            this.tab_Scenarios.CloseButtonVisible = true;
            this.tab_Scenarios.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tab_Scenarios.ForeColor = System.Drawing.Color.Black;
            this.tab_Scenarios.Location = new System.Drawing.Point(0, 0);
            this.tab_Scenarios.Name = "tab_Scenarios";
            this.tab_Scenarios.SelectedTabFont = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold);
            this.tab_Scenarios.SelectedTabIndex = -1;
            this.tab_Scenarios.Size = new System.Drawing.Size(732, 443);
            this.tab_Scenarios.Style = (DevComponents.DotNetBar.eTabStripStyle)11;
            this.tab_Scenarios.TabIndex = 0;
            this.tab_Scenarios.TabLayoutType = (DevComponents.DotNetBar.eTabLayoutType)1;
            this.tab_Scenarios.Text = "tabControl1";
            // 
            // ribbonBar1
            // 
            this.ribbonBar1.AutoOverflowEnabled = true;
            this.ribbonBar1.BackgroundMouseOverStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.ribbonBar1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.ribbonBar1.ContainerControlProcessDialogKey = true;
            this.ribbonBar1.DragDropSupport = true;
            this.ribbonBar1.Items.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.btn_AddScenario,
            this.btn_OpenParameters});
            this.ribbonBar1.LicenseKey = "YOUR-DOTNETBAR-LICENSE-KEY";
            this.ribbonBar1.Location = new System.Drawing.Point(19, 282);
            this.ribbonBar1.Name = "ribbonBar1";
            this.ribbonBar1.Size = new System.Drawing.Size(372, 101);
            this.ribbonBar1.Style = (DevComponents.DotNetBar.eDotNetBarStyle)9;
            this.ribbonBar1.TabIndex = 1;
            this.ribbonBar1.Text = "Settings";
            this.ribbonBar1.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.ribbonBar1.TitleStyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // btn_AddScenario
            // 
            this.btn_AddScenario.Image = BrivoVik.StrategySimulation.Properties.Resources.AddSession_48;
            this.btn_AddScenario.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top;
            this.btn_AddScenario.Name = "btn_AddScenario";
            this.btn_AddScenario.SubItemsExpandWidth = 14;
            this.btn_AddScenario.Text = "Add Scenario";
            this.btn_AddScenario.Click += new System.EventHandler(this.btn_AddScenario_Click);
            // 
            // btn_OpenParameters
            // 
            this.btn_OpenParameters.Image = BrivoVik.StrategySimulation.Properties.Resources.Configuration_48;
            this.btn_OpenParameters.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top;
            this.btn_OpenParameters.Name = "btn_OpenParameters";
            this.btn_OpenParameters.SubItemsExpandWidth = 14;
            this.btn_OpenParameters.Text = "Edit Parameters";
            this.btn_OpenParameters.Click += new System.EventHandler(this.btn_OpenParameters_Click);
            // 
            // StrategyPlannerWorksheetControl
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.White;
            this.Controls.Add(this.ribbonBar1);
            this.Controls.Add(this.tab_Scenarios);
            this.Name = "StrategyPlannerWorksheetControl";
            this.Size = new System.Drawing.Size(732, 443);
            ((System.ComponentModel.ISupportInitialize)(this.tab_Scenarios)).EndInit();
            this.ResumeLayout(false);
        }

        private DevComponents.DotNetBar.TabControl tab_Scenarios;
        private DevComponents.DotNetBar.RibbonBar ribbonBar1;
        private DevComponents.DotNetBar.ButtonItem btn_AddScenario;
        private DevComponents.DotNetBar.ButtonItem btn_OpenParameters;
    }
}
