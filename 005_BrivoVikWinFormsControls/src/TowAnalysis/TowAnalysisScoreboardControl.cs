/*
 * Scoreboard and graph for tow analysis: each car gets a row container and a scatter series of gap
 * to the car in front against lap speed. Incoming UI update messages are routed by type; tow
 * crossings go through TowAnalysisHelpers, which store the crossing and re-rank no-tow positions,
 * after which this control writes the best-lap columns. Changing the gap threshold rebuilds every
 * car's best from its stored crossings, changing the minimum speed rebuilds the graph points, and
 * filter changes add or remove series. The two thresholds and the reference car are saved to and
 * loaded from XML.
 */
using System.Linq;
using System.Windows.Forms;
using System.Xml;
using BeldeVel.Core.NETStandard.Helpers;
using BeldeVel.Core.NETStandard.Logging;
using BeldeVel.Core.WinForms.Helpers;
using BrivoVik.Core.Definitions.DataContainers;
using BrivoVik.Core.Definitions.UIUpdate;
using BrivoVik.Core.Definitions.UIUpdate.Database;
using BrivoVik.Core.Definitions.UIUpdate.Implementations;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using BrivoVik.WinFormsControls.ElementConfiguration;
using BrivoVik.WinFormsControls.Graphing;
using BrivoVik.WinFormsControls.Scoreboards;
using BrivoVik.WinFormsControls.TrackMaps;
using NLog;
using OxyPlot.Series;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Text;

namespace BrivoVik.WinFormsControls.TowAnalysis;

public class TowAnalysisScoreboardControl : BaseScoreboardControl<TowAnalysisScoreboardDataContainer>
{
    #region Private Fields

    private static readonly ExtendedLogger _logger = LogManager.LogFactory.GetCurrentClassLogger<ExtendedLogger>();

    #endregion

    public Guid ControlID { get; } = Guid.NewGuid();

    #region Private Fields

    /// <summary>
    /// Creates a container for each new car and keeps driver, category and car details current;
    /// lookups by car ID go through it.
    /// </summary>
    private UICarManagerWithDriverReportName<TowAnalysisScoreboardDataContainer> _uiCarManager;

    /// <summary>
    /// Sorted ascending by ActualPosition; handlers that must reach every car iterate its
    /// OriginalList.
    /// </summary>
    protected AdvBindingList<TowAnalysisScoreboardDataContainer> _list;

    private RennoFen _towGraph;

    private RennoFenLegendController _legendController;

    private RennoFenAxisLimitsController _axisLimitsController;

    /// <summary>
    /// double.MaxValue until a track message arrives; the container factory reads it, so cars added
    /// later start with the current length.
    /// </summary>
    private double _trackLength = double.MaxValue;

    private List<string> _onTrackLoops = new List<string>();

    /// <summary>
    /// Filled from track contour sectors with one entry per start and end timing line pair;
    /// replaced on each contour message.
    /// </summary>
    private List<OnTrackLoopInformation> _loopsToTakeLapTime = new List<OnTrackLoopInformation>();

    /// <summary>
    /// Lap messages are appended here only when the caller asks to store them; emptied on reset.
    /// </summary>
    private List<IUIUpdateMessage> _allLoops = new List<IUIUpdateMessage>();

    private Dictionary<string, double> _loopPreviousCrossingTime = new Dictionary<string, double>();

    #endregion

    /// <summary>
    /// Order matters: the list must exist before the car manager and grid that are given it, and
    /// the graph is created last.
    /// </summary>
    public TowAnalysisScoreboardControl()
    {
        _list = new AdvBindingList<TowAnalysisScoreboardDataContainer>(
            new DefaultScoreboardSorter(ListSortDirection.Ascending),
            "ActualPosition",
            ListSortDirection.Ascending
        );

        _uiCarManager = new UICarManagerWithDriverReportName<TowAnalysisScoreboardDataContainer>(Color.White, _list,
            x => new TowAnalysisScoreboardDataContainer(x.ItemID, x.CarColor, x.CategoryString, x.CarMake,_trackLength),
            x => AddNewItem(x));

        var dg = new ScoreboardDGV<TowAnalysisScoreboardDataContainer>(_list,
                                                                "",
                                                                x => _uiCarManager.GetCategoryColour(x),
                                                                true,
                                                                false,
                                                                false);

        SetListAndDGV(_list, dg);
        SetAppearanceOptions();

        InitializeFiltering();

        InitializeGraph();
    }

