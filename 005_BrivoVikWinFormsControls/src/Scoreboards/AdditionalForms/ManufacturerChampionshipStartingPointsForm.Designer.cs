using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Windows.Forms;
using System.Linq;
using System.Xml;
using DevComponents.DotNetBar;
using BeldeVel.Core.NETStandard.Extensions;
using BeldeVel.Core.NETStandard.Helpers;
using BeldeVel.Core.WinForms.Helpers;

namespace BrivoVik.WinFormsControls.Scoreboards.AdditionalForms
{
    public class ManufacturerChampionshipStartingPointsForm : BaseHHForm
    {
        private System.ComponentModel.IContainer components;
        private ManufacturersPointsDGV dgv_Manufacturers;
        private ButtonX btn_Close;
        private ButtonX btn_Export;
        private ButtonX btn_Import;
        private GroupBox gb_manufacturers;

        public List<ScoreboardDataContainers.ChampionshipScoreboard.ManufacturersChampionshipPointsItem> ManufacturerPoints
        {
            get { return _manufacturersPoints; }
        }

        private List<ScoreboardDataContainers.ChampionshipScoreboard.ManufacturersChampionshipPointsItem> _manufacturersPoints;
        
        public ManufacturerChampionshipStartingPointsForm(List<ScoreboardDataContainers.ChampionshipScoreboard.ManufacturersChampionshipPointsItem> manufacturersPoints)
        {
            InitializeComponent();

            _manufacturersPoints = manufacturersPoints;

            this.dgv_Manufacturers.SetDataSource(
                new BindingList<ScoreboardDataContainers.ChampionshipScoreboard.ManufacturersChampionshipPointsItem>(_manufacturersPoints),
                () => new ScoreboardDataContainers.ChampionshipScoreboard.ManufacturersChampionshipPointsItem());
        }

        private void btn_Close_Click(object sender, EventArgs e)
        {
            DialogResult = DialogResult.OK;
            Close();
        }

        private void btn_Import_Click(object sender, EventArgs e)
        {
            var _path = FileHelperFunctionsWinForms.GetLoadFilePath("Points (*.prp)|*.prp");
            if (_path == "") return;

            var doc = new XmlDocument();
            doc.XmlResolver = null;
            doc.Load(_path);

            XmlNode _node = doc.SelectSingleNode("WECChampionShipPoints");

            List<ScoreboardDataContainers.ChampionshipScoreboard.ManufacturersChampionshipPointsItem> _newPoints =
                new List<ScoreboardDataContainers.ChampionshipScoreboard.ManufacturersChampionshipPointsItem>();
            foreach (XmlElement item2 in _node.ChildNodes)
            {
                if (item2.Name == "Manufacturers")
                {

                    XMLHelperFunctions.LoadISaveableList(_newPoints, item2, "manuf");
                    _manufacturersPoints.Clear();

                    foreach (var item in _newPoints)
                    {
                        _manufacturersPoints.Add(item);
                    }

                    // In case of the copy not copying the dgv to the list
                    this.dgv_Manufacturers.SetDataSource(
                        new BindingList<ScoreboardDataContainers.ChampionshipScoreboard.ManufacturersChampionshipPointsItem>(_manufacturersPoints),
                        () => new ScoreboardDataContainers.ChampionshipScoreboard.ManufacturersChampionshipPointsItem());
                }


            }
        }

