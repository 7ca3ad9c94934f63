namespace BrivoVik.WinFormsControls.Export
{
    partial class SessionDataExportUserControl
    {
        /// <summary> 
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;
        private DevComponents.DotNetBar.RibbonBar ribbonBar1;
        private DevComponents.DotNetBar.ButtonItem btn_ExportJSON;
        private System.Windows.Forms.Label lbl_FilePath;
        private System.Windows.Forms.Label txt_FilePath;
        private System.Windows.Forms.Button btn_BrowseFilePath;
        private System.Windows.Forms.Label lbl_Status;

        /// <summary> 
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                // Unsubscribe from events
                if (_messageProcessor != null)
                {
                    _messageProcessor.StatisticsUpdated -= OnMessageStatisticsUpdated;
                }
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
			this.components = new System.ComponentModel.Container();
			this.ribbonBar1 = new DevComponents.DotNetBar.RibbonBar();
			this.btn_ExportJSON = new DevComponents.DotNetBar.ButtonItem();
			this.lbl_FilePath = new System.Windows.Forms.Label();
			this.txt_FilePath = new System.Windows.Forms.Label();
			this.btn_BrowseFilePath = new System.Windows.Forms.Button();
			this.lbl_Status = new System.Windows.Forms.Label();
			this.SuspendLayout();
			//
			// lbl_FilePath
			//
			this.lbl_FilePath.AutoSize = true;
			this.lbl_FilePath.Location = new System.Drawing.Point(12, 15);
			this.lbl_FilePath.Name = "lbl_FilePath";
			this.lbl_FilePath.Size = new System.Drawing.Size(70, 13);
			this.lbl_FilePath.TabIndex = 0;
			this.lbl_FilePath.Text = "Export Path:";
			//
			// txt_FilePath
			//
			this.txt_FilePath.AutoSize = false;
			this.txt_FilePath.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
			this.txt_FilePath.Location = new System.Drawing.Point(88, 12);
			this.txt_FilePath.Name = "txt_FilePath";
			this.txt_FilePath.Size = new System.Drawing.Size(300, 20);
			this.txt_FilePath.TabIndex = 1;
			this.txt_FilePath.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			//
			// btn_BrowseFilePath
			//
			this.btn_BrowseFilePath.Location = new System.Drawing.Point(394, 10);
			this.btn_BrowseFilePath.Name = "btn_BrowseFilePath";
			this.btn_BrowseFilePath.Size = new System.Drawing.Size(75, 23);
			this.btn_BrowseFilePath.TabIndex = 2;
			this.btn_BrowseFilePath.Text = "Browse...";
			this.btn_BrowseFilePath.UseVisualStyleBackColor = true;
			//
			// btn_ExportJSON
			//
			this.btn_ExportJSON.Image = global::BrivoVik.WinFormsControls.Properties.Resources.Notes_48;
			this.btn_ExportJSON.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top;
			this.btn_ExportJSON.Name = "btn_ExportJSON";
			this.btn_ExportJSON.SubItemsExpandWidth = 14;
			this.btn_ExportJSON.Text = "Export to JSON";
			//
			// ribbonBar1
			//
			this.ribbonBar1.AutoOverflowEnabled = true;
			// 
			// 
			// 
			this.ribbonBar1.BackgroundMouseOverStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
			// 
			// 
			// 
			this.ribbonBar1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
			this.ribbonBar1.ContainerControlProcessDialogKey = true;
			this.ribbonBar1.DragDropSupport = true;
			this.ribbonBar1.Items.AddRange(new DevComponents.DotNetBar.BaseItem[] {
						this.btn_ExportJSON});
			this.ribbonBar1.LicenseKey = "YOUR_DOTNETBAR_LICENSE_KEY";
			this.ribbonBar1.Location = new System.Drawing.Point(19, 57);
			this.ribbonBar1.Name = "ribbonBar1";
			this.ribbonBar1.Size = new System.Drawing.Size(200, 86);
			this.ribbonBar1.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2013;
			this.ribbonBar1.TabIndex = 3;
			this.ribbonBar1.Text = "Session Data Export";
			// 
			// 
			// 
			this.ribbonBar1.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
			// 
			// 
			// 
			this.ribbonBar1.TitleStyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square;
			//
			// lbl_Status
			//
			this.lbl_Status.AutoSize = true;
			this.lbl_Status.Location = new System.Drawing.Point(12, 45);
			this.lbl_Status.Name = "lbl_Status";
			this.lbl_Status.Size = new System.Drawing.Size(200, 13);
			this.lbl_Status.TabIndex = 4;
			this.lbl_Status.Text = "Cars: 0 | Laps: 0 | Stints: 0 | Flag Segments: 0";
			//
			// SessionDataExportUserControl
			//
			this.Controls.Add(this.lbl_FilePath);
			this.Controls.Add(this.txt_FilePath);
			this.Controls.Add(this.btn_BrowseFilePath);
			this.Controls.Add(this.lbl_Status);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.ResumeLayout(false);
			this.PerformLayout();
        }

        #endregion
    }
}
