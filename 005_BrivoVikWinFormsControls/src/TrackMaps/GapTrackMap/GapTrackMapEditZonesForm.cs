/*
 * A dialog for editing gap track-map zones in a grid, with import from and export to .gtz XML
 * files. The constructor keeps the caller's list and binds the grid to a BindingList that wraps
 * it. Import clears and refills that same list in place and then rebinds the grid, so both
 * TrackZones and the caller see the result. Export writes a TrackZones root with one TrackZone
 * element per zone, which is the shape import reads back. Close sets DialogResult.OK unless
 * _anyDuplicate is set.
 */
using BeldeVel.Core.NETStandard.Helpers;
using BeldeVel.Core.WinForms;
using BeldeVel.Core.WinForms.Helpers;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows.Forms;
using System.Xml;

namespace BrivoVik.WinFormsControls.TrackMaps.GapTrackMap
{
    public class GapTrackMapEditZonesForm : BaseHHForm
    {
        private bool _anyDuplicate = false;
        private IContainer components;
        private GapTrackZonesDgv dgv_trackZones;
        private DevComponents.DotNetBar.ButtonX btn_Close;
        private DevComponents.DotNetBar.ButtonX btn_Delete;
        private DevComponents.DotNetBar.ButtonX btn_Export;
        private DevComponents.DotNetBar.ButtonX btn_Import;
        private GroupBox gb_trackZones;
        /// <summary>
        /// The constructor replaces this initial list with the caller's list.
        /// </summary>
        private IList<GapTrackMapZone> _trackZones = new BindingList<GapTrackMapZone>();
        public GapTrackMapEditZonesForm(IList<GapTrackMapZone> trackZones)
        {
            this.InitializeComponent();
            this._trackZones = trackZones;
            // BindingList wraps _trackZones rather than copying it, and the lambda builds a blank
            // GapTrackMapZone.
            dgv_trackZones.SetDataSource(new BindingList<GapTrackMapZone>(_trackZones), () => { return new GapTrackMapZone(); });

            dgv_trackZones.CellValidating += dgv_trackZones_CellValidating;
            dgv_trackZones.CellEndEdit += dgv_trackZones_CellEndEdit;
        }
        public IList<GapTrackMapZone> TrackZones { get { return _trackZones; } }
        private void btn_Close_Click(object sender, EventArgs e)
        {
            if (_anyDuplicate)
            {
                MessageBox.Show("Please remove duplicated value");
                return;
            }
            this.DialogResult = DialogResult.OK;
            Close();
        }

        private void btn_Import_Click(object sender, EventArgs e)
        {
            try
            {
                // An empty path ends the import with no change.
                string path = FileHelperFunctionsWinForms.GetLoadFilePath("Track Zones (*.gtz)|*.gtz", "");
                if (path == "")
                {
                    return;
                }

                XmlDocument doc = new XmlDocument();
                doc.Load(path);
                // The root element must be named TrackZones, matching what export writes.
                var trackZonesNode = (XmlElement)doc.SelectSingleNode("TrackZones");

                List<GapTrackMapZone> importedZones = new List<GapTrackMapZone>();
                XMLHelperFunctions.LoadISaveableList(importedZones, trackZonesNode, "TrackZone");
         
                // Clearing happens only after the file has been parsed into importedZones, so a
                // load that throws leaves the current zones untouched.
                _trackZones.Clear();
                foreach (GapTrackMapZone zone in importedZones)
                {
                    _trackZones.Add(zone);
                }
                // Rebinding shows the replaced contents in the grid.
                dgv_trackZones.SetDataSource(new BindingList<GapTrackMapZone>(_trackZones), () => { return new GapTrackMapZone(); });
            }
            catch (Exception)
            {
                // Any failure during the import shows one generic message.
                MessageBox.Show("There was an error importing track zones");
                return;
            }
        }

        private void btn_Export_Click(object sender, EventArgs e)
        {
            string path = FileHelperFunctionsWinForms.GetSaveFilePath("Track Zones (*.gtz)|*.gtz", ".gtz", "");
            if (path == "")
            {
                return;
            }
            XmlWriterSettings writerSettings = new XmlWriterSettings();
            writerSettings.Indent = true;
            // CloseOutput makes disposing the writer also close the file.
            writerSettings.CloseOutput = true;
            using (XmlWriter writer = XmlWriter.Create(path, writerSettings))
            {
                XmlDocument doc = new XmlDocument();
                XmlElement element = doc.CreateElement("TrackZones");
              
                // Each zone saves itself through ISaveableToXML under a TrackZone child, the same
                // element name that LoadISaveableList reads on import.
                XMLHelperFunctions.SaveISaveableList(_trackZones.Cast<ISaveableToXML>().ToList(), element, "TrackZone");

                doc.AppendChild(element);
                doc.WriteTo(writer);
            }
            MessageBox.Show("Zones successfully exported");
        }

        private void btn_Delete_Click(object sender, EventArgs e)
        {
            // A grid with one row or fewer is left alone.
            if (dgv_trackZones.Rows.Count <= 1)
            {
                return;
            }
            foreach (DataGridViewCell cell in dgv_trackZones.SelectedCells)
            {
                // Header cells (row -1) and the new-row placeholder are skipped, and each
                // remaining selected cell asks for confirmation before its row is removed.
                if (cell.RowIndex >= 0 && cell.Selected && !dgv_trackZones.Rows[cell.RowIndex].IsNewRow)
                {
                    var res = 
                        MessageBox.Show("Are you sure you want to delete the zone", "Confirm delete", MessageBoxButtons.YesNo);
                    if (res == DialogResult.Yes)
                    {
                        dgv_trackZones.Rows.RemoveAt(cell.RowIndex);
                    }
                }
            }
        }

