/*
 * Lets the user edit one planner stint in a dialog: lap count, engine map, driver, timed
 * refuelling, manual pit-stop time, the maximize flag and a status and specification for each of
 * the four tyres. The constructor copies the stint's values into the form's public properties and
 * then binds the controls to those properties, so edits land in the properties rather than in the
 * stint. In simplified mode, a single tyre-change checkbox replaces the per-tyre rows and the
 * constructor returns early. OK resolves the combo selections back into list objects, sets
 * DialogResult to OK and closes.
 */
using BeldeVel.Core.NETStandard.Extensions;
using BrivoVik.StrategySimulation.Planner;
using BrivoVik.WinFormsControls;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;

namespace BrivoVik.StrategySimulation.Planner
{
    public partial class StrategyPlannerStintOptionsForm : BaseHHForm
    {
        /// <summary>
        /// Kept so that combo indices can be mapped back to objects in btn_OK_Click; combo
        /// positions match list positions because the combos are filled in list order.
        /// </summary>
        private IList<IStrategyPlannerTyreSpecParameters> _tyreSpecifications;
        private IList<IStrategyPlannerEngineMapParameters> _engineMaps;

        public string DriverID { get; set; }
        public bool MaximizeStint { get; set; } = true;

        public StrategyPlannerStintOptionsForm(StrategyPlannerStint stint, bool allowChangeCb, List<string> driversList, bool simplifiedOptions)
        {
            InitializeComponent();
            // Cancel is the default, so closing the window any way other than OK reports Cancel.
            DialogResult = DialogResult.Cancel;

            _tyreSpecifications = stint.Owner.Parameters.TyreSpecs;
            _engineMaps = stint.Owner.Parameters.EngineMaps;

            // The values are assigned before the bindings below are added, so each control starts
            // out showing the stint's value.
            StintLength = stint.NumberOfLaps;
            StintEngineMap = stint.EngineMap;
            TimedRefueling = stint.TimedFill;
            ManualPitStopTimeEnabled = stint.ManualPitStopTimeEnabled;
            ManualPitStopTime = stint.ManualPitStopTime;
            MaximizeStint = stint.Maximize;

            // Formatting is enabled, so the lap count and stop time are converted between text and
            // their numeric property types; with OnPropertyChanged, each edit is written to the
            // property straight away.
            tb_StintLength.DataBindings.Add("Text", this, "StintLength", true, DataSourceUpdateMode.OnPropertyChanged);
            chb_TimedRefueling.DataBindings.Add("Checked", this, "TimedRefueling", true, DataSourceUpdateMode.OnPropertyChanged);
            chb_ManualStopTimeEnabled.DataBindings.Add("Checked", this, "ManualPitStopTimeEnabled", true, DataSourceUpdateMode.OnPropertyChanged);
            tb_ManualStopTime.DataBindings.Add("Text", this, "ManualPitStopTime", true, DataSourceUpdateMode.OnPropertyChanged);
            cb_maximize.DataBindings.Add("Checked", this, "MaximizeStint", true, DataSourceUpdateMode.OnPropertyChanged);

            if (simplifiedOptions)
            {
                this.Height = 170;

                // The tyres count as changed if any one of them is changed; the setter then sets
                // all four statuses to New or Double.
                TyresChanged = stint.ChangeTyreFL || stint.ChangeTyreFR || stint.ChangeTyreRL || stint.ChangeTyreRR;
                // Only one specification can be chosen in this mode, so all four corners take the
                // front-left value. The spec combos stay empty here, so btn_OK_Click leaves these
                // copies as they are.
                TyreSpecificationRR = TyreSpecificationRL = TyreSpecificationFR = TyreSpecificationFL = stint.TyreSpecificationFL;

                lbl_EngineMap.Visible = false;
                cmb_EngineMap.Visible = false;
                tbl_Layout.RowStyles[1].Height = 0;
                tbl_Tyres.Visible = false;

                chb_TyresChanged.DataBindings.Add("Checked", this, "TyresChanged", true, DataSourceUpdateMode.OnPropertyChanged);
                return;
            }

            // For example, ChangeTyreFL = true with ReuseTyreFL = false gives New, while true with
            // true gives Reused.
            StatusFL = BoolToStatus(stint.ChangeTyreFL, stint.ReuseTyreFL);
            StatusFR = BoolToStatus(stint.ChangeTyreFR, stint.ReuseTyreFR);
            StatusRL = BoolToStatus(stint.ChangeTyreRL, stint.ReuseTyreRL);
            StatusRR = BoolToStatus(stint.ChangeTyreRR, stint.ReuseTyreRR);

            TyreSpecificationFL = stint.TyreSpecificationFL;
            TyreSpecificationFR = stint.TyreSpecificationFR;
            TyreSpecificationRL = stint.TyreSpecificationRL;
            TyreSpecificationRR = stint.TyreSpecificationRR;

            // The per-tyre condition combos replace the single tyre-change checkbox, so timed
            // refuelling takes over both columns.
            tbl_Layout.SetColumnSpan(chb_TimedRefueling, 2);
            chb_TyresChanged.Visible = false;

            if (_engineMaps != null && _engineMaps.Count > 0)
            {
                foreach (IStrategyPlannerEngineMapParameters engineMap in _engineMaps)
                {
                    DevComponents.DotNetBar.ComboBoxItem cbi = new DevComponents.DotNetBar.ComboBoxItem { Text = engineMap.Name };
                    cmb_EngineMap.Items.Add(cbi);
                }

                // IndexOf returns -1 when the stint's map is null or not in the list; Math.Max
                // turns that into 0, so the first map is selected.
                cmb_EngineMap.SelectedIndex = Math.Max(_engineMaps.IndexOf(StintEngineMap), 0);
            }
            else
            {
                lbl_EngineMap.Visible = false;
                cmb_EngineMap.Visible = false;
                tbl_Layout.RowStyles[1].Height = 0;
            }

            // The handler is attached after DataSource is set, so filling the list does not change
            // DriverID. DriverID is read explicitly below, once the stint's driver has been
            // selected.
            cmb_Driver.DataSource = driversList;
            cmb_Driver.SelectedValueChanged += Cb_Driver_SelectedValueChanged;
            if (!string.IsNullOrEmpty(stint.DriverId))
            {
                cmb_Driver.SelectedItem = stint.DriverId;
            }
            else
            {
                cmb_Driver.SelectedItem = null;
                
            }
            DriverID = GetDriverID();

            if (_tyreSpecifications != null && _tyreSpecifications.Count > 0)
            {
                foreach (IStrategyPlannerTyreSpecParameters specification in _tyreSpecifications)
                {
                    DevComponents.DotNetBar.ComboBoxItem cbi = new DevComponents.DotNetBar.ComboBoxItem { Text = specification.Name };
                    cmb_SpecificationFL.Items.Add(cbi);
                    cmb_SpecificationFR.Items.Add(cbi);
                    cmb_SpecificationRL.Items.Add(cbi);
                    cmb_SpecificationRR.Items.Add(cbi);
                }

                // Matches on both Name and Guid rather than on object identity. If nothing
                // matches, FirstOrDefault gives null, IndexOf gives -1, and Math.Max falls back to
                // index 0.
                cmb_SpecificationFL.SelectedIndex = Math.Max(_tyreSpecifications.IndexOf(_tyreSpecifications.FirstOrDefault(x => x.Name == TyreSpecificationFL.Name &&  x.Guid ==TyreSpecificationFL.Guid)), 0);
                cmb_SpecificationFR.SelectedIndex = Math.Max(_tyreSpecifications.IndexOf(_tyreSpecifications.FirstOrDefault(x => x.Name == TyreSpecificationFR.Name && x.Guid == TyreSpecificationFR.Guid)), 0);
                cmb_SpecificationRL.SelectedIndex = Math.Max(_tyreSpecifications.IndexOf(_tyreSpecifications.FirstOrDefault(x => x.Name == TyreSpecificationRL.Name && x.Guid == TyreSpecificationRL.Guid)), 0);
                cmb_SpecificationRR.SelectedIndex = Math.Max(_tyreSpecifications.IndexOf(_tyreSpecifications.FirstOrDefault(x => x.Name == TyreSpecificationRR.Name && x.Guid == TyreSpecificationRR.Guid)), 0);

                int index = _tyreSpecifications.IndexOf(TyreSpecificationRL);
            }
            else
            {
                cmb_SpecificationFL.Visible = false;
                cmb_SpecificationFR.Visible = false;
                cmb_SpecificationRL.Visible = false;
                cmb_SpecificationRR.Visible = false;
            }

            if (allowChangeCb)
            {
                // Each combo gets its own list and binds SelectedValue to one of the Status
                // properties, so choosing a condition runs that property's setter.
                SetStatusCbProperies(cmb_ConditionFL, "StatusFL");
                SetStatusCbProperies(cmb_ConditionFR, "StatusFR");
                SetStatusCbProperies(cmb_ConditionRL, "StatusRL");
                SetStatusCbProperies(cmb_ConditionRR, "StatusRR");
            }

            // When the condition combos are hidden, the statuses keep the values taken from the
            // stint in BoolToStatus.
            cmb_ConditionFL.Visible = allowChangeCb;
            cmb_ConditionFR.Visible = allowChangeCb;
            cmb_ConditionRL.Visible = allowChangeCb;
            cmb_ConditionRR.Visible = allowChangeCb;
        }