        private void btn_Export_Click(object sender, EventArgs e)
        {
            var _path = FileHelperFunctionsWinForms.GetSaveFilePath("Points (*.prp)|*.prp", ".prp");
            if (_path == "") return;

            var settings = new XmlWriterSettings();
            settings.Indent = true;
            settings.CloseOutput = true;
            using (var writer = XmlWriter.Create(_path, settings))
            {
                XmlDocument doc = new XmlDocument();
                XmlElement rootNode = doc.CreateElement("WECChampionShipPoints");
                XmlElement manufNode = rootNode.OwnerDocument.CreateElement("Manufacturers");
                rootNode.AppendChild(manufNode);

                XMLHelperFunctions.SaveISaveableList(_manufacturersPoints.Cast<ISaveableToXML>().ToList(), manufNode, "manuf");

                doc.AppendChild(rootNode);
                doc.WriteTo(writer);
            }
            
            MessageBox.Show("Manufacturers succesfully exported");
        }
        private void dgv_Manufacturers_MouseDoubleClick(object sender, MouseEventArgs e)
        {
            if(dgv_Manufacturers.Rows.Count <= 1) return;

            foreach (DataGridViewCell cell in dgv_Manufacturers.SelectedCells)
            {
                if (cell.Selected == true && e.Button == MouseButtons.Right)
                {
                    if (cell.RowIndex < 0 || dgv_Manufacturers.Rows[cell.RowIndex].IsNewRow) continue;
                    dgv_Manufacturers.Rows.RemoveAt(cell.RowIndex);
                }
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
            this.dgv_Manufacturers = new ManufacturersPointsDGV();
            DataGridViewCellStyle dataGridViewCellStyle1 = new DataGridViewCellStyle();
            this.btn_Close = new ButtonX();
            this.btn_Import = new ButtonX();
            this.btn_Export = new ButtonX();
            this.gb_manufacturers = new GroupBox();
            this.gb_manufacturers.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.dgv_Manufacturers)).BeginInit();
            this.SuspendLayout();
            // 
            // btn_Close
            // 
            this.btn_Close.AccessibleRole = AccessibleRole.PushButton;
            this.btn_Close.ColorTable = eButtonColor.OrangeWithBackground;
            this.btn_Close.Location = new Point(187, 356);
            this.btn_Close.Name = "btn_Close";
            this.btn_Close.Size = new Size(47, 23);
            this.btn_Close.Style = eDotNetBarStyle.StyleManagerControlled;
            this.btn_Close.TabIndex = 1;
            this.btn_Close.Text = "Close";
            this.btn_Close.Click += new EventHandler(this.btn_Close_Click);
            // 
            // btn_Import
            // 
            this.btn_Import.AccessibleRole = AccessibleRole.PushButton;
            this.btn_Import.ColorTable = eButtonColor.OrangeWithBackground;
            this.btn_Import.Location = new Point(87, 356);
            this.btn_Import.Name = "btn_Import";
            this.btn_Import.Size = new Size(41, 23);
            this.btn_Import.Style = eDotNetBarStyle.StyleManagerControlled;
            this.btn_Import.TabIndex = 1;
            this.btn_Import.Text = "Import";
            this.btn_Import.Click += new EventHandler(this.btn_Import_Click);
            // 
            // btn_Export
            // 
            this.btn_Export.AccessibleRole = AccessibleRole.PushButton;
            this.btn_Export.ColorTable = eButtonColor.OrangeWithBackground;
            this.btn_Export.Location = new Point(138, 356);
            this.btn_Export.Name = "btn_Export";
            this.btn_Export.Size = new Size(43, 23);
            this.btn_Export.Style = eDotNetBarStyle.StyleManagerControlled;
            this.btn_Export.TabIndex = 1;
            this.btn_Export.Text = "Export";
            this.btn_Export.Click += new EventHandler(this.btn_Export_Click);
            // 
            // gb_manufacturers
            // 
            this.gb_manufacturers.Controls.Add(this.dgv_Manufacturers);
            this.gb_manufacturers.Location = new Point(9, 10);
            this.gb_manufacturers.Name = "gb_sectortimes";
            this.gb_manufacturers.Size = new Size(284, 340);
            this.gb_manufacturers.TabIndex = 4;
            this.gb_manufacturers.TabStop = false;
            this.gb_manufacturers.Text = "Manufacturers";
            // 
            // dgv_Manufacturers
            // 
            this.dgv_Manufacturers.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill;
            this.dgv_Manufacturers.BackgroundColor = Color.White;
            this.dgv_Manufacturers.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            dataGridViewCellStyle1.Alignment = DataGridViewContentAlignment.MiddleLeft;
            dataGridViewCellStyle1.BackColor = SystemColors.Window;
            dataGridViewCellStyle1.Font = new Font("Segoe UI", 8.25F, FontStyle.Regular, GraphicsUnit.Point, ((byte)(0)));
            dataGridViewCellStyle1.ForeColor = Color.Black;
            dataGridViewCellStyle1.SelectionBackColor = SystemColors.Highlight;
            dataGridViewCellStyle1.SelectionForeColor = Color.Black;
            dataGridViewCellStyle1.WrapMode = DataGridViewTriState.False;
            this.dgv_Manufacturers.DefaultCellStyle = dataGridViewCellStyle1;
            this.dgv_Manufacturers.Dock = DockStyle.Fill;
            this.dgv_Manufacturers.GridColor = Color.FromArgb(170, 170, 170);
            this.dgv_Manufacturers.Location = new Point(3, 18);
            this.dgv_Manufacturers.Name = "dgv_Manufacturers";
            this.dgv_Manufacturers.RowHeadersVisible = false;
            this.dgv_Manufacturers.Size = new Size(278, 319);
            this.dgv_Manufacturers.TabIndex = 0;
            this.dgv_Manufacturers.MouseClick += new MouseEventHandler(this.dgv_Manufacturers_MouseDoubleClick);
            this.dgv_Manufacturers.MouseDoubleClick += new MouseEventHandler(this.dgv_Manufacturers_MouseDoubleClick);
            // 
            // ManufacturerChampionshipStartingPointsForm
            // 
            this.AutoScaleDimensions = new SizeF(6F, 13F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.ClientSize = new Size(310, 388);
            this.Controls.Add(this.gb_manufacturers);
            this.Controls.Add(this.btn_Close);
            this.Controls.Add(this.btn_Import);
            this.Controls.Add(this.btn_Export);
            this.FormBorderStyle = FormBorderStyle.FixedSingle;
            this.MaximizeBox = false;
            this.MaximumSize = new Size(320, 427);
            this.MinimizeBox = false;
            this.Name = "ManufacturerChampionshipStartingPointsForm";
            this.Text = "Edit Previous Manufacturer Points";
            this.gb_manufacturers.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.dgv_Manufacturers)).EndInit();
        }
    }
}
