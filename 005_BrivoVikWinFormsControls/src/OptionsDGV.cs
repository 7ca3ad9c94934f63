/*
 * A data grid that edits a BindingList<T> in place. SetDataSource wraps the list in a
 * BindingSource, turns on adding and removing, and routes each new-row request to a
 * caller-supplied factory through the AddingNew handler. Both constructors set the same look and
 * hook the Delete key, which asks for confirmation and then removes each selected row once.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows.Forms;

namespace BrivoVik.WinFormsControls
{
  public class OptionsDGV<T> : SafeDataGridViewX
  {
    private Func<T> _newObjectCreator;
    private IContainer components;

    public OptionsDGV()
    {
      InitializeComponent();

      BackgroundColor = System.Drawing.Color.White;

      RowHeadersVisible = false;

      AllowUserToAddRows = true;
      AllowUserToDeleteRows = true;

      AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill;

      KeyDown += HandleKeyDown;
    }

    public OptionsDGV(IContainer container)
    {
      // Registering with the container lets the container dispose the grid; the rest matches the
      // parameterless constructor.
      container.Add(this);

      InitializeComponent();

      BackgroundColor = System.Drawing.Color.White;

      RowHeadersVisible = false;

      AllowUserToAddRows = true;
      AllowUserToDeleteRows = true;

      AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill;

      KeyDown += HandleKeyDown;
    }

    public void SetDataSource(BindingList<T> aList, Func<T> aNewObjectCreator)
    {
      // The factory is stored before binding and is invoked for every row the user starts, so a
      // null factory makes adding a row throw.
      _newObjectCreator = aNewObjectCreator;

      var aBindingSource = new BindingSource();

      aBindingSource.DataSource = aList;
      DataSource = aBindingSource;

      aList.AllowNew = true;
      aList.AllowRemove = true;

      aBindingSource.AddingNew += HandleBindingSourceAddingNew;
    }

    private void HandleBindingSourceAddingNew(object sender, AddingNewEventArgs e)
    {
      e.NewObject = _newObjectCreator.Invoke();
    }

    private void HandleKeyDown(object sender, KeyEventArgs e)
    {
      DataGridView aDGV = (DataGridView) sender;
      if (aDGV.IsCurrentCellInEditMode)
        return;

      // With no selected cells the dialog is never shown, and only a Yes answer deletes; No and
      // Cancel leave the rows alone.
      if ((e.KeyCode == Keys.Delete) && (aDGV.SelectedCells.Count > 0) && (MessageBox.Show("Are you sure you want to delete the selected rows?", "Confirm delete", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question) == DialogResult.Yes))
      {
        List<DataGridViewRow> rowsToDelete = new List<DataGridViewRow>();
        foreach (DataGridViewCell aCell in aDGV.SelectedCells)
        {
          // The RowIndex test skips the last row, which is the placeholder new row while
          // AllowUserToAddRows is on; Contains stops a row with several selected cells from being
          // queued twice.
          if (!rowsToDelete.Contains(aCell.OwningRow) && (aCell.RowIndex < (aDGV.RowCount - 1)) && (!aCell.OwningRow.IsNewRow))

            rowsToDelete.Add(aCell.OwningRow);
        }

        // Rows are queued as objects and their Index is read at removal time, so rows shifting up
        // after each removal do not cause the wrong row to go.
        foreach (DataGridViewRow aRow in rowsToDelete)
          aDGV.Rows.RemoveAt(aRow.Index);
      }
    }

    protected override void Dispose(bool disposing)
    {
      if (disposing && (components != null))
        components.Dispose();
      base.Dispose(disposing);
    }

    private void InitializeComponent()
    {
      components = new Container();
    }
  }
}
