using System;
using System.Collections;
using System.Windows.Forms;
using BeldeVel.StrategySimulation;
using BrivoVik.WinFormsControls;

namespace BrivoVik.StrategySimulation.Parameters
{
    /// <summary>
    /// Edits the strategy tools parameters in place (name, race length and the parameter set of
    /// each car); the caller raises ParametersChanged once the dialog is closed. The engine maps
    /// and tyre specs of a set are hidden from the grid, so the selected set's lists stand beside it.
    /// </summary>
    public class StrategyToolsParametersEditorForm : BaseHHForm
    {
        private readonly PropertyGrid _grid;
        private readonly ComboBox _sets;
        private readonly DataGridView _engineMaps;
        private readonly DataGridView _tyreSpecs;

        public StrategyToolsParametersEditorForm(StrategyToolsParameters parameters)
        {
            Text = "Strategy Parameters";
            Width = 1200;
            Height = 700;
            StartPosition = FormStartPosition.CenterParent;

            _grid = new PropertyGrid { Dock = DockStyle.Fill, SelectedObject = parameters };
            _sets = new ComboBox { Dock = DockStyle.Top, DropDownStyle = ComboBoxStyle.DropDownList, DisplayMember = nameof(StrategyToolsParameterSet.Name), DataSource = parameters.StrategyToolsParameterSets };
            _sets.SelectedIndexChanged += (sender, e) => ShowSelectedSet();
            // Rows are added by the lists' Add buttons: Mono's grid loses a row typed into its new row.
            _engineMaps = new DataGridView { Dock = DockStyle.Top, Height = 200, AllowUserToAddRows = false };
            _tyreSpecs = new DataGridView { Dock = DockStyle.Fill, AllowUserToAddRows = false };
            var pnlLists = new Panel { Dock = DockStyle.Right, Width = 650 };
            pnlLists.Controls.Add(_tyreSpecs);
            pnlLists.Controls.Add(ListBar("Tyre specs", _tyreSpecs, set => set.TyreSpecsBindable.Add(new TyreSpecParameters())));
            pnlLists.Controls.Add(_engineMaps);
            pnlLists.Controls.Add(ListBar("Engine maps", _engineMaps, set => set.EngineMapsBindable.Add(new EngineMapParameters())));
            pnlLists.Controls.Add(_sets);
            pnlLists.Controls.Add(new Label { Text = "Parameter set", Dock = DockStyle.Top });
            var btnClose = new Button { Text = "Close", Dock = DockStyle.Bottom, DialogResult = DialogResult.OK };
            Controls.Add(_grid);
            Controls.Add(pnlLists);
            Controls.Add(btnClose);
            AcceptButton = btnClose;
            ShowSelectedSet();
            // Unbound once closed: Mono keeps a disposed grid bound, and the next editor's rows then fail in it.
            FormClosed += (sender, e) => { _sets.DataSource = null; ShowSelectedSet(); };
        }

        private StrategyToolsParameterSet SelectedSet => _sets.SelectedItem as StrategyToolsParameterSet;

        private void ShowSelectedSet()
        {
            _engineMaps.DataSource = SelectedSet?.EngineMapsBindable;
            _tyreSpecs.DataSource = SelectedSet?.TyreSpecsBindable;
        }

        private ToolStrip ListBar(string title, DataGridView list, Action<StrategyToolsParameterSet> add)
        {
            var bar = new ToolStrip { Dock = DockStyle.Top, GripStyle = ToolStripGripStyle.Hidden };
            bar.Items.Add(new ToolStripLabel(title));
            bar.Items.Add("Add", null, (sender, e) => { if (SelectedSet != null) add(SelectedSet); });
            bar.Items.Add("Remove", null, (sender, e) => { if (list.CurrentRow != null) ((IList)list.DataSource).RemoveAt(list.CurrentRow.Index); });
            return bar;
        }
    }
}
