using System;
using System.Windows.Forms;

namespace BrivoVik.StrategySimulation.Planner
{
    partial class StrategyPlannerSelectCarForm
    {
        private System.ComponentModel.IContainer components = null;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null)) components.Dispose();
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        private void InitializeComponent()
        {
            this.btn_Cancel = new DevComponents.DotNetBar.ButtonX();
            this.btn_OK = new DevComponents.DotNetBar.ButtonX();
            this.cmb_Car = new DevComponents.DotNetBar.Controls.ComboBoxEx();
            this.SuspendLayout();
            // 
            // btn_Cancel
            // 
            this.btn_Cancel.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btn_Cancel.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueWithBackground;
            this.btn_Cancel.Location = new System.Drawing.Point(138, 40);
            this.btn_Cancel.Name = "btn_Cancel";
            this.btn_Cancel.Size = new System.Drawing.Size(75, 23);
            this.btn_Cancel.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btn_Cancel.TabIndex = 5;
            this.btn_Cancel.Text = "Cancel";
            this.btn_Cancel.Click += new System.EventHandler(this.btn_Cancel_Click);
            // 
            // btn_OK
            // 
            this.btn_OK.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btn_OK.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueWithBackground;
            this.btn_OK.Location = new System.Drawing.Point(57, 40);
            this.btn_OK.Name = "btn_OK";
            this.btn_OK.Size = new System.Drawing.Size(75, 23);
            this.btn_OK.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btn_OK.TabIndex = 4;
            this.btn_OK.Text = "OK";
            this.btn_OK.Click += new System.EventHandler(this.btn_OK_Click);
            // 
            // cmb_Car
            // 
            this.cmb_Car.DisplayMember = "Text";
            this.cmb_Car.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed;
            this.cmb_Car.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmb_Car.ForeColor = System.Drawing.Color.Black;
            this.cmb_Car.FormattingEnabled = true;
            this.cmb_Car.ItemHeight = 16;
            this.cmb_Car.Location = new System.Drawing.Point(12, 12);
            this.cmb_Car.Name = "cmb_Car";
            this.cmb_Car.Size = new System.Drawing.Size(201, 22);
            this.cmb_Car.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.cmb_Car.TabIndex = 6;
            // 
            // StrategyPlannerSelectCarForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(225, 74);
            this.Controls.Add(this.cmb_Car);
            this.Controls.Add(this.btn_Cancel);
            this.Controls.Add(this.btn_OK);
            this.FormBorderStyle = FormBorderStyle.Fixed3D;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "StrategyPlannerSelectCarForm";
            this.Text = "Select Car";
            this.ResumeLayout(false);
        }

        #endregion

        private DevComponents.DotNetBar.ButtonX btn_Cancel;
        private DevComponents.DotNetBar.ButtonX btn_OK;
        private DevComponents.DotNetBar.Controls.ComboBoxEx cmb_Car;
    }
}
