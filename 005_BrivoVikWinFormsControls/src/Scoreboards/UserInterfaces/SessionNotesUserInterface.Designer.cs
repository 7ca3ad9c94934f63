using DCo = DevComponents.DotNetBar;

namespace BrivoVik.WinFormsControls.Scoreboards.UserInterfaces
{
    partial class SessionNotesUserInterface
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
            this.RibbonBar1 = new DevComponents.DotNetBar.RibbonBar();
            this.btn_AddNote = new DevComponents.DotNetBar.ButtonItem();
            this.btn_DeleteNote = new DevComponents.DotNetBar.ButtonItem();
            this.SuspendLayout();
            // 
            // RibbonBar1
            // 
            this.RibbonBar1.AutoOverflowEnabled = true;
            // 
            // 
            // 
            this.RibbonBar1.BackgroundMouseOverStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // 
            // 
            this.RibbonBar1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.RibbonBar1.ContainerControlProcessDialogKey = true;
            this.RibbonBar1.DragDropSupport = true;
            this.RibbonBar1.Items.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.btn_AddNote,
            this.btn_DeleteNote});
            this.RibbonBar1.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F";
            this.RibbonBar1.Location = new System.Drawing.Point(155, 215);
            this.RibbonBar1.Name = "RibbonBar1";
            this.RibbonBar1.Size = new System.Drawing.Size(446, 98);
            this.RibbonBar1.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2013;
            this.RibbonBar1.TabIndex = 12;
            this.RibbonBar1.Text = "Settings";
            // 
            // 
            // 
            this.RibbonBar1.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // 
            // 
            this.RibbonBar1.TitleStyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // btn_AddNote
            // 
            this.btn_AddNote.Image = global::BrivoVik.WinFormsControls.Properties.Resources.New_note_48;
            this.btn_AddNote.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top;
            this.btn_AddNote.Name = "btn_AddNote";
            this.btn_AddNote.SubItemsExpandWidth = 14;
            this.btn_AddNote.Text = "Add\r\nNote";
            this.btn_AddNote.Click += new System.EventHandler(this.btn_AddNote_Click);
            // 
            // btn_DeleteNote
            // 
            this.btn_DeleteNote.Image = global::BrivoVik.WinFormsControls.Properties.Resources.Notes_delete_48;
            this.btn_DeleteNote.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top;
            this.btn_DeleteNote.Name = "btn_DeleteNote";
            this.btn_DeleteNote.SubItemsExpandWidth = 14;
            this.btn_DeleteNote.Text = "Delete\r\nNote";
            this.btn_DeleteNote.Click += new System.EventHandler(this.btn_DeleteNote_Click);
            // 
            // SessionNotesUserInterface
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.RibbonBar1);
            this.Name = "SessionNotesUserInterface";
            this.Size = new System.Drawing.Size(756, 529);
            this.ResumeLayout(false);

        }

        #endregion

        internal DevComponents.DotNetBar.RibbonBar RibbonBar1;
        private DevComponents.DotNetBar.ButtonItem btn_AddNote;
        private DevComponents.DotNetBar.ButtonItem btn_DeleteNote;
    }
}
