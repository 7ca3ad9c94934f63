/*
 * Lets the user pick one series settings object in a combo box, edit it in a property grid, and
 * copy its options onto every other settings object. The combo box selection sets the grid's
 * SelectedObject. A 100 ms timer raises SeriesPropertyChanged on each tick while the grid shows an
 * object, so subscribers see grid edits within about a tick. Apply To All raises the event once
 * after copying. Errors in the timer and during copying are logged, not thrown.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using DevComponents.DotNetBar;
using DevComponents.DotNetBar.Controls;
using NLog;
using BeldeVel.Core.NETStandard.Logging;

namespace BrivoVik.WinFormsControls.Graphing.ScatterPlot;

public class EditScatterPlotSeriesControl : UserControl
{
    private static readonly ExtendedLogger _logger = LogManager.LogFactory.GetCurrentClassLogger<ExtendedLogger>();
    private readonly IEnumerable<IPlotSeriesSettingsContainer> _settingsContainerList;

    private System.ComponentModel.IContainer components;
    protected AdvPropertyGrid prg_BasicSeries;
    protected ComboBoxEx cmb_BasicSeriesList;
    protected ButtonX btn_ApplyToAll;
    protected TableLayoutPanel TableLayoutPanel1;

    public EditScatterPlotSeriesControl(IEnumerable<IPlotSeriesSettingsContainer> seriesSettingsList)
    {
        InitializeComponent();
        // The combo box binds to a list snapshot, while Apply To All iterates the stored
        // enumerable and compares its items to the selection by reference.
        cmb_BasicSeriesList.DataSource = seriesSettingsList.ToList();
        _settingsContainerList = seriesSettingsList;

        cmb_BasicSeriesList.SelectedIndexChanged += Cmb_BasicSeriesList_SelectedIndexChanged;

        // A WinForms timer, so Tick runs on the UI thread; the Disposed handler below disposes it
        // together with the control.
        System.Windows.Forms.Timer refreshTimer = new()
        {
            Interval = 100
        };
        refreshTimer.Tick += (s, e) =>
                             {
                                 try
                                 {
                                     if (prg_BasicSeries.SelectedObject != null)
                                     {
                                         SeriesPropertyChanged?.Invoke(this, EventArgs.Empty);
                                     }
                                 }
                                 catch (Exception ex)
                                 {
                                     _logger.Error(ex, "{F2A45B6D-9C21-4E17-8B30-D7E5C2F18A09}", "Error in refresh timer");
                                 }
                             };
        refreshTimer.Start();
        Disposed += (s, e) => refreshTimer.Dispose();

        // Binding may already have selected index 0, in which case setting it again raises no
        // SelectedIndexChanged, so HandleIndexChange is called directly. An empty list leaves the
        // grid without an object.
        if (cmb_BasicSeriesList.Items.Count > 0)
        {            
            cmb_BasicSeriesList.SelectedIndex = 0;
            HandleIndexChange();
        }
    }

    public event EventHandler? SeriesPropertyChanged;

    private void Cmb_BasicSeriesList_SelectedIndexChanged(object? sender, EventArgs e)
    {
        HandleIndexChange();
    }

    private void HandleIndexChange()
    {
        prg_BasicSeries.SelectedObject = cmb_BasicSeriesList.SelectedItem;
    }

    private void Btn_ApplyToAll_Click(object? sender, EventArgs e)
    {
        try
        {
            if (cmb_BasicSeriesList.SelectedItem == null) return;
            var currentSelection = (IPlotSeriesSettingsContainer)cmb_BasicSeriesList.SelectedItem;
            foreach (IPlotSeriesSettingsContainer series in _settingsContainerList)
            {
                try
                {
                    // Skips the source object; each target's copy is caught separately so one
                    // failure does not stop the rest.
                    if (series == currentSelection) continue;
                    series.CopyOptions(currentSelection);
                }
                catch (Exception ex)
                {
                    //maybe someone copied incompatible settings to this object. Not a severe error, one just needs to know...
                    _logger.Error(ex, "{E92893D3-CDF7-4310-ADE5-D23A9D89BEFE}", "Error in btn_ApplyToAll_Click");
                }
            }
            // Raised once after the loop, even if some copies failed.
            SeriesPropertyChanged?.Invoke(this, EventArgs.Empty);
        }
        catch (Exception ex)
        {
            _logger.Error(ex, "{A1996DF9-1B7E-4C67-94F2-3BBE0E6DCF2F}", "Error in btn_ApplyToAll_Click");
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
        prg_BasicSeries = new AdvPropertyGrid();
        cmb_BasicSeriesList = new ComboBoxEx();
        btn_ApplyToAll = new ButtonX();
        TableLayoutPanel1 = new TableLayoutPanel();
        ((ISupportInitialize)prg_BasicSeries).BeginInit();
        TableLayoutPanel1.SuspendLayout();
        SuspendLayout();

        prg_BasicSeries.Dock = DockStyle.Fill;
        prg_BasicSeries.GridLinesColor = Color.WhiteSmoke;
        prg_BasicSeries.Location = new Point(3, 33);
        prg_BasicSeries.Name = "prg_BasicSeries";
        prg_BasicSeries.Size = new Size(341, 231);
        prg_BasicSeries.TabIndex = 0;
        prg_BasicSeries.Text = "AdvPropertyGrid1";

        cmb_BasicSeriesList.DisplayMember = "Text";
        cmb_BasicSeriesList.Dock = DockStyle.Fill;
        cmb_BasicSeriesList.DrawMode = DrawMode.OwnerDrawFixed;
        cmb_BasicSeriesList.FormattingEnabled = true;
        cmb_BasicSeriesList.ItemHeight = 14;
        cmb_BasicSeriesList.Location = new Point(3, 3);
        cmb_BasicSeriesList.Name = "cmb_BasicSeriesList";
        cmb_BasicSeriesList.Size = new Size(341, 20);
        cmb_BasicSeriesList.Style = eDotNetBarStyle.StyleManagerControlled;
        cmb_BasicSeriesList.TabIndex = 1;

        btn_ApplyToAll.AccessibleRole = AccessibleRole.PushButton;
        btn_ApplyToAll.ColorTable = eButtonColor.BlueWithBackground;
        btn_ApplyToAll.Dock = DockStyle.Fill;
        btn_ApplyToAll.Location = new Point(3, 270);
        btn_ApplyToAll.Name = "btn_ApplyToAll";
        btn_ApplyToAll.Size = new Size(341, 34);
        btn_ApplyToAll.Style = eDotNetBarStyle.StyleManagerControlled;
        btn_ApplyToAll.TabIndex = 1;
        btn_ApplyToAll.Text = "Apply To All";
        btn_ApplyToAll.Click += Btn_ApplyToAll_Click;

        TableLayoutPanel1.BackColor = Color.Transparent;
        TableLayoutPanel1.ColumnCount = 1;
        TableLayoutPanel1.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100f));
        TableLayoutPanel1.Controls.Add(prg_BasicSeries, 0, 1);
        TableLayoutPanel1.Controls.Add(cmb_BasicSeriesList, 0, 0);
        TableLayoutPanel1.Controls.Add(btn_ApplyToAll, 0, 2);
        TableLayoutPanel1.Dock = DockStyle.Fill;
        TableLayoutPanel1.Location = new Point(0, 0);
        TableLayoutPanel1.Name = "TableLayoutPanel1";
        TableLayoutPanel1.RowCount = 3;
        TableLayoutPanel1.RowStyles.Add(new RowStyle(SizeType.Absolute, 30f));
        TableLayoutPanel1.RowStyles.Add(new RowStyle(SizeType.Percent, 100f));
        TableLayoutPanel1.RowStyles.Add(new RowStyle(SizeType.Absolute, 40f));
        TableLayoutPanel1.Size = new Size(347, 307);
        TableLayoutPanel1.TabIndex = 3;

        AutoScaleDimensions = new SizeF(6f, 13f);
        AutoScaleMode = AutoScaleMode.Font;
        Controls.Add(TableLayoutPanel1);
        Name = "EditBasicGraphSeries";
        Size = new Size(347, 307);
        ((ISupportInitialize)prg_BasicSeries).EndInit();
        TableLayoutPanel1.ResumeLayout(false);
        ResumeLayout(false);
    }
}
