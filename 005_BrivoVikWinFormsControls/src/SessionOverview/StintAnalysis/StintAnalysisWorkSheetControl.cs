/*
 * Builds the stint analysis worksheet. GetStrategyOverview creates a StintAnalysisOverview, which
 * goes into the first tab of a StintAnalysisUserControl, and two RennoFen graphs fill the stint
 * and car graph tabs. Ribbon check boxes are data-bound to the display-option properties. Their
 * setters skip unchanged values and then rebuild both graphs through RefreshCompleteGraph, forward
 * the option to the overview, or do both. The overview's graph-update, filter-refresh and
 * background-change events call back into this control to redraw or re-theme the graphs. Options
 * are saved to XML and loaded back alongside the base worksheet's settings.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using BeldeVel.Core.NETStandard.Helpers;
using BrivoVik.Core.Definitions.Enums;
using BrivoVik.Core.Definitions.UIUpdate.Implementations;
using BrivoVik.WinFormsControls;
using BrivoVik.WinFormsControls.Graphing;
using BrivoVik.WinFormsControls.Helpers;
using BrivoVik.WinFormsControls.SessionOverview.BaseItems;
using BrivoVik.WinFormsControls.SessionOverview.StrategyOverview;
using System.Windows.Forms;
using DevComponents.DotNetBar;
using OxyPlot.Series;

namespace BrivoVik.WinFormsControls.SessionOverview.StintAnalysis
{
    public class StintAnalysisWorkSheetControl : StrategyOverviewWorksheetControl
    {
        StintAnalysisUserControl _control;
        RennoFen _stintGraph;
        RennoFen _carGraph;
        /// <summary>
        /// Set in GetStrategyOverview. The constructor, RefreshCompleteGraph and most option
        /// setters dereference it, so it must be assigned before they run.
        /// </summary>
        public StintAnalysisOverview _strategyOverview;

        StintAnalysisRibbonBars _ribbonBarContainerControl = new StintAnalysisRibbonBars();

        bool _showLapTimeSeries = true;

        /// <summary>
        /// Like the other display flags below, this setter does nothing for an unchanged value, so
        /// a bound check box re-sending its state causes no rebuild. A real change rebuilds both
        /// graphs.
        /// </summary>
        public bool ShowLapTimeSeries
        {
            get
            {
                return _showLapTimeSeries;
            }
            set
            {
                if (_showLapTimeSeries != value)
                {
                    _showLapTimeSeries = value;
                    RefreshCompleteGraph();
                }
            }
        }

        bool _showBestFitSeries = true;

        public bool ShowBestFitSeries
        {
            get
            {
                return _showBestFitSeries;
            }
            set
            {
                if (_showBestFitSeries != value)
                {
                    _showBestFitSeries = value;
                    RefreshCompleteGraph();
                }
            }
        }

        bool _showEnhancedFiltering = true;
        public bool ShowEnhancedFiltering
        {
            get
            {
                return _showEnhancedFiltering;
            }
            set
            {
                if (_showEnhancedFiltering != value)
                {
                    _showEnhancedFiltering = value;
                    if (_strategyOverview != null)
                    {
                        // Forwarded to the overview first, so RefreshCompleteGraph runs after the
                        // overview already holds the new filtering setting.
                        _strategyOverview.EnhancedFilteringEnabled = _showEnhancedFiltering;
                    }
                    RefreshCompleteGraph();
                }
            }
        }

        bool _showStintRaisingAverageSeries = false;

        public bool ShowStintRaisingAverageSeries
        {
            get
            {
                return _showStintRaisingAverageSeries;
            }
            set
            {
                if (_showStintRaisingAverageSeries != value)
                {
                    _showStintRaisingAverageSeries = value;
                    RefreshCompleteGraph();
                }
            }
        }

        /// <summary>
        /// RefreshCarGraphSelection picks this mode from the car graph combo box index, and saving
        /// stores it by name. It starts as AverageLapTime to match the initial Y axis title set in
        /// the constructor.
        /// </summary>
        eCarSeriesMode _carSeriesMode = eCarSeriesMode.AverageLapTime;
        bool _carSeriesPlotsAllPoints = false;

        public bool CarSeriesPlotsAllPoints
        {
            get
            {
                return _carSeriesPlotsAllPoints;
            }
            set
            {
                if (_carSeriesPlotsAllPoints == value)
                {
                    return;
                }

                _carSeriesPlotsAllPoints = value;
                // Unlike the display flags above, this change goes to the overview together with
                // the current mode and does not call RefreshCompleteGraph here.
                _strategyOverview.UpdateCarSeriesMode(_carSeriesMode, _carSeriesPlotsAllPoints);
            }
        }

        bool _showStintGraphsVsStintLapNumber = false;

        public bool ShowStintGraphsVsStintLapNumber
        {
            get
            {
                return _showStintGraphsVsStintLapNumber;
            }
            set
            {
                if (_showStintGraphsVsStintLapNumber == value)
                {
                    return;
                }

                _showStintGraphsVsStintLapNumber = value;
                // The overview receives the new setting before RefreshCompleteGraph collects the
                // cars' series again.
                _strategyOverview.UpdatePlotStintSeriesVsStintLapNumber(_showStintGraphsVsStintLapNumber);
                RefreshCompleteGraph();
            }
        }

        bool _calculateAverageForRaisingAverage = true;
        
        public bool CalculateAverageForRaisingAverage
        {
            get
            {
                return _calculateAverageForRaisingAverage;
            }
            set
            {
                if (_calculateAverageForRaisingAverage == value)
                {
                    return;
                }

                _calculateAverageForRaisingAverage = value;
                _strategyOverview.UpdateCalculateAverageForRaisingAverage(_calculateAverageForRaisingAverage);
                RefreshCompleteGraph();
            }
        }

        bool _blackBackground = true;

        public bool BlackBackground
        {
            get
            {
                return _blackBackground;
            }
            set
            {
                if(_blackBackground == value)
                {
                    return;
                }
                _blackBackground = value;
                // The graphs are not re-themed here. That happens in
                // HandleStrategyOverviewBlackBackgroundChanged, which is subscribed to the
                // overview's BlackBackgroundChanged event.
                _strategyOverview.BlackBackground = value;
            }
        }

        double _bestLapTolerance = 3.0;
        double _lastLapTolerance = 1.0;
        double _linearFitTolerance = 0.5;

        public StintAnalysisWorkSheetControl(double aSessionLength, int raceDurationLaps) : base(aSessionLength, raceDurationLaps)
        {
            // AddStrategyOverviewToScrollableControl may run before this body, so whichever runs
            // first creates the control and the other reuses it.
            if (_control == null)
            {
                _control = new StintAnalysisUserControl();
            }

            _stintGraph = new RennoFen();
            _stintGraph.Dock = DockStyle.Fill;
            // Each graph is docked into its panel, and the user control serves that panel to the
            // tabbed view as the tab's content.
            _control.StintGraphPanel.Controls.Add(_stintGraph);

            _carGraph = new RennoFen();
            _carGraph.Dock = DockStyle.Fill;
            _control.CarGraphPanel.Controls.Add(_carGraph);

            _carGraph.XAxisTitle = "Session Time";
            _carGraph.YAxisTitle = "Average Lap Time";
            _carGraph.UpdateXAxisFormat(eAxisFormat.Time);

            // Applies the starting theme to both graphs. The handler reads
            // _strategyOverview.BlackBackground, so the overview must already exist when this
            // runs.
            HandleStrategyOverviewBlackBackgroundChanged(null, null);

            Name = "Stint Analysis";

            _ribbonBarContainerControl.cmb_CarGraphType.SelectedIndexChanged += Cmb_CarGraphType_SelectedIndexChanged;
            // Bindings name their target properties as strings and use OnPropertyChanged, so each
            // check box click calls the matching setter at once, and renaming a property makes its
            // binding fail at runtime. The combo box is not bound; its SelectedIndexChanged is
            // handled instead.
            _ribbonBarContainerControl.chb_LapTimeSeriesVisible.DataBindings.Add("CheckedBindable", this, "ShowLapTimeSeries", true, DataSourceUpdateMode.OnPropertyChanged);
            _ribbonBarContainerControl.chb_BestFitSeriesVisible.DataBindings.Add("CheckedBindable", this, "ShowBestFitSeries", true, DataSourceUpdateMode.OnPropertyChanged);
            _ribbonBarContainerControl.chb_StintRaisingAverageVisible.DataBindings.Add("CheckedBindable", this, "ShowStintRaisingAverageSeries", true, DataSourceUpdateMode.OnPropertyChanged);
            _ribbonBarContainerControl.chb_ShowIndividualLapsForCarGraphs.DataBindings.Add("CheckedBindable", this, "CarSeriesPlotsAllPoints", true, DataSourceUpdateMode.OnPropertyChanged);
            _ribbonBarContainerControl.chb_PlotVersusStintLapNumber.DataBindings.Add("CheckedBindable", this, "ShowStintGraphsVsStintLapNumber", true, DataSourceUpdateMode.OnPropertyChanged);
            _ribbonBarContainerControl.chb_CalculateRaisingAverage.DataBindings.Add("CheckedBindable", this, "CalculateAverageForRaisingAverage", true, DataSourceUpdateMode.OnPropertyChanged);
            _ribbonBarContainerControl.chb_BlackBackground.DataBindings.Add("CheckedBindable", this, "BlackBackground", true, DataSourceUpdateMode.OnPropertyChanged);
            _ribbonBarContainerControl.btn_ExportStints.Click += Btn_ExportStints_Click;
        }

        private void Btn_ExportStints_Click(object sender, EventArgs e)
        {
            _strategyOverview.ExportStints();
        }

        private void Cmb_CarGraphType_SelectedIndexChanged(object sender, EventArgs e)
        {
            RefreshCarGraphSelection();
        }

        /// <summary>
        /// Maps the combo box index to a series mode and a Y axis title; for example, index 2
        /// selects Degradation with the title Lap Time Degradation. Any other index, such as -1
        /// when nothing is selected, keeps the previous mode and title, but the current mode is
        /// still sent to the overview.
        /// </summary>
        private void RefreshCarGraphSelection()
        {
            switch (_ribbonBarContainerControl.cmb_CarGraphType.SelectedIndex)
            {
                case 0: // Average Lap Time
                    _carSeriesMode = eCarSeriesMode.AverageLapTime;
                    _carGraph.YAxisTitle = "Average Lap Time";
                    break;
                case 1: // Base Lap Time
                    _carSeriesMode = eCarSeriesMode.BaseLapTime;
                    _carGraph.YAxisTitle = "Base Lap Time";
                    break;
                case 2: // Degradation
                    _carSeriesMode = eCarSeriesMode.Degradation;
                    _carGraph.YAxisTitle = "Lap Time Degradation";
                    break;
                case 3: // Lap Times
                    _carSeriesMode = eCarSeriesMode.LapTimes;
                    _carGraph.YAxisTitle = "Fuel Corrected Lap Time";
                    break;
                default: // Unknown
                    break;
            }
            _strategyOverview.UpdateCarSeriesMode(_carSeriesMode, _carSeriesPlotsAllPoints);
        }

        private void Btn_FuelParameters_Click(object sender, EventArgs e)
        {
        }

        protected override void AddStrategyOverviewToScrollableControl(StrategyOverview.StrategyOverview aStrategyOverview)
        {
            if (_control == null)
            {
                _control = new StintAnalysisUserControl();
            }

            _control.StrategyOverviewPanel.Controls.Add(aStrategyOverview);
        }

        protected override StrategyOverview.StrategyOverview GetStrategyOverview(double aSessionLength, int raceDurationLaps)
        {
            _strategyOverview = new StintAnalysisOverview(aSessionLength, raceDurationLaps);
            // Subscribing to BlackBackgroundChanged is what keeps the graph themes in step with
            // the BlackBackground property.
            _strategyOverview.BlackBackgroundChanged += HandleStrategyOverviewBlackBackgroundChanged;

            _strategyOverview.GraphUpdateRequired += _strategyOverview_GraphUpdateRequired;
            _strategyOverview.StrategyOverviewFilterRefreshed += _strategyOverview_StrategyOverviewFilterRefreshed;
            return _strategyOverview;
        }

        private void _strategyOverview_StrategyOverviewFilterRefreshed(object sender, StrategyOverviewFilterRefreshedEventArgs e)
        {
            RefreshCompleteGraph();
        }

        private void _strategyOverview_GraphUpdateRequired(object sender, GraphUpdateRequiredEventArgs e)
        {
            RefreshCompleteGraph();
        }

        /// <summary>
        /// Rebuilds both graphs from scratch. It clears them, then takes every overview element
        /// owner that is both Visible and IsEnabled. From each it collects all stint series,
        /// passing the three display flags, for the stint graph, and its single CarSeries for the
        /// car graph. Each list is then added in one call. The foreach casts every element owner to
        /// StintAnalysisCar, so any other type there throws InvalidCastException. With no visible,
        /// enabled cars, both graphs end up empty.
        /// </summary>
        private void RefreshCompleteGraph()
        {
            _stintGraph.ClearSeries();
            _carGraph.ClearSeries();

            List<LineSeries> stintGraphSeries = new List<LineSeries>();
            List<LineSeries> carGraphSeries = new List<LineSeries>();

            foreach (StintAnalysisCar stintAnalysisCar in _strategyOverview.ElementOwners)
            {
                if (stintAnalysisCar.Visible && stintAnalysisCar.IsEnabled)
                {
                    stintGraphSeries.AddRange(stintAnalysisCar.GetAllStintLineSeries(_showLapTimeSeries, _showBestFitSeries, _showStintRaisingAverageSeries));
                    carGraphSeries.Add(stintAnalysisCar.CarSeries);
                }
            }

            _stintGraph.AddSeriesRange(stintGraphSeries);
            _carGraph.AddSeriesRange(carGraphSeries);
        }

        private void HandleStrategyOverviewBlackBackgroundChanged(object sender, EventArgs e)
        {
            if(_strategyOverview.BlackBackground)
            {
                _stintGraph.UpdateTheme(eRennoFenTheme.Black);
                _carGraph.UpdateTheme(eRennoFenTheme.Black);
            }
            else
            {
                _stintGraph.UpdateTheme(eRennoFenTheme.White);
                _carGraph.UpdateTheme(eRennoFenTheme.White);
            }
            // Refresh redraws each graph after both themes have been set.
            _stintGraph.Refresh();
            _carGraph.Refresh();
        }

        private void T_AddNewCarScoreboard(string aCarID)
        {
        }

        public override DatabaseRequest[] GetDatabaseRequests()
        {
            // Keeps every request from the base worksheet and appends one Cars request with an
            // empty parameter array, tagged with the overview's ControlID.
            List<DatabaseRequest> list = base.GetDatabaseRequests().ToList();
            list.Add(new DatabaseRequest(eDatabaseRequestType.Cars, new string[] { }, _strategyOverview.ControlID));
            return list.ToArray();
        }

        public override Control WorksheetControl
        {
            get
            {
                return _control;
            }
        }

        public override RibbonBar[] GetRibbonBar()
        {
            // Example: if the base returns bars A, Strategy Projection and B, the result is A, B,
            // rbn_GraphOptions, rbn_Export, and the Strategy Projection bar is hidden as well as
            // left out. The match uses the exact, case-sensitive bar text.
            RibbonBar[] origBars = base.GetRibbonBar();
            List<RibbonBar> result = new List<RibbonBar>();
            foreach (RibbonBar bar in origBars)
            {
                if (bar.Text != "Strategy Projection")
                {
                    result.Add(bar);
                }
                else
                {
                    bar.Visible = false;
                }
            }
            
            result.Add(_ribbonBarContainerControl.rbn_GraphOptions);
            result.Add(_ribbonBarContainerControl.rbn_Export);

            return result.ToArray();
        }

        protected override void SaveStrategyOverviewWorksheetControl(XmlElement aParentElem)
        {
            // Base settings are written first, then one child element per option. Booleans are
            // stored as True or False and the car series mode by enum name, which are the forms
            // the loader's bool.Parse and Enum.Parse accept.
            base.SaveStrategyOverviewWorksheetControl(aParentElem);

            XMLHelperFunctions.WriteToXML("ShowLapTimeSeries", ShowLapTimeSeries.ToString(), aParentElem);
            XMLHelperFunctions.WriteToXML("ShowBestFitSeries", ShowBestFitSeries.ToString(), aParentElem);
            XMLHelperFunctions.WriteToXML("ShowStintRaisingAverageSeries", ShowStintRaisingAverageSeries.ToString(), aParentElem);
            XMLHelperFunctions.WriteToXML("CarSeriesMode", _carSeriesMode.ToString(), aParentElem);
            XMLHelperFunctions.WriteToXML("CarSeriesPlotsAllPoints", CarSeriesPlotsAllPoints.ToString(), aParentElem);
            XMLHelperFunctions.WriteToXML("ShowStintGraphsVsStintLapNumber", ShowStintGraphsVsStintLapNumber.ToString(), aParentElem);
            XMLHelperFunctions.WriteToXML("CalculateAverageForRaisingAverage", CalculateAverageForRaisingAverage.ToString(), aParentElem);
            XMLHelperFunctions.WriteToXML("BlackBackground", BlackBackground.ToString(), aParentElem);
        }

        protected override void LoadStrategyOverviewWorksheetControl(XmlElement aParentElem)
        {
            base.LoadStrategyOverviewWorksheetControl(aParentElem);

            // The first three flags are written to their fields directly, skipping the setters and
            // their per-flag rebuilds. The remaining options go through their setters so the
            // overview receives them. bool.Parse throws FormatException on any text other than
            // true or false in any letter case, and Enum.Parse throws on an unknown mode name.
            foreach (XmlElement childElem in aParentElem.ChildNodes)
            {
                switch (childElem.Name)
                {
                    case "ShowLapTimeSeries":
                        _showLapTimeSeries = bool.Parse(childElem.InnerText);
                        break;
                    case "ShowBestFitSeries":
                        _showBestFitSeries = bool.Parse(childElem.InnerText);
                        break;
                    case "ShowStintRaisingAverageSeries":
                        _showStintRaisingAverageSeries = bool.Parse(childElem.InnerText);
                        break;
                    case "CarSeriesMode":
                        _carSeriesMode = (eCarSeriesMode)Enum.Parse(typeof(eCarSeriesMode), childElem.InnerText);
                        // Assumes the enum's numeric values follow the combo box order 0 to 3.
                        // Changing the index can raise SelectedIndexChanged, which calls
                        // RefreshCarGraphSelection.
                        _ribbonBarContainerControl.cmb_CarGraphType.SelectedIndex = (int)_carSeriesMode;
                        break;
                    case "CarSeriesPlotsAllPoints":
                        CarSeriesPlotsAllPoints = bool.Parse(childElem.InnerText);
                        break;
                    case "ShowStintGraphsVsStintLapNumber":
                        ShowStintGraphsVsStintLapNumber = bool.Parse(childElem.InnerText);
                        break;
                    case "CalculateAverageForRaisingAverage":
                        CalculateAverageForRaisingAverage = bool.Parse(childElem.InnerText);
                        break;
                    case "BlackBackground":
                        BlackBackground = bool.Parse(childElem.InnerText);
                        break;
                }
            }
            // One rebuild and one car-mode push after the loop apply all loaded values, including
            // the flags stored without their setters.
            RefreshCompleteGraph();
            RefreshCarGraphSelection();
        }
    }
}