        private void dgv_trackZones_CellEndEdit(object sender, DataGridViewCellEventArgs e)
        {
        }

        private void dgv_trackZones_CellValidating(object sender, DataGridViewCellValidatingEventArgs e)
        {
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Lays out the grid docked at the top of the Zones group box, with Close, Import, Export
        /// and Delete along the bottom, and wires each button's Click handler.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle1 = new System.Windows.Forms.DataGridViewCellStyle();
            this.btn_Close = new DevComponents.DotNetBar.ButtonX();
            this.btn_Delete = new DevComponents.DotNetBar.ButtonX();
            this.btn_Import = new DevComponents.DotNetBar.ButtonX();
            this.btn_Export = new DevComponents.DotNetBar.ButtonX();
            this.gb_trackZones = new System.Windows.Forms.GroupBox();
            this.dgv_trackZones = new GapTrackZonesDgv(this.components);
            this.gb_trackZones.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.dgv_trackZones)).BeginInit();
            this.SuspendLayout();
            // 
            // btn_Close
            // 
            this.btn_Close.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btn_Close.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.btn_Close.Location = new System.Drawing.Point(30, 384);
            this.btn_Close.Name = "btn_Close";
            this.btn_Close.Size = new System.Drawing.Size(75, 23);
            this.btn_Close.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btn_Close.TabIndex = 1;
            this.btn_Close.Text = "Close";
            this.btn_Close.Click += new System.EventHandler(this.btn_Close_Click);
            // 
            // btn_Delete
            // 
            this.btn_Delete.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btn_Delete.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.btn_Delete.Location = new System.Drawing.Point(285, 384);
            this.btn_Delete.Name = "btn_Delete";
            this.btn_Delete.Size = new System.Drawing.Size(75, 23);
            this.btn_Delete.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btn_Delete.TabIndex = 1;
            this.btn_Delete.Text = "Delete";
            this.btn_Delete.Click += new System.EventHandler(this.btn_Delete_Click);
            // 
            // btn_Import
            // 
            this.btn_Import.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btn_Import.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.btn_Import.Location = new System.Drawing.Point(115, 384);
            this.btn_Import.Name = "btn_Import";
            this.btn_Import.Size = new System.Drawing.Size(75, 23);
            this.btn_Import.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btn_Import.TabIndex = 1;
            this.btn_Import.Text = "Import";
            this.btn_Import.Click += new System.EventHandler(this.btn_Import_Click);
            // 
            // btn_Export
            // 
            this.btn_Export.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btn_Export.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.btn_Export.Location = new System.Drawing.Point(200, 384);
            this.btn_Export.Name = "btn_Export";
            this.btn_Export.Size = new System.Drawing.Size(75, 23);
            this.btn_Export.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btn_Export.TabIndex = 1;
            this.btn_Export.Text = "Export";
            this.btn_Export.Click += new System.EventHandler(this.btn_Export_Click);
            // 
            // gb_trackZones
            // 
            this.gb_trackZones.Controls.Add(this.dgv_trackZones);
            this.gb_trackZones.Location = new System.Drawing.Point(12, 12);
            this.gb_trackZones.Name = "gb_trackZones";
            this.gb_trackZones.Size = new System.Drawing.Size(360, 366);
            this.gb_trackZones.TabIndex = 4;
            this.gb_trackZones.TabStop = false;
            this.gb_trackZones.Text = "Zones";
            // 
            // dgv_trackZones
            // 
            this.dgv_trackZones.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill;
            this.dgv_trackZones.BackgroundColor = System.Drawing.Color.White;
            this.dgv_trackZones.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            dataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
            dataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Window;
            dataGridViewCellStyle1.Font = new System.Drawing.Font("Segoe UI", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            dataGridViewCellStyle1.ForeColor = System.Drawing.Color.Black;
            dataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight;
            dataGridViewCellStyle1.SelectionForeColor = System.Drawing.Color.Black;
            dataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.False;
            this.dgv_trackZones.DefaultCellStyle = dataGridViewCellStyle1;
            this.dgv_trackZones.Dock = System.Windows.Forms.DockStyle.Top;
            this.dgv_trackZones.GridColor = System.Drawing.Color.FromArgb(170, 170, 170);
            this.dgv_trackZones.Location = new System.Drawing.Point(3, 18);
            this.dgv_trackZones.Name = "dgv_ReferenceTimes";
            this.dgv_trackZones.RowHeadersVisible = false;
            this.dgv_trackZones.Size = new System.Drawing.Size(354, 282);
            this.dgv_trackZones.TabIndex = 0;
            // 
            // GapTrackMapEditZonesForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(384, 411);
            this.Controls.Add(this.gb_trackZones);
            this.Controls.Add(this.btn_Close);
            this.Controls.Add(this.btn_Import);
            this.Controls.Add(this.btn_Export);
            this.Controls.Add(this.btn_Delete);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.MaximizeBox = false;
            this.MaximumSize = new System.Drawing.Size(400, 450);
            this.MinimizeBox = false;
            this.Name = "WECPitStopwatchEditLoopTimesForm";
            this.Text = "Edit Track Zones";
            this.gb_trackZones.ResumeLayout(false);
            this.gb_trackZones.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.dgv_trackZones)).EndInit();
            this.ResumeLayout(false);
        }
    }
}