    /// <summary>
    /// Sets up the gap/speed chart, its legend and axis controllers, both of which redraw it
    /// through Handle_RefreshChart, and a refresh timer; tow handlers call SetTimerRefreshFlag
    /// rather than redrawing on each crossing.
    /// </summary>
    private void InitializeGraph()
    {
        _towGraph = new RennoFen();
        _towGraph.Dock = DockStyle.Fill;
        _towGraph.BackColor = Color.White;
        _towGraph.ChartTitle = $"Lap speed vs gap";
        _towGraph.XAxisTitle = "Gap on track";
        _towGraph.YAxisTitle = "Lap Speed";

        _legendController = new RennoFenLegendController(_towGraph.PlotModel);
        _legendController.RefreshChart += Handle_RefreshChart;
        _legendController.LegendVisible = true;

        _axisLimitsController = new RennoFenAxisLimitsController(_towGraph);
        _axisLimitsController.RefreshChart += Handle_RefreshChart;

        _towGraph.ActivateRefreshTimer(5000);

        // Filter changes rebuild which car series are on the graph.
        FilterObject.FilterChanged += FilterObject_FilterChanged;
    }

    private void FilterObject_FilterChanged(object sender, Filtering.FilterChangedEventArgs e)
    {
        RefreshFilter();
    }

    /// <summary>
    /// Makes the graph match the filter for every car: shown cars get their series added, hidden
    /// ones removed, and the Contains checks keep a series from being added twice or removed when
    /// absent. One Refresh after the loop redraws once.
    /// </summary>
    private void RefreshFilter()
    {
        foreach (var item in _list.OriginalList)
        {
            if (FilterObject.ShouldCarBeShown(item.CarID, false))
            {
                // if its already in, don't bother with anything
                if (_towGraph.PlotModel.Series.Contains(item.Series))
                {
                    continue;
                }

                _towGraph.AddSeries(item.Series);
            }
            else
            {
                if (!_towGraph.PlotModel.Series.Contains(item.Series))
                {
                    continue;
                }

                _towGraph.RemoveSeries(item.Series);
            }
        }

        _towGraph.Refresh();
    }

    private void Handle_RefreshChart(object sender, EventArgs e)
    {
        _towGraph.RefreshChart();
    }

    /// <summary>
    /// Containers are made by the factory given to _uiCarManager in the constructor.
    /// </summary>
    protected override TowAnalysisScoreboardDataContainer GetNewDataContainer()
    {
        return null;
    }

    #region Public Properties

    public RennoFen TowGraph => _towGraph;

    public RennoFenLegendController LegendController => _legendController;

    public RennoFenAxisLimitsController AxisLimitsController => _axisLimitsController;

    #endregion

    #region Implemented IUIControlBase Members

    public bool RunsInUIThread => true;

    public bool UseBulkInitialization => true;

    public bool RequiresPaint => false;

    #region ReinitializationFlag

    private bool _reinitializationFlag;

    public bool ReinitializationFlag
    {
        get { return _reinitializationFlag; }
        set
        {
            // PropertyChanged is raised only when the value really changes.
            if (_reinitializationFlag == value)
            {
                return;
            }

            _reinitializationFlag = value;

            OnPropertyChanged("ReinitializationFlag");
        }
    }

    #endregion

    public List<IUIUpdateMessage> BroadcastUIUpdateMessages()
    {
        return null;
    }

    public List<IUIDbMessage> GetDatabaseMessages()
    {
        return null;
    }

    public DatabaseRequest[] GetDatabaseRequests()
    {
        return null;
    }

    public List<IUIUpdateMessage> GetInitializationMessages(Guid aTargetControlID)
    {
        return null;
    }

    public void PaintControl(SessionStatusUIUpdateMessage aSessionUIUpdateMessage,
        bool aFlashFlag)
    {
        // no used

    }

    /// <summary>
    /// Bulk messages are unpacked and each inner message handled in turn with refresh disallowed;
    /// any other message is handled with both flags set. A bulk message nested inside another is
    /// not unpacked, since the three-argument overload has no bulk branch.
    /// </summary>
    public void ReceiveUIUpdateMessage(IUIUpdateMessage aMessage)
    {
        if (aMessage is BulkRefreshDataUIUpdateMessage)
        {
            foreach (var item in ((BulkRefreshDataUIUpdateMessage)aMessage).ListOfUIUpdateMessages)
            {
                ReceiveUIUpdateMessage(item, false, true);
            }
        }
        else
        {
            ReceiveUIUpdateMessage(aMessage, true, true);
        }
    }

