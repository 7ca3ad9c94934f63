/*
 * Holds display and layout settings for a strategy planner chart, and mirrors a
 * StrategyToolsParameters object as a list of per-car parameter entries, one for each parameter
 * set, keyed by the set's name. The constructor subscribes to the parameters' change events. When
 * the parameters change, the car list is rebuilt before ParametersChanged is re-raised, and
 * race-duration changes are forwarded unchanged. XML loading and saving do nothing here.
 */
using BeldeVel.Core.NETStandard.Helpers;
using BrivoVik.StrategySimulation.Parameters;
using BrivoVik.WinFormsControls.SessionOverview.BaseItems;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Xml;

namespace BrivoVik.StrategySimulation.Planner
{
    public class StrategyPlannerOptions : IStrategyPlannerOptions, IBaseOverviewOptions, INotifyPropertyChanged, ISaveableToXML
    {
        private StrategyToolsParameters _parameters = null;

        public double RaceDuration { get; set; }

        public event EventHandler RaceDurationChanged;
        public event EventHandler ParametersChanged;
        public event PropertyChangedEventHandler PropertyChanged;

        public bool BlackBackground { get; set; } = true;

        public int ElementsXOffset { get; set; } = 50;

        public int HeightForRow { get; set; } = 60;

        public double SecondsPerWidthUnit { get; set; } = 30;

        public bool SimplifiedPitStopOptions
        {
            get { return false; } // false == not simplified
        }

        public int SpacingBetweenElementOwners { get; set; } = 4;

        /// <summary>
        /// Indicates whether selected elements should be highlighted
        /// </summary>
        public bool HighlightSelectedElements { get; set; } = true;

        /// <summary>
        /// Width to show at the right of the chart
        /// </summary>
        public float AdditionalWidthToShowAtRight { get; set; } = 150F;

        /// <summary>
        /// Scaling factor for x axis width
        /// </summary>
        public double XAxisScaling
        {
            get; set;
        } = 1.0;

        public bool ShowSendStrategyButton { get { return true; } }

        public IList<IStrategyPlannerCarParameters> CarParameters { get; set; }

        public eXAxisMode XAxisMode { get; set; }

        public StrategyPlannerOptions(StrategyToolsParameters aParameters)
        {
            // With null parameters the constructor returns at once, so no change events are hooked
            // and CarParameters stays null.
            if (aParameters == null)
            {
                return;
            }

            _parameters = aParameters;
            _parameters.RaceDurationChanged += new EventHandler(_parameters_RaceDurationChanged);
            _parameters.ParametersChanged += new EventHandler(_parameters_ParametersChanged);

            CarParameters = new List<IStrategyPlannerCarParameters>();
            foreach (StrategyToolsParameterSet lParameterSet in aParameters.StrategyToolsParameterSets)
            {
                CarParameters.Add(new StrategyPlannerCarParameters(_parameters, lParameterSet.Name));
            }
        }

        void _parameters_ParametersChanged(object sender, EventArgs e)
        {
            // A new list replaces the old one rather than being cleared, so a caller still holding
            // the previous list keeps the old entries.
            CarParameters = new List<IStrategyPlannerCarParameters>();
            foreach (StrategyToolsParameterSet lParameterSet in _parameters.StrategyToolsParameterSets)
            {
                CarParameters.Add(new StrategyPlannerCarParameters(_parameters, lParameterSet.Name));
            }
            // The rebuild happens first so handlers already see the new entries; the sender is
            // this options object and the original EventArgs are passed through.
            ParametersChanged?.Invoke(this, e);
        }

        void _parameters_RaceDurationChanged(object sender, EventArgs e)
        {
            // Re-raised with this object as sender, so subscribers do not need access to the
            // underlying parameters.
            RaceDurationChanged?.Invoke(this, e);
        }

        public IStrategyPlannerCarParameters GetDefaultParameters
        {
            get
            {
                // Matches the name "ALL" exactly and returns null when no parameter set carries
                // that name.
                return CarParameters.FirstOrDefault(x => x.Name == "ALL");
            }
        }

        public void LoadFromXML(XmlElement anElement)
        {
        }

        public void SaveToXML(XmlElement anElement)
        {
        }

        public bool OutlineRows { get; set; }
    }
}
