using System;
using System.Collections.Generic;
using System.Windows.Forms;

namespace BrivoVik.WinFormsControls.Graphing.LapNumericTagGraph

{
    partial class LapNumericTagGraphControl
    {
        /// <summary> 
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary> 
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Component Designer generated code

        /// <summary> 
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
			this.rbn_GraphOptions = new DevComponents.DotNetBar.RibbonBar();
			this.btn_ConfigureGraph = new DevComponents.DotNetBar.ButtonItem();
			this.SuspendLayout();
			// 
			// rbn_GraphOptions
			// 
			this.rbn_GraphOptions.AutoOverflowEnabled = true;
			// 
			// 
			// 
			this.rbn_GraphOptions.BackgroundMouseOverStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
			// 
			// 
			// 
			this.rbn_GraphOptions.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
			this.rbn_GraphOptions.ContainerControlProcessDialogKey = true;
			this.rbn_GraphOptions.DragDropSupport = true;
			this.rbn_GraphOptions.Items.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.btn_ConfigureGraph});
			this.rbn_GraphOptions.LicenseKey = "YOUR-DOTNETBAR-LICENSE-KEY";
			this.rbn_GraphOptions.Location = new System.Drawing.Point(162, 91);
			this.rbn_GraphOptions.Name = "rbn_GraphOptions";
			this.rbn_GraphOptions.Size = new System.Drawing.Size(400, 108);
			this.rbn_GraphOptions.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
			this.rbn_GraphOptions.TabIndex = 1;
			this.rbn_GraphOptions.Text = "Graph Options";
			// 
			// 
			// 
			this.rbn_GraphOptions.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
			// 
			// 
			// 
			this.rbn_GraphOptions.TitleStyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square;
			// 
			// btn_ConfigureGraph
			// 
			this.btn_ConfigureGraph.Image = global::BrivoVik.WinFormsControls.Properties.Resources.Configuration_48;
			this.btn_ConfigureGraph.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top;
			this.btn_ConfigureGraph.Name = "btn_ConfigureGraph";
			this.btn_ConfigureGraph.SubItemsExpandWidth = 14;
			this.btn_ConfigureGraph.Text = "Configure Graph";
			this.btn_ConfigureGraph.Click += new System.EventHandler(this.btn_ConfigureGraph_Click);
			// 
			// LapNumericTagGraphControl
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.BackColor = System.Drawing.Color.White;
			this.Controls.Add(this.rbn_GraphOptions);
			this.Name = "LapNumericTagGraphControl";
			this.Size = new System.Drawing.Size(965, 542);
			this.ResumeLayout(false);

        }

        #endregion
        private DevComponents.DotNetBar.RibbonBar rbn_GraphOptions;
		private DevComponents.DotNetBar.ButtonItem btn_ConfigureGraph;
		private List<Guid> _currentLapNumericTagIds = [];
	}
}
