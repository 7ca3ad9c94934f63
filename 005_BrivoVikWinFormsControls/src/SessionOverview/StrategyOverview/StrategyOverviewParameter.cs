using System;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Windows.Forms;
using BeldeVel.Core.WinForms.UpDownItemManagement;


namespace BrivoVik.WinFormsControls.SessionOverview.StrategyOverview
{
    /// <summary>
    /// Represents one parameter within the strategy overview
    /// </summary>
    public partial class StrategyOverviewParameter : UserControl, IUpDownRemovableParameter, INotifyPropertyChanged
    {
        /// <summary>
        /// Selected parameter. Bindable to the combo box "SelectedItem".
        /// </summary>
        public string SelectedParameterValue
        {
            get => _selectedParameterValue;
            set
            {
                // Ordinal comparison, so setting the same text, or null over null, raises nothing.
                if (string.Equals(_selectedParameterValue, value, StringComparison.Ordinal)) return;
                _selectedParameterValue = value;
                OnPropertyChanged();
            }
        }

        private string _selectedParameterValue;

        /// <summary>
        /// Initialises the control with a list of possible parameters, the first one being selected by default
        /// </summary>
        /// <param name="aPossibleParameters">The possible parameters to be provided as options in the combobox</param>
        public StrategyOverviewParameter(string[] aPossibleParameters)
        {
            InitializeComponent();

            //Setup Combo Box
            cmb_SelectedParameter.DataSource = aPossibleParameters;

            //Add the binding for the selected parameter to the combo box selection
            cmb_SelectedParameter.DataBindings.Add("SelectedItem", this, nameof(SelectedParameterValue), false, DataSourceUpdateMode.OnPropertyChanged);
        }

        /// <summary>
        /// Initialises the control with a list of possible parameters and the selected one out of it
        /// </summary>
        /// <param name="aParameter">The parameter that should be selected by default in the combobox</param>
        /// <param name="aPossibleParameters">The possible parameters to be provided as options in the combobox</param>
        public StrategyOverviewParameter(string aParameter, string[] aPossibleParameters)
        {
            InitializeComponent();

            // Assigned before the data source and binding are set up, so the binding starts from
            // this value instead of the combo box's first item.
            SelectedParameterValue = aParameter;
            
            cmb_SelectedParameter.DataSource = aPossibleParameters;

            //Add the binding for the selected parameter to the combo box selection
            cmb_SelectedParameter.DataBindings.Add("SelectedItem", this, nameof(SelectedParameterValue), false, DataSourceUpdateMode.OnPropertyChanged);
        }

        public Control ParameterDisplayControl
        {
            get
            {
                // The control itself is the element the manager places as a row.
                return this;
            }
        }

        public event EventHandler<UpDownRemovableParameterChangeEventArgs> MoveParameterDown;
        public event EventHandler<UpDownRemovableParameterChangeEventArgs> MoveParameterUp;
        public event EventHandler<UpDownRemovableParameterChangeEventArgs> RemoveParameter;

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// CallerMemberName supplies the calling property's name. The combo box binding listens to
        /// this event to keep SelectedItem in sync.
        /// </summary>
        protected void OnPropertyChanged([CallerMemberName] string propertyName = null)
        {
            OnPropertyChanged(new PropertyChangedEventArgs(propertyName));
        }

        protected virtual void OnPropertyChanged(PropertyChangedEventArgs eventArgs)
        {
            PropertyChanged?.Invoke(this, eventArgs);
        }

        private void btn_Up_Click(object sender, EventArgs e)
        {
            // Only raises the event with this row as payload; any reordering is left to
            // subscribers.
            MoveParameterUp?.Invoke(this, new UpDownRemovableParameterChangeEventArgs(this));
        }

        private void btn_Down_Click(object sender, EventArgs e)
        {
            MoveParameterDown?.Invoke(this, new UpDownRemovableParameterChangeEventArgs(this));
        }

        private void btn_Remove_Click(object sender, EventArgs e)
        {
            // Removal is raised only when the user answers Yes; answering No leaves the row in
            // place.
            if (MessageBox.Show("Are you sure you want to remove this parameter from the strategy overview", "Confirm Delete", MessageBoxButtons.YesNo, MessageBoxIcon.Question) == System.Windows.Forms.DialogResult.Yes)
                RemoveParameter?.Invoke(this, new UpDownRemovableParameterChangeEventArgs(this));
        }
    }
}
