namespace BrivoVik.WinFormsControls.Graphing.LapNumericTagGraph
{
    partial class ConfigureLapNumericTagGraphForm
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
			this.LabelX1 = new DevComponents.DotNetBar.LabelX();
			this.tre_YAxisSelection = new DevComponents.AdvTree.AdvTree();
			this.Node2 = new DevComponents.AdvTree.Node();
			this.NodeConnector1 = new DevComponents.AdvTree.NodeConnector();
			this.ElementStyle1 = new DevComponents.DotNetBar.ElementStyle();
			this.btn_Cancel = new DevComponents.DotNetBar.ButtonX();
			this.btn_Ok = new DevComponents.DotNetBar.ButtonX();
			((System.ComponentModel.ISupportInitialize)(this.tre_YAxisSelection)).BeginInit();
			this.SuspendLayout();
			// 
			// LabelX1
			// 
			this.LabelX1.AutoSize = true;
			// 
			// 
			// 
			this.LabelX1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
			this.LabelX1.Location = new System.Drawing.Point(12, 12);
			this.LabelX1.Name = "LabelX1";
			this.LabelX1.Size = new System.Drawing.Size(35, 17);
			this.LabelX1.TabIndex = 2;
			this.LabelX1.Text = "Y-Axis:";
			// 
			// tre_YAxisSelection
			// 
			this.tre_YAxisSelection.AccessibleRole = System.Windows.Forms.AccessibleRole.Outline;
			this.tre_YAxisSelection.AllowDrop = true;
			this.tre_YAxisSelection.BackColor = System.Drawing.SystemColors.Window;
			// 
			// 
			// 
			this.tre_YAxisSelection.BackgroundStyle.Class = "TreeBorderKey";
			this.tre_YAxisSelection.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
			this.tre_YAxisSelection.LicenseKey = "YOUR-DOTNETBAR-LICENSE-KEY";
			this.tre_YAxisSelection.Location = new System.Drawing.Point(53, 12);
			this.tre_YAxisSelection.Name = "tre_YAxisSelection";
			this.tre_YAxisSelection.Nodes.AddRange(new DevComponents.AdvTree.Node[] {
            this.Node2});
			this.tre_YAxisSelection.NodesConnector = this.NodeConnector1;
			this.tre_YAxisSelection.NodeStyle = this.ElementStyle1;
			this.tre_YAxisSelection.PathSeparator = ";";
			this.tre_YAxisSelection.Size = new System.Drawing.Size(257, 257);
			this.tre_YAxisSelection.Styles.Add(this.ElementStyle1);
			this.tre_YAxisSelection.TabIndex = 4;
			this.tre_YAxisSelection.Text = "AdvTree1";
			// 
			// Node2
			// 
			this.Node2.Expanded = true;
			this.Node2.Name = "Node2";
			this.Node2.Text = "Node2";
			// 
			// NodeConnector1
			// 
			this.NodeConnector1.LineColor = System.Drawing.SystemColors.ControlText;
			// 
			// ElementStyle1
			// 
			this.ElementStyle1.CornerType = DevComponents.DotNetBar.eCornerType.Square;
			this.ElementStyle1.Name = "ElementStyle1";
			this.ElementStyle1.TextColor = System.Drawing.SystemColors.ControlText;
			// 
			// btn_Cancel
			// 
			this.btn_Cancel.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
			this.btn_Cancel.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueWithBackground;
			this.btn_Cancel.Location = new System.Drawing.Point(209, 284);
			this.btn_Cancel.Name = "btn_Cancel";
			this.btn_Cancel.Size = new System.Drawing.Size(101, 30);
			this.btn_Cancel.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2010;
			this.btn_Cancel.TabIndex = 6;
			this.btn_Cancel.Text = "Cancel";
			this.btn_Cancel.Click += new System.EventHandler(this.btn_Cancel_Click);
			// 
			// btn_Ok
			// 
			this.btn_Ok.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
			this.btn_Ok.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueWithBackground;
			this.btn_Ok.Location = new System.Drawing.Point(102, 284);
			this.btn_Ok.Name = "btn_Ok";
			this.btn_Ok.Size = new System.Drawing.Size(101, 30);
			this.btn_Ok.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2010;
			this.btn_Ok.TabIndex = 5;
			this.btn_Ok.Text = "OK";
			this.btn_Ok.Click += new System.EventHandler(this.btn_Ok_Click);
			// 
			// ConfigureLapNumericTagGraphForm
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.ClientSize = new System.Drawing.Size(320, 320);
			this.Controls.Add(this.btn_Cancel);
			this.Controls.Add(this.btn_Ok);
			this.Controls.Add(this.tre_YAxisSelection);
			this.Controls.Add(this.LabelX1);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "ConfigureLapNumericTagGraphForm";
			this.Text = "Configure Lap Numeric Tag Graph";
			((System.ComponentModel.ISupportInitialize)(this.tre_YAxisSelection)).EndInit();
			this.ResumeLayout(false);
			this.PerformLayout();

        }
        #endregion

		internal DevComponents.DotNetBar.LabelX LabelX1;
		internal DevComponents.AdvTree.AdvTree tre_YAxisSelection;
		internal DevComponents.AdvTree.Node Node2;
		internal DevComponents.AdvTree.NodeConnector NodeConnector1;
		internal DevComponents.DotNetBar.ElementStyle ElementStyle1;
		internal DevComponents.DotNetBar.ButtonX btn_Cancel;
		internal DevComponents.DotNetBar.ButtonX btn_Ok;
	}
}
