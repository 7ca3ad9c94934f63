namespace BrivoVik.StrategySimulation.Parameters
{
    using System;
    using System.Linq;
    using System.Collections.Generic;
    using DevComponents.DotNetBar;
    using System.Windows.Forms;
    using System.Drawing;
    using BrivoVik.WinFormsControls;
    using BeldeVel.Core;
    using BeldeVel.StrategySimulation;

    public class AddTyreSpecSetConstraintForm : BaseHHForm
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

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.tbl_Tyres = new System.Windows.Forms.TableLayoutPanel();
            this.chk_RRReused = new DevComponents.DotNetBar.Controls.CheckBoxX();
            this.chk_RLReused = new DevComponents.DotNetBar.Controls.CheckBoxX();
            this.cmb_RLSpec = new DevComponents.DotNetBar.Controls.ComboBoxEx();
            this.labelX6 = new DevComponents.DotNetBar.LabelX();
            this.labelX5 = new DevComponents.DotNetBar.LabelX();
            this.cmb_FLSpec = new DevComponents.DotNetBar.Controls.ComboBoxEx();
            this.labelX2 = new DevComponents.DotNetBar.LabelX();
            this.labelX1 = new DevComponents.DotNetBar.LabelX();
            this.tbl_Buttons = new System.Windows.Forms.TableLayoutPanel();
            this.btn_Cancel = new DevComponents.DotNetBar.ButtonX();
            this.btn_OK = new DevComponents.DotNetBar.ButtonX();
            this.cmb_FRSpec = new DevComponents.DotNetBar.Controls.ComboBoxEx();
            this.chk_FLReused = new DevComponents.DotNetBar.Controls.CheckBoxX();
            this.chk_FRReused = new DevComponents.DotNetBar.Controls.CheckBoxX();
            this.cmb_RRSpec = new DevComponents.DotNetBar.Controls.ComboBoxEx();
            this.btn_AllAround = new DevComponents.DotNetBar.ButtonX();
            this.tbl_Tyres.SuspendLayout();
            this.tbl_Buttons.SuspendLayout();
            this.SuspendLayout();
            // 
            // tbl_Tyres
            // 
            this.tbl_Tyres.BackColor = System.Drawing.Color.Transparent;
            this.tbl_Tyres.ColumnCount = 4;
            this.tbl_Tyres.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 30F));
            this.tbl_Tyres.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 20F));
            this.tbl_Tyres.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 30F));
            this.tbl_Tyres.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 20F));
            this.tbl_Tyres.Controls.Add(this.chk_RRReused, 3, 4);
            this.tbl_Tyres.Controls.Add(this.chk_RLReused, 1, 4);
            this.tbl_Tyres.Controls.Add(this.cmb_RLSpec, 0, 4);
            this.tbl_Tyres.Controls.Add(this.labelX6, 2, 3);
            this.tbl_Tyres.Controls.Add(this.labelX5, 0, 3);
            this.tbl_Tyres.Controls.Add(this.cmb_FLSpec, 0, 1);
            this.tbl_Tyres.Controls.Add(this.labelX2, 2, 0);
            this.tbl_Tyres.Controls.Add(this.labelX1, 0, 0);
            this.tbl_Tyres.Controls.Add(this.tbl_Buttons, 0, 5);
            this.tbl_Tyres.Controls.Add(this.cmb_FRSpec, 2, 1);
            this.tbl_Tyres.Controls.Add(this.chk_FLReused, 1, 1);
            this.tbl_Tyres.Controls.Add(this.chk_FRReused, 3, 1);
            this.tbl_Tyres.Controls.Add(this.cmb_RRSpec, 2, 4);
            this.tbl_Tyres.Controls.Add(this.btn_AllAround, 0, 2);
            this.tbl_Tyres.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tbl_Tyres.Location = new System.Drawing.Point(0, 0);
            this.tbl_Tyres.Name = "tbl_Tyres";
            this.tbl_Tyres.RowCount = 6;
            this.tbl_Tyres.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F));
            this.tbl_Tyres.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.tbl_Tyres.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 35F));
            this.tbl_Tyres.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F));
            this.tbl_Tyres.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.tbl_Tyres.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 35F));
            this.tbl_Tyres.Size = new System.Drawing.Size(354, 184);
            this.tbl_Tyres.TabIndex = 1;
            // 
            // chk_RRReused
            // 
            // 
            // 
            // 
            this.chk_RRReused.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.chk_RRReused.Dock = System.Windows.Forms.DockStyle.Fill;
            this.chk_RRReused.Location = new System.Drawing.Point(285, 115);
            this.chk_RRReused.Name = "chk_RRReused";
            this.chk_RRReused.Size = new System.Drawing.Size(66, 31);
            this.chk_RRReused.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2007;
            this.chk_RRReused.TabIndex = 36;
            this.chk_RRReused.Text = "Reused";
            // 
            // chk_RLReused
            // 
            // 
            // 
            // 
            this.chk_RLReused.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.chk_RLReused.Dock = System.Windows.Forms.DockStyle.Fill;
            this.chk_RLReused.Location = new System.Drawing.Point(109, 115);
            this.chk_RLReused.Name = "chk_RLReused";
            this.chk_RLReused.Size = new System.Drawing.Size(64, 31);
            this.chk_RLReused.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2007;
            this.chk_RLReused.TabIndex = 35;
            this.chk_RLReused.Text = "Reused";
            // 
            // cmb_RLSpec
            // 
            this.cmb_RLSpec.Anchor = System.Windows.Forms.AnchorStyles.None;
            this.cmb_RLSpec.DisplayMember = "Text";
            this.cmb_RLSpec.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed;
            this.cmb_RLSpec.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmb_RLSpec.ForeColor = System.Drawing.Color.Black;
            this.cmb_RLSpec.FormattingEnabled = true;
            this.cmb_RLSpec.ItemHeight = 16;
            this.cmb_RLSpec.Location = new System.Drawing.Point(3, 119);
            this.cmb_RLSpec.Name = "cmb_RLSpec";
            this.cmb_RLSpec.Size = new System.Drawing.Size(100, 22);
            this.cmb_RLSpec.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2007;
            this.cmb_RLSpec.TabIndex = 33;
            // 
            // labelX6
            // 
            // 
            // 
            // 
            this.labelX6.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.tbl_Tyres.SetColumnSpan(this.labelX6, 2);
            this.labelX6.Dock = System.Windows.Forms.DockStyle.Fill;
            this.labelX6.Location = new System.Drawing.Point(179, 95);
            this.labelX6.Name = "labelX6";
            this.labelX6.Size = new System.Drawing.Size(172, 14);
            this.labelX6.TabIndex = 29;
            this.labelX6.Text = "RR";
            this.labelX6.TextAlignment = System.Drawing.StringAlignment.Center;
            // 
            // labelX5
            // 
            // 
            // 
            // 
            this.labelX5.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.tbl_Tyres.SetColumnSpan(this.labelX5, 2);
            this.labelX5.Dock = System.Windows.Forms.DockStyle.Fill;
            this.labelX5.Location = new System.Drawing.Point(3, 95);
            this.labelX5.Name = "labelX5";
            this.labelX5.Size = new System.Drawing.Size(170, 14);
            this.labelX5.TabIndex = 28;
            this.labelX5.Text = "RL";
            this.labelX5.TextAlignment = System.Drawing.StringAlignment.Center;
            // 
            // cmb_FLSpec
            // 
            this.cmb_FLSpec.Anchor = System.Windows.Forms.AnchorStyles.None;
            this.cmb_FLSpec.DisplayMember = "Text";
            this.cmb_FLSpec.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed;
            this.cmb_FLSpec.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmb_FLSpec.ForeColor = System.Drawing.Color.Black;
            this.cmb_FLSpec.FormattingEnabled = true;
            this.cmb_FLSpec.ItemHeight = 16;
            this.cmb_FLSpec.Location = new System.Drawing.Point(3, 27);
            this.cmb_FLSpec.Name = "cmb_FLSpec";
            this.cmb_FLSpec.Size = new System.Drawing.Size(100, 22);
            this.cmb_FLSpec.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2007;
            this.cmb_FLSpec.TabIndex = 23;
            // 
            // labelX2
            // 
            // 
            // 
            // 
            this.labelX2.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.tbl_Tyres.SetColumnSpan(this.labelX2, 2);
            this.labelX2.Dock = System.Windows.Forms.DockStyle.Fill;
            this.labelX2.Location = new System.Drawing.Point(179, 3);
            this.labelX2.Name = "labelX2";
            this.labelX2.Size = new System.Drawing.Size(172, 14);
            this.labelX2.TabIndex = 22;
            this.labelX2.Text = "FR";
            this.labelX2.TextAlignment = System.Drawing.StringAlignment.Center;
            // 
            // labelX1
            // 
            // 
            // 
            // 
            this.labelX1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.tbl_Tyres.SetColumnSpan(this.labelX1, 2);
            this.labelX1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.labelX1.Location = new System.Drawing.Point(3, 3);
            this.labelX1.Name = "labelX1";
            this.labelX1.Size = new System.Drawing.Size(170, 14);
            this.labelX1.TabIndex = 21;
            this.labelX1.Text = "FL";
            this.labelX1.TextAlignment = System.Drawing.StringAlignment.Center;
            // 
            // tbl_Buttons
            // 
            this.tbl_Buttons.BackColor = System.Drawing.Color.Transparent;
            this.tbl_Buttons.ColumnCount = 3;
            this.tbl_Tyres.SetColumnSpan(this.tbl_Buttons, 4);
            this.tbl_Buttons.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tbl_Buttons.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 80F));
            this.tbl_Buttons.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 80F));
            this.tbl_Buttons.Controls.Add(this.btn_Cancel, 2, 0);
            this.tbl_Buttons.Controls.Add(this.btn_OK, 1, 0);
            this.tbl_Buttons.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tbl_Buttons.Location = new System.Drawing.Point(3, 152);
            this.tbl_Buttons.Name = "tbl_Buttons";
            this.tbl_Buttons.RowCount = 1;
            this.tbl_Buttons.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30F));
            this.tbl_Buttons.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30F));
            this.tbl_Buttons.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30F));
            this.tbl_Buttons.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30F));
            this.tbl_Buttons.Size = new System.Drawing.Size(348, 29);
            this.tbl_Buttons.TabIndex = 14;
            // 
            // btn_Cancel
            // 
            this.btn_Cancel.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btn_Cancel.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btn_Cancel.ColorTable = DevComponents.DotNetBar.eButtonColor.Office2007WithBackground;
            this.btn_Cancel.Location = new System.Drawing.Point(275, 3);
            this.btn_Cancel.Name = "btn_Cancel";
            this.btn_Cancel.Size = new System.Drawing.Size(70, 23);
            this.btn_Cancel.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2007;
            this.btn_Cancel.TabIndex = 5;
            this.btn_Cancel.Text = "Cancel";
            this.btn_Cancel.Click += new System.EventHandler(this.btn_Cancel_Click);
            // 
            // btn_OK
            // 
            this.btn_OK.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btn_OK.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btn_OK.ColorTable = DevComponents.DotNetBar.eButtonColor.Office2007WithBackground;
            this.btn_OK.Location = new System.Drawing.Point(195, 3);
            this.btn_OK.Name = "btn_OK";
            this.btn_OK.Size = new System.Drawing.Size(70, 23);
            this.btn_OK.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2007;
            this.btn_OK.TabIndex = 4;
            this.btn_OK.Text = "OK";
            this.btn_OK.Click += new System.EventHandler(this.btn_OK_Click);
            // 
            // cmb_FRSpec
            // 
            this.cmb_FRSpec.Anchor = System.Windows.Forms.AnchorStyles.None;
            this.cmb_FRSpec.DisplayMember = "Text";
            this.cmb_FRSpec.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed;
            this.cmb_FRSpec.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmb_FRSpec.ForeColor = System.Drawing.Color.Black;
            this.cmb_FRSpec.FormattingEnabled = true;
            this.cmb_FRSpec.ItemHeight = 16;
            this.cmb_FRSpec.Location = new System.Drawing.Point(179, 27);
            this.cmb_FRSpec.Name = "cmb_FRSpec";
            this.cmb_FRSpec.Size = new System.Drawing.Size(100, 22);
            this.cmb_FRSpec.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2007;
            this.cmb_FRSpec.TabIndex = 31;
            // 
            // chk_FLReused
            // 
            // 
            // 
            // 
            this.chk_FLReused.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.chk_FLReused.Dock = System.Windows.Forms.DockStyle.Fill;
            this.chk_FLReused.Location = new System.Drawing.Point(109, 23);
            this.chk_FLReused.Name = "chk_FLReused";
            this.chk_FLReused.Size = new System.Drawing.Size(64, 31);
            this.chk_FLReused.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2007;
            this.chk_FLReused.TabIndex = 30;
            this.chk_FLReused.Text = "Reused";
            // 
            // chk_FRReused
            // 
            // 
            // 
            // 
            this.chk_FRReused.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.chk_FRReused.Dock = System.Windows.Forms.DockStyle.Fill;
            this.chk_FRReused.Location = new System.Drawing.Point(285, 23);
            this.chk_FRReused.Name = "chk_FRReused";
            this.chk_FRReused.Size = new System.Drawing.Size(66, 31);
            this.chk_FRReused.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2007;
            this.chk_FRReused.TabIndex = 32;
            this.chk_FRReused.Text = "Reused";
            // 
            // cmb_RRSpec
            // 
            this.cmb_RRSpec.Anchor = System.Windows.Forms.AnchorStyles.None;
            this.cmb_RRSpec.DisplayMember = "Text";
            this.cmb_RRSpec.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed;
            this.cmb_RRSpec.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmb_RRSpec.ForeColor = System.Drawing.Color.Black;
            this.cmb_RRSpec.FormattingEnabled = true;
            this.cmb_RRSpec.ItemHeight = 16;
            this.cmb_RRSpec.Location = new System.Drawing.Point(179, 119);
            this.cmb_RRSpec.Name = "cmb_RRSpec";
            this.cmb_RRSpec.Size = new System.Drawing.Size(100, 22);
            this.cmb_RRSpec.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2007;
            this.cmb_RRSpec.TabIndex = 34;
            // 
            // btn_AllAround
            // 
            this.btn_AllAround.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btn_AllAround.Anchor = System.Windows.Forms.AnchorStyles.None;
            this.btn_AllAround.ColorTable = DevComponents.DotNetBar.eButtonColor.Office2007WithBackground;
            this.tbl_Tyres.SetColumnSpan(this.btn_AllAround, 2);
            this.btn_AllAround.Location = new System.Drawing.Point(50, 63);
            this.btn_AllAround.Name = "btn_AllAround";
            this.btn_AllAround.Size = new System.Drawing.Size(75, 23);
            this.btn_AllAround.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2007;
            this.btn_AllAround.TabIndex = 37;
            this.btn_AllAround.Text = "All Around";
            this.btn_AllAround.Click += new System.EventHandler(this.btn_AllAround_Click);
            // 
            // AddTyreSpecSetConstraintForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(354, 184);
            this.Controls.Add(this.tbl_Tyres);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "AddTyreSpecSetConstraintForm";
            this.Text = "Add Combination";
            this.tbl_Tyres.ResumeLayout(false);
            this.tbl_Buttons.ResumeLayout(false);
            this.ResumeLayout(false);

        }
        #endregion

        private System.Windows.Forms.TableLayoutPanel tbl_Tyres;
        private System.Windows.Forms.TableLayoutPanel tbl_Buttons;
        private DevComponents.DotNetBar.ButtonX btn_Cancel;
        private DevComponents.DotNetBar.ButtonX btn_OK;
        private DevComponents.DotNetBar.LabelX labelX6;
        private DevComponents.DotNetBar.LabelX labelX5;
        private DevComponents.DotNetBar.Controls.ComboBoxEx cmb_FLSpec;
        private DevComponents.DotNetBar.LabelX labelX2;
        private DevComponents.DotNetBar.LabelX labelX1;
        private DevComponents.DotNetBar.Controls.CheckBoxX chk_FLReused;
        private DevComponents.DotNetBar.Controls.ComboBoxEx cmb_RRSpec;
        private DevComponents.DotNetBar.Controls.ComboBoxEx cmb_RLSpec;
        private DevComponents.DotNetBar.Controls.CheckBoxX chk_FRReused;
        private DevComponents.DotNetBar.Controls.ComboBoxEx cmb_FRSpec;
        private DevComponents.DotNetBar.Controls.CheckBoxX chk_RRReused;
        private DevComponents.DotNetBar.Controls.CheckBoxX chk_RLReused;
        private DevComponents.DotNetBar.ButtonX btn_AllAround;

        private IList<TyreSpecParameters> _tyreSpecs;

        public AddTyreSpecSetConstraintForm(IList<TyreSpecParameters> aTyreSpecs)
            : base()
        {
            InitializeComponent();
            DialogResult = DialogResult.Cancel;
            
            _tyreSpecs = aTyreSpecs;

            foreach (var tyreSpec in aTyreSpecs)
            {
                var item = new ComboBoxItem();
                item.Text = tyreSpec.Name;
                item.ItemAlignment = eItemAlignment.Far;
                cmb_FLSpec.Items.Add(item);
                cmb_FRSpec.Items.Add(item);
                cmb_RLSpec.Items.Add(item);
                cmb_RRSpec.Items.Add(item);
            }
            cmb_FLSpec.SelectedIndex = 0;
            cmb_FRSpec.SelectedIndex = 0;
            cmb_RLSpec.SelectedIndex = 0;
            cmb_RRSpec.SelectedIndex = 0;

        }

        public TyreSpecSetConstraint Constraint
        {
            get
            {
                var flTyreSpecId = _tyreSpecs.ElementAt(cmb_FLSpec.SelectedIndex).Id;
                var frTyreSpecId = _tyreSpecs.ElementAt(cmb_FRSpec.SelectedIndex).Id;
                var rlTyreSpecId = _tyreSpecs.ElementAt(cmb_RLSpec.SelectedIndex).Id;
                var rrTyreSpecId = _tyreSpecs.ElementAt(cmb_RRSpec.SelectedIndex).Id;

                return new TyreSpecSetConstraint(
                                    new TyreSpecSetConstraintItem(chk_FLReused.Checked, flTyreSpecId, _tyreSpecs.ElementAt(cmb_FLSpec.SelectedIndex).Name),
                                    new TyreSpecSetConstraintItem(chk_FRReused.Checked, frTyreSpecId, _tyreSpecs.ElementAt(cmb_FRSpec.SelectedIndex).Name),
                                    new TyreSpecSetConstraintItem(chk_RLReused.Checked, rlTyreSpecId, _tyreSpecs.ElementAt(cmb_RLSpec.SelectedIndex).Name),
                                    new TyreSpecSetConstraintItem(chk_RRReused.Checked, rrTyreSpecId, _tyreSpecs.ElementAt(cmb_RRSpec.SelectedIndex).Name));
            }
        }

        private void btn_OK_Click(object sender, EventArgs e)
        {
            DialogResult = DialogResult.OK;
            this.Close();
        }

        private void btn_Cancel_Click(object sender, EventArgs e)
        {
            this.Close();
        }

        private void btn_AllAround_Click(object sender, EventArgs e)
        {
            cmb_RLSpec.SelectedIndex = cmb_RRSpec.SelectedIndex = cmb_FRSpec.SelectedIndex = cmb_FLSpec.SelectedIndex;
            chk_RLReused.Checked = chk_RRReused.Checked = chk_FRReused.Checked = chk_FLReused.Checked;
        }
    }
}
