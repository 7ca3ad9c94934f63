/*
 * A WinForms timeline control that lets the user build, edit and compare race strategies, each a
 * row of stints simulated for one car, plus projected track status periods that affect every
 * strategy. Strategies, their stints and track status plans are all drawn as interactive shapes in
 * the base list, while strategies are also held in ElementOwners and plans in
 * ListOfTrackStatusRecords. Plans are turned into one shared list of TrackStatusChange records
 * that is handed to each strategy on creation and to ParametersChanged; RefreshTrackStatusChanges
 * clears and refills that same list rather than replacing it. Whenever a strategy result changes,
 * UpdateResults ranks the strategies, computes gaps to a top strategy and raises ResultsUpdated.
 * Option parameter changes revalidate each strategy's tyre and engine references, and XML load and
 * save persist plans and strategies in that order.
 */
#region Using Directives

using DevComponents.DotNetBar.Layout;
using BeldeVel.Core.NETStandard.Helpers;
using BeldeVel.Core.WinForms.InteractiveShapes;
using BeldeVel.StrategySimulation;
using BeldeVel.StrategySimulation.Collections;
using BeldeVel.StrategySimulation.Strategy;
using BrivoVik.Core.Definitions.Enums;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using BrivoVik.WinFormsControls.SessionOverview.BaseItems;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using System.Xml;

#endregion

namespace BrivoVik.StrategySimulation.Planner;