        /// <summary>
        /// Builds a list of (display name, enum value) tuples from the DisplayAttribute on each
        /// ePlannerStintTyreStatus member. Item1 is shown and Item2 is the selected value; this
        /// binding has formatting turned off.
        /// </summary>
        private void SetStatusCbProperies(DevComponents.DotNetBar.Controls.ComboBoxEx cb, string propertyBinding)
        {
            cb.DisplayMember = "Item1";
            cb.ValueMember = "Item2";
            cb.DataSource = Enum.GetValues(typeof(ePlannerStintTyreStatus)).Cast<Enum>().Select(value => new Tuple<string, Enum>(value.GetAttribute<System.ComponentModel.DataAnnotations.DisplayAttribute>().Name, value)).ToList();
            cb.DataBindings.Add("SelectedValue", this, propertyBinding, false, DataSourceUpdateMode.OnPropertyChanged);
        }

        /// <summary>
        /// Reuse takes precedence over change, and a tyre that is neither changed nor reused maps
        /// to Double.
        /// </summary>
        private ePlannerStintTyreStatus BoolToStatus(bool tyrechanged, bool tyrereused)
        {
            if(tyrereused)
            {
                return ePlannerStintTyreStatus.Reused;
            }

            if(tyrechanged)
            {
                return ePlannerStintTyreStatus.New;
            }

            return ePlannerStintTyreStatus.Double;
        }


