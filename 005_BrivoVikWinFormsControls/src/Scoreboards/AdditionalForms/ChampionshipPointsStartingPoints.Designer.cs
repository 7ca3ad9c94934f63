using DevComponents.DotNetBar;
using BeldeVel.Core.WinForms.Helpers;
using BrivoVik.WinFormsControls.Scoreboards.ScoreboardDataContainers;
using BrivoVik.WinFormsControls.Scoreboards.ScoreboardDataContainers.ChampionshipScoreboard;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using System.Xml;
using BeldeVel.Core.NETStandard.Extensions;
using BeldeVel.Core.NETStandard.Helpers;
using BeldeVel.Core.NETStandard.Logging;
using NLog;

namespace BrivoVik.WinFormsControls.Scoreboards.AdditionalForms
{
    public class ChampionshipPointsStartingPoints : BaseHHForm
    {
        private static readonly ExtendedLogger logger = LogManager.LogFactory.GetCurrentClassLogger<ExtendedLogger>();

        private BindingListWithRemove<KeyValuePair<double>> _startingPoints;

        private System.ComponentModel.IContainer components;
        private TableLayoutPanel tableLayoutPanel1;
        private ButtonX btn_OK;
        private ButtonX btn_Cancel;
        private DoubleDictionaryDGV dgv_Points;
        private ButtonX btn_Export;
        private ButtonX btn_Import;

        public ChampionshipPointsStartingPoints(BindingListWithRemove<KeyValuePair<double>> aStartingPoints)
        {
            InitializeComponent();

            DialogResult = DialogResult.Cancel;
            this.dgv_Points.SetDataSource(aStartingPoints, "Car", "Points");

            _startingPoints = aStartingPoints;
        }

        private void btn_OK_Click(object sender, EventArgs e)
        {
            DialogResult = DialogResult.OK;
            Close();
        }

        private void btn_Cancel_Click(object sender, EventArgs e)
        {
            DialogResult = DialogResult.Cancel;
            Close();
        }

        private void btn_Import_Click(object sender, EventArgs e)
        {
            try
            {
                List<KeyValuePair<double>> SPs = new List<KeyValuePair<double>>();
                string path = FileHelperFunctionsWinForms.GetLoadFilePathWithSafetyTest("BrivoVik Initial Points (*.pts)|*.pts");

                if (!string.IsNullOrEmpty(path))
                {
                    XmlDocument doc = new XmlDocument();
                    doc.XmlResolver = null;
                    doc.Load(path);

                    foreach (XmlNode node in doc.SelectSingleNode("CurrentChampionshipPointsConfig").ChildNodes)
                    {
                        if (node.Name == "StartingPoints")
                        {
                            XMLHelperFunctions.LoadISaveableList(SPs, (XmlElement)node, "StartingPoint");
                        }
                    }

                    _startingPoints.Clear();
                    foreach (var item in SPs)
                    {
                        _startingPoints.Add(item);
                    }
                }
            }
            catch (Exception ex)
            {
                logger.Error(ex, "{221ED9F3-04BD-4A19-B6E3-C8FF9738F5CD}", "Error importing points config");
            }
        }