public class StrategyPlannerOverview :
    BaseOverview<Guid, IStrategyPlannerOptions, StrategyPlannerStint, StrategyPlannerStrategy>, ISaveableToXML
{
    #region Fields

    /// <summary>
    /// When true, UpdateResults takes the first strategy in its ranking as the top one for gaps;
    /// when false, ReferenceStrategy is used instead and clicking a strategy also makes it the
    /// reference.
    /// </summary>
    private bool _autoBest = true;
    /// <summary>
    /// Only the projected track status plans; this is the list written to and read from XML, while
    /// ListOfTrackStatusRecords holds every record drawn.
    /// </summary>
    private readonly List<BaseStrategyPlannerProjectedTrackStatus> _allTrackStatusses = [];
    /// <summary>
    /// Null when nothing is selected; AddStintToSelectedStrategy, DuplicateStrategy and
    /// DeleteSelectedStrategy do nothing in that case.
    /// </summary>
    private StrategyPlannerStrategy _selectedStrategy;
    /// <summary>
    /// When set, OnItemClicked and AddStint make it a stint of _selectedStrategy, which
    /// DeleteSelectedStint and AddStint rely on.
    /// </summary>
    private StrategyPlannerStint _selectedStint;
    /// <summary>
    /// Filled by RefreshTrackStatusChanges with a start record and a Green record per plan; the
    /// same list instance is passed to every strategy.
    /// </summary>
    private readonly List<TrackStatusChange> _trackStatusChanges;
    /// <summary>
    /// Falls back to the first strategy added or loaded, and to the first remaining one when the
    /// reference is deleted.
    /// </summary>
    private StrategyPlannerStrategy _refStrategy;
    private readonly IStrategyPlannerOptions _options;
    /// <summary>
    /// Degradation sweep for RunSensitivity; with the defaults 0, 0.3 and 0.05 the sweep covers
    /// seven values from 0 to 0.30.
    /// </summary>
    private double _minDeg;
    private double _maxDeg = 0.3;
    private double _stepDeg = 0.05;
    private System.ComponentModel.IContainer components;

    #endregion

    #region Properties   

    public StrategyPlannerStrategy SelectedStrategy => _selectedStrategy;

    /// <summary>
    /// Raised at the end of each UpdateResults with the ranked strategies and the chosen top
    /// strategy, which may be null.
    /// </summary>
    public event EventHandler<ResultsUpdatedEventArgs> ResultsUpdated;

    #endregion

    /// <summary>
    /// Subscribes to the options' ParametersChanged event; Dispose removes that handler again.
    /// </summary>
    public StrategyPlannerOverview(IStrategyPlannerOptions options, double raceDuration) :
        base(raceDuration, 0, options)
    {
        InitializeComponent();

        rbn_1.Visible = false;

        _options = options;
        _trackStatusChanges = [];
        _options.ParametersChanged += ParametersChanged;
    }

    /// <summary>
    /// Changing the flag reranks at once because it decides which strategy gaps are measured
    /// against; setting the same value does nothing.
    /// </summary>
    public bool AutoBest
    {
        get => _autoBest;

        set
        {
            if (value != _autoBest)
            {
                _autoBest = value;
                UpdateResults();
            }
        }
    }
    public double MinDeg
    {
        get => _minDeg;
        set => _minDeg = value;
    }
    public double MaxDeg
    {
        get => _maxDeg;
        set => _maxDeg = value;
    }
    public double StepDeg
    {
        get => _stepDeg;
        set => _stepDeg = value;
    }
    /// <summary>
    /// A new reference reranks and repaints because, with AutoBest off, all gaps are measured from
    /// it; OnItemClicked can set it to null when the click selects nothing.
    /// </summary>
    public StrategyPlannerStrategy ReferenceStrategy
    {
        get => _refStrategy;
        set
        {
            if (value != _refStrategy)
            {
                _refStrategy = value;
                UpdateResults();
                Refresh();
            }
        }
    }

    /// <summary>
    /// Runs when the options report new parameters: each strategy is matched to the car parameters
    /// whose Name equals its CarID, remapped and resimulated when its tyres and engine maps can
    /// still be resolved, and deleted otherwise. Strategies with no matching car, or whose car has
    /// no tyre specs or engine maps, are left as they are after a message box.
    /// </summary>
    private void ParametersChanged(object sender, EventArgs e)
    {
        List<StrategyPlannerStrategy> toDelete = [];

        // Now update the strategies to reflect the lap numbers and times in the recent simulation.

        foreach (StrategyPlannerStrategy strategy in ElementOwners)
        {
            var carParam = RaceVisualiserOptions.CarParameters.Where(x => x.Name == strategy.CarID).FirstOrDefault();
            if (carParam is not null)
            {
                if (carParam.TyreSpecs.Count == 0)
                {
                    MessageBox.Show("Empty Tyre Parameters");
                }
                else if (carParam.EngineMaps.Count == 0)
                {
                    MessageBox.Show("Empty Engine Parameters");
                }
                else if (CheckForValidStrategy(strategy, carParam.TyreDictionary, carParam.EngineMapDictionary))
                {
                    strategy.ParametersChanged(carParam, _trackStatusChanges, carParam.TyreDictionary, carParam.EngineMapDictionary);
                    strategy.RefreshStints();
                }
                else
                {
                    // Deletion is deferred to the loop below because DeleteStrategy removes
                    // entries from ElementOwners, which is being enumerated here.
                    toDelete.Add(strategy);
                }
            }
        }

        foreach (StrategyPlannerStrategy strategy in toDelete)
        {
            DeleteStrategy(strategy);
        }

        Refresh();

    }

    /// <summary>
    /// Checks that every stint's four corner tyre specs and its engine map still exist in the car's
    /// lookups. An unknown Guid is repaired by the first entry with the same Name, so a spec named
    /// Soft that was recreated with a new Id gets that Id written back; if no name matches, the
    /// result is false. Repairs made to earlier stints stay in place even when a later stint fails,
    /// a null strategy is invalid, and a strategy with no stints is valid.
    /// </summary>
    private bool CheckForValidStrategy(StrategyPlannerStrategy strategy, Dictionary<Guid, TyreSpecParameters> tyreLookUp, Dictionary<Guid, EngineMapParameters> engineLookUp)
    {
        if (strategy is null)
            return false;

        foreach (var stint in strategy.Stints)
        {
            if (stint is not null)
            {
                // Check if the tyres used here are still valid
                if (!tyreLookUp.ContainsKey(stint.TyreSpecificationFL.Guid))
                {
                    var tyre = tyreLookUp.Values.FirstOrDefault(x => x.Name == stint.TyreSpecificationFL.Name);
                    if (tyre is null)
                        return false;

                    stint.TyreSpecificationFL.Guid = tyre.Id;
                }
                if (!tyreLookUp.ContainsKey(stint.TyreSpecificationFR.Guid))
                {
                    var tyre = tyreLookUp.Values.FirstOrDefault(x => x.Name == stint.TyreSpecificationFR.Name);
                    if (tyre is null)
                        return false;

                    stint.TyreSpecificationFR.Guid = tyre.Id;
                }
                if (!tyreLookUp.ContainsKey(stint.TyreSpecificationRL.Guid))
                {
                    var tyre = tyreLookUp.Values.FirstOrDefault(x => x.Name == stint.TyreSpecificationRL.Name);
                    if (tyre is null)
                        return false;

                    stint.TyreSpecificationRL.Guid = tyre.Id;
                }
                if (!tyreLookUp.ContainsKey(stint.TyreSpecificationRR.Guid))
                {
                    var tyre = tyreLookUp.Values.FirstOrDefault(x => x.Name == stint.TyreSpecificationRR.Name);
                    if (tyre is null)
                        return false;

                    stint.TyreSpecificationRR.Guid = tyre.Id;
                }

                // Check if the engine map exists in the lookup table
                if (!engineLookUp.ContainsKey(stint.EngineMap.Guid))
                {
                    var engine = engineLookUp.Values.FirstOrDefault(x => x.Name == stint.EngineMap.Name);
                    if (engine is null)
                        return false;

                    stint.EngineMap.Guid = engine.Id;
                }
            }
        }

        return true;
    }

    #region Pulbic Methods

    /// <summary>
    /// Creates a strategy for a car chosen through SelectCar, inserts it selected, and returns
    /// false when no usable car was picked.
    /// </summary>
    public bool AddStrategy()
    {
        // Which car
        var carParam = SelectCar();
        if (carParam == null)
            return false;

        // Add a strategy
        AddStrategy(new StrategyPlannerStrategy(carParam.Name, "Unknown", carParam.Colour,
            RaceVisualiserOptions, carParam, _trackStatusChanges, carParam.TyreDictionary, carParam.EngineMapDictionary,
            GetDriversForCar(carParam.Name)), true);

        Refresh();

        return true;
    }
    /// <summary>
    /// Counts the strategies already shown for the same CarID and inserts the new one at that index
    /// in both lists; with two existing strategies for that car it goes to position 2, with none it
    /// is appended. The first strategy ever added becomes the reference, and selectAdded selects
    /// the strategy with no stint.
    /// </summary>
    public void AddStrategy(StrategyPlannerStrategy strategy, bool selectAdded)
    {
        int insertIndex = 0;
        foreach (IInteractiveShape shape in ListOfInteractiveShapes)
        {
            if (shape is StrategyPlannerStrategy && ((StrategyPlannerStrategy)shape).CarID == strategy.CarID)
                insertIndex++;
        }

        if (insertIndex > 0)
        {
            ListOfInteractiveShapes.Insert(insertIndex, strategy);
            ElementOwners.Insert(insertIndex, strategy);
        }
        else
        {
            ListOfInteractiveShapes.Add(strategy);
            ElementOwners.Add(strategy);
        }
        // These subscriptions keep results and stint shapes in sync; LoadFromXML adds the same two
        // handlers for loaded strategies.
        strategy.ResultUpdated += Strategy_ResultUpdated;
        strategy.StintRemoved += Strategy_StintRemoved;


        if (selectAdded)
        {
            _selectedStrategy = strategy;
            _selectedStint = null;
        }

        if (_refStrategy is null)
        {
            _refStrategy = strategy;
        }
    }

    private void Strategy_StintRemoved(object sender, StintRemovedEventArgs e)
    {
        // Keeps the shape list in step when a strategy drops one of its stints.
        ListOfInteractiveShapes.Remove(e.Stint);
    }

    /// <summary>
    /// Repaints, then reranks every strategy because one changed result can alter all gaps.
    /// </summary>
    private void Strategy_ResultUpdated(object sender, ResultUpdatedEventArgs e)
    {
        Refresh();
        UpdateResults();
    }

    /// <summary>
    /// Simulates the longest stint that can be added to the selected strategy. With isLast it
    /// starts at the end time of the last stint; otherwise it starts at the selected stint's start
    /// time. Fuel, tyre spec Ids and engine map are taken from that source stint's result, all four
    /// tyres are marked as changed, and a strategy with no stints starts at time 0 with a full
    /// tank, the default tyre spec on every corner and the default engine map. When isLast is false
    /// and stints exist, _selectedStint must be set.
    /// </summary>
    private StrategyResultStint GetNewStint(bool isLast)
    {
        StrategyResultStint newStint = null;
        if (_selectedStrategy.Stints.Count > 0)
        {
            StrategyResultStint selectedResult;
            double start = 0;
            if (isLast)
            {
                selectedResult = _selectedStrategy.Stints.Last().Result;
                start = selectedResult.EndTime;
            }
            else
            {
                selectedResult = _selectedStint.Result;
                start = selectedResult.StartTime;
            }

            // Generate the new stint
            TyreSet<string> _strSpecs = new TyreSet<String>("", "", "", "");

            // Slot i of the id set fills slot i of the name set; an Id missing from the dictionary
            // leaves that corner's name as an empty string.
            for (int i = 0; i < selectedResult.TyreSpecsId.Count(); i++)
            {
                if (_selectedStrategy.Parameters.TyreDictionary.ContainsKey(selectedResult.TyreSpecsId[i]))
                {
                    _strSpecs[i] = _selectedStrategy.Parameters.TyreDictionary[selectedResult.TyreSpecsId[i]].Name;
                }
            }

            newStint = _selectedStrategy.Simulator.MaximumStint(
                start, selectedResult.EndFuel,
                new TyreSet<bool>(true, true, true, true),
                _strSpecs, selectedResult.TyreSpecsId, selectedResult.EngineMapId);
        }
        else
        {
            // The default tyre spec's name and Guid are copied to all four corners.
            var engineMap = _selectedStrategy.Parameters.DefaultEngineMap;
            var tyreSwtich = _selectedStrategy.Parameters.DefaultTyreSpec;
            newStint = _selectedStrategy.Simulator.MaximumStint(
                0, _selectedStrategy.Parameters.CarParameters.FuelTankCapacity,
                new TyreSet<bool>(true, true, true, true),
                new TyreSet<string>(tyreSwtich.Name, tyreSwtich.Name, tyreSwtich.Name, tyreSwtich.Name),
                new TyreSet<Guid>(tyreSwtich.Guid, tyreSwtich.Guid, tyreSwtich.Guid, tyreSwtich.Guid),
                engineMap.Guid);
        }

        return newStint;
    }
    /// <summary>
    /// Wraps a simulated stint result into a drawable stint, then either appends it or places it
    /// ahead of the selected stint, adds its shape, selects it and resimulates the strategy.
    /// Nothing happens when GetNewStint returns null.
    /// </summary>
    private void AddStint(bool isLast)
    {
        var newStint = GetNewStint(isLast);
        if (newStint is not null)
        {
            var stint = new StrategyPlannerStint(_selectedStrategy,
                newStint.StartTime, newStint.Time, newStint.NumberOfLaps,
                RaceVisualiserOptions, _selectedStrategy.Simulator)
            {
                TyresToChange = newStint.TyresChanged.ToArray(),
                Result = newStint,
            };

            if (isLast)
            {
                _selectedStrategy.AddStint(stint);
            }
            else
            {
                int index = _selectedStrategy.Stints.IndexOf(_selectedStint);
                // The selected stint now starts where the new one ends; if both started at 3600
                // and the new stint runs to 5400, the selected stint starts at 5400 and the new
                // one takes its old index.
                _selectedStrategy.Stints[index].StartTime = newStint.EndTime;
                _selectedStrategy.AddStint(stint, index);
                // Relinking follows the insert so each stint is chained to its new neighbours
                // before RefreshStints recalculates them.
                _selectedStrategy.RelinkStints();
            }
            ListOfInteractiveShapes.Add(stint);
            _selectedStint = stint;
            _selectedStrategy.RefreshStints();

            Refresh();
        }
    }
    public void AddStintToSelectedStrategy()
    {
        if (_selectedStrategy is null)
            return;

        AddStint(true);
    }
    public void AddPreviousStintToSelectedStrategy()
    {
        if (_selectedStrategy is null || _selectedStint is null)
            return;

        AddStint(false);
    }

    /// <summary>
    /// Registers the plan as a track status record and a shape; projected plans are also kept for
    /// saving and get the double-click handler, which deletes them. Changes are then rebuilt and
    /// every strategy resimulated.
    /// </summary>
    public void AddTrackStatusPlan(SessionOverviewTrackStatusRecord<IStrategyPlannerOptions> plan)
    {
        ListOfTrackStatusRecords.Add(plan);
        ListOfInteractiveShapes.Add(plan);

        if (plan is BaseStrategyPlannerProjectedTrackStatus bsptsPlan)
        {
            bsptsPlan.TrackStatusDoubleClicked += HandleTrackStatusPlanDoubleClicked;
            _allTrackStatusses.Add(bsptsPlan);
        }

        RefreshAfterTrackStatusChange();
    }
    /// <summary>
    /// The shared change list is rebuilt first so the stint recalculation that follows sees the new
    /// track status periods.
    /// </summary>
    private void RefreshAfterTrackStatusChange()
    {
        RefreshTrackStatusChanges();

        foreach (var strategy in ElementOwners)
        {
            // Going to have to recalculate the stints
            strategy.RefreshStints();
        }

        Refresh();
    }

    /// <summary>
    /// Removes the strategy's drawable elements and the strategy itself from the shapes, takes it
    /// out of the underlying list of ElementOwners and refreshes that filtered view. A deleted
    /// reference is replaced by the first remaining strategy or null, and results are reranked;
    /// selection is left to the caller.
    /// </summary>
    public void DeleteStrategy(StrategyPlannerStrategy strategy)
    {
        // Remember to delete all of its stints, too

        foreach (var stint in strategy.DrawableElements)
        {
            ListOfInteractiveShapes.Remove(stint);
        }

        ListOfInteractiveShapes.Remove(strategy);
        ElementOwners.OriginalList.Remove(strategy);
        ElementOwners.RefreshDoubleFilter();

        if (_refStrategy == strategy)
            _refStrategy = ElementOwners.FirstOrDefault();

        UpdateResults();
    }
    /// <summary>
    /// Clears the selection after deletion so no later action works on the removed strategy.
    /// </summary>
    public void DeleteSelectedStrategy()
    {
        if (_selectedStrategy is null)
            return;

        DeleteStrategy(_selectedStrategy);

        _selectedStrategy = null;
        _selectedStint = null;

        Refresh();
    }

    /// <summary>
    /// Removes the stint shape and the stint from its owner, then resimulates the selected
    /// strategy, which is the owner whenever a stint is selected.
    /// </summary>
    public void DeleteSelectedStint()
    {
        if (_selectedStint is null)
            return;

        ListOfInteractiveShapes.Remove(_selectedStint);
        _selectedStint.Owner.RemoveStint(_selectedStint);
        _selectedStint = null;

        _selectedStrategy.RefreshStints();

        Refresh();
    }
    /// <summary>
    /// The plan must be a BaseStrategyPlannerProjectedTrackStatus or the cast throws; track status
    /// changes are not rebuilt here, so callers follow with RefreshAfterTrackStatusChange as the
    /// double-click handler does.
    /// </summary>
    public void DeleteTrackStatusPlan(SessionOverviewTrackStatusRecord<IStrategyPlannerOptions> plan)
    {
        ListOfTrackStatusRecords.Remove(plan);
        ListOfInteractiveShapes.Remove(plan);
        _allTrackStatusses.Remove((BaseStrategyPlannerProjectedTrackStatus)plan);
    }

    /// <summary>
    /// Builds a whole strategy: adds one selected, then appends maximum stints until the latest
    /// stint ends at or after the race duration of the first car parameters, with at most 100
    /// further appends.
    /// </summary>
    public void GenerateStrategy()
    {
        // Create new
        if (AddStrategy() == false)
            return;

        // Now simulate stints until the end of the race
        AddStintToSelectedStrategy();
        // Between these loops the selected stint is always the last one in the strategy stints list.
        for (int _i = 0; _selectedStint is not null && _selectedStint.EndTime < RaceVisualiserOptions.CarParameters.FirstOrDefault().RaceParameters.RaceDuration && _i < 100; _i++)
        {
            AddStintToSelectedStrategy();
        }
    }
    /// <summary>
    /// Returns null when there are no cars, when the selection dialog is not confirmed, or when the
    /// chosen car has no tyre specs or engine maps; a single car is used without asking.
    /// </summary>
    public IStrategyPlannerCarParameters SelectCar()
    {
        // Which Car

        var cars = RaceVisualiserOptions.CarParameters;

        if (cars.Count == 0)
            return null;

        IStrategyPlannerCarParameters carParam = null;

        if (cars.Count == 1)
        {
            carParam = cars.First();
        }
        else
        {
            StrategyPlannerSelectCarForm selectCarForm = new(RaceVisualiserOptions);

            if (selectCarForm.ShowDialog() != DialogResult.OK)
                return null;

            carParam = selectCarForm.CarParameters;
        }

        if (carParam.TyreSpecs.Count == 0)
        {
            MessageBox.Show("Empty Tyre Parameters");
            return null;
        }

        if (carParam.EngineMaps.Count == 0)
        {
            MessageBox.Show("Empty Engine Parameters");
            return null;
        }
        return carParam;
    }

    /// <summary>
    /// Turns each record with a positive duration into a status start plus a Green at its end, so
    /// an FCY record from 1200 to 1500 yields FullCourseYellow(1200) and Green(1500). Records of
    /// other statuses are ignored and zero or negative lengths skipped, and the records appear in
    /// list order, not sorted by time. Results are reranked afterwards.
    /// </summary>
    private void RefreshTrackStatusChanges()
    {
        _trackStatusChanges.Clear();

        if (ListOfTrackStatusRecords is null)
            return;

        foreach (var plan in ListOfTrackStatusRecords)
        {
            var duration = plan.EndTime - plan.StartTime;

            if (duration <= 0)
                continue;

            // I need to convert the TrackStatus codes to the representative stratgey simulator TrackStatusChange records
            if (plan.TrackStatus == eTrackStatus.FCYRegular)
            {
                _trackStatusChanges.Add(new TrackStatusChange.FullCourseYellow(plan.StartTime));
                _trackStatusChanges.Add(new TrackStatusChange.Green(plan.EndTime));
            }
            else if (plan.TrackStatus == eTrackStatus.eVirtualSafetyCar)
            {
                _trackStatusChanges.Add(new TrackStatusChange.VirtualSafetyCar(plan.StartTime));
                _trackStatusChanges.Add(new TrackStatusChange.Green(plan.EndTime));
            }
            else if (plan.TrackStatus == eTrackStatus.SafetyCar)
            {
                _trackStatusChanges.Add(new TrackStatusChange.SafetyCar(plan.StartTime));
                _trackStatusChanges.Add(new TrackStatusChange.Green(plan.EndTime));
            }
        }

        UpdateResults();
    }

    /// <summary>
    /// Ranks strategies by most laps, then least time: A with 120 laps in 10810, B with 120 laps in
    /// 10805 and C with 119 laps get orders 2, 1 and 3. The top strategy is the first ranked one
    /// when AutoBest is on, else ReferenceStrategy. A gap is set only when both the strategy and
    /// top have results, otherwise the previous Gap stays; null entries get no order.
    /// </summary>
    private void UpdateResults()
    {
        StrategyPlannerStrategy top = null;
        List<StrategyPlannerStrategy> recalculated = new();

        int order = 0;

        if (!_autoBest)
            top = ReferenceStrategy;

        // ToList takes a snapshot of the sorted order before any strategy is changed.
        foreach (var strategy in ElementOwners.OrderByDescending(x => x.NumberOfLaps).ThenBy(x => x.Time).ToList())
        {
            if (strategy is not null)
            {
                // Picking first result that's not None to get the best time.
                if (_autoBest && order == 0)
                    top = strategy;

                recalculated.Add(strategy);

                // Get Gap
                if (strategy.Result is not null)
                {
                    if (top?.Result is not null)
                        strategy.Gap = GapResultsHelper.GetGapBetweenTwoStrategiesV2(top.Result, strategy.Result);
                }

                // Set order
                strategy.ResultOrder = ++order;
            }
        }

        ResultsUpdated?.Invoke(this, new ResultsUpdatedEventArgs(recalculated, top));

    }

    /// <summary>
    /// Reruns every strategy with a range of alternative degradation values and shows gaps to the
    /// reference in a modal form. Steps are rounded, so the defaults give round(0.3 / 0.05) = 6
    /// steps and seven values, and a zero step returns at once. ReferenceStrategy must be set.
    /// </summary>
    public void RunSensitivity()
    {
        if (StepDeg == 0)
            // Can't have a step of zero degradation
            return;

        int steps = (int)Math.Round((MaxDeg - MinDeg) / StepDeg, 0);

        List<DegradationResultItem> results = [];

        // On the ref strategy
        Dictionary<double, StrategyResult> refresults = [];
        Dictionary<double, double> toAdd = [];

        // The reference line is all zeros; only values where the reference run produced a result
        // are kept for comparison.
        for (int i = 0; i <= steps; i++)
        {
            double deg = MinDeg + i * StepDeg;
            StrategyResult result = ReferenceStrategy.RunAlternativeDegradation(deg);

            if (result is not null)
            {
                refresults.Add(deg, result);
                toAdd[deg] = 0;
            }
        }
        results.Add(new DegradationResultItem(toAdd, ReferenceStrategy.CarColor, ReferenceStrategy.CarID + "-Ref"));

        foreach (var strategy in ElementOwners)
        {
            if (strategy != ReferenceStrategy)
            {
                Dictionary<double, double> resultsInner = [];

                for (int i = 0; i <= steps; i++)
                {
                    // The value is computed the same way as in the reference loop, so the doubles
                    // match the refresults keys exactly.
                    double deg = MinDeg + i * StepDeg;
                    StrategyResult result = strategy.RunAlternativeDegradation(deg);

                    // A point is added only when both this strategy and the reference produced a
                    // result at that degradation.
                    if (result is not null && refresults.ContainsKey(deg))
                    {
                        resultsInner.Add(deg, GapResultsHelper.GetGapBetweenTwoStrategiesV2(refresults[deg], result));
                    }
                }

                results.Add(new DegradationResultItem(resultsInner, strategy.CarColor, strategy.CarID));
            }
        }

        PlannerSensitivityForm sForm = new(results);
        sForm.ShowDialog();
    }


    /// <summary>
    /// Double-clicking a projected plan deletes it: the handler is detached, the plan removed, then
    /// changes and stints rebuilt.
    /// </summary>
    private void HandleTrackStatusPlanDoubleClicked(object sender, MouseEventArgs e)
    {
        if (sender is BaseStrategyPlannerProjectedTrackStatus strategyPlannerProjFcyPeriod)
        {
            strategyPlannerProjFcyPeriod.TrackStatusDoubleClicked -= HandleTrackStatusPlanDoubleClicked;
        }
        DeleteTrackStatusPlan((SessionOverviewTrackStatusRecord<IStrategyPlannerOptions>)sender);
        RefreshAfterTrackStatusChange();
    }
    #endregion

    /// <summary>
    /// For start, translate and end drags the dragged shape is treated as a stint and its owner is
    /// resimulated on every move, so results follow the drag live.
    /// </summary>
    protected override void ItemDragging(IInteractiveShape shape, eDraggingMode dragMode, MouseEventArgs e)
    {
        base.ItemDragging(shape, dragMode, e);
        StrategyPlannerStint strategyShape = (StrategyPlannerStint)shape;

        switch (dragMode)
        {
            case eDraggingMode.eStart:
            case eDraggingMode.eTranslate:
            case eDraggingMode.eEnd:
                // Make the result migrate into the strategy
                strategyShape.Owner.RefreshStints();
                break;
        }
    }
    /// <summary>
    /// Start, translate and end drags were already recalculated while dragging; only a boundary end
    /// drag resimulates once, on completion.
    /// </summary>
    protected override void ItemDraggingCompleted(IInteractiveShape shape, eDraggingMode dragMode, MouseEventArgs e)
    {
        base.ItemDraggingCompleted(shape, dragMode, e);

        switch (dragMode)
        {
            case eDraggingMode.eStart:
            case eDraggingMode.eTranslate:
            case eDraggingMode.eEnd:

                break;
            case eDraggingMode.eBoundaryEnd:
                StrategyPlannerStint strategyPlannerStint = (StrategyPlannerStint)shape;
                strategyPlannerStint.Owner.RefreshStints();
                break;
        }
    }
    /// <summary>
    /// Resets the selection and then selects a clicked strategy, or a clicked stint together with
    /// its owner; with AutoBest off the selection also becomes the reference through the property,
    /// which reranks on change.
    /// </summary>
    protected override void OnItemClicked(IInteractiveShape item, MouseEventArgs e)
    {
        _selectedStrategy = null;
        _selectedStint = null;

        if (item is StrategyPlannerStrategy)
        {
            _selectedStrategy = (StrategyPlannerStrategy)item;
        }
        else if (item is StrategyPlannerStint)
        {
            _selectedStrategy = ((StrategyPlannerStint)item).Owner;
            _selectedStint = (StrategyPlannerStint)item;
        }

        if (!_autoBest)
        {
            ReferenceStrategy = _selectedStrategy;
        }
    }

    /// <summary>
    /// Copies the selected strategy's stints into a new, unselected strategy for a car picked by
    /// SelectCar, which may differ from the original car. Each clone is added as a shape, then the
    /// stints are relinked and resimulated.
    /// </summary>
    public void DuplicateStrategy()
    {
        if (_selectedStrategy is null)
            return;

        // Which car?
        var carParam = SelectCar();
        if (carParam == null)
            return;

        StrategyPlannerStrategy newStrategy = new(carParam.Name, "Unknown", carParam.Colour,
            RaceVisualiserOptions, carParam, _trackStatusChanges, carParam.TyreDictionary, carParam.EngineMapDictionary,
            GetDriversForCar(carParam.Name));
        AddStrategy(newStrategy, false);

        foreach (var oldStint in _selectedStrategy.Stints)
        {
            var newStint = oldStint.Clone(newStrategy);
            newStrategy.AddStint(newStint);
            ListOfInteractiveShapes.Add(newStint);
        }

        newStrategy.RelinkStints();
        newStrategy.RefreshStints();
        Refresh();
    }

    protected override void OnPaint(PaintEventArgs e)
    {
        base.OnPaint(e);
    }

    #region Load/Save

    /// <summary>
    /// Loads track status plans first so the shared change list is filled before strategies are
    /// built with it. The factory creates projected plans by type with the double-click handler
    /// attached; other types give null. Strategies are matched to cars by StrategyName and skipped
    /// when no car has that name.
    /// </summary>
    public void LoadFromXML(XmlElement element)
    {
        var allCarParams = RaceVisualiserOptions.CarParameters;

        // Track Status Plans
        XMLHelperFunctions.LoadISaveableList(_allTrackStatusses, element, "TrackStatusPlan", (Type t) =>
        {
            if (t == typeof(StrategyPlannerProjectedSafetyCarPeriod))
            {
                var plan = new StrategyPlannerProjectedSafetyCarPeriod(Guid.NewGuid(), 0, 1, RaceVisualiserOptions);
                plan.TrackStatusDoubleClicked += HandleTrackStatusPlanDoubleClicked;
                return plan;
            }
            else if (t == typeof(StrategyPlannerProjectedFcyPeriod))
            {
                var plan = new StrategyPlannerProjectedFcyPeriod(Guid.NewGuid(), 0, 1, RaceVisualiserOptions);
                plan.TrackStatusDoubleClicked += HandleTrackStatusPlanDoubleClicked;
                return plan;
            }

            return null;
        });
        foreach (var plan in _allTrackStatusses)
        {
            ListOfTrackStatusRecords.Add(plan);
            ListOfInteractiveShapes.Add(plan);
        }
        RefreshAfterTrackStatusChange();

        // Strategies
        foreach (XmlElement strategyEle in element.SelectNodes("StrategyPlan"))
        {
            string name = strategyEle.SelectSingleNode("StrategyName").InnerText;
            var carParam = allCarParams.Where(c => c.Name == name).FirstOrDefault();
            if (carParam is not null)
            {
                StrategyPlannerStrategy newStrategy = new(name, "Unknown", carParam.Colour,
                    RaceVisualiserOptions, carParam, _trackStatusChanges, carParam.TyreDictionary, carParam.EngineMapDictionary,
                    GetDriversForCar(carParam.Name));
                newStrategy.LoadFromXML(strategyEle);

                newStrategy.ResultUpdated += Strategy_ResultUpdated;
                newStrategy.StintRemoved += Strategy_StintRemoved;

                ListOfInteractiveShapes.Add(newStrategy);
                ElementOwners.Add(newStrategy);

                if (_refStrategy is null)
                {
                    _refStrategy = newStrategy;
                }
            }
        }

        // Stints are refreshed and their shapes added only after every strategy has loaded.
        foreach (var strategy in ElementOwners)
        {
            strategy.RefreshStints(); // resolve missing stint lap time should work since all strategies should have load by now...

            foreach (var stint in strategy.Stints)
            {
                ListOfInteractiveShapes.Add(stint);
            }
        }

        Refresh();
    }
    /// <summary>
    /// Writes plans and strategies under the same element names LoadFromXML reads.
    /// </summary>
    public void SaveToXML(XmlElement element)
    {
        XMLHelperFunctions.SaveISaveableList(_allTrackStatusses, element, "TrackStatusPlan", true);
        XMLHelperFunctions.SaveISaveableList(ElementOwners, element, "StrategyPlan");
    }


    #endregion

    /// <summary>
    /// Bulk messages are unpacked so each inner message is handled like a single one.
    /// </summary>
    public override void ReceiveUIUpdateMessage(IUIUpdateMessage anUpdateMessage)
    {
        if (anUpdateMessage is BulkRefreshDataUIUpdateMessage bulkRefreshEvetnArgs)
        {
            foreach (var newMessage in bulkRefreshEvetnArgs.ListOfUIUpdateMessages)
            {
                HandleUIUpdateMessage(newMessage);
            }
        }
        else
        {
            HandleUIUpdateMessage(anUpdateMessage);
        }
    }

    /// <summary>
    /// Maps a car ID to the distinct driver report names seen in DriverOptions messages; a Reset
    /// message empties it.
    /// </summary>
    private readonly Dictionary<string, List<string>> _driversLookUp = [];

    /// <summary>
    /// Both checks run for every message; a driver entry adds the name once per car ID.
    /// </summary>
    private void HandleUIUpdateMessage(IUIUpdateMessage anUpdateMessage)
    {
        if (anUpdateMessage is DriverOptionsUIUpdateMessage driverOptionsUpdate)
        {
            if (!_driversLookUp.ContainsKey(driverOptionsUpdate.ItemID))
            {
                _driversLookUp[driverOptionsUpdate.ItemID] = [driverOptionsUpdate.ReportName];
            }
            else if (!_driversLookUp[driverOptionsUpdate.ItemID].Contains(driverOptionsUpdate.ReportName))
            {
                _driversLookUp[driverOptionsUpdate.ItemID].Add(driverOptionsUpdate.ReportName);
            }
        }
        if (anUpdateMessage is ResetUIUpdateMessage)
        {
            _driversLookUp.Clear();
        }
    }

    /// <summary>
    /// TryGetValue sets output to null when carId is absent, so an unknown car yields null rather
    /// than the empty list created above.
    /// </summary>
    private List<string> GetDriversForCar(string carId)
    {
        List<string> output = [];
        _driversLookUp.TryGetValue(carId, out output);
        return output;
    }

    /// <summary>
    /// Removing the ParametersChanged handler stops the options object from calling into this
    /// control after disposal.
    /// </summary>
    protected override void Dispose(bool disposing)
    {
        if (disposing)
        {
            if (components != null)
            {
                components.Dispose();
            }

            if (_options != null)
            {
                _options.ParametersChanged -= ParametersChanged;
            }
        }
        base.Dispose(disposing);
    }

    /// <summary>
    /// Creates the container that Dispose releases.
    /// </summary>
    private void InitializeComponent()
    {
        components = new System.ComponentModel.Container();
        AutoScaleMode = AutoScaleMode.Font;
    }
}
