using DevComponents.DotNetBar;
using DevComponents.DotNetBar.Controls;
using DevComponents.DotNetBar.Layout;
using DevComponents.Editors;
using global::System;

namespace BrivoVik.WinFormsControls.SessionOverview.StrategyOverview
{
    public partial class StrategyOverviewAnnotationConfigControl
    {
        [global::System.Diagnostics.DebuggerNonUserCode()]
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

        private System.ComponentModel.IContainer components;

        // NOTE: The following procedure is required by the Windows Form Designer
        // It can be modified using the Windows Form Designer.  
        // Do not modify it using the code editor.
        [global::System.Diagnostics.DebuggerStepThrough()]
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(StrategyOverviewAnnotationConfigControl));
            this.cbxModeSelect = new DevComponents.DotNetBar.Controls.ComboBoxEx();
            this.ComboItemSingle = new DevComponents.Editors.ComboItem();
            this.ComboItemArea = new DevComponents.Editors.ComboItem();
            this.tbxLabel = new DevComponents.DotNetBar.Controls.TextBoxX();
            this.cbxColorPicker = new DevComponents.DotNetBar.ColorPickerButton();
            this.pbxRemove = new DevComponents.DotNetBar.ButtonX();
            this.tableLayoutPanel2 = new System.Windows.Forms.TableLayoutPanel();
            this.tsxEndTime = new TimeSelector();
            this.tsxStartTime = new TimeSelector();
            this.toolTip1 = new System.Windows.Forms.ToolTip(this.components);
            this.tableLayoutPanel2.SuspendLayout();
            this.SuspendLayout();
            // 
            // cbxModeSelect
            // 
            this.cbxModeSelect.DisplayMember = "Text";
            this.cbxModeSelect.Dock = System.Windows.Forms.DockStyle.Fill;
            this.cbxModeSelect.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed;
            this.cbxModeSelect.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbxModeSelect.ForeColor = System.Drawing.Color.Black;
            this.cbxModeSelect.FormattingEnabled = true;
            this.cbxModeSelect.ItemHeight = 14;
            this.cbxModeSelect.Items.AddRange(new object[] {
            this.ComboItemSingle,
            this.ComboItemArea
});
            this.cbxModeSelect.Location = new System.Drawing.Point(3, 3);
            this.cbxModeSelect.Name = "cbxModeSelect";
            this.cbxModeSelect.Size = new System.Drawing.Size(94, 20);
            this.cbxModeSelect.Style = eDotNetBarStyle.StyleManagerControlled;
            this.cbxModeSelect.TabIndex = 0;
            this.cbxModeSelect.SelectedIndexChanged += new System.EventHandler(this.cbxModeSelect_SelectedIndexChanged);
            // 
            // ComboItemSingle
            // 
            this.ComboItemSingle.Text = "Single";
            // 
            // ComboItemArea
            // 
            this.ComboItemArea.Text = "Area";
            // 
            // tbxLabel
            // 
            this.tbxLabel.BackColor = System.Drawing.Color.White;
            this.tbxLabel.Border.Class = "TextBoxBorder";
            this.tbxLabel.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.tbxLabel.DisabledBackColor = System.Drawing.Color.White;
            this.tbxLabel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tbxLabel.ForeColor = System.Drawing.Color.Black;
            this.tbxLabel.Location = new System.Drawing.Point(103, 3);
            this.tbxLabel.Name = "tbxLabel";
            this.tbxLabel.PreventEnterBeep = true;
            this.tbxLabel.Size = new System.Drawing.Size(107, 20);
            this.tbxLabel.TabIndex = 1;
            // 
            // cbxColorPicker
            // 
            this.cbxColorPicker.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.cbxColorPicker.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueWithBackground;
            this.cbxColorPicker.Dock = System.Windows.Forms.DockStyle.Fill;
            this.cbxColorPicker.Image = ((global::System.Drawing.Image)(resources.GetObject("cbxColorPicker.Image")));
            this.cbxColorPicker.Location = new System.Drawing.Point(442, 3);
            this.cbxColorPicker.Name = "cbxColorPicker";
            this.cbxColorPicker.SelectedColorImageRectangle = new System.Drawing.Rectangle(2, 2, 12, 12);
            this.cbxColorPicker.Size = new System.Drawing.Size(44, 22);
            this.cbxColorPicker.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.cbxColorPicker.TabIndex = 4;
            // 
            // pbxRemove
            // 
            this.pbxRemove.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.pbxRemove.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueWithBackground;
            this.pbxRemove.Dock = System.Windows.Forms.DockStyle.Fill;
            this.pbxRemove.Location = new System.Drawing.Point(492, 3);
            this.pbxRemove.Name = "pbxRemove";
            this.pbxRemove.Size = new System.Drawing.Size(26, 22);
            this.pbxRemove.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.pbxRemove.TabIndex = 5;
            this.pbxRemove.Text = "X";
            this.pbxRemove.Click += new System.EventHandler(this.btn_Remove_Click);
            // 
            // tableLayoutPanel2
            // 
            this.tableLayoutPanel2.ColumnCount = 6;
            this.tableLayoutPanel2.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 100.0f));
            this.tableLayoutPanel2.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.33333F));
            this.tableLayoutPanel2.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.33333F));
            this.tableLayoutPanel2.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.33333F));
            this.tableLayoutPanel2.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 50.0f));
            this.tableLayoutPanel2.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 30.0f));
            this.tableLayoutPanel2.Controls.Add(this.cbxModeSelect, 0, 0);
            this.tableLayoutPanel2.Controls.Add(this.pbxRemove, 5, 0);
            this.tableLayoutPanel2.Controls.Add(this.tbxLabel, 1, 0);
            this.tableLayoutPanel2.Controls.Add(this.cbxColorPicker, 4, 0);
            this.tableLayoutPanel2.Controls.Add(this.tsxEndTime, 3, 0);
            this.tableLayoutPanel2.Controls.Add(this.tsxStartTime, 2, 0);
            this.tableLayoutPanel2.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tableLayoutPanel2.Location = new System.Drawing.Point(0, 0);
            this.tableLayoutPanel2.Margin = new System.Windows.Forms.Padding(0);
            this.tableLayoutPanel2.Name = "tableLayoutPanel2";
            this.tableLayoutPanel2.RowCount = 1;
            this.tableLayoutPanel2.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0f));
            this.tableLayoutPanel2.Size = new System.Drawing.Size(521, 28);
            this.tableLayoutPanel2.TabIndex = 19;
            // 
            // tsxEndTime
            // 
            this.tsxEndTime.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tsxEndTime.Location = new System.Drawing.Point(329, 0);
            this.tsxEndTime.Margin = new System.Windows.Forms.Padding(3, 0, 3, 0);
            this.tsxEndTime.Name = "tsxEndTime";
            this.tsxEndTime.Seconds = 0;
            this.tsxEndTime.Size = new System.Drawing.Size(107, 28);
            this.tsxEndTime.TabIndex = 3;
            // 
            // tsxStartTime
            // 
            this.tsxStartTime.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tsxStartTime.Location = new System.Drawing.Point(216, 0);
            this.tsxStartTime.Margin = new System.Windows.Forms.Padding(3, 0, 3, 0);
            this.tsxStartTime.Name = "tsxStartTime";
            this.tsxStartTime.Seconds = 0;
            this.tsxStartTime.Size = new System.Drawing.Size(107, 28);
            this.tsxStartTime.TabIndex = 2;
            // 
            // StrategyOverviewAnnotationConfigControl
            // 
            this.Controls.Add(this.tableLayoutPanel2);
            this.Name = "StrategyOverviewAnnotationConfigControl";
            this.Size = new System.Drawing.Size(521, 28);
            this.tableLayoutPanel2.ResumeLayout(false);
            this.ResumeLayout(false);
        }

        internal ComboBoxEx cbxModeSelect;
        internal ComboItem ComboItemSingle;
        internal ComboItem ComboItemArea;
        internal System.Windows.Forms.TableLayoutPanel TableLayoutPanel1;
        internal ButtonX btn_Up;
        internal ButtonX btn_Down;
        internal ButtonX btn_Remove;
        internal ComboBoxEx cmb_SelectedParameter;
        internal TextBoxX tbxLabel;
    internal ColorPickerButton cbxColorPicker;
    internal ButtonX pbxRemove;
    private System.Windows.Forms.TableLayoutPanel tableLayoutPanel2;
    private System.Windows.Forms.ToolTip toolTip1;
    private TimeSelector tsxEndTime;
    private TimeSelector tsxStartTime;
  }
}