    public void ReceiveUIUpdateMessage(IUIUpdateMessage aMessage,
        bool anAllowRefresh,
        bool storeMessage)
    {
        // Dispatches on the runtime type; the first matching branch wins and unknown types are
        // ignored.
        if (aMessage is CarUIUpdateMessage)
        {
            HandleCarUIUpdateMessage((CarUIUpdateMessage)aMessage);
        }
        else if (aMessage is CategoryUIUpdateMessage)
        {
            HandleCategoryUIUpdateMessage((CategoryUIUpdateMessage)aMessage);
        }
        else if (aMessage is ResetUIUpdateMessage)
        {
            // Reset clears base scoreboard state, the car manager, every series on the graph and
            // the stored loop data; track length and the sector timing-line pairs are kept.
            HandleResetUIUpdateMessage();
            _uiCarManager.HandleResetUIUpdateMessage();
            _towGraph.ClearSeries();
            _towGraph.Refresh();
            _loopPreviousCrossingTime.Clear();
            _allLoops.Clear();
            _onTrackLoops.Clear();
        }
        else if (aMessage is UserOptionsUIUpdateMessage)
        {
            HandleUserOptionsUIUpdateMessage((UserOptionsUIUpdateMessage)aMessage);
        }
        else if (aMessage is TrackUIUpdateMessage)
        {
            HandleTrackUIUpdateMessage((TrackUIUpdateMessage)aMessage);
        }
        else if (aMessage is DriverUIUpdateMessage)
        {
            _uiCarManager.HandleDriverUIUpdateMessage((DriverUIUpdateMessage)aMessage);
        }
        else if (aMessage is CurrentDriverUIUpdateMessage)
        {
            _uiCarManager.HandleCurrentDriverUIUpdateMessage((CurrentDriverUIUpdateMessage)aMessage);
        }
        else if (aMessage is DriverOptionsUIUpdateMessage)
        {
            _uiCarManager.HandleDriverOptionsUIUpdateMessage((DriverOptionsUIUpdateMessage)aMessage);
        }
        else if (aMessage is PositionUIUpdateMessage)
        {
            HandlePositionUIUpdateMessage((PositionUIUpdateMessage)aMessage);
            
        }
        else if (aMessage is LapUIUpdateMessage)
        {
            // storeMessage decides whether the lap message is also kept in _allLoops.
            HandleLapUIUpdateMessage((LapUIUpdateMessage)aMessage, storeMessage);
        }
        else if(aMessage is TrackContourUIUpdateMessage2 trackContourUIUpdateMessage2)
        {
            HandleTrackContourUIUpdateMessage2(trackContourUIUpdateMessage2);
        }
        else if (aMessage is TowRawCrossingUIUpdateMessage)
        {
            HandleTowRawCrossingUIUpdateMessage((TowRawCrossingUIUpdateMessage)aMessage);
        }
        else if (aMessage is TowResetUIUpdateMessage)
        {
            // Tow reset clears only the best no-tow columns; each car's stored crossings and graph
            // points remain, so a later threshold change can rebuild bests from them.
            foreach (var item in _list.OriginalList)
            {
                ClearCarTowValues(item);
            }
        }
    }

    /// <summary>
    /// The helper looks the car up in OriginalList, stores the crossing, sets BestNoTow and
    /// re-ranks; when it reports a new best, this method writes the four best-lap columns from the
    /// same crossing through UpdateTimeDataTypeValue. A crossing for an unknown car changes
    /// nothing.
    /// </summary>
    private void HandleTowRawCrossingUIUpdateMessage(TowRawCrossingUIUpdateMessage message)
    {
        var resetBest = TowAnalysisHelpers.HandleTowRawCrossingUIUpdateMessage(message, _list.OriginalList, TowGapToCarInFrontThreshold);
        var car = _uiCarManager.GetCarByID(message.ItemID);

        if (car == null)
        {
            return;
        }

        if (resetBest)
        {
            UpdateTimeDataTypeValue(car.BestNoTow, car, "BestNoTow", message.RawCrossing.RollingLapTime);
            UpdateTimeDataTypeValue(car.NoTowMinGapToCarInFront, car, "NoTowMinGapToCarInFront", message.RawCrossing.MinimumRollingGapInFront);
            UpdateTimeDataTypeValue(car.BestInNoTow, car, "BestInNoTow", message.RawCrossing.LapNumber);
            UpdateTimeDataTypeValue(car.BestAtNoTow, car, "BestAtNoTow", message.RawCrossing.ElapsedTime);
        }

        // Only a car shown under the filter has its series on the graph, so only then is a redraw
        // flagged.
        if (FilterObject.ShouldCarBeShown(car.CarID, false))
        {
            _towGraph.SetTimerRefreshFlag();
        }
    }

