/*
 * Lets the user edit a list of reference lines, each with a name, value and colour, in a
 * SuperGrid. The constructor copies each incoming line into a private BindingList that becomes the
 * grid's data source, so edits touch only the copies. A caller reads the copies back through
 * GetLines. The Add and Remove buttons change the bound list, and Close sets the dialog result to
 * OK.
 */
using DevComponents.DotNetBar.SuperGrid;
using DevComponents.DotNetBar.SuperGrid.Style;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;

namespace BrivoVik.WinFormsControls.Graphing;

public class GraphReferenceLinesForm : BaseHHForm
{
    private IContainer components;
    private SuperGridControl grid_Lines;
    private DevComponents.DotNetBar.ButtonX btn_Close;
    private DevComponents.DotNetBar.ButtonX btn_AddLine;
    private DevComponents.DotNetBar.ButtonX btn_RemoveLine;
    private GroupBox groupBox1;

    /// <summary>
    /// Owned copies of the lines; as the grid's data source, adds and removals here show up in the
    /// grid.
    /// </summary>
    private readonly BindingList<GraphReferenceLine> _lines = new();

    public GraphReferenceLinesForm(IEnumerable<GraphReferenceLine> existingLines)
    {
        InitializeComponent();

        ConfigureGrid();

        foreach (var existing in existingLines)
        {
            // Copied field by field so that edits in the grid never change the caller's objects.
            _lines.Add(new GraphReferenceLine
            {
                Name = existing.Name,
                Value = existing.Value,
                Color = existing.Color
            });
        }

        // Bound after ConfigureGrid has added the columns, which map cells to properties by
        // DataPropertyName.
        grid_Lines.PrimaryGrid.DataSource = _lines;
    }

    private void ConfigureGrid()
    {
        var grid = grid_Lines.PrimaryGrid;
        grid.ShowRowHeaders = false;
        grid.AutoGenerateColumns = false;
        grid.ColumnAutoSizeMode = ColumnAutoSizeMode.AllCells;
        grid.DefaultRowHeight = 0;
        grid.AllowEdit = true;

        var colName = new GridColumn
        {
            EditorType = typeof(GridTextBoxXEditControl),
            DataPropertyName = "Name",
            HeaderText = "Name"
        };

        var colValue = new GridColumn
        {
            EditorType = typeof(GridTextBoxXEditControl),
            DataPropertyName = "Value",
            HeaderText = "Value"
        };

        // Colour cells edit through a colour picker, and this column cannot be sorted.
        var colColor = new GridColumn
        {
            EditorType = typeof(GridColorPickerEditControl),
            DataPropertyName = "Color",
            HeaderText = "Colour",
            ColumnSortMode = ColumnSortMode.None
        };
        colColor.CellStyles.Default.Alignment = Alignment.MiddleCenter;

        grid.Columns.Add(colName);
        grid.Columns.Add(colValue);
        grid.Columns.Add(colColor);
    }

    /// <summary>
    /// A new list holding the same line objects, so later adds or removals on it don't touch the
    /// dialog.
    /// </summary>
    public List<GraphReferenceLine> GetLines()
    {
        return _lines.ToList();
    }

    private void btn_Close_Click(object sender, EventArgs e)
    {
        // OK lets a ShowDialog caller tell this exit apart from closing by the title bar.
        DialogResult = DialogResult.OK;
        Close();
    }

    private void btn_AddLine_Click(object sender, EventArgs e)
    {
        // New lines start red, at value 0, named "New Line".
        _lines.Add(new GraphReferenceLine
        {
            Name = "New Line",
            Value = 0,
            Color = Color.Red
        });
    }

    private void btn_RemoveLine_Click(object sender, EventArgs e)
    {
        var grid = grid_Lines.PrimaryGrid;

        if (grid.SelectedCellCount == 0 && grid.SelectedRowCount == 0)
        {
            return;
        }

        // A line is collected once even when both its row and several of its cells are selected,
        // for example its Name and Value cells.
        var toRemove = new List<GraphReferenceLine>();

        foreach (GridRow row in grid.SelectedRows)
        {
            if (row?.DataItem is GraphReferenceLine line && !toRemove.Contains(line))
            {
                toRemove.Add(line);
            }
        }

        foreach (GridCell cellRef in grid.SelectedCells)
        {
            if (cellRef?.GridRow?.DataItem is GraphReferenceLine line && !toRemove.Contains(line))
            {
                toRemove.Add(line);
            }
        }

        // Removal waits until collecting is done, so the selection is not walked while the bound
        // rows change.
        foreach (var line in toRemove)
        {
            _lines.Remove(line);
        }
    }

