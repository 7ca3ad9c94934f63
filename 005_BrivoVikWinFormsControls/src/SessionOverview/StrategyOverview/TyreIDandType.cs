/*
 * A small panel that shows one stint tyre's ID, type and new-tyre flag, laid out by the designer
 * file. SetStintTyre binds the three controls to a StintTyre with formatting on, and edits are
 * written back when a control is validated. RefreshBindings re-reads the values from the source
 * and assumes each control's first binding is the one SetStintTyre added.
 */
using BrivoVik.Core.Definitions.DataContainers;
using System.Windows.Forms;

namespace BrivoVik.WinFormsControls.SessionOverview.StrategyOverview
{
    public partial class TyreIDandType : UserControl
    {
        public TyreIDandType()
        {
            InitializeComponent();
        }

        public void SetStintTyre(StintTyre aStintTyre)
        {
            // Calling SetStintTyre a second time would add another binding to the same property,
            // which WinForms rejects with an exception.
            this.tb_TyreID.DataBindings.Add("Text", aStintTyre, nameof(StintTyre.TyreID), true, System.Windows.Forms.DataSourceUpdateMode.OnValidation);
            this.tb_TyreType.DataBindings.Add("Text", aStintTyre, nameof(StintTyre.TyreType), true, System.Windows.Forms.DataSourceUpdateMode.OnValidation);
            this.chb_IsTyreNew.DataBindings.Add("Checked", aStintTyre, nameof(StintTyre.IsNew), true, System.Windows.Forms.DataSourceUpdateMode.OnValidation);
        }

        public void RefreshBindings()
        {
            // Pulls the current source values into the controls, for use after the StintTyre
            // changes elsewhere; this needs SetStintTyre to have run first, or DataBindings[0]
            // does not exist.
            this.tb_TyreID.DataBindings[0].ReadValue();
            this.tb_TyreType.DataBindings[0].ReadValue();
            this.chb_IsTyreNew.DataBindings[0].ReadValue();
        }
    }
}