    #endregion

    /// <summary>
    /// Replaces the on-track loop names, stores the track length and pushes it to every existing
    /// car; their graph points keep the old speeds until UpdateTowSeries runs again.
    /// </summary>
    public override void HandleTrackUIUpdateMessage(TrackUIUpdateMessage aMessage)
    {
        base.HandleTrackUIUpdateMessage(aMessage);

        _onTrackLoops =
            aMessage.TrackDefinition.OnTrackLoops.Select(x => x.Name).ToList();

        _trackLength = aMessage.TrackDefinition.TrackLength;

        foreach (var item in _list.OriginalList)
        {
            item.UpdateTrackLength(_trackLength);
        }
    }

    /// <summary>
    /// Builds one entry per start and end timing line combination of each sector, named after the
    /// end line with the start line as its previous line. E.g. a sector with two start lines and
    /// one end line adds two entries sharing one expected time. The list is cleared first so
    /// repeated messages do not accumulate.
    /// </summary>
    private void HandleTrackContourUIUpdateMessage2(
        TrackContourUIUpdateMessage2 trackContourUIUpdateMessage2)
    {
        // also calcualte loop related stuff
        _loopsToTakeLapTime.Clear();

        foreach (var item in trackContourUIUpdateMessage2.Definition.Sectors)
        {
            foreach (var startTime in item.GetStartTimeLines())
            {
                foreach (var endTim in item.GetEndTimeLines())
                {
                    var expectedSectorTime = item.GetExpectedSectorTime("TowAnalysisScoreboardThreshold");

                    _loopsToTakeLapTime.Add(new OnTrackLoopInformation(startTime, endTim, expectedSectorTime));
                }
            }
        }
    }

    /// <summary>
    /// Asks for a CSV path and returns on cancel, then writes a header and one row per valid
    /// crossing of each car in _list, replacing any existing file.
    /// </summary>
    public void Export()
    {
        var filename = FileHelperFunctionsWinForms.GetSaveFilePath("Comma Separated Value File (*.csv)|*.csv", ".csv", "");

        if (string.IsNullOrEmpty(filename))
        {
            return;
        }

        var sb = new StringBuilder();
        sb.AppendLine($"Car #,Rolling Lap Time,Min Gap In Lap,Loop,Lap #,Session Time,Current Gap");

        foreach (var car in _list)
        {
            foreach(var item in car.GetValidLoopCrossings())
            {
                sb.AppendLine($"{car.CarNumber},{item.RollingLapTime},{item.MinimumRollingGapInFront},{item.SectionName},{item.LapNumber},{item.ElapsedTime},{item.GapInFront}");
            }
        }

        System.IO.File.WriteAllText(filename, sb.ToString());
        
    }

    #region ImplementedBaseScoreboardControl

    #region HandleMessage Functions

    /// <summary>
    /// Lap messages for cars not yet known are still stored when asked but otherwise ignored.
    /// </summary>
    private void HandleLapUIUpdateMessage(LapUIUpdateMessage lapMessage, bool storeMessage)
    {
        if (storeMessage)
        {
            _allLoops.Add(lapMessage);
        }
        
        var car = _uiCarManager.GetCarByID(lapMessage.ItemID);

        if(car == null)
        {
            return;
        }

        // convert from index to item number
        car.UpdateLapNumber(lapMessage.LapNumber + 1);
    }

    private void HandlePositionUIUpdateMessage(PositionUIUpdateMessage positionMessage)
    {
        // Only overall positions feed ActualPosition, the column the list sorts on; other position
        // types are ignored.
        if (positionMessage.PosType != PositionUIUpdateMessage.PositionType.Overall)
        {
            return;
        }

        var item = _uiCarManager.GetCarByID(positionMessage.ItemID);

        if (item == null)
        {
            return;
        }

        UpdateTimeDataTypeValue(item.ActualPosition, item, "ActualPosition", positionMessage.Position);
    }