    /// <summary> 
    /// Clean up any resources being used.
    /// </summary>
    protected override void Dispose(bool disposing)
    {
        if (disposing && (components != null))
        {
            components.Dispose();
        }
        base.Dispose(disposing);
    }

    #region Windows Form Designer generated code

    private void InitializeComponent()
    {
        this.grid_Lines = new SuperGridControl();
        this.btn_Close = new DevComponents.DotNetBar.ButtonX();
        this.btn_AddLine = new DevComponents.DotNetBar.ButtonX();
        this.btn_RemoveLine = new DevComponents.DotNetBar.ButtonX();
        this.groupBox1 = new GroupBox();
        this.groupBox1.SuspendLayout();
        this.SuspendLayout();
        // 
        // grid_Lines
        // 
        this.grid_Lines.BackColor = Color.White;
        this.grid_Lines.Dock = DockStyle.Fill;
        this.grid_Lines.FilterExprColors.SysFunction = Color.DarkRed;
        this.grid_Lines.ForeColor = Color.Black;
        this.grid_Lines.LicenseKey = "YOUR-LICENSE-KEY";
        this.grid_Lines.Location = new Point(3, 16);
        this.grid_Lines.Name = "grid_Lines";
        this.grid_Lines.Size = new Size(278, 200);
        this.grid_Lines.TabIndex = 0;
        this.grid_Lines.Text = "grid_Lines";
        // 
        // btn_Close
        // 
        this.btn_Close.AccessibleRole = AccessibleRole.PushButton;
        this.btn_Close.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
        this.btn_Close.Location = new Point(198, 240);
        this.btn_Close.Name = "btn_Close";
        this.btn_Close.Size = new Size(75, 23);
        this.btn_Close.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
        this.btn_Close.TabIndex = 1;
        this.btn_Close.Text = "Close";
        this.btn_Close.Click += new EventHandler(this.btn_Close_Click);
        // 
        // btn_AddLine
        // 
        this.btn_AddLine.AccessibleRole = AccessibleRole.PushButton;
        this.btn_AddLine.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
        this.btn_AddLine.Location = new Point(12, 240);
        this.btn_AddLine.Name = "btn_AddLine";
        this.btn_AddLine.Size = new Size(75, 23);
        this.btn_AddLine.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
        this.btn_AddLine.TabIndex = 3;
        this.btn_AddLine.Text = "Add";
        this.btn_AddLine.Click += new EventHandler(this.btn_AddLine_Click);
        // 
        // btn_RemoveLine
        // 
        this.btn_RemoveLine.AccessibleRole = AccessibleRole.PushButton;
        this.btn_RemoveLine.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
        this.btn_RemoveLine.Location = new Point(93, 240);
        this.btn_RemoveLine.Name = "btn_RemoveLine";
        this.btn_RemoveLine.Size = new Size(75, 23);
        this.btn_RemoveLine.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
        this.btn_RemoveLine.TabIndex = 4;
        this.btn_RemoveLine.Text = "Remove";
        this.btn_RemoveLine.Click += new EventHandler(this.btn_RemoveLine_Click);
        // 
        // groupBox1
        // 
        this.groupBox1.Controls.Add(this.grid_Lines);
        this.groupBox1.Location = new Point(12, 12);
        this.groupBox1.Name = "groupBox1";
        this.groupBox1.Size = new Size(284, 219);
        this.groupBox1.TabIndex = 2;
        this.groupBox1.TabStop = false;
        this.groupBox1.Text = "Reference Lines";
        // 
        // GraphReferenceLinesForm
        // 
        this.AutoScaleDimensions = new SizeF(6F, 13F);
        this.AutoScaleMode = AutoScaleMode.Font;
        this.ClientSize = new Size(308, 275);
        this.Controls.Add(this.groupBox1);
        this.Controls.Add(this.btn_Close);
        this.Controls.Add(this.btn_RemoveLine);
        this.Controls.Add(this.btn_AddLine);
        this.FormBorderStyle = FormBorderStyle.FixedSingle;
        this.MaximizeBox = false;
        this.MinimizeBox = false;
        this.Name = "GraphReferenceLinesForm";
        this.Text = "Edit Reference Lines";
        this.groupBox1.ResumeLayout(false);
        this.ResumeLayout(false);
    }

    #endregion
}

/// <summary>
/// One line's name, value and colour; the grid columns bind to these properties by name.
/// </summary>
public class GraphReferenceLine
{
    public string Name { get; set; }
    public double Value { get; set; }
    public Color Color { get; set; }
}
