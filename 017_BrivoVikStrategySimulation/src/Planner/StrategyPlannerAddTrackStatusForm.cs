/*
 * Dialog for picking one of three track status kinds, a start time and a duration, handing the
 * choices back through public properties once it closes. Both constructors seed the property
 * values and then call Initialize, which fills the combo box from the string array, binds the
 * start time box to StartTimeOfTrackStatus and binds the duration box to the property that matches
 * the selection. Each selection change rebinds the duration box, so laps and seconds live in
 * separate properties and switching kinds does not overwrite the other value. Callers check
 * DialogResult, then read SelectedStatus and the matching duration property.
 */
using System;
using System.Windows.Forms;
using DevComponents.DotNetBar;

using BrivoVik.Core.Definitions;
using BrivoVik.WinFormsControls;

using DotNetControl = DevComponents.DotNetBar;
using Enums = BrivoVik.Core.Definitions.Enums;

namespace BrivoVik.StrategySimulation.Planner
{
    public partial class StrategyPlannerAddTrackStatusForm : BaseHHForm
    {

        /// <summary>
        /// Maps the combo box text back to the enum by string comparison; any text other than the
        /// three known strings gives SafetyCar.
        /// </summary>
        public Enums.eTrackStatus SelectedStatus
        {
            get
            {
                switch (cmb_TrackStatus.SelectedValue.ToString())
                {
                    case "Safety Car":
                        return Enums.eTrackStatus.SafetyCar;
                    case "Full Course Yellow":
                        return Enums.eTrackStatus.FullCourseYellow;
                    case "Virtual Safety Car":
                        return Enums.eTrackStatus.VirtualSafetyCar;
                    default:
                        return Enums.eTrackStatus.SafetyCar;
                }
            }
        }
        /// <summary>
        /// These strings must match the case labels in SelectedStatus, the edit constructor and
        /// UpdateDurationLabel exactly, because every mapping is done by string comparison.
        /// </summary>
        private readonly string[] TRACK_STATUS_TYPES = { "Safety Car",
                                                         "Full Course Yellow",
                                                         "Virtual Safety Car"};

        /// <summary>
        /// These initial values stay in effect wherever a constructor does not assign the property;
        /// for example, the add constructor leaves the start time at 1.0.
        /// </summary>
        public double StartTimeOfTrackStatus { get; set; } = 1.0;
        public int LapsDurationOfTrackStatus { get; set; } = 5;
        public double SecondsDurationOfTrackStatus { get; set; } = 2.0;

        /// <summary>
        /// Edit constructor: for SafetyCar the duration counts laps and is truncated by the int
        /// cast (3.7 becomes 3); for the other two kinds it counts seconds. The duration property
        /// that is not assigned keeps its initial value.
        /// </summary>
        public StrategyPlannerAddTrackStatusForm(double aStartTime, double aDuration, Enums.eTrackStatus aTrackStatus)
        {
            InitializeComponent();
            Text = "Edit track status";
            StartTimeOfTrackStatus = aStartTime;

            // Runs before the Text assignments below, so that the combo box already holds the
            // items those strings must match.
            Initialize();
            switch (aTrackStatus)
            {
                case Enums.eTrackStatus.SafetyCar:
                    cmb_TrackStatus.Text = "Safety Car";
                    LapsDurationOfTrackStatus = (int)aDuration;
                    break;
                case Enums.eTrackStatus.FullCourseYellow:
                    cmb_TrackStatus.Text = "Full Course Yellow";
                    SecondsDurationOfTrackStatus = aDuration;
                    break;
                case Enums.eTrackStatus.VirtualSafetyCar:
                    cmb_TrackStatus.Text = "Virtual Safety Car";
                    SecondsDurationOfTrackStatus = aDuration;
                    break;
                default:
                    cmb_TrackStatus.Text = "Safety Car";
                    LapsDurationOfTrackStatus = (int)aDuration;
                    break;
            }

        }

        /// <summary>
        /// Add constructor: the caller supplies both duration values, and the start time keeps its
        /// initial 1.0.
        /// </summary>
        public StrategyPlannerAddTrackStatusForm(double secondOfDurationOfTrackStatus, int lapsDurationOfTrackStatus)
        {
            InitializeComponent();
            Text = "Add new track status";
            SecondsDurationOfTrackStatus = secondOfDurationOfTrackStatus;
            LapsDurationOfTrackStatus = lapsDurationOfTrackStatus;

            Initialize();
        }

        private void Initialize()
        {
            // Preset to Cancel, so closing the window any way other than the OK button reports
            // Cancel.
            DialogResult = DialogResult.Cancel;

            cmb_TrackStatus.DataSource = TRACK_STATUS_TYPES;

            cmb_TrackStatus.SelectedValueChanged += Cmb_TrackStatus_SelectedValueChanged;

            // With formatting enabled and OnPropertyChanged, the typed text is parsed and written
            // back into StartTimeOfTrackStatus as the user edits it.
            tb_StartTime.DataBindings.Add("Text", this, "StartTimeOfTrackStatus", true, DataSourceUpdateMode.OnPropertyChanged);

            // Called once here so that the label and the binding match the initial selection
            // before any change event fires.
            UpdateDurationLabel();
        }

        private void Cmb_TrackStatus_SelectedValueChanged(object sender, EventArgs e)
        {
            UpdateDurationLabel();
        }

        private void UpdateDurationLabel()
        {
            switch (cmb_TrackStatus.SelectedValue.ToString())
            {
                case "Safety Car":
                    lci_Duration.Text = "Duration [Laps]:";
                    // Clearing first is required because WinForms throws if two bindings in a
                    // control's collection target the same property, Text here.
                    tb_Duration.DataBindings.Clear();
                    tb_Duration.DataBindings.Add("Text", this, "LapsDurationOfTrackStatus", true, DataSourceUpdateMode.OnPropertyChanged);
                    break;
                case "Full Course Yellow":
                case "Virtual Safety Car":
                    lci_Duration.Text = "Duration [s]:";
                    tb_Duration.DataBindings.Clear();
                    tb_Duration.DataBindings.Add("Text", this, "SecondsDurationOfTrackStatus", true, DataSourceUpdateMode.OnPropertyChanged);
                    break;
                // Any unknown text leaves the label and the current binding unchanged.
                default:
                    break;
            }
        }

        private void btn_OK_Click(object sender, EventArgs e)
        {
            DialogResult = DialogResult.OK;
            Close();
        }

        private void btn_Cancel_Click(object sender, EventArgs e)
        {
            DialogResult = DialogResult.Cancel;
            Close();
        }
    }
}