    private void HandleCategoryUIUpdateMessage(CategoryUIUpdateMessage aMessage)
    {
        _uiCarManager.HandleCategoryUIUpdateMessage(aMessage);
    }

    private void HandleCarUIUpdateMessage(CarUIUpdateMessage aMessage)
    {
        // A newly added car gets the control's current MinSpeedThreshold in place of the
        // container's own default, and RefreshFilter puts its series on the graph if it is shown.
        // For a known car the team name is updated unless it equals the marker string compared
        // here, and the series marker style and size are reapplied.
        if (_uiCarManager.HandleCarUIUpdateMessage(aMessage) == eCarMessageResult.ItemAdded)
        {
            // first car, need to setup best sectors
            if (_list.OriginalList.Count == 1)
            {
                ResetBS();
            }

            var car = _list.OriginalList.FirstOrDefault(x => x.ItemID == aMessage.ItemID);

            if (car != null)
            {
                car.MinSpeedThreshold = MinSpeedThreshold;
            }
            
            RefreshFilter();
        }
        else
        {
            var item = _list.OriginalList.FirstOrDefault(x => x.ItemID == aMessage.ItemID);

            if (item == null)
            {
                return;
            }

            if (aMessage.TeamName != "%^&*&^%")
            {
                item.TeamName = aMessage.TeamName;
            }

            item.UpdateSeriesMarker(aMessage.MarkerStyle, aMessage.MarkerSize);
            
        }
    }

    #endregion

    #region Public Properties

    #region TowGapToCarInFrontThreshold

    /// <summary>
    /// Minimum gap to the car in front over the rolling lap for a lap to count as no-tow; defaults
    /// to 8.
    /// </summary>
    private double _towGapToCarInFrontThreshold = 8;

    public double TowGapToCarInFrontThreshold
    {
        get { return _towGapToCarInFrontThreshold; }
        // Setting a different value recomputes every car's best before PropertyChanged is raised.
        set
        {
            if (_towGapToCarInFrontThreshold == value)
            {
                return;
            }

            _towGapToCarInFrontThreshold = value;

            OnTowGapToCarInFrontThresholdChanged();

            OnPropertyChanged("TowGapToCarInFrontThreshold");
        }
    }

    #endregion

    #region MinSpeedThreshold

    /// <summary>
    /// Crossings whose computed speed falls below this are left off the graph; defaults to 150,
    /// matching the container default.
    /// </summary>
    private double _minSpeedThreshold = 150;

    public double MinSpeedThreshold
    {
        get { return _minSpeedThreshold; }
        set
        {
            if (_minSpeedThreshold == value)
            {
                return;
            }

            _minSpeedThreshold = value;

            OnMinSpeedThresholdChanged();

            OnPropertyChanged("MinSpeedThreshold");
        }
    }

    /// <summary>
    /// Pushes the threshold to every car and rebuilds its points, then flags a graph redraw; best
    /// no-tow values are unaffected.
    /// </summary>
    private void OnMinSpeedThresholdChanged()
    {
        foreach (var item in _list.OriginalList)
        {
            item.MinSpeedThreshold = MinSpeedThreshold;
            item.UpdateTowSeries();
        }

        _towGraph.SetTimerRefreshFlag();
    }

    #endregion

    #region ReferenceCar

    private string _referenceCar = "";

    public string ReferenceCar
    {
        get { return _referenceCar; }
        set
        {
            // Ordinal comparison, so a change in letter case counts as a new reference car.
            if (string.Equals(_referenceCar, value, StringComparison.Ordinal))
            {
                return;
            }

            _referenceCar = value;

            OnReferenceCarChanged();

            OnPropertyChanged("ReferenceCar");
        }
    }

    /// <summary>
    /// Nothing happens for an empty or unknown ID, and a car filtered off the graph is not added to
    /// it; only the redraw is flagged.
    /// </summary>
    private void OnReferenceCarChanged()
    {
        if (string.IsNullOrEmpty(ReferenceCar))
        {
            return;
        }

        var car = _uiCarManager.GetCarByID(ReferenceCar);

        if (car == null)
        {
            return;
        }

        // if it is already on the graph, remove and re-add it (TO TOP)
        if (_towGraph.PlotModel.Series.Contains(car.Series))
        {
            _towGraph.RemoveSeries(car.Series);
            _towGraph.AddSeries(car.Series);
        }

        _towGraph.SetTimerRefreshFlag();
    }

    #endregion

