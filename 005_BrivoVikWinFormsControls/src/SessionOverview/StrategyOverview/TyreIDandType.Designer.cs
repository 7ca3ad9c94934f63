using System.Diagnostics;

namespace BrivoVik.WinFormsControls.SessionOverview.StrategyOverview
{
    public partial class TyreIDandType
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        [DebuggerNonUserCode()]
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

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        [DebuggerStepThrough()]
        private void InitializeComponent()
        {
            this.TableLayoutPanel2 = new System.Windows.Forms.TableLayoutPanel();
            this.chb_IsTyreNew = new DevComponents.DotNetBar.Controls.CheckBoxX();
            this.BorderGroupBox6 = new BeldeVel.Core.WinForms.Controls.BorderGroupBox();
            this.tb_TyreType = new DevComponents.DotNetBar.Controls.TextBoxX();
            this.BorderGroupBox5 = new BeldeVel.Core.WinForms.Controls.BorderGroupBox();
            this.tb_TyreID = new DevComponents.DotNetBar.Controls.TextBoxX();
            this.TableLayoutPanel2.SuspendLayout();
            this.BorderGroupBox6.SuspendLayout();
            this.BorderGroupBox5.SuspendLayout();
            this.SuspendLayout();
            //TableLayoutPanel2
            this.TableLayoutPanel2.BackColor = System.Drawing.Color.Transparent;
            this.TableLayoutPanel2.ColumnCount = 2;
            this.TableLayoutPanel2.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 65F));
            this.TableLayoutPanel2.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 35F));
            this.TableLayoutPanel2.Controls.Add(this.BorderGroupBox6, 1, 0);
            this.TableLayoutPanel2.Controls.Add(this.BorderGroupBox5, 0, 0);
            this.TableLayoutPanel2.Controls.Add(this.chb_IsTyreNew, 0, 1);
            this.TableLayoutPanel2.Dock = System.Windows.Forms.DockStyle.Fill;
            this.TableLayoutPanel2.Location = new System.Drawing.Point(0, 0);
            this.TableLayoutPanel2.Name = "TableLayoutPanel2";
            this.TableLayoutPanel2.RowCount = 2;
            this.TableLayoutPanel2.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0f));
            this.TableLayoutPanel2.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 25.0f));
            this.TableLayoutPanel2.Size = new System.Drawing.Size(475, 83);
            this.TableLayoutPanel2.TabIndex = 1;
            //chb_IsTyreNew
            this.chb_IsTyreNew.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.chb_IsTyreNew.Dock = System.Windows.Forms.DockStyle.Fill;
            this.chb_IsTyreNew.Location = new System.Drawing.Point(8, 61);
            this.chb_IsTyreNew.Margin = new System.Windows.Forms.Padding(8, 3, 3, 3);
            this.chb_IsTyreNew.Name = "chb_IsTyreNew";
            this.chb_IsTyreNew.Size = new System.Drawing.Size(297, 19);
            this.chb_IsTyreNew.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.chb_IsTyreNew.TabIndex = 2;
            this.chb_IsTyreNew.Text = "New Tyre";
            //BorderGroupBox6
            this.BorderGroupBox6.BorderColour = System.Drawing.Color.Transparent;
            this.BorderGroupBox6.Controls.Add(this.tb_TyreType);
            this.BorderGroupBox6.Dock = System.Windows.Forms.DockStyle.Fill;
            this.BorderGroupBox6.Location = new System.Drawing.Point(311, 3);
            this.BorderGroupBox6.Name = "BorderGroupBox6";
            this.BorderGroupBox6.Size = new System.Drawing.Size(161, 52);
            this.BorderGroupBox6.TabIndex = 1;
            this.BorderGroupBox6.TabStop = false;
            this.BorderGroupBox6.Text = "Tyre Type";
            //tb_TyreType
            this.tb_TyreType.BackColor = System.Drawing.Color.White;
            this.tb_TyreType.Border.Class = "TextBoxBorder";
            this.tb_TyreType.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.tb_TyreType.DisabledBackColor = System.Drawing.Color.White;
            this.tb_TyreType.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tb_TyreType.ForeColor = System.Drawing.Color.Black;
            this.tb_TyreType.Location = new System.Drawing.Point(3, 16);
            this.tb_TyreType.Name = "tb_TyreType";
            this.tb_TyreType.PreventEnterBeep = true;
            this.tb_TyreType.Size = new System.Drawing.Size(155, 20);
            this.tb_TyreType.TabIndex = 1;
            //BorderGroupBox5
            this.BorderGroupBox5.BorderColour = System.Drawing.Color.Transparent;
            this.BorderGroupBox5.Controls.Add(this.tb_TyreID);
            this.BorderGroupBox5.Dock = System.Windows.Forms.DockStyle.Fill;
            this.BorderGroupBox5.Location = new System.Drawing.Point(3, 3);
            this.BorderGroupBox5.Name = "BorderGroupBox5";
            this.BorderGroupBox5.Size = new System.Drawing.Size(302, 52);
            this.BorderGroupBox5.TabIndex = 0;
            this.BorderGroupBox5.TabStop = false;
            this.BorderGroupBox5.Text = "Tyre ID";
            //tb_TyreID
            this.tb_TyreID.BackColor = System.Drawing.Color.White;
            this.tb_TyreID.Border.Class = "TextBoxBorder";
            this.tb_TyreID.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.tb_TyreID.DisabledBackColor = System.Drawing.Color.White;
            this.tb_TyreID.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tb_TyreID.ForeColor = System.Drawing.Color.Black;
            this.tb_TyreID.Location = new System.Drawing.Point(3, 16);
            this.tb_TyreID.Name = "tb_TyreID";
            this.tb_TyreID.PreventEnterBeep = true;
            this.tb_TyreID.Size = new System.Drawing.Size(296, 20);
            this.tb_TyreID.TabIndex = 0;
            //TyreIDandType
            this.AutoScaleDimensions = new System.Drawing.SizeF(6.0f, 13.0f);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.White;
            this.Controls.Add(this.TableLayoutPanel2);
            this.Name = "TyreIDandType";
            this.Size = new System.Drawing.Size(475, 83);
            this.TableLayoutPanel2.ResumeLayout(false);
            this.BorderGroupBox6.ResumeLayout(false);
            this.BorderGroupBox5.ResumeLayout(false);
            this.ResumeLayout(false);
        }

        internal System.Windows.Forms.TableLayoutPanel TableLayoutPanel2;
        internal BeldeVel.Core.WinForms.Controls.BorderGroupBox BorderGroupBox6;
        internal DevComponents.DotNetBar.Controls.TextBoxX tb_TyreType;
        internal BeldeVel.Core.WinForms.Controls.BorderGroupBox BorderGroupBox5;
        internal DevComponents.DotNetBar.Controls.TextBoxX tb_TyreID;
        internal DevComponents.DotNetBar.Controls.CheckBoxX chb_IsTyreNew;
    }

}
