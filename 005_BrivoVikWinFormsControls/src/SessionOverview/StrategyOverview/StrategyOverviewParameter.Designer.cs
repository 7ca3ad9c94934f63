namespace BrivoVik.WinFormsControls.SessionOverview.StrategyOverview
{
    partial class StrategyOverviewParameter
    {
        private System.ComponentModel.IContainer components = null;

        internal System.Windows.Forms.TableLayoutPanel TableLayoutPanel1;
        internal DevComponents.DotNetBar.ButtonX btn_Up;
        internal DevComponents.DotNetBar.ButtonX btn_Down;
        internal DevComponents.DotNetBar.ButtonX btn_Remove;
        internal DevComponents.DotNetBar.Controls.ComboBoxEx cmb_SelectedParameter;
        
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
            btn_Up = new DevComponents.DotNetBar.ButtonX();
            btn_Down = new DevComponents.DotNetBar.ButtonX();
            btn_Remove = new DevComponents.DotNetBar.ButtonX();
            cmb_SelectedParameter = new DevComponents.DotNetBar.Controls.ComboBoxEx();
            TableLayoutPanel1.SuspendLayout();
            SuspendLayout();
            // 
            // TableLayoutPanel1
            // 
            TableLayoutPanel1.ColumnCount = 4;
            TableLayoutPanel1.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0f));
            TableLayoutPanel1.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 30.0f));
            TableLayoutPanel1.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 30.0f));
            TableLayoutPanel1.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 30.0f));
            TableLayoutPanel1.Controls.Add(btn_Up, 1, 0);
            TableLayoutPanel1.Controls.Add(btn_Down, 2, 0);
            TableLayoutPanel1.Controls.Add(btn_Remove, 3, 0);
            TableLayoutPanel1.Controls.Add(cmb_SelectedParameter, 0, 0);
            TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill;
            TableLayoutPanel1.Location = new System.Drawing.Point(0, 0);
            TableLayoutPanel1.Name = "TableLayoutPanel1";
            TableLayoutPanel1.RowCount = 1;
            TableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0f));
            TableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0f));
            TableLayoutPanel1.Size = new System.Drawing.Size(268, 31);
            TableLayoutPanel1.TabIndex = 0;
            // 
            // btn_Up
            // 
            btn_Up.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            btn_Up.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            btn_Up.Dock = System.Windows.Forms.DockStyle.Fill;
            btn_Up.Location = new System.Drawing.Point(181, 3);
            btn_Up.Name = "btn_Up";
            btn_Up.Size = new System.Drawing.Size(24, 25);
            btn_Up.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            btn_Up.TabIndex = 0;
            btn_Up.Text = "Up";
            btn_Up.Click += btn_Up_Click;
            // 
            // btn_Down
            // 
            btn_Down.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            btn_Down.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            btn_Down.Dock = System.Windows.Forms.DockStyle.Fill;
            btn_Down.Location = new System.Drawing.Point(211, 3);
            btn_Down.Name = "btn_Down";
            btn_Down.Size = new System.Drawing.Size(24, 25);
            btn_Down.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            btn_Down.TabIndex = 1;
            btn_Down.Text = "Dn";
            btn_Down.Click += btn_Down_Click;
            // 
            // btn_Remove
            // 
            btn_Remove.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            btn_Remove.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            btn_Remove.Dock = System.Windows.Forms.DockStyle.Fill;
            btn_Remove.Location = new System.Drawing.Point(241, 3);
            btn_Remove.Name = "btn_Remove";
            btn_Remove.Size = new System.Drawing.Size(24, 25);
            btn_Remove.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            btn_Remove.TabIndex = 2;
            btn_Remove.Text = "X";
            btn_Remove.Click += btn_Remove_Click;
            // 
            // cmb_SelectedParameter
            // 
            cmb_SelectedParameter.DisplayMember = "Text";
            cmb_SelectedParameter.Dock = System.Windows.Forms.DockStyle.Fill;
            cmb_SelectedParameter.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed;
            cmb_SelectedParameter.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            cmb_SelectedParameter.ForeColor = System.Drawing.Color.Black;
            cmb_SelectedParameter.FormattingEnabled = true;
            cmb_SelectedParameter.ItemHeight = 14;
            cmb_SelectedParameter.Location = new System.Drawing.Point(3, 3);
            cmb_SelectedParameter.Name = "cmb_SelectedParameter";
            cmb_SelectedParameter.Size = new System.Drawing.Size(172, 20);
            cmb_SelectedParameter.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            cmb_SelectedParameter.TabIndex = 3;
            // 
            // StrategyOverviewParameter
            // 
            AutoScaleDimensions = new System.Drawing.SizeF(6.0f, 13.0f);
            AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            Controls.Add(TableLayoutPanel1);
            Name = "StrategyOverviewParameter";
            Size = new System.Drawing.Size(268, 31);
            TableLayoutPanel1.ResumeLayout(false);
            ResumeLayout(false);
        }
    }
}
