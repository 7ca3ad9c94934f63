/*
 * Grid that edits a list of string-keyed KeyValuePair<T> items bound through a BindingSource, and
 * raises ListUpdated only when the list's content changes. SetDataSource must be called to attach
 * the list; it wires the list, binding-source and column events to this grid. A copied snapshot of
 * the items filters ItemChanged and ItemMoved notifications down to real key or value changes.
 * Additions are always reported, and deletions are reported through BeforeRemove. Cell validation
 * blocks duplicate keys, and the Delete key removes selected rows after the user confirms.
 */
using System.ComponentModel;
using BeldeVel.Core.NETStandard.Extensions;

namespace BrivoVik.WinFormsControls;

public class DictionaryDGV<T> : SafeDataGridViewX
{
    /// <summary>
    /// Header texts by column position; null until SetDataSource runs.
    /// </summary>
    private string[]                      myColumnNames;
    /// <summary>
    /// Copies of the items as of the last reported change, compared against the list to decide
    /// whether ListUpdated fires; it starts empty, so any non-empty list counts as different.
    /// </summary>
    private KeyValuePair<T>[]             myLastArray = Array.Empty<KeyValuePair<T>>();
    private BindingListWithRemove<KeyValuePair<T>> _boundList;
    private IContainer components;

    public DictionaryDGV(IContainer container)
    {
        container.Add(this);

        InitializeComponent();

        SetupDgv();
    }

    public DictionaryDGV()
    {
        InitializeComponent();

        SetupDgv();
    }

    private void SetupDgv()
    {
        BackgroundColor       = Color.White;
        RowHeadersVisible     = false;
        // Allowing adds shows the grid's trailing new-row placeholder, which HandleKeyDown leaves
        // out of deletion.
        AllowUserToAddRows    = true;
        AllowUserToDeleteRows = true;
        AutoSizeColumnsMode   = DataGridViewAutoSizeColumnsMode.Fill;
        KeyDown              += HandleKeyDown;
        CellValidating       += HandleDGVCellValidating;
    }

