namespace BrivoVik.StrategySimulation.Planner
{
    partial class StrategyPlannerStintOptionsForm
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
            this.chb_TyresChanged = new DevComponents.DotNetBar.Controls.CheckBoxX();
            this.btn_OK = new DevComponents.DotNetBar.ButtonX();
            this.btn_Cancel = new DevComponents.DotNetBar.ButtonX();
            this.labelX1 = new DevComponents.DotNetBar.LabelX();
            this.tb_StintLength = new DevComponents.DotNetBar.Controls.TextBoxX();
            this.chb_TimedRefueling = new DevComponents.DotNetBar.Controls.CheckBoxX();
            this.tbl_Buttons = new System.Windows.Forms.TableLayoutPanel();
            this.lbl_EngineMap = new DevComponents.DotNetBar.LabelX();
            this.lbl_Driver = new DevComponents.DotNetBar.LabelX();
            this.cmb_EngineMap = new DevComponents.DotNetBar.Controls.ComboBoxEx();
            this.cmb_Driver = new DevComponents.DotNetBar.Controls.ComboBoxEx();
            this.tbl_Layout = new System.Windows.Forms.TableLayoutPanel();
            this.cb_maximize = new DevComponents.DotNetBar.Controls.CheckBoxX();
            this.tb_ManualStopTime = new DevComponents.DotNetBar.Controls.TextBoxX();
            this.chb_ManualStopTimeEnabled = new DevComponents.DotNetBar.Controls.CheckBoxX();
            this.tbl_Tyres = new System.Windows.Forms.TableLayoutPanel();
            this.cmb_ConditionRR = new DevComponents.DotNetBar.Controls.ComboBoxEx();
            this.cmb_ConditionRL = new DevComponents.DotNetBar.Controls.ComboBoxEx();
            this.cmb_ConditionFR = new DevComponents.DotNetBar.Controls.ComboBoxEx();
            this.cmb_ConditionFL = new DevComponents.DotNetBar.Controls.ComboBoxEx();
            this.cmb_SpecificationFR = new DevComponents.DotNetBar.Controls.ComboBoxEx();
            this.cmb_SpecificationFL = new DevComponents.DotNetBar.Controls.ComboBoxEx();
            this.cmb_SpecificationRL = new DevComponents.DotNetBar.Controls.ComboBoxEx();
            this.cmb_SpecificationRR = new DevComponents.DotNetBar.Controls.ComboBoxEx();
            this.tbl_Buttons.SuspendLayout();
            this.tbl_Layout.SuspendLayout();
            this.tbl_Tyres.SuspendLayout();
            this.SuspendLayout();
            // 
            // chb_TyresChanged
            // 
            this.chb_TyresChanged.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)));
            this.chb_TyresChanged.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.chb_TyresChanged.Location = new System.Drawing.Point(154, 113);
            this.chb_TyresChanged.Name = "chb_TyresChanged";
            this.chb_TyresChanged.Size = new System.Drawing.Size(88, 24);
            this.chb_TyresChanged.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2007;
            this.chb_TyresChanged.TabIndex = 0;
            this.chb_TyresChanged.Text = "Change Tyres";
            // 
            // btn_OK
            // 
            this.btn_OK.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btn_OK.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btn_OK.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.btn_OK.Location = new System.Drawing.Point(106, 3);
            this.btn_OK.Name = "btn_OK";
            this.btn_OK.Size = new System.Drawing.Size(70, 23);
            this.btn_OK.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2007;
            this.btn_OK.TabIndex = 4;
            this.btn_OK.Text = "OK";
            this.btn_OK.Click += new System.EventHandler(this.btn_OK_Click);
            // 
            // btn_Cancel
            // 
            this.btn_Cancel.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btn_Cancel.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btn_Cancel.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.btn_Cancel.Location = new System.Drawing.Point(186, 3);
            this.btn_Cancel.Name = "btn_Cancel";
            this.btn_Cancel.Size = new System.Drawing.Size(70, 23);
            this.btn_Cancel.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2007;
            this.btn_Cancel.TabIndex = 5;
            this.btn_Cancel.Text = "Cancel";
            this.btn_Cancel.Click += new System.EventHandler(this.btn_Cancel_Click);
            // 
            // labelX1
            // 
            this.labelX1.Anchor = System.Windows.Forms.AnchorStyles.Right;
            this.labelX1.AutoSize = true;
            this.labelX1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.labelX1.Location = new System.Drawing.Point(102, 26);
            this.labelX1.Name = "labelX1";
            this.labelX1.Size = new System.Drawing.Size(27, 17);
            this.labelX1.TabIndex = 10;
            this.labelX1.Text = "Laps:";
            // 
            // tb_StintLength
            // 
            this.tb_StintLength.Anchor = System.Windows.Forms.AnchorStyles.Left;
            this.tb_StintLength.BackColor = System.Drawing.Color.White;
            this.tb_StintLength.Border.Class = "TextBoxBorder";
            this.tb_StintLength.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.tb_StintLength.DisabledBackColor = System.Drawing.Color.White;
            this.tb_StintLength.ForeColor = System.Drawing.Color.Black;
            this.tb_StintLength.Location = new System.Drawing.Point(135, 24);
            this.tb_StintLength.Name = "tb_StintLength";
            this.tb_StintLength.PreventEnterBeep = true;
            this.tb_StintLength.Size = new System.Drawing.Size(65, 22);
            this.tb_StintLength.TabIndex = 11;
            this.tb_StintLength.TextAlign = System.Windows.Forms.HorizontalAlignment.Center;
            // 
            // chb_TimedRefueling
            // 
            this.chb_TimedRefueling.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)));
            this.chb_TimedRefueling.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.chb_TimedRefueling.Location = new System.Drawing.Point(16, 113);
            this.chb_TimedRefueling.Name = "chb_TimedRefueling";
            this.chb_TimedRefueling.Size = new System.Drawing.Size(99, 24);
            this.chb_TimedRefueling.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2007;
            this.chb_TimedRefueling.TabIndex = 12;
            this.chb_TimedRefueling.Text = "Timed Refueling";
            // 
            // tbl_Buttons
            // 
            this.tbl_Buttons.ColumnCount = 3;
            this.tbl_Layout.SetColumnSpan(this.tbl_Buttons, 2);
            this.tbl_Buttons.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tbl_Buttons.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 80F));
            this.tbl_Buttons.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 80F));
            this.tbl_Buttons.Controls.Add(this.btn_Cancel, 2, 0);
            this.tbl_Buttons.Controls.Add(this.btn_OK, 1, 0);
            this.tbl_Buttons.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tbl_Buttons.Location = new System.Drawing.Point(3, 296);
            this.tbl_Buttons.Name = "tbl_Buttons";
            this.tbl_Buttons.RowCount = 1;
            this.tbl_Buttons.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 29F));
            this.tbl_Buttons.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 29F));
            this.tbl_Buttons.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 29F));
            this.tbl_Buttons.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 29F));
            this.tbl_Buttons.Size = new System.Drawing.Size(259, 29);
            this.tbl_Buttons.TabIndex = 13;
            // 
            // lbl_EngineMap
            // 
            this.lbl_EngineMap.Anchor = System.Windows.Forms.AnchorStyles.Right;
            this.lbl_EngineMap.AutoSize = true;
            this.lbl_EngineMap.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.lbl_EngineMap.Location = new System.Drawing.Point(66, 56);
            this.lbl_EngineMap.Name = "lbl_EngineMap";
            this.lbl_EngineMap.Size = new System.Drawing.Size(63, 17);
            this.lbl_EngineMap.TabIndex = 12;
            this.lbl_EngineMap.Text = "Engine Map:";
            // 
            // lbl_Driver
            // 
            this.lbl_Driver.Anchor = System.Windows.Forms.AnchorStyles.Right;
            this.lbl_Driver.AutoSize = true;
            this.lbl_Driver.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.lbl_Driver.Location = new System.Drawing.Point(95, 86);
            this.lbl_Driver.Name = "lbl_Driver";
            this.lbl_Driver.Size = new System.Drawing.Size(34, 17);
            this.lbl_Driver.TabIndex = 12;
            this.lbl_Driver.Text = "Driver:";
            // 
            // cmb_EngineMap
            // 
            this.cmb_EngineMap.Anchor = System.Windows.Forms.AnchorStyles.Left;
            this.cmb_EngineMap.DisplayMember = "Text";
            this.cmb_EngineMap.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed;
            this.cmb_EngineMap.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmb_EngineMap.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.cmb_EngineMap.ForeColor = System.Drawing.Color.Black;
            this.cmb_EngineMap.FormattingEnabled = true;
            this.cmb_EngineMap.ItemHeight = 16;
            this.cmb_EngineMap.Location = new System.Drawing.Point(135, 54);
            this.cmb_EngineMap.Name = "cmb_EngineMap";
            this.cmb_EngineMap.Size = new System.Drawing.Size(65, 22);
            this.cmb_EngineMap.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2007;
            this.cmb_EngineMap.TabIndex = 13;
            // 
            // cmb_Driver
            // 
            this.cmb_Driver.Anchor = System.Windows.Forms.AnchorStyles.Left;
            this.cmb_Driver.DisplayMember = "Text";
            this.cmb_Driver.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed;
            this.cmb_Driver.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmb_Driver.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.cmb_Driver.ForeColor = System.Drawing.Color.Black;
            this.cmb_Driver.FormattingEnabled = true;
            this.cmb_Driver.ItemHeight = 16;
            this.cmb_Driver.Location = new System.Drawing.Point(135, 84);
            this.cmb_Driver.Name = "cmb_Driver";
            this.cmb_Driver.Size = new System.Drawing.Size(127, 22);
            this.cmb_Driver.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2007;
            this.cmb_Driver.TabIndex = 13;
            // 
            // tbl_Layout
            // 
            this.tbl_Layout.BackColor = System.Drawing.Color.Transparent;
            this.tbl_Layout.ColumnCount = 2;
            this.tbl_Layout.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.tbl_Layout.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.tbl_Layout.Controls.Add(this.cb_maximize, 0, 0);
            this.tbl_Layout.Controls.Add(this.tb_ManualStopTime, 1, 6);
            this.tbl_Layout.Controls.Add(this.chb_ManualStopTimeEnabled, 0, 6);
            this.tbl_Layout.Controls.Add(this.tbl_Tyres, 0, 5);
            this.tbl_Layout.Controls.Add(this.lbl_EngineMap, 0, 2);
            this.tbl_Layout.Controls.Add(this.lbl_Driver, 0, 3);
            this.tbl_Layout.Controls.Add(this.tbl_Buttons, 0, 7);
            this.tbl_Layout.Controls.Add(this.chb_TimedRefueling, 0, 4);
            this.tbl_Layout.Controls.Add(this.cmb_EngineMap, 1, 2);
            this.tbl_Layout.Controls.Add(this.cmb_Driver, 1, 3);
            this.tbl_Layout.Controls.Add(this.chb_TyresChanged, 1, 4);
            this.tbl_Layout.Controls.Add(this.tb_StintLength, 1, 1);
            this.tbl_Layout.Controls.Add(this.labelX1, 0, 1);
            this.tbl_Layout.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tbl_Layout.Location = new System.Drawing.Point(0, 0);
            this.tbl_Layout.Name = "tbl_Layout";
            this.tbl_Layout.RowCount = 7;
            this.tbl_Layout.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F));
            this.tbl_Layout.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30F));
            this.tbl_Layout.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30F));
            this.tbl_Layout.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30F));
            this.tbl_Layout.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30F));
            this.tbl_Layout.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tbl_Layout.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30F));
            this.tbl_Layout.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 35F));
            this.tbl_Layout.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F));
            this.tbl_Layout.Size = new System.Drawing.Size(265, 328);
            this.tbl_Layout.TabIndex = 14;
            // 
            // cb_maximize
            // 
            this.cb_maximize.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)));
            this.cb_maximize.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.tbl_Layout.SetColumnSpan(this.cb_maximize, 2);
            this.cb_maximize.Location = new System.Drawing.Point(83, 3);
            this.cb_maximize.Name = "cb_maximize";
            this.cb_maximize.Size = new System.Drawing.Size(99, 14);
            this.cb_maximize.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2007;
            this.cb_maximize.TabIndex = 16;
            this.cb_maximize.Text = "Maximize";
            // 
            // tb_ManualStopTime
            // 
            this.tb_ManualStopTime.Anchor = System.Windows.Forms.AnchorStyles.Left;
            this.tb_ManualStopTime.BackColor = System.Drawing.Color.White;
            this.tb_ManualStopTime.Border.Class = "TextBoxBorder";
            this.tb_ManualStopTime.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.tb_ManualStopTime.DisabledBackColor = System.Drawing.Color.White;
            this.tb_ManualStopTime.ForeColor = System.Drawing.Color.Black;
            this.tb_ManualStopTime.Location = new System.Drawing.Point(135, 267);
            this.tb_ManualStopTime.Name = "tb_ManualStopTime";
            this.tb_ManualStopTime.PreventEnterBeep = true;
            this.tb_ManualStopTime.Size = new System.Drawing.Size(65, 22);
            this.tb_ManualStopTime.TabIndex = 15;
            this.tb_ManualStopTime.TextAlign = System.Windows.Forms.HorizontalAlignment.Center;
            this.tb_ManualStopTime.TextChanged += new System.EventHandler(this.tb_ManualStopTime_TextChanged);
            // 
            // chb_ManualStopTimeEnabled
            // 
            this.chb_ManualStopTimeEnabled.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) | System.Windows.Forms.AnchorStyles.Right)));
            this.chb_ManualStopTimeEnabled.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.chb_ManualStopTimeEnabled.Location = new System.Drawing.Point(3, 266);
            this.chb_ManualStopTimeEnabled.Name = "chb_ManualStopTimeEnabled";
            this.chb_ManualStopTimeEnabled.Size = new System.Drawing.Size(126, 24);
            this.chb_ManualStopTimeEnabled.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2007;
            this.chb_ManualStopTimeEnabled.TabIndex = 14;
            this.chb_ManualStopTimeEnabled.Text = "Manual Stop Time [s]:";
            // 
            // tbl_Tyres
            // 
            this.tbl_Tyres.ColumnCount = 2;
            this.tbl_Layout.SetColumnSpan(this.tbl_Tyres, 2);
            this.tbl_Tyres.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.tbl_Tyres.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.tbl_Tyres.Controls.Add(this.cmb_ConditionRR, 1, 3);
            this.tbl_Tyres.Controls.Add(this.cmb_ConditionRL, 0, 3);
            this.tbl_Tyres.Controls.Add(this.cmb_ConditionFR, 1, 0);
            this.tbl_Tyres.Controls.Add(this.cmb_ConditionFL, 0, 0);
            this.tbl_Tyres.Controls.Add(this.cmb_SpecificationFR, 1, 1);
            this.tbl_Tyres.Controls.Add(this.cmb_SpecificationFL, 0, 1);
            this.tbl_Tyres.Controls.Add(this.cmb_SpecificationRL, 0, 4);
            this.tbl_Tyres.Controls.Add(this.cmb_SpecificationRR, 1, 4);
            this.tbl_Tyres.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tbl_Tyres.Location = new System.Drawing.Point(0, 140);
            this.tbl_Tyres.Margin = new System.Windows.Forms.Padding(0);
            this.tbl_Tyres.Name = "tbl_Tyres";
            this.tbl_Tyres.RowCount = 5;
            this.tbl_Tyres.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30F));
            this.tbl_Tyres.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30F));
            this.tbl_Tyres.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tbl_Tyres.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30F));
            this.tbl_Tyres.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30F));
            this.tbl_Tyres.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F));
            this.tbl_Tyres.Size = new System.Drawing.Size(265, 123);
            this.tbl_Tyres.TabIndex = 9;
            // 
            // cmb_ConditionRR
            // 
            this.cmb_ConditionRR.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)));
            this.cmb_ConditionRR.DisplayMember = "Text";
            this.cmb_ConditionRR.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed;
            this.cmb_ConditionRR.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmb_ConditionRR.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.cmb_ConditionRR.ForeColor = System.Drawing.Color.Black;
            this.cmb_ConditionRR.FormattingEnabled = true;
            this.cmb_ConditionRR.ItemHeight = 16;
            this.cmb_ConditionRR.Location = new System.Drawing.Point(162, 66);
            this.cmb_ConditionRR.Name = "cmb_ConditionRR";
            this.cmb_ConditionRR.Size = new System.Drawing.Size(72, 22);
            this.cmb_ConditionRR.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2007;
            this.cmb_ConditionRR.TabIndex = 18;
            // 
            // cmb_ConditionRL
            // 
            this.cmb_ConditionRL.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)));
            this.cmb_ConditionRL.DisplayMember = "Text";
            this.cmb_ConditionRL.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed;
            this.cmb_ConditionRL.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmb_ConditionRL.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.cmb_ConditionRL.ForeColor = System.Drawing.Color.Black;
            this.cmb_ConditionRL.FormattingEnabled = true;
            this.cmb_ConditionRL.ItemHeight = 16;
            this.cmb_ConditionRL.Location = new System.Drawing.Point(30, 66);
            this.cmb_ConditionRL.Name = "cmb_ConditionRL";
            this.cmb_ConditionRL.Size = new System.Drawing.Size(72, 22);
            this.cmb_ConditionRL.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2007;
            this.cmb_ConditionRL.TabIndex = 17;
            // 
            // cmb_ConditionFR
            // 
            this.cmb_ConditionFR.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)));
            this.cmb_ConditionFR.DisplayMember = "Text";
            this.cmb_ConditionFR.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed;
            this.cmb_ConditionFR.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmb_ConditionFR.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.cmb_ConditionFR.ForeColor = System.Drawing.Color.Black;
            this.cmb_ConditionFR.FormattingEnabled = true;
            this.cmb_ConditionFR.ItemHeight = 16;
            this.cmb_ConditionFR.Location = new System.Drawing.Point(162, 3);
            this.cmb_ConditionFR.Name = "cmb_ConditionFR";
            this.cmb_ConditionFR.Size = new System.Drawing.Size(72, 22);
            this.cmb_ConditionFR.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2007;
            this.cmb_ConditionFR.TabIndex = 16;
            // 
            // cmb_ConditionFL
            // 
            this.cmb_ConditionFL.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)));
            this.cmb_ConditionFL.DisplayMember = "Text";
            this.cmb_ConditionFL.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed;
            this.cmb_ConditionFL.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmb_ConditionFL.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.cmb_ConditionFL.ForeColor = System.Drawing.Color.Black;
            this.cmb_ConditionFL.FormattingEnabled = true;
            this.cmb_ConditionFL.ItemHeight = 16;
            this.cmb_ConditionFL.Location = new System.Drawing.Point(30, 3);
            this.cmb_ConditionFL.Name = "cmb_ConditionFL";
            this.cmb_ConditionFL.Size = new System.Drawing.Size(72, 22);
            this.cmb_ConditionFL.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2007;
            this.cmb_ConditionFL.TabIndex = 15;
            // 
            // cmb_SpecificationFR
            // 
            this.cmb_SpecificationFR.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)));
            this.cmb_SpecificationFR.DisplayMember = "Text";
            this.cmb_SpecificationFR.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed;
            this.cmb_SpecificationFR.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmb_SpecificationFR.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.cmb_SpecificationFR.ForeColor = System.Drawing.Color.Black;
            this.cmb_SpecificationFR.FormattingEnabled = true;
            this.cmb_SpecificationFR.ItemHeight = 16;
            this.cmb_SpecificationFR.Location = new System.Drawing.Point(162, 33);
            this.cmb_SpecificationFR.Name = "cmb_SpecificationFR";
            this.cmb_SpecificationFR.Size = new System.Drawing.Size(72, 22);
            this.cmb_SpecificationFR.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2007;
            this.cmb_SpecificationFR.TabIndex = 10;
            // 
            // cmb_SpecificationFL
            // 
            this.cmb_SpecificationFL.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)));
            this.cmb_SpecificationFL.DisplayMember = "Text";
            this.cmb_SpecificationFL.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed;
            this.cmb_SpecificationFL.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmb_SpecificationFL.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.cmb_SpecificationFL.ForeColor = System.Drawing.Color.Black;
            this.cmb_SpecificationFL.FormattingEnabled = true;
            this.cmb_SpecificationFL.ItemHeight = 16;
            this.cmb_SpecificationFL.Location = new System.Drawing.Point(30, 33);
            this.cmb_SpecificationFL.Name = "cmb_SpecificationFL";
            this.cmb_SpecificationFL.Size = new System.Drawing.Size(72, 22);
            this.cmb_SpecificationFL.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2007;
            this.cmb_SpecificationFL.TabIndex = 8;
            // 
            // cmb_SpecificationRL
            // 
            this.cmb_SpecificationRL.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)));
            this.cmb_SpecificationRL.DisplayMember = "Text";
            this.cmb_SpecificationRL.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed;
            this.cmb_SpecificationRL.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmb_SpecificationRL.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.cmb_SpecificationRL.ForeColor = System.Drawing.Color.Black;
            this.cmb_SpecificationRL.FormattingEnabled = true;
            this.cmb_SpecificationRL.ItemHeight = 16;
            this.cmb_SpecificationRL.Location = new System.Drawing.Point(30, 96);
            this.cmb_SpecificationRL.Name = "cmb_SpecificationRL";
            this.cmb_SpecificationRL.Size = new System.Drawing.Size(72, 22);
            this.cmb_SpecificationRL.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2007;
            this.cmb_SpecificationRL.TabIndex = 12;
            // 
            // cmb_SpecificationRR
            // 
            this.cmb_SpecificationRR.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)));
            this.cmb_SpecificationRR.DisplayMember = "Text";
            this.cmb_SpecificationRR.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed;
            this.cmb_SpecificationRR.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmb_SpecificationRR.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.cmb_SpecificationRR.ForeColor = System.Drawing.Color.Black;
            this.cmb_SpecificationRR.FormattingEnabled = true;
            this.cmb_SpecificationRR.ItemHeight = 16;
            this.cmb_SpecificationRR.Location = new System.Drawing.Point(162, 96);
            this.cmb_SpecificationRR.Name = "cmb_SpecificationRR";
            this.cmb_SpecificationRR.Size = new System.Drawing.Size(72, 22);
            this.cmb_SpecificationRR.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2007;
            this.cmb_SpecificationRR.TabIndex = 14;
            // 
            // StrategyPlannerStintOptionsForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(265, 328);
            this.Controls.Add(this.tbl_Layout);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "StrategyPlannerStintOptionsForm";
            this.Text = "Options";
            this.tbl_Buttons.ResumeLayout(false);
            this.tbl_Layout.ResumeLayout(false);
            this.tbl_Layout.PerformLayout();
            this.tbl_Tyres.ResumeLayout(false);
            this.ResumeLayout(false);

        }

        #endregion
        private DevComponents.DotNetBar.Controls.CheckBoxX chb_TyresChanged;
        private DevComponents.DotNetBar.ButtonX btn_OK;
        private DevComponents.DotNetBar.ButtonX btn_Cancel;
        private DevComponents.DotNetBar.LabelX labelX1;
        private DevComponents.DotNetBar.Controls.TextBoxX tb_StintLength;
        private DevComponents.DotNetBar.Controls.CheckBoxX chb_TimedRefueling;
        private System.Windows.Forms.TableLayoutPanel tbl_Buttons;
        private DevComponents.DotNetBar.LabelX lbl_EngineMap;
        private DevComponents.DotNetBar.LabelX lbl_Driver;
        private DevComponents.DotNetBar.Controls.ComboBoxEx cmb_Driver;
        private DevComponents.DotNetBar.Controls.ComboBoxEx cmb_EngineMap;
        private System.Windows.Forms.TableLayoutPanel tbl_Layout;
        private DevComponents.DotNetBar.Controls.ComboBoxEx cmb_SpecificationFL;
        private System.Windows.Forms.TableLayoutPanel tbl_Tyres;
        private DevComponents.DotNetBar.Controls.ComboBoxEx cmb_SpecificationFR;
        private DevComponents.DotNetBar.Controls.ComboBoxEx cmb_SpecificationRL;
        private DevComponents.DotNetBar.Controls.ComboBoxEx cmb_SpecificationRR;
        private DevComponents.DotNetBar.Controls.TextBoxX tb_ManualStopTime;
        private DevComponents.DotNetBar.Controls.CheckBoxX chb_ManualStopTimeEnabled;
        private DevComponents.DotNetBar.Controls.CheckBoxX cb_maximize;
        private DevComponents.DotNetBar.Controls.ComboBoxEx cmb_ConditionRR;
        private DevComponents.DotNetBar.Controls.ComboBoxEx cmb_ConditionRL;
        private DevComponents.DotNetBar.Controls.ComboBoxEx cmb_ConditionFR;
        private DevComponents.DotNetBar.Controls.ComboBoxEx cmb_ConditionFL;
    }
}