        private void btn_Export_Click(object sender, EventArgs e)
        {
            try
            {
                string path = FileHelperFunctionsWinForms.GetSaveFilePath("BrivoVik Initial Points (*.pts)|*.pts", ".pts");

                if (string.IsNullOrEmpty(path))
                {
                    return;
                }

                XmlWriterSettings settings = new XmlWriterSettings();
                settings.Indent = true;
                settings.CloseOutput = true;
                using (XmlWriter writer = XmlWriter.Create(path, settings))
                {
                    var doc = new XmlDocument();
                    XmlElement root = doc.CreateElement("CurrentChampionshipPointsConfig");
                    doc.AppendChild(root);

                    var nodeStartingPoints = doc.CreateElement("StartingPoints");
                    root.AppendChild(nodeStartingPoints);

                    XMLHelperFunctions.SaveISaveableList(_startingPoints, nodeStartingPoints, "StartingPoint");


                    doc.WriteTo(writer);
                }
            }
            catch (Exception ex)
            {
                logger.Error(ex, "{9C8F947A-FFBD-4D31-80DD-09D9E66E323A}", "Error exporting points config");
            }
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.tableLayoutPanel1 = new TableLayoutPanel();
            this.btn_OK = new ButtonX();
            this.btn_Cancel = new ButtonX();
            this.dgv_Points = new DoubleDictionaryDGV(this.components);
            this.btn_Export = new ButtonX();
            this.btn_Import = new ButtonX();
            this.tableLayoutPanel1.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.dgv_Points)).BeginInit();
            this.SuspendLayout();
            // 
            // tableLayoutPanel1
            // 
            this.tableLayoutPanel1.BackColor = Color.Transparent;
            this.tableLayoutPanel1.ColumnCount = 3;
            this.tableLayoutPanel1.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100F));
            this.tableLayoutPanel1.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 90F));
            this.tableLayoutPanel1.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 90F));
            this.tableLayoutPanel1.Controls.Add(this.btn_OK, 1, 2);
            this.tableLayoutPanel1.Controls.Add(this.btn_Cancel, 2, 2);
            this.tableLayoutPanel1.Controls.Add(this.dgv_Points, 0, 0);
            this.tableLayoutPanel1.Controls.Add(this.btn_Export, 1, 1);
            this.tableLayoutPanel1.Controls.Add(this.btn_Import, 2, 1);
            this.tableLayoutPanel1.Dock = DockStyle.Fill;
            this.tableLayoutPanel1.Location = new Point(0, 0);
            this.tableLayoutPanel1.Name = "tableLayoutPanel1";
            this.tableLayoutPanel1.RowCount = 3;
            this.tableLayoutPanel1.RowStyles.Add(new RowStyle(SizeType.Percent, 100F));
            this.tableLayoutPanel1.RowStyles.Add(new RowStyle(SizeType.Absolute, 30F));
            this.tableLayoutPanel1.RowStyles.Add(new RowStyle(SizeType.Absolute, 30F));
            this.tableLayoutPanel1.Size = new Size(240, 297);
            this.tableLayoutPanel1.TabIndex = 0;
            // 
            // btn_OK
            // 
            this.btn_OK.AccessibleRole = AccessibleRole.PushButton;
            this.btn_OK.ColorTable = eButtonColor.OrangeWithBackground;
            this.btn_OK.Dock = DockStyle.Fill;
            this.btn_OK.Location = new Point(63, 270);
            this.btn_OK.Name = "btn_OK";
            this.btn_OK.Size = new Size(84, 24);
            this.btn_OK.Style = eDotNetBarStyle.StyleManagerControlled;
            this.btn_OK.TabIndex = 0;
            this.btn_OK.Text = "OK";
            this.btn_OK.Click += new EventHandler(this.btn_OK_Click);
            // 
            // btn_Cancel
            // 
            this.btn_Cancel.AccessibleRole = AccessibleRole.PushButton;
            this.btn_Cancel.ColorTable = eButtonColor.OrangeWithBackground;
            this.btn_Cancel.Dock = DockStyle.Fill;
            this.btn_Cancel.Location = new Point(153, 270);
            this.btn_Cancel.Name = "btn_Cancel";
            this.btn_Cancel.Size = new Size(84, 24);
            this.btn_Cancel.Style = eDotNetBarStyle.StyleManagerControlled;
            this.btn_Cancel.TabIndex = 1;
            this.btn_Cancel.Text = "Cancel";
            this.btn_Cancel.Click += new EventHandler(this.btn_Cancel_Click);
            // 
            // dgv_Points
            // 
            this.dgv_Points.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill;
            this.dgv_Points.BackgroundColor = Color.White;
            this.dgv_Points.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.tableLayoutPanel1.SetColumnSpan(this.dgv_Points, 3);
            this.dgv_Points.Dock = DockStyle.Fill;
            this.dgv_Points.Location = new Point(3, 3);
            this.dgv_Points.Name = "dgv_Points";
            this.dgv_Points.RowHeadersVisible = false;
            this.dgv_Points.Size = new Size(234, 231);
            this.dgv_Points.TabIndex = 2;
            // 
            // btn_Export
            // 
            this.btn_Export.AccessibleRole = AccessibleRole.PushButton;
            this.btn_Export.ColorTable = eButtonColor.OrangeWithBackground;
            this.btn_Export.Dock = DockStyle.Fill;
            this.btn_Export.Location = new Point(63, 240);
            this.btn_Export.Name = "btn_Export";
            this.btn_Export.Size = new Size(84, 24);
            this.btn_Export.Style = eDotNetBarStyle.StyleManagerControlled;
            this.btn_Export.TabIndex = 3;
            this.btn_Export.Text = "Export";
            this.btn_Export.Click += new EventHandler(this.btn_Export_Click);
            // 
            // btn_Import
            // 
            this.btn_Import.AccessibleRole = AccessibleRole.PushButton;
            this.btn_Import.ColorTable = eButtonColor.OrangeWithBackground;
            this.btn_Import.Dock = DockStyle.Fill;
            this.btn_Import.Location = new Point(153, 240);
            this.btn_Import.Name = "btn_Import";
            this.btn_Import.Size = new Size(84, 24);
            this.btn_Import.Style = eDotNetBarStyle.StyleManagerControlled;
            this.btn_Import.TabIndex = 4;
            this.btn_Import.Text = "Import";
            this.btn_Import.Click += new EventHandler(this.btn_Import_Click);
            // 
            // ChampionshipPointsStartingPoints
            // 
            this.AutoScaleDimensions = new SizeF(6F, 13F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.ClientSize = new Size(240, 297);
            this.Controls.Add(this.tableLayoutPanel1);
            this.ForeColor = Color.Black;
            this.FormBorderStyle = FormBorderStyle.Fixed3D;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "ChampionshipPointsStartingPoints";
            this.Text = "Start Points";
            this.tableLayoutPanel1.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.dgv_Points)).EndInit();
            this.ResumeLayout(false);
        }
    }
}
