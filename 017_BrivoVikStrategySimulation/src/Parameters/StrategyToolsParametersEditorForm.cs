using System;
using System.Windows.Forms;
using BrivoVik.WinFormsControls;

namespace BrivoVik.StrategySimulation.Parameters
{
    /// <summary>
    /// Edits the strategy tools parameters in place (name, race length and the parameter set of
    /// each car); the caller raises ParametersChanged once the dialog is closed.
    /// </summary>
    public class StrategyToolsParametersEditorForm : BaseHHForm
    {
        private readonly PropertyGrid _grid;

        public StrategyToolsParametersEditorForm(StrategyToolsParameters parameters)
        {
            Text = "Strategy Parameters";
            Width = 600;
            Height = 700;
            StartPosition = FormStartPosition.CenterParent;

            _grid = new PropertyGrid { Dock = DockStyle.Fill, SelectedObject = parameters };
            var btnClose = new Button { Text = "Close", Dock = DockStyle.Bottom, DialogResult = DialogResult.OK };
            Controls.Add(_grid);
            Controls.Add(btnClose);
            AcceptButton = btnClose;
        }
    }
}