    /// <summary>
    /// Rescans each car's stored crossings for the fastest rolling lap whose gap meets the new
    /// threshold. E.g. crossings of 78.2 s at gap 5 and 79.0 s at gap 9 give 79.0 at threshold 8
    /// but 78.2 at threshold 4. Cars with no qualifying crossing are cleared, then positions are
    /// recomputed once for all cars.
    /// </summary>
    private void OnTowGapToCarInFrontThresholdChanged()
    {
        foreach (var car in _list.OriginalList)
        {
            var previousBest = car.GetUpdatedNoTowTime(TowGapToCarInFrontThreshold);

            if (previousBest == null)
            {
                ClearCarTowValues(car);
                continue;
            }

            UpdateTimeDataTypeValue(car.BestNoTow, car, "BestNoTow", previousBest.RollingLapTime);
            UpdateTimeDataTypeValue(car.NoTowMinGapToCarInFront, car, "NoTowMinGapToCarInFront", previousBest.MinimumRollingGapInFront);
            UpdateTimeDataTypeValue(car.BestInNoTow, car, "BestInNoTow", previousBest.LapNumber);
            UpdateTimeDataTypeValue(car.BestAtNoTow, car, "BestAtNoTow", previousBest.ElapsedTime);
        }

        TowAnalysisHelpers.UpdateNoTowPositions(_list.OriginalList);
    }

    /// <summary>
    /// double.MaxValue marks no value; a BestNoTow of double.MaxValue sorts last when positions are
    /// ranked and lets any qualifying crossing become the new best.
    /// </summary>
    private void ClearCarTowValues(TowAnalysisScoreboardDataContainer car)
    {
        UpdateTimeDataTypeValue(car.BestNoTow, car, "BestNoTow", double.MaxValue);
        UpdateTimeDataTypeValue(car.NoTowMinGapToCarInFront, car, "NoTowMinGapToCarInFront", double.MaxValue);
        UpdateTimeDataTypeValue(car.BestInNoTow, car, "BestInNoTow", double.MaxValue);
        UpdateTimeDataTypeValue(car.BestAtNoTow, car, "BestAtNoTow", double.MaxValue);
    }
    #endregion

    #region Export Functions

    #region Save XML Elements

    /// <summary>
    /// Numbers are written with the invariant culture so LoadFromXML, which parses with the
    /// invariant culture, reads them back whatever the machine's locale.
    /// </summary>
    public override void SaveToXML(XmlElement parentXMLElement)
    {
        base.SaveToXML(parentXMLElement);

        XMLHelperFunctions.WriteToXML(parentXMLElement.OwnerDocument,
                                      "TowGapToCarInFrontThreshold",
                                      TowGapToCarInFrontThreshold.ToStringInvariant(),
                                      parentXMLElement);

        XMLHelperFunctions.WriteToXML(parentXMLElement.OwnerDocument,
                                      "MinSpeedThreshold",
                                      MinSpeedThreshold.ToStringInvariant(),
                                      parentXMLElement);

        XMLHelperFunctions.WriteToXML(parentXMLElement.OwnerDocument,
                                      "ReferenceCar",
                                      ReferenceCar,
                                      parentXMLElement);
    }

    #endregion

    #region load Xml Elements

    /// <summary>
    /// Values go through the property setters, so loading a threshold recomputes bests or graph
    /// points as if the user had changed it. Unparseable numbers leave the current value, unknown
    /// element names are skipped, and a reference car not yet known is stored but moves no series.
    /// </summary>
    public override void LoadFromXML(XmlElement parentXMLElement)
    {
        base.LoadFromXML(parentXMLElement);

        foreach (XmlElement child in parentXMLElement.ChildNodes)
        {
            switch (child.Name)
            {
                case "TowGapToCarInFrontThreshold":
                    if (double.TryParse(child.InnerText,
                            System.Globalization.NumberStyles.Any,
                            System.Globalization.CultureInfo.InvariantCulture,
                            out var towDbl))
                    {
                        TowGapToCarInFrontThreshold = towDbl;
                    }
                    break;
                case "MinSpeedThreshold":
                    if (double.TryParse(child.InnerText, System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture,
                            out var minSpeedDbl))
                    {
                        MinSpeedThreshold = minSpeedDbl;
                    }
                    break;
                case "ReferenceCar":
                    ReferenceCar = child.InnerText;
                    break;
            }
        }
    }

    #endregion

    #endregion

    #endregion
}