        public int StintLength { get; set; }
        public IStrategyPlannerEngineMapParameters StintEngineMap { get; set; }
        public bool TimedRefueling { get; set; }
        public bool TyresChanged
        {
            get
            {
                // Only New counts as a change. For example, Reused on all four corners reads as
                // false, and writing that false back would turn all four into Double.
                return StatusFL == ePlannerStintTyreStatus.New
                    || StatusFR == ePlannerStintTyreStatus.New
                    || StatusRL == ePlannerStintTyreStatus.New
                    || StatusRR == ePlannerStintTyreStatus.New;
            }
            set
            {
                StatusFL = StatusFR = StatusRL = StatusRR = value? ePlannerStintTyreStatus.New : ePlannerStintTyreStatus.Double;
            }
        }

        private ePlannerStintTyreStatus _statusFL;

        public ePlannerStintTyreStatus StatusFL
        {
            get { return _statusFL; }
            set
            {
                // Assigning the current value returns early and leaves the specification combo's
                // Enabled state as it is.
                if (_statusFL == value)
                {
                    return;
                }

                _statusFL = value;

                // A tyre left on as Double gets no new specification, so its specification combo
                // is disabled; New and Reused keep it enabled.
                cmb_SpecificationFL.Enabled = _statusFL != ePlannerStintTyreStatus.Double;
            }
        }
        private ePlannerStintTyreStatus _statusFR;
        public ePlannerStintTyreStatus StatusFR
        {
            get { return _statusFR; }
            set
            {
                if (_statusFR == value)
                {
                    return;
                }

                _statusFR = value;

                cmb_SpecificationFR.Enabled = _statusFR != ePlannerStintTyreStatus.Double;
            }
        }
        private ePlannerStintTyreStatus _statusRL;
        public ePlannerStintTyreStatus StatusRL
        {
            get { return _statusRL; }
            set
            {
                if (_statusRL == value)
                {
                    return;
                }

                _statusRL = value;

                cmb_SpecificationRL.Enabled = _statusRL != ePlannerStintTyreStatus.Double;
            }
        }
        private ePlannerStintTyreStatus _statusRR;
        public ePlannerStintTyreStatus StatusRR
        {
            get { return _statusRR; }
            set
            {
                if (_statusRR == value)
                {
                    return;
                }

                _statusRR = value;

                cmb_SpecificationRR.Enabled = _statusRR != ePlannerStintTyreStatus.Double;
            }
        }