    /// <summary>
    ///     Need this because for some reason pressing delete doesn't delete the selected row(s)
    /// </summary>
    /// <param name="sender"></param>
    /// <param name="e"></param>
    private void HandleKeyDown(object sender, KeyEventArgs e)
    {
        var sndr = (DataGridView)sender;
        // While a cell is being edited, Delete acts on its text instead of removing rows.
        if (sndr.IsCurrentCellInEditMode)
        {
            return;
        }

        if (e.KeyCode != Keys.Delete)
        {
            return;
        }

        if (sndr.SelectedCells.Count <= 0)
        {
            return;
        }

        if (MessageBox.Show("Are you sure you want to delete the selected rows?", "Confirm delete", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
         != DialogResult.Yes)
        {
            return;
        }

        List<DataGridViewRow> rowsToDelete = new List<DataGridViewRow>();
        foreach (DataGridViewCell cell in sndr.SelectedCells)
        {
            // RowIndex below RowCount - 1 skips the new-row placeholder, and several selected
            // cells in one row add that row only once.
            if (!rowsToDelete.Contains(cell.OwningRow) && cell.RowIndex < sndr.RowCount - 1)
            {
                rowsToDelete.Add(cell.OwningRow);
            }
        }

        // Rows are collected first because removing them while iterating SelectedCells would alter
        // the selection being walked; row.Index is read at each removal, so indices shifting after
        // RemoveAt do no harm.
        foreach (DataGridViewRow row in rowsToDelete)
        {
            sndr.Rows.RemoveAt(row.Index);
        }
    }

    /// <summary>
    /// Null until SetDataSource is called.
    /// </summary>
    public BindingListWithRemove<KeyValuePair<T>> BoundList
    {
        get { return _boundList; }
    }

    /// <summary>
    /// Raised for additions, deletions, and moves or edits that change key/value content; the args
    /// are the list's own event args.
    /// </summary>
    public event EventHandler<ListChangedEventArgs> ListUpdated;

    /// <summary>
    ///     Must set the datasource for this grid inside this function
    /// </summary>
    public void SetDataSource(BindingListWithRemove<KeyValuePair<T>> aList, params string[] aColumnNames)
    {
        _boundList      = aList;
        myColumnNames   = aColumnNames;
        BindingSource bSource = new BindingSource();
        bSource.DataSource           = aList;
        // Binding through a BindingSource is what lets its AddingNew event supply the object for a
        // new row.
        DataSource                   = bSource;
        // These let the grid's add-row and delete-row features act on the list.
        aList.AllowNew               = true;
        aList.AllowRemove            = true;
        aList.ListChanged           += HandleListChanged;
        aList.BeforeRemove          += HandleListBeforeRemove;
        ColumnAdded                 += HandleCOlumnsAdded;
        // A new row gets an item from the default constructor, so its key starts as an empty
        // string.
        bSource.AddingNew           += HandleBindingSourceAddingNew;
    }

    private void HandleCOlumnsAdded(object sender, DataGridViewColumnEventArgs e)
    {
        // Headers map by position; e.g. names ("Name", "Amount") give column 0 "Name" and column 1
        // "Amount", while a column 2 keeps its default header.
        if (myColumnNames != null && e.Column.Index < myColumnNames.Count())
        {
            e.Column.HeaderText = myColumnNames[e.Column.Index];
        }
    }

    private void HandleBindingSourceAddingNew(object sender, AddingNewEventArgs e)
    {
        e.NewObject = new KeyValuePair<T>();
    }

    private void HandleListChanged(object sender, ListChangedEventArgs e)
    {
        switch (e.ListChangedType)
        {
            case ListChangedType.ItemAdded:
            {
                // An addition always counts as a change; the snapshot holds fresh copies so later
                // edits to bound items cannot alter it.
                myLastArray = ((BindingListWithRemove<KeyValuePair<T>>)sender).Select(x => new KeyValuePair<T>
                                                                                       {
                                                                                           Key = x.Key, Value = x.Value
                                                                                       })
                                                                              .ToArray();
                ListUpdated?.Invoke(this, e);
                break;
            }

            case ListChangedType.ItemMoved:
            case ListChangedType.ItemChanged:
            {
                // Moves and edits report only when content differs; e.g. with snapshot [("a",1)],
                // changing Value to 2 means ("a",1) is no longer found, so the snapshot is
                // refreshed and ListUpdated fires.
                if (IsArrayDifferent((BindingListWithRemove<KeyValuePair<T>>)sender))
                {
                    myLastArray = ((BindingListWithRemove<KeyValuePair<T>>)sender).Select(x => new KeyValuePair<T>
                                                                                           {
                                                                                               Key = x.Key, Value = x.Value
                                                                                           })
                                                                                  .ToArray();
                    ListUpdated?.Invoke(this, e);
                }

                break;
            }
        }
    }

    private void HandleListBeforeRemove(object sender, ListChangedEventArgs e)
    {
        // Only deletions are forwarded; the snapshot stays as it was, so the next ItemChanged or
        // ItemMoved sees a count mismatch and reports.
        if (e.ListChangedType == ListChangedType.ItemDeleted)
        {
            ListUpdated?.Invoke(this, e);
        }
    }

    private bool IsArrayDifferent(BindingListWithRemove<KeyValuePair<T>> aList)
    {
        if (aList.Count != myLastArray.Count())
        {
            return true;
        }

        foreach (KeyValuePair<T> item in myLastArray)
        {
            // Each snapshot item needs some list item with the same key and an equal value; order
            // is not compared, and a match only has to exist, so repeated pairs are not counted.
            if (aList.FirstOrDefault(x => x.Value == null
                                              ? item.Value == null && x.Key == item.Key
                                              : x.Value.Equals(item.Value) && x.Key == item.Key)
             == default(KeyValuePair<T>))
            {
                return true;
            }
        }

        return false;
    }

    private void HandleDGVCellValidating(object sender, DataGridViewCellValidatingEventArgs e)
    {
        if (((DataGridView)sender).Columns[e.ColumnIndex].DataPropertyName == "Key")
        {
            string str = e.FormattedValue.ToString();
            //make sure there are no duplicate keys
            KeyValuePair<T> currRowItem = (KeyValuePair<T>)((DataGridView)sender).Rows[e.RowIndex].DataBoundItem;
            // Other items are compared by reference, so the edited row's own item never counts as
            // a duplicate; key matching is case-sensitive.
            if (((BindingSource)((DataGridView)sender).DataSource).List.Cast<KeyValuePair<T>>().Where(x => x.Key == str && x != currRowItem).Count() > 0)
            {
                // A row with no bound item, such as the placeholder, is never blocked.
                if (currRowItem != null)
                {
                    MessageBox.Show("Each option name must be unique", "Invalid option name", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    e.Cancel = true;
                }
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
        components = new Container();
    }
}
