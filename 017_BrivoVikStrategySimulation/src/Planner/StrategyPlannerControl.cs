/*
 * Wraps a StrategyPlannerOverview in a ribbon bar whose buttons each run one of the overview's
 * commands. Two of those commands first run local steps: one asks the user for a track status, the
 * other picks a reference strategy. Durations arrive in hours and are multiplied by 3600 both at
 * construction and in UpdateSessionLength. UI update messages go straight to the overview. Saving
 * writes the scenario name and an Overview element that the overview fills, and loading reads them
 * back by element name.
 */
using System;
using System.Windows.Forms;
using System.Xml;
using BeldeVel.Core.NETStandard.Helpers;
using BrivoVik.Core.Definitions.Enums;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using DevComponents.DotNetBar;

namespace BrivoVik.StrategySimulation.Planner
{
    /// <summary>
    /// One race scenario of the strategy planner worksheet (one tab): its name and the strategy
    /// overview that plans and simulates the cars' strategies. The worksheet hands the race
    /// duration in hours; the overview counts in seconds.
    /// </summary>
    public class StrategyPlannerControl : UserControl, ISaveableToXML
    {
        /// <summary>
        /// Created once in the constructor and exposed unchanged through Overview.
        /// </summary>
        private readonly StrategyPlannerOverview _overview;

        /// <summary>
        /// Kept only to hand to each track status period the dialog creates.
        /// </summary>
        private readonly IStrategyPlannerOptions _options;

        public StrategyPlannerControl(IStrategyPlannerOptions options, double raceDurationHours)
        {
            _options = options;
            // Example: 2.5 hours reaches the overview as 9000 seconds.
            _overview = new StrategyPlannerOverview(options, raceDurationHours * 3600) { Dock = DockStyle.Fill };
            Controls.Add(_overview);

            // The scenario's commands, in a bar above its overview as the worksheet's own bar.
            RibbonBar = new RibbonBar { Dock = DockStyle.Top, Height = 70, Text = "Scenario" };
            // The lambda adapts AddStrategy to the parameterless Action that AddCommand takes; the
            // other commands are passed as method groups.
            AddCommand("Add Strategy", Properties.Resources.AddStrategy_16, () => _overview.AddStrategy());
            AddCommand("Duplicate Strategy", Properties.Resources.AddStrategy_16, _overview.DuplicateStrategy);
            AddCommand("Delete Strategy", Properties.Resources.RemoveStrategy_16, _overview.DeleteSelectedStrategy);
            AddCommand("Add Stint", Properties.Resources.AddStint_16, _overview.AddStintToSelectedStrategy);
            AddCommand("Add Previous Stint", Properties.Resources.AddStint_16, _overview.AddPreviousStintToSelectedStrategy);
            AddCommand("Delete Stint", Properties.Resources.RemoveStint_16, _overview.DeleteSelectedStint);
            AddCommand("Add Track Status", Properties.Resources.AddTrackStatus_16, AddTrackStatusPlan);
            AddCommand("Generate Strategy", Properties.Resources.GenerateStrategy_16, _overview.GenerateStrategy);
            AddCommand("Sensitivity", Properties.Resources.GenerateStrategy_16, RunSensitivity);
            // Added after the Fill-docked overview, so the overview is laid out last and fills
            // only the space the Top-docked bar leaves.
            Controls.Add(RibbonBar);
        }

        public RibbonBar RibbonBar { get; }

        /// <summary>
        /// Each button calls its command on Click and shows its image above its text.
        /// </summary>
        private void AddCommand(string text, System.Drawing.Image image, Action command)
        {
            ButtonItem button = new ButtonItem { Text = text, Image = image, ImagePosition = eImagePosition.Top };
            button.Click += (sender, e) => command();
            RibbonBar.Items.Add(button);
        }

        private void AddTrackStatusPlan()
        {
            using StrategyPlannerAddTrackStatusForm form = new(2.0, 5);
            // A cancelled or otherwise non-OK dialog adds no period.
            if (form.ShowDialog() != DialogResult.OK)
                return;

            // The form's start time and seconds are the overview's seconds; a safety car lasts laps.
            switch (form.SelectedStatus)
            {
                case eTrackStatus.SafetyCar:
                    // Each planned period gets a new Guid of its own.
                    _overview.AddTrackStatusPlan(new StrategyPlannerProjectedSafetyCarPeriod(Guid.NewGuid(), form.StartTimeOfTrackStatus, form.LapsDurationOfTrackStatus, _options));
                    break;
                case eTrackStatus.VirtualSafetyCar:
                    _overview.AddTrackStatusPlan(new StrategyPlannerProjectedVscPeriod(Guid.NewGuid(), form.StartTimeOfTrackStatus, form.SecondsDurationOfTrackStatus, _options));
                    break;
                // Any status other than the two above, not only full course yellow, becomes an FCY
                // period measured in seconds.
                default:
                    _overview.AddTrackStatusPlan(new StrategyPlannerProjectedFcyPeriod(Guid.NewGuid(), form.StartTimeOfTrackStatus, form.SecondsDurationOfTrackStatus, _options));
                    break;
            }
        }

        /// <summary>
        /// Once set here, the reference stays: a later run finds it non-null and does not take up a
        /// new selection.
        /// </summary>
        private void RunSensitivity()
        {
            // The gaps are measured to the reference strategy: the selected one when none is set.
            if (_overview.ReferenceStrategy is null)
                _overview.ReferenceStrategy = _overview.SelectedStrategy;
            // If no strategy is selected either, the reference is still null and no sensitivity
            // run starts.
            if (_overview.ReferenceStrategy is not null)
                _overview.RunSensitivity();
        }

        /// <summary>
        /// Starts empty; LoadFromXML replaces it only when a StrategyName element is present.
        /// </summary>
        public string StrategyName { get; set; } = "";

        public StrategyPlannerOverview Overview => _overview;

        /// <summary>
        /// Example: 3 hours is passed on as 10800 seconds.
        /// </summary>
        public void UpdateSessionLength(double raceDurationHours)
        {
            // The extra time goes with the duration (SetRaceDuration reads both) and stays as it is.
            _overview.SetRaceDuration(raceDurationHours * 3600, _overview.ExtraTimeSeconds, aSendMessage: false);
        }

        public void ReceiveUIUpdateMessage(IUIUpdateMessage anUpdateMessage)
        {
            _overview.ReceiveUIUpdateMessage(anUpdateMessage);
        }

        /// <summary>
        /// The Overview element is appended before the overview writes into it.
        /// </summary>
        public void SaveToXML(XmlElement element)
        {
            XmlElement nameEle = element.OwnerDocument.CreateElement("StrategyName");
            nameEle.InnerText = StrategyName;
            element.AppendChild(nameEle);

            XmlElement overviewEle = element.OwnerDocument.CreateElement("Overview");
            element.AppendChild(overviewEle);
            _overview.SaveToXML(overviewEle);
        }

        public void LoadFromXML(XmlElement element)
        {
            // Children are matched by name, so their order is free. Other nodes are ignored, and a
            // missing Overview leaves the overview as it was built.
            foreach (XmlNode node in element.ChildNodes)
            {
                if (node.Name == "StrategyName")
                    StrategyName = node.InnerText;
                else if (node.Name == "Overview")
                    _overview.LoadFromXML((XmlElement)node);
            }
        }
    }
}