        public IStrategyPlannerTyreSpecParameters TyreSpecificationFL { get; set; }
        public IStrategyPlannerTyreSpecParameters TyreSpecificationFR { get; set; }
        public IStrategyPlannerTyreSpecParameters TyreSpecificationRL { get; set; }
        public IStrategyPlannerTyreSpecParameters TyreSpecificationRR { get; set; }

        public bool ManualPitStopTimeEnabled { get; set; }
        public double ManualPitStopTime { get; set; }

        private void btn_OK_Click(object sender, EventArgs e)
        {
            // A SelectedIndex of -1 means nothing is selected, and the engine map keeps the value
            // copied from the stint.
            if (_engineMaps != null && _engineMaps.Count > 0 && cmb_EngineMap.SelectedIndex >= 0)
            {
                StintEngineMap = _engineMaps[cmb_EngineMap.SelectedIndex];
            }

            // Only the front-left index is checked; the other three combos are filled from the
            // same list in the constructor.
            if (_tyreSpecifications != null && _tyreSpecifications.Count > 0 && cmb_SpecificationFL.SelectedIndex >= 0)
            {
                // Converts combo positions back into specification objects; this depends on the
                // combos holding the list's items in list order.
                TyreSpecificationFL = _tyreSpecifications[cmb_SpecificationFL.SelectedIndex];
                TyreSpecificationFR = _tyreSpecifications[cmb_SpecificationFR.SelectedIndex];
                TyreSpecificationRL = _tyreSpecifications[cmb_SpecificationRL.SelectedIndex];
                TyreSpecificationRR = _tyreSpecifications[cmb_SpecificationRR.SelectedIndex];
            }

            DialogResult = DialogResult.OK;
            Close();
        }

        private string GetDriverID()
        {
            // Returns an empty string rather than null when no driver is selected.
            if (cmb_Driver.SelectedItem == null)
                return "";
            else
                return (string)cmb_Driver.SelectedItem;

        }
        private void Cb_Driver_SelectedValueChanged(object sender, EventArgs e)
        {
            // Keeps DriverID in step with the driver combo, since that combo has no data binding.
            DriverID = GetDriverID();
        }

        private void btn_Cancel_Click(object sender, EventArgs e)
        {
            DialogResult = DialogResult.Cancel;
            Close();
        }

        private void tb_ManualStopTime_TextChanged(object sender, EventArgs e)
        {
            // Clearing the stop-time text also unchecks the manual stop-time option, so the option
            // is not left on with no value shown.
            if(tb_ManualStopTime.Text == "" && chb_ManualStopTimeEnabled.Checked)
            {
                chb_ManualStopTimeEnabled.Checked = false;
            }
        }
    }
}
