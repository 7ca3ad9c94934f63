/*
 * Combo box that pushes a committed selection straight into its data source when bound on
 * SelectedItem.
 */
using System.ComponentModel;
using System.Linq.Expressions;
using DevComponents.DotNetBar.Controls;

namespace BrivoVik.WinFormsControls;

public class BindableComboBoxEx : ComboBoxEx
{
    private IContainer components;

    protected override void OnSelectionChangeCommitted(EventArgs e)
    {
        base.OnSelectionChangeCommitted(e);
        // Only SelectedItem bindings in OnPropertyChanged mode are handled; other bindings keep
        // their normal update timing.
        foreach (Binding? binding in from Binding x in DataBindings where x.PropertyName == "SelectedItem" && x.DataSourceUpdateMode == DataSourceUpdateMode.OnPropertyChanged select x)
        {
            // WriteValue stores the new item in the source at once, and ReadValue then shows
            // whatever value the source kept.
            binding.WriteValue();
            binding.ReadValue();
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
