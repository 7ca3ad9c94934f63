/*
 * Shows cars in the order they cross the track's timing lines. Each row can hold sector bars, the
 * car symbol and number, driver details, the stint lap, gaps to the chosen reference cars, and
 * energy and attack-mode values; cars in the pits are listed in a separate column to the right.
 * ReceiveUIUpdateMessage passes each incoming message to a handler that updates the cars in
 * myListOfCars (all cars in its OriginalList). Sort then rebuilds myCombinedList from the cars,
 * safety cars and pit-stop ghost rows, and OnPaint draws only that list and the cars' string
 * caches. Any state change must therefore be followed by Sort to reorder the rows and by a refresh
 * to draw them. Bursts of refresh requests are merged by a 250 ms timer.
 */
using DevComponents.DotNetBar.Layout;
using BeldeVel.Core.NETStandard.Logging;
using BeldeVel.Core.NETStandard.Helpers;
using BeldeVel.ProjectFramework;
using BeldeVel.ProjectFramework.Definitions;
using BrivoVik.Core.Definitions.Communication.Implementation.Messages;
using BrivoVik.Core.Definitions.DataContainers;
using BrivoVik.Core.Definitions.Enums;
using BrivoVik.Core.Definitions.Helpers;
using BrivoVik.Core.Definitions.UIUpdate.Database;
using BrivoVik.Core.Definitions.UIUpdate.Implementations;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using BrivoVik.Desktop.Definitions.PlugInFramework;
using BrivoVik.Desktop.Definitions.Worksheet;
using BrivoVik.WinFormsControls.ElementConfiguration;
using BrivoVik.WinFormsControls.Filtering;
using BrivoVik.WinFormsControls.Scoreboards;
using BrivoVik.WinFormsControls.StringDrawing;
using BrivoVik.WinFormsControls.TrackMaps;
using BrivoVik.WinFormsControls.Workbook;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq;
using System.Windows.Forms;
using Timer = System.Windows.Forms.Timer;
using System.Xml;

namespace BrivoVik.WinFormsControls.LiveCrossingOrder
{
    public partial class LiveCrossingOrderControl : UserControl, IWorksheetControlInternal, IWorksheetControl, IUIUpdateControl, IFilterableControl
    {
        /// <summary>
        /// Shared by every instance; OnPaint and the bulk-message loop log their exceptions here
        /// instead of letting them escape.
        /// </summary>
        private static readonly BeldeVel.Core.NETStandard.Logging.ExtendedLogger logger = NLog.LogManager.LogFactory.GetCurrentClassLogger<BeldeVel.Core.NETStandard.Logging.ExtendedLogger>();

        /// <summary>
        /// Derived classes see the same list that Sort enumerates to build rows; message handlers
        /// reach every car, including filtered-out ones, through its OriginalList.
        /// </summary>
        protected AdvBindingList<LiveCrossingOrderCar> ListOfCars
        {
            get { return myListOfCars; }
        }

        /// <summary>
        /// Gives derived classes the manager that creates cars from CarUIUpdateMessages and holds
        /// category colours.
        /// </summary>
        protected UICarManager<LiveCrossingOrderCar> UICarManager
        {
            get { return myUICarManager; }
        }

        /// <summary>
        /// Linear search on car ID; returns null when no car has that ID, which the reference-car
        /// code uses to leave out configured IDs that are not in the feed.
        /// </summary>
        protected LiveCrossingOrderCar GetCar(string aCarID)
        {
            return myListOfCars.FirstOrDefault(x => x.CarID == aCarID);
        }
        /// <summary>
        /// Built over OriginalList in the constructor, so it sees every car the manager adds. It
        /// takes lap and sector messages and supplies the comparer Sort uses for on-track order.
        /// </summary>
        private OnTrackOrderManager<LiveCrossingOrderCar> _onTrackOrderManager;
        /// <summary>
        /// Set by PaintControl unless the session message reports Unknown. Only SafetyCar status
        /// lets safety cars into the sorted rows.
        /// </summary>
        private eTrackStatus _trackStatus;
        /// <summary>
        /// Session clock, compared with pit-in and attack-mode start times; stays -1 until the
        /// first PaintControl call.
        /// </summary>
        private double myCurrentSessionTime = -1;
        private Control _currentParent;
        private bool _refreshRequired;
        /// <summary>
        /// Taken from safety car messages; at Le Mans with more than one pace car, the leader
        /// rotation in Sort moves pace cars other than "SCA" past the top.
        /// </summary>
        private bool _isLeMans;
        private bool _refuelCompensatedPitTimesEnabled;
        /// <summary>
        /// Number of sector cells drawn per row. It is set by track messages and raised by
        /// speed-trap sector indexes.
        /// </summary>
        private int myNumberOfSectors;

        /// <summary>
        /// Row-size multiplier. The ScaleValue property maps the slider's -10..10 range onto
        /// 0.0..2.0.
        /// </summary>
        private double _scaleValue = 1.0;
        private bool _autoScale = true;
        private bool _showSectors = true;
        /// <summary>
        /// Cars created by myUICarManager from the data feed; UpdateFilter applies the ribbon
        /// filter to it.
        /// </summary>
        private AdvBindingList<LiveCrossingOrderCar> myListOfCars = new AdvBindingList<LiveCrossingOrderCar>();
        /// <summary>
        /// Safety cars, created on their first SafetyCarUIUpdateMessage; the filter is never
        /// applied to them.
        /// </summary>
        private AdvBindingList<LiveCrossingOrderSafetyCar> myListOfSafetyCars = new AdvBindingList<LiveCrossingOrderSafetyCar>();
        /// <summary>
        /// The rows in display order, rebuilt from scratch by each Sort. It holds the filtered
        /// cars, every safety car while the track is under SafetyCar status, and the inserted ghost
        /// rows.
        /// </summary>
        private List<LiveCrossingOrderCar> myCombinedList = new List<LiveCrossingOrderCar>();

        /// <summary>
        /// When true, Sort moves the rows that sort above the leader to the bottom, so the leader's
        /// row is drawn first.
        /// </summary>
        private bool _leaderAlwaysAtTop = true;

        private UICarManager<LiveCrossingOrderCar> myUICarManager;
        /// <summary>
        /// The four pit time-loss parameters stay at -1 until a track options or track map options
        /// message supplies them.
        /// </summary>
        private double _timeLostForDriveThrough = -1;
        private double _timeLostForFuelOnly = -1;
        private double _timeLostForFuelAndTyres = -1;
        private double _timeForTyreAndDriverChange = -1;
        private bool _showCustomGhosts = true;

        /// <summary>
        /// Raw comma-separated text from the reference-car box, saved to and loaded from the layout
        /// XML.
        /// </summary>
        private string myReferenceCar = WinFormsControlsUserOptions.DefaultReferenceCar;
        /// <summary>
        /// The raw text split on commas and trimmed; it can list IDs that are not in the feed.
        /// </summary>
        private string[] myReferenceCars = new[] { WinFormsControlsUserOptions.DefaultReferenceCar };
        /// <summary>
        /// The configured IDs that exist in the car list, in the same order. Index i here is also
        /// the index of each car's delta cache and of the i-th interval column in OnPaint.
        /// </summary>
        private string[] myReferenceActiveCars = new string[] { };
        /// <summary>
        /// Replaced as a whole by each CustomGhostsUIUpdateMessage; only enabled entries produce
        /// rows.
        /// </summary>
        private List<CustomGhost> _customGhosts = new List<CustomGhost>();
        /// <summary>
        /// Receives every incoming message first and supplies per-car refuel times for custom ghost
        /// timing.
        /// </summary>
        private RefuelRequiredManager _refuelRequiredManager = new RefuelRequiredManager();
        /// <summary>
        /// Parses the reference text into IDs. For example, " 7, 12 ,99" gives "7", "12" and "99",
        /// and if 99 is not in the feed the active list is "7","12". Every change rebuilds the
        /// delta caches and queues a refresh. The box is bound per keystroke, so typing "12" passes
        /// through "1" first.
        /// </summary>
        public string ReferenceCar
        {
            get { return myReferenceCar; }
            set
            {
                if (myReferenceCar != value)
                {
                    myReferenceCar = value;
                    // An empty box yields a single empty ID, which matches no car and so leaves
                    // the active list empty.
                    myReferenceCars = myReferenceCar.Split(',');
                    var list = new List<string>();
                    for (int i = 0; i <= myReferenceCars.Count() - 1; i++)
                    {
                        myReferenceCars[i] = myReferenceCars[i].Trim();
                        // Only IDs that resolve to a car become active, so the interval columns
                        // never refer to a car that is not in the list.
                        if (GetCar(myReferenceCars[i]) != null)
                        {
                            list.Add(myReferenceCars[i]);
                        }

                        var refCar = myListOfCars.FirstOrDefault(x => x.CarID == myReferenceCars[i]);
                        if (refCar != null)
                        {
                            // The fixed fuel-only and fuel-and-tyre losses are applied here only
                            // when refuel compensation is off; the compensated losses are computed
                            // in RefreshCarTimeLossForPitStop.
                            if (!_refuelCompensatedPitTimesEnabled && _timeLostEnabled)
                            {
                                refCar.UpdateTimeLossForPitStop(_timeLostForFuelOnly, _timeLostForFuelAndTyres);
                            }
                        }
                    }

                    // The active array must be replaced before RefreshReferenceCarIntervals,
                    // because that method sizes every car's caches from it.
                    myReferenceActiveCars = list.ToArray();
                    RefreshReferenceCarIntervals();
                    RequestThrottledRefresh();
                }
            }
        }

        /// <summary>
        /// Gives every car in OriginalList, including filtered-out ones, one delta cache per active
        /// reference car, in active order, and fills each cache from the stored gaps. Call it after
        /// every change to myReferenceActiveCars, because OnPaint reads
        /// CarDeltasStringDrawerCaches[i] for each active index i.
        /// </summary>
        private void RefreshReferenceCarIntervals()
        {
            foreach (var car in myListOfCars.OriginalList)
            {
                // Clearing and re-adding drops caches left over from a longer reference list.
                car.CarDeltasStringDrawerCaches.Clear();
                for (int i = 0; i < myReferenceActiveCars.Count(); i++)
                {
                    var cache = new StringDrawerCache();
                    car.CarDeltasStringDrawerCaches.Add(cache);
                    // If the reference car cannot be found the new cache stays blank rather than
                    // being skipped, so the indexes still line up.
                    var refCar = myListOfCars.FirstOrDefault(x => x.CarID == myReferenceActiveCars[i]);
                    if (refCar != null)
                    {
                        UpdateCarGapStringCache(car, i, refCar.CarID);
                    }
                }
            }
        }

        /// <summary>
        /// Swaps the background and text colours used by OnPaint, then repaints at once.
        /// </summary>
        private bool myBlackBackground = true;
        public bool BlackBackground
        {
            get { return myBlackBackground; }
            set
            {
                if (myBlackBackground != value)
                {
                    myBlackBackground = value;
                    Refresh();
                }
            }
        }

        private bool _showAttackMode;
        public bool ShowAttackMode
        {
            get { return _showAttackMode; }
            set
            {
                if (_showAttackMode != value)
                {
                    _showAttackMode = value;
                    Refresh();
                }
            }
        }

        private bool _showEnergyRemaining;
        public bool ShowEnergyRemaining
        {
            get { return _showEnergyRemaining; }
            set
            {
                if (_showEnergyRemaining != value)
                {
                    _showEnergyRemaining = value;
                    Refresh();
                }
            }
        }

        private bool _showDriverCategorisation;
        public bool ShowDriverCategorisation
        {
            get { return _showDriverCategorisation; }
            set
            {
                if (_showDriverCategorisation != value)
                {
                    _showDriverCategorisation = value;
                    Refresh();
                }
            }
        }

        private bool _carsInBold;
        public bool CarsInBold
        {
            get { return _carsInBold; }
            set
            {
                if (_carsInBold != value)
                {
                    _carsInBold = value;
                    Refresh();
                }
            }
        }


        /// <summary>
        /// Only re-sorts; the new order is drawn at the next paint.
        /// </summary>
        public bool ShowLeaderAtTop
        {
            get { return _leaderAlwaysAtTop; }
            set
            {
                if (_leaderAlwaysAtTop == value) return;
                _leaderAlwaysAtTop = value;
                Sort();
            }
        }

        /// <summary>
        /// Slider value = round((scale - 1) * 10). For example, an internal 1.3 reads as 3, and
        /// writing -5 stores 0.5. With AutoScale off, rows are 14 + scale * 10 pixels high (24 at
        /// 1.0); with it on, the scale multiplies the parent's height instead.
        /// </summary>
        public int ScaleValue
        {
            get { return (int)Math.Round((_scaleValue - 1.0) * 10.0); }
            set
            {
                // Divides by 10.0, so the slider's ten steps each side become tenths; the whole
                // range is 0.0 to 2.0.
                _scaleValue = 1.0 + value / 10.0;
                Refresh();
            }
        }

        /// <summary>
        /// Re-runs the parent-resize logic so the control's height is recalculated as soon as the
        /// mode changes.
        /// </summary>
        public bool AutoScale
        {
            get { return _autoScale; }
            set
            {
                if (_autoScale == value) return;
                _autoScale = value;
                _currentParent_SizeChanged(null, null);
            }
        }

        /// <summary>
        /// OnPaint reads this flag to decide whether to draw and reserve the sector strip.
        /// </summary>
        public bool ShowSectors
        {
            get { return _showSectors; }
            set
            {
                if (_showSectors == value) return;
                _showSectors = value;
            }
        }

        /// <summary>
        /// Re-sorts because custom ghost rows are inserted during Sort.
        /// </summary>
        public bool ShowCustomGhosts
        {
            get { return _showCustomGhosts; }
            set
            {
                if (_showCustomGhosts == value) return;
                _showCustomGhosts = value;
                Sort();
            }
        }

        /// <summary>
        /// Fixed sample strings give the attack-mode and energy columns the same width on every
        /// row, whatever the actual values.
        /// </summary>
        readonly StringDrawerCache _defaultAttackModeStringDrawerCache = new StringDrawerCache("0:00");
        readonly StringDrawerCache _defaultEnergyRemainingStringDrawerCache = new StringDrawerCache("100.0%");

        /// <summary>
        /// Pixels between columns and above the first row.
        /// </summary>
        const int CELL_SPACING = 2;

        /// <summary>
        /// The order matters: InitializeComponent must create the ribbon items before they are
        /// data-bound, and the car manager and order manager must exist before any message arrives.
        /// The throttle timer is created near the end, so refresh requests made before then are
        /// ignored.
        /// </summary>
        public LiveCrossingOrderControl()
        {
            // Creates RibbonBar1 and the option items that the bindings below refer to.
            InitializeComponent();
            InitializeFiltering();

            Dock = DockStyle.Fill;
            Name = "Live Crossing Order";
            AutoScroll = true;

            SetStyle(ControlStyles.OptimizedDoubleBuffer, true);
            SetStyle(ControlStyles.AllPaintingInWmPaint, true);

            // The factory gives each new car one delta cache per configured reference ID. That
            // count is at least the number of active references, so OnPaint's index reads stay in
            // range until RefreshReferenceCarIntervals resizes the caches.
            myUICarManager = new UICarManager<LiveCrossingOrderCar>(Color.White, myListOfCars,
                x =>
                {
                    var car = GetNewLiveCrossingOrderCar(x);

                    for (int i = 0; i < myReferenceCars.Count(); i++)
                        car.CarDeltasStringDrawerCaches.Add(new StringDrawerCache());
                    
                    return car;
                });
            // The manager is given OriginalList itself, so cars added later are visible to it.
            _onTrackOrderManager = new OnTrackOrderManager<LiveCrossingOrderCar>(myListOfCars.OriginalList);

            // Each ribbon item is bound to the property of the same name with OnPropertyChanged
            // mode, so a click calls the setter at once. The setters compare old and new values,
            // so repeated writes do no extra work.
            chb_BlackBackground.DataBindings.Add("CheckedBindable", this, "BlackBackground", false, DataSourceUpdateMode.OnPropertyChanged);

            chb_ShowLeaderAtTop.DataBindings.Add("CheckedBindable", this, "ShowLeaderAtTop", false, DataSourceUpdateMode.OnPropertyChanged);
            chb_ShowAttackMode.DataBindings.Add("CheckedBindable", this, "ShowAttackMode", false, DataSourceUpdateMode.OnPropertyChanged);
            chb_ShowEnergyRemaining.DataBindings.Add("CheckedBindable", this, "ShowEnergyRemaining", false, DataSourceUpdateMode.OnPropertyChanged);
            chb_ShowDriverCategorisation.DataBindings.Add("CheckedBindable", this, "ShowDriverCategorisation", false, DataSourceUpdateMode.OnPropertyChanged);
            chb_CarsInBold.DataBindings.Add("CheckedBindable", this, "CarsInBold", false, DataSourceUpdateMode.OnPropertyChanged);

            chb_ShowCustomGhosts.DataBindings.Add("CheckedBindable", this, "ShowCustomGhosts", false, DataSourceUpdateMode.OnPropertyChanged);

            // The text binding updates on every edit, so ReferenceCar reparses the list for each
            // character typed.
            tb_ReferenceCar.DataBindings.Add("Text", this, "ReferenceCar", false, DataSourceUpdateMode.OnPropertyChanged);

            sli_Scale.DataBindings.Add("Value", this, "ScaleValue", false, DataSourceUpdateMode.OnPropertyChanged);
            chb_AutoScale.DataBindings.Add("CheckedBindable", this, "AutoScale", false, DataSourceUpdateMode.OnPropertyChanged);

            chb_ShowSectors.DataBindings.Add("CheckedBindable", this, "ShowSectors", false, DataSourceUpdateMode.OnPropertyChanged);

            // Starts disabled; RequestThrottledRefresh starts it and OnRefreshThrottleTimer stops
            // it again.
            _refreshThrottleTimer = new Timer
            {
                Interval = 250,
                Enabled = false
            };
            _refreshThrottleTimer.Tick += OnRefreshThrottleTimer;

            // Hooks the parent's resize events and sets the control's size whenever the control is
            // placed in a container.
            ParentChanged += LiveCrossingOrder_ParentChanged;
        }

        private FilterObject myFilterObject;

        /// <summary>
        /// Holds the car and category selections that UpdateFilter applies.
        /// </summary>
        public FilterObject FilterObject
        {
            get { return myFilterObject; }
        }

        /// <summary>
        /// Any change to the filter selection reruns UpdateFilter.
        /// </summary>
        private void InitializeFiltering()
        {
            myFilterObject = new FilterObject();
            myFilterObject.FilterChanged += UpdateFilter;
        }

        /// <summary>
        /// This explicit IFilterableControl.Name reads and writes base.Name directly, so unlike
        /// WorksheetName it never raises WorksheetNameChanged.
        /// </summary>
        string IFilterableControl.Name
        {
            get { return base.Name; }
            set { base.Name = value; }
        }

        /// <summary>
        /// Entry point for code that has no sender or event arguments to pass.
        /// </summary>
        public virtual void UpdateFilter()
        {
            UpdateFilter(this, new EventArgs());
        }

        public void RefreshFilter()
        {
            UpdateFilter();
        }

        /// <summary>
        /// Applies the filter, then repeats the reference-car resolution against the list as it now
        /// stands. Next it rebuilds the delta caches, re-sorts and queues a refresh. The caches are
        /// marked for remeasuring last, so the rows produced by this Sort get measured.
        /// </summary>
        public virtual void UpdateFilter(object sender, EventArgs e)
        {
            if (myFilterObject == null)
                return;

            SuspendLayout();
            // The first predicate keeps the selected car IDs and the second the selected
            // categories; the class-leader settings are passed through to the list.
            myListOfCars.ApplyDoubleFilter(x => myFilterObject.ListOfCars.Contains(x.CarID),
                x => myFilterObject.ListOfCategories.Contains(x.CategoryID), myFilterObject.ShowClassLeaders,
                myFilterObject.ClassesToShowLeader);
            var list = new List<string>();

            // This is the same reference-resolution loop as in the ReferenceCar setter and
            // HandleCarUIUpdateMessage; changes to one copy need the same change in the others.
            for (int i = 0; i <= myReferenceCars.Count() - 1; i++)
            {
                myReferenceCars[i] = myReferenceCars[i].Trim();
                if (GetCar(myReferenceCars[i]) != null)
                {
                    list.Add(myReferenceCars[i]);
                }

                var refCar = myListOfCars.FirstOrDefault(x => x.CarID == myReferenceCars[i]);
                if (refCar != null)
                {
                    if (!_refuelCompensatedPitTimesEnabled && _timeLostEnabled)
                    {
                        refCar.UpdateTimeLossForPitStop(_timeLostForFuelOnly, _timeLostForFuelAndTyres);
                    }
                }
            }

            // Replaced before RefreshReferenceCarIntervals, which sizes the caches from it.
            myReferenceActiveCars = list.ToArray();
            RefreshReferenceCarIntervals();
            // Sort runs after the filter so that myCombinedList holds only the cars that now pass
            // it.
            Sort();
            ResumeLayout();
            RequestThrottledRefresh();
            // Marks the caches of the rows just built by Sort, so OnPaint measures them again.
            RefreshAllStringDrawerCaches();
        }

        /// <summary>
        /// Moves the resize subscription from the old parent to the new one, so resizing a former
        /// parent no longer resizes this control. It also sizes the control at once.
        /// </summary>
        private void LiveCrossingOrder_ParentChanged(object sender, EventArgs e)
        {
            if (_currentParent != null)
            {
                // Unsubscribing here keeps the old parent from calling back after the control has
                // moved.
                _currentParent.SizeChanged -= _currentParent_SizeChanged;
            }
            _currentParent = Parent;
            if (_currentParent != null)
            {
                // Paints the parent black.
                _currentParent.BackColor = Color.Black;
                // Called directly so the first size is right before any resize event fires.
                _currentParent_SizeChanged(null, null);
                _currentParent.SizeChanged += _currentParent_SizeChanged;
            }
        }

        /// <summary>
        /// Keeps the width equal to the parent's. With AutoScale on, the height becomes the
        /// parent's height times the scale, for example 500 * 1.2 = 600. Either way the text caches
        /// are flagged for remeasuring at the new size. Called with nulls from the AutoScale setter
        /// and the parent handler.
        /// </summary>
        void _currentParent_SizeChanged(object sender, EventArgs e)
        {
            if (_currentParent == null)
                return;
            Width = _currentParent.Width;
            if (_autoScale)
            {
                // The int cast truncates, so 333 * 1.5 = 499.5 becomes 499.
                Height = (int)(_currentParent.Height * _scaleValue);
            }
            RefreshAllStringDrawerCaches();
        }

        /// <summary>
        /// Rebuilds myCombinedList. It copies the filtered cars, flags cars stopped on track, adds
        /// safety cars under SafetyCar status and sorts with the on-track comparer. It then
        /// optionally rotates the leader to the top, inserts the pit-stop and custom ghosts, and
        /// finally numbers every row in CrossingOrder. The ghosts are placed relative to the final,
        /// rotated order, so they must be inserted after the rotation.
        /// </summary>
        private void Sort()
        {
            // A new list each time, so ghost and safety rows from the previous sort are dropped.
            myCombinedList = myListOfCars.ToList();

            // The reference is the car with the largest SFCrossing1 + SFCrossing2; the null check
            // covers an empty list.
            var lastCar = myListOfCars.MaxBy(x => x.SFCrossing1 + x.SFCrossing2);

            if (lastCar != null)
            {
                foreach (var car in myListOfCars)
                {
                    // Cars in the pits are never flagged, so they still reach the pit column in
                    // OnPaint.
                    if (car.IsInPits)
                    {
                        car.IsStoppedOnTrack = false;
                    }
                    else if (car.LastSectorTimeCrossing < lastCar.SFCrossing2)
                    {
                        // Its last sector crossing is earlier than the reference car's
                        // SFCrossing2, so OnPaint skips this car entirely; it gets neither a track
                        // row nor a pit entry.
                        car.IsStoppedOnTrack = true;
                    }
                    else
                    {
                        car.IsStoppedOnTrack = false;
                    }
                }
            }

            // Every safety car is added under SafetyCar status, deployed or not; OnPaint later
            // draws only the deployed ones.
            if (_trackStatus == eTrackStatus.SafetyCar)
            {
                foreach (var safetycar in myListOfSafetyCars)
                {
                    myCombinedList.Add(safetycar);
                }
            }

            // The order manager compares cars and safety cars alike, using the lap and sector
            // crossings it has received.
            myCombinedList.Sort(_onTrackOrderManager.CompareCarsForOnTrackOrder);

            // Move the leader to the top, if required
            if (_leaderAlwaysAtTop)
            {
                // Rows above the leader are collected, then moved to the end in their existing
                // order, which rotates the list. For example, [5, 1, 3, 8] with car 1 leading
                // becomes [1, 3, 8, 5].
                var carsToMove = new List<LiveCrossingOrderCar>();

                // Are there deployed safety cars, below the leader?
                if (_trackStatus == eTrackStatus.SafetyCar && myCombinedList.Where(x => x is LiveCrossingOrderSafetyCar && ((LiveCrossingOrderSafetyCar)x).IsDeployed).Any())
                {
                    // Deployed safety cars are split into pace cars and vehicles flagged as
                    // possible emergency vehicles.
                    var numberOfPacesCars = _trackStatus == eTrackStatus.SafetyCar ? myCombinedList.Where(x => x is LiveCrossingOrderSafetyCar && ((LiveCrossingOrderSafetyCar)x).IsDeployed && !((LiveCrossingOrderSafetyCar)x).IsMaybeEmergencyVehicle).Count() : 0;
                    var numberOfEmergencyCars = _trackStatus == eTrackStatus.SafetyCar ? myCombinedList.Where(x => x is LiveCrossingOrderSafetyCar && ((LiveCrossingOrderSafetyCar)x).IsDeployed && ((LiveCrossingOrderSafetyCar)x).IsMaybeEmergencyVehicle).Count() : 0;

                    // Walks down from the top and moves every row until it reaches the deployed
                    // safety car that should head the list. For example, at Le Mans with two pace
                    // cars, [7, SC-B, 3, SCA, 1] becomes [SCA, 1, 7, SC-B, 3].
                    for (var i = 0; i < myCombinedList.Count; i++)
                    {
                        if (myCombinedList[i] is LiveCrossingOrderSafetyCar && ((LiveCrossingOrderSafetyCar)myCombinedList[i]).IsDeployed)
                        {
                            // An emergency vehicle is moved past only while a pace car is also
                            // deployed, so the pace car ends up on top.
                            if ((numberOfEmergencyCars > 0) && (numberOfPacesCars > 0) && (((LiveCrossingOrderSafetyCar)myCombinedList[i]).IsMaybeEmergencyVehicle))
                            {
                                carsToMove.Add(myCombinedList[i]);
                            }
                            else
                            {
                                // Pace cars other than "SCA" are moved past only at Le Mans and
                                // only when more than one pace car is deployed.
                                if (_isLeMans && numberOfPacesCars > 1 && myCombinedList[i].ItemID != "SCA")
                                {
                                    carsToMove.Add(myCombinedList[i]);
                                }
                                else
                                {
                                    // This safety car heads the list, and it and all rows below it
                                    // stay in place.
                                    break;
                                }
                            }
                        }
                        else
                        {
                            // Ordinary cars above the heading safety car are moved to the bottom.
                            carsToMove.Add(myCombinedList[i]);
                        }
                    }
                }
                else
                {
                    // Despite its name, this holds the lowest OverallPosition present. A car with
                    // position 0 counts as the lowest, so it, rather than the position-1 car, ends
                    // the walk.
                    var fastestTime = int.MaxValue;

                    for (var i = 0; i < myCombinedList.Count; i++)
                    {
                        if (myCombinedList[i].OverallPosition < fastestTime)
                            fastestTime = myCombinedList[i].OverallPosition;
                    }

                    // Moves every row above the first row holding that position; the rows from
                    // there down stay in place.
                    for (var i = 0; i < myCombinedList.Count; i++)
                    {
                        // If we reached the car that is leading, then we can stop.
                        if (myCombinedList[i].OverallPosition == fastestTime)
                            break;

                        carsToMove.Add(myCombinedList[i]);
                    }
                }

                // Remove then Add keeps the moved rows in their sorted order at the bottom.
                foreach (var car in carsToMove)
                {
                    myCombinedList.Remove(car);
                    myCombinedList.Add(car);
                }
            }

            // The fixed fuel ghosts go in first, then the custom ones. Each insert looks up
            // positions in the list as it stands, including rows added before it.
            InsertGhostCars();
            InsertCustomGhostCars();

            // CrossingOrder is the final row index, counting ghost and safety rows too.
            for (var i = 0; i < myCombinedList.Count(); i++)
            {
                myCombinedList[i].CrossingOrder = i;
            }
            _refreshRequired = true;
        }

        /// <summary>
        /// For each active reference car on track that has gaps to cars behind, adds up to two
        /// ghost rows. One ghost ("&lt;id&gt; F") marks where the car would rejoin after a
        /// fuel-only stop, the other ("&lt;id&gt; F&amp;T") after fuel and tyres. Each time loss is
        /// reduced modulo the average lap first, and a ghost is added only when the result is
        /// positive. Does nothing while time-lost cars are disabled.
        /// </summary>
        private void InsertGhostCars()
        {
            if (!_timeLostEnabled)
                return;

            foreach (var carID in myReferenceActiveCars)
            {
                var refCar = myListOfCars.FirstOrDefault(x => x.CarID == carID);
                if (refCar != null)
                {
                    {
                        // Without gaps to cars behind there is nothing to place the ghost against.
                        if (!refCar.IsInPits && refCar.GapsToCarsBehind.Any())
                        {
                            //insert ghost cars
                            var ghostGapForFuel = refCar.TimeLossForPitStopFuel;

                            // For example, a 130 s loss with a 100 s average lap places the ghost
                            // 30 s behind.
                            var correctedGhostTimeDeltaFuel = LapCorrectedTimeDelta(ghostGapForFuel, refCar.AverageLapTime);

                            // A zero or negative loss, such as an unset -1, adds no ghost.
                            if (correctedGhostTimeDeltaFuel > 0)
                            {
                                var ghostId = carID + " F";

                                InsertGhostCarForReference(refCar, correctedGhostTimeDeltaFuel, ghostId, refCar.CarColor);
                            }

                            var ghostGapForFuelAndTyres = refCar.TimeLossForPitStopFuelAndTyres;

                            var correctedGhostTimeDeltaFuelTyres = LapCorrectedTimeDelta(ghostGapForFuelAndTyres, refCar.AverageLapTime);

                            if (correctedGhostTimeDeltaFuelTyres > 0)
                            {
                                var ghostId = carID + " F&T";

                                InsertGhostCarForReference(refCar, correctedGhostTimeDeltaFuelTyres, ghostId, refCar.CarColor);
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Subtracts whole average laps while the value is greater than one lap. For example, 130
        /// with a 100 lap gives 30, and 250 gives 50. A value exactly equal to one lap, or a value
        /// already below it, is returned unchanged.
        /// </summary>
        private double LapCorrectedTimeDelta(double timeDelta, double averageLapTime)
        {
            var result = timeDelta;
            // The test is strict, so 100 stays 100 rather than becoming 0.
            while (result > averageLapTime)
            {
                result -= averageLapTime;
            }

            return result;
        }

        /// <summary>
        /// Creates the ghost row and inserts it just above the first car that is further behind the
        /// reference car than timeDelta. If there is no such car, the ghost wraps around the lap to
        /// the row just above the reference car. The ghost's first delta cache is then set to its
        /// gap to the reference car.
        /// </summary>
        private void InsertGhostCarForReference(LiveCrossingOrderCar refCar, double timeDelta, string ghostId,
            Color ghostColor)
        {
            // The surrounding gaps are computed before insertion, from the reference car's stored
            // gaps to real cars only.
            var ghostGaps = CalculateAheadAndBehindGapsForGhosts(timeDelta, refCar);

            var ghost = new LiveCrossingOrderGhostCar(ghostId, ghostColor, ghostGaps.Item1, ghostGaps.Item2);

            // Cars whose gap has been cleared to MaxValue by a pit message are left out.
            var carsBehindWithSmallerGap = refCar.GapsToCarsBehind.Where(x => Math.Abs(x.Value) != double.MaxValue && Math.Abs(x.Value) > timeDelta);

            if (!carsBehindWithSmallerGap.Any())
            {
                // When the reference car is the leader held at the top, the row above it wraps to
                // the bottom of the list.
                if (myListOfCars.FirstOrDefault(x => x.OverallPosition == 1) == refCar && _leaderAlwaysAtTop)
                {
                    myCombinedList.Add(ghost);
                }
                else
                {
                    // Inserting at the reference car's index puts the ghost directly above it.
                    myCombinedList.Insert(myCombinedList.IndexOf(refCar), ghost);
                }
            }
            else
            {
                // The nearest of the cars further back is the one the ghost goes in front of. For
                // example, with gaps of 2, 5 and 9 and a delta of 6, it goes in front of the car
                // at 9.
                var carIdToGoInFrontOf = carsBehindWithSmallerGap.MinBy(x => Math.Abs(x.Value));

                var car = myListOfCars.FirstOrDefault(x => x.CarID == carIdToGoInFrontOf.Key);

                if (car != null)
                {
                    var index = myCombinedList.IndexOf(car);
                    if (index >= 0)
                    {
                        // A car at index 0 wraps, so the ghost goes to the bottom of the list
                        // rather than above row 0.
                        if (index == 0)
                        {
                            myCombinedList.Add(ghost);
                        }
                        else
                        {
                            myCombinedList.Insert(index, ghost);
                        }
                    }
                }
            }

            // Clear the cache here, so that we display the correct time gap
            UpdateCarGapStringCache(ghost, 0, refCar.CarID);
        }

        /// <summary>
        /// Writes aCar's gap to the reference car aRefCarID into its delta cache anIndex: positive
        /// for a car behind the reference car, negative for one ahead (e.g. "+3.200"), empty for the
        /// reference car itself and where no gap is known (none stored, or cleared by a pit entry).
        /// </summary>
        private void UpdateCarGapStringCache(LiveCrossingOrderCar aCar, int anIndex, string aRefCarID)
        {
            // Returns without writing when the car has no cache at this index, for example when
            // its caches have not been sized for this reference yet.
            if (anIndex >= aCar.CarDeltasStringDrawerCaches.Count)
                return;

            var gap = double.MaxValue;
            // The gap to cars ahead is checked first, so if an ID appears in both maps the ahead
            // value is used.
            if (aCar.GapsToCarsAhead.TryGetValue(aRefCarID, out var gapAhead))
                gap = gapAhead;
            else if (aCar.GapsToCarsBehind.TryGetValue(aRefCarID, out var gapBehind))
                gap = gapBehind;

            var cache = aCar.CarDeltasStringDrawerCaches[anIndex];
            // The format string prints the sign explicitly, for example 3.2 becomes "+3.200" and
            // -1.25 becomes "-1.250".
            cache.StringValue = aCar.CarID == aRefCarID || Math.Abs(gap) == double.MaxValue ? "" : gap.ToString("+0.000;-0.000");
            // Flagged so that the next OnPaint measures the new text again.
            cache.RecalculationRequired = true;
        }

        /// <summary>
        /// Total time the custom ghost stands for. The helper is given the car's stint lap, the
        /// drive-through loss, the fuel time and the energy refill time.
        /// </summary>
        private double CalculateCustomGhostTimeDelta(LiveCrossingOrderCar refCar, CustomGhost ghost)
        {
            return TrackGhostsHelpers.GetGhostTime(ghost, refCar.StintLapNumber, _timeLostForDriveThrough, GetFuelTimeForCustomGhost(refCar), refCar.EnergyRefillTime);
        }

        /// <summary>
        /// The helper is told whether compensation is on, whether refuel rates are known, this
        /// car's required refuel time, whether time-lost cars are on, and the fixed fuel-only loss.
        /// </summary>
        private double GetFuelTimeForCustomGhost(LiveCrossingOrderCar refCar)
        {
            return TrackGhostsHelpers.GetFuelTimeForCustomGhost(_refuelCompensatedPitTimesEnabled, _refuelRate != null, _refuelRequiredManager.GetRefueltimeForCar(refCar.CarID, int.MaxValue, int.MaxValue), _timeLostEnabled, _timeLostForFuelOnly);
        }

        /// <summary>
        /// Adds one row for each pair of an enabled custom ghost and an active reference car on
        /// track with gaps behind; each row is named "&lt;car&gt;-&lt;ghost name&gt;". The rows are
        /// inserted in ascending order of gap. When several land before the same row, each later
        /// insert goes directly above that row, so the ghost with the smaller gap ends up higher.
        /// </summary>
        private void InsertCustomGhostCars()
        {
            if (!ShowCustomGhosts)
                return;

            var ghostCarsToDisplay = new List<(LiveCrossingOrderCar refCar, double timeDelta, string ghostId, Color color)>();
            // Disabled ghosts produce no rows and no timing work.
            foreach (var ghost in _customGhosts.Where(ghost => ghost.IsEnabled))
            {
                foreach (var carID in myReferenceActiveCars)
                {
                    var refCar = myListOfCars.FirstOrDefault(x => x.CarID == carID);
                    // The property pattern also rejects a null car, so a reference car that is
                    // missing from the list is skipped.
                    if (refCar is { IsInPits: false } && refCar.GapsToCarsBehind.Any())
                    {
                        // insert ghost car
                        var ghostTotalTimeAtSameLapAsReferenceCar = CalculateCustomGhostTimeDelta(refCar, ghost);
                        var ghostGap = LapCorrectedTimeDelta(ghostTotalTimeAtSameLapAsReferenceCar, refCar.AverageLapTime);

                        // A zero or negative gap after the lap correction adds no row.
                        if (ghostGap <= 0)
                            continue;

                        // For example, car "7" with a ghost named "Stop" gives "7-Stop".
                        var ghostId = $"{carID}-{ghost.DisplayName}";
                        ghostCarsToDisplay.Add((refCar, ghostGap, ghostId, refCar.CarColor));
                    }
                }
            }

            // The rows are collected first and inserted only after this sort.
            ghostCarsToDisplay.Sort((a, b) => a.timeDelta.CompareTo(b.timeDelta));

            foreach (var ghost in ghostCarsToDisplay)
            {
                InsertGhostCarForReference(ghost.refCar, ghost.timeDelta, ghost.ghostId, ghost.color);
            }
        }

        /// <summary>
        /// Returns, for a ghost ghostGap behind the reference car, Item1 (gapAhead) as the distance
        /// to the nearest car further back and Item2 (gapBehind) as the distance to the nearest car
        /// closer to the reference car. For example, gaps of 2, 5 and 9 with a ghost at 6 give 3
        /// and 1. An item stays MaxValue when there is no such car, and a car whose gap equals
        /// ghostGap exactly falls in neither set.
        /// </summary>
        protected virtual Tuple<double, double> CalculateAheadAndBehindGapsForGhosts(double ghostGap,
            LiveCrossingOrderCar refCar)
        {
            var gapAhead = double.MaxValue;
            var gapBehind = double.MaxValue;

            // Despite the names, this set holds cars further back than the ghost and the next set
            // holds cars closer than it; cleared MaxValue gaps are excluded from both.
            var carsBehindWithSmallerGap = refCar.GapsToCarsBehind.Where(x => Math.Abs(x.Value) != double.MaxValue &&
                                                                              Math.Abs(x.Value) > ghostGap);
            var carsBehindWithBiggerGap = refCar.GapsToCarsBehind.Where(x => Math.Abs(x.Value) != double.MaxValue &&
                                                                             Math.Abs(x.Value) < ghostGap);

            if (carsBehindWithSmallerGap.Any())
            {
                // The nearest car further back: its gap minus the ghost's gap.
                gapAhead = Math.Abs(carsBehindWithSmallerGap.MinBy(x => Math.Abs(x.Value)).Value) - ghostGap;
            }

            if (carsBehindWithBiggerGap.Any())
            {
                // The farthest car still in front of the ghost: the ghost's gap minus its gap.
                gapBehind = ghostGap - Math.Abs(carsBehindWithBiggerGap.MaxBy(x => Math.Abs(x.Value)).Value);
            }

            return new Tuple<double, double>(gapAhead, gapBehind);
        }

        /// <summary>
        /// Hook for derived controls. The width returned is reserved at the right end of every row
        /// after the energy and attack-mode columns, and the base returns 0.
        /// </summary>
        protected virtual float GetWidthOfAdditionalOnTrackParameters(Graphics g, float heightPerCar)
        {
            return 0;
        }

        /// <summary>
        /// Hook called after the pit column is drawn; aXCoord is 10 px to the right of the widest
        /// pit entry.
        /// </summary>
        protected virtual void HandleAdditionalDrawing(Graphics g, float heightPerCar, float rectHeight, int aXCoord,
            string[] aReferenceCars)
        {
        }

        /// <summary>
        /// Measures the cache only when it is flagged; class leaders' text is measured in bold
        /// italic, everything else in bold. Passing null for the car gives bold.
        /// </summary>
        private void UpdateStringCache(StringDrawerCache aCache, LiveCrossingOrderCar aCar, float aHeightPerCar, Graphics aGraphics)
        {
            if (aCache.RecalculationRequired)
            {
                var fontStyle = FontStyle.Bold;
                // Class leaders are measured in bold italic, which can be wider than plain bold.
                if (aCar != null && aCar.ClassPosition == 1)
                {
                    fontStyle = FontStyle.Bold | FontStyle.Italic;
                }

                // The control width, the row height and the chosen style all feed the measurement,
                // so a change to any of them calls for a new flag.
                StringWritingFunctions.SetDimensionsOfStringCache(Width, aCache, aHeightPerCar, aGraphics, 1000, fontStyle);
            }
        }

        /// <summary>
        /// Draws each row left to right: sectors, car symbol, number, out-lap mark, categorisation,
        /// driver, stint lap, one interval per active reference, energy, attack mode and the
        /// derived-class columns. Cars in the pits are drawn as a list to the right. Measuring
        /// happens in a first pass, because each column's width is the widest measured entry. Any
        /// exception is logged and the frame is abandoned rather than passed on.
        /// </summary>
        protected override void OnPaint(PaintEventArgs e)
        {
            try
            {
                e.Graphics.SmoothingMode = SmoothingMode.HighQuality;
                // This is horrible. Should use properties with get / set.
                Color backgroundColor;
                Color standardColor;
                if (myBlackBackground)
                {
                    backgroundColor = Color.Black;
                    standardColor = Color.White;
                }
                else
                {
                    backgroundColor = Color.White;
                    standardColor = Color.Black;
                }

                // Set on every paint so the background follows BlackBackground.
                BackColor = backgroundColor;

                // With no rows only the background is painted.
                if (myCombinedList.Count == 0)
                    return;

                float heightPerCar;

                // In auto mode rows share the height; otherwise the row height is fixed and the
                // control height is set to fit the rows.
                if (_autoScale)
                {
                    // Integer division: a height of 604 with 20 rows gives (604 - 4) / 20 = 30.
                    // Every entry counts, including non-deployed safety cars and stopped cars that
                    // are not drawn.
                    heightPerCar = (Height - CELL_SPACING * 2) / myCombinedList.Count;
                }
                else
                {
                    // For example, a scale of 1.0 gives 24 px, 0.0 gives 14 and 2.0 gives 34.
                    heightPerCar = 14f + (float)_scaleValue * 10f;
                }

                // Sector cells are sized from the row height. For a 30 px row they are 27 px high
                // and about 6.2 px wide, with a side margin of about 2.5 and a top margin of 1.5.
                var rectHeight = (float)(heightPerCar * 0.9);
                var rectWidth = (float)(rectHeight / 4.357);
                var rectSideMargin = rectHeight / 10.8925f;
                var rectTopMargin = (heightPerCar - rectHeight) / 2f;

                var xCoord = 5;

                var currentPitsCars = new List<LiveCrossingOrderCar>();

                var numCarsDrawn = 0;

                // The strip width is sectors times (cell width plus margin); for 3 sectors with
                // the sizes above it is about 26 px.
                var sectorWidths = myNumberOfSectors * (rectWidth + rectSideMargin);

                if (!_showSectors)
                    sectorWidths = 0;

                var widthOfDriverCategorisation = 0;

                var widthOfCarSymbol = heightPerCar;

                // The sample "0:00" is measured again on every paint, so the column width follows
                // the row height.
                if (_showAttackMode)
                {
                    _defaultAttackModeStringDrawerCache.RecalculationRequired = true;
                    UpdateStringCache(_defaultAttackModeStringDrawerCache, null, heightPerCar, e.Graphics);
                }

                // First pass: every visible text is measured before any column width is taken.
                foreach (var car in myCombinedList)
                {
                    UpdateStringCache(car.StringDrawerCache, car, heightPerCar, e.Graphics);
                    UpdateStringCache(car.DriverNameStringDrawerCache, car, heightPerCar, e.Graphics);
                    UpdateStringCache(car.StintLapNumberCache, car, heightPerCar, e.Graphics);

                    // One interval cache per entry; a car's cache count can exceed the number of
                    // active references until the caches are rebuilt.
                    for (int i = 0; i < car.CarDeltasStringDrawerCaches.Count(); i++)
                        UpdateStringCache(car.CarDeltasStringDrawerCaches[i], car, heightPerCar, e.Graphics);

                    if (_showAttackMode)
                    {
                        if (car.SessionStartTimeOfAttackMode == null)
                        {
                            car.AttackModeTimerStringDrawerCache.StringValue = "";
                        }
                        else
                        {
                            // Time left equals the attack-mode length minus the time since the
                            // start. For example, a length of 240 with 100 elapsed leaves 140.
                            var attackTime = WinFormsControlsUserOptions.FomulaEAttackModeLength -
                                             (myCurrentSessionTime - car.SessionStartTimeOfAttackMode.Value);
                            // After expiry the timer shows zero rather than a negative time.
                            if(attackTime < 0.0)
                                attackTime = 0;
                            car.AttackModeTimerStringDrawerCache.StringValue = BeldeVel.Core.NETStandard.Helpers.LapTimeStrings.GetTimeString(attackTime, false);
                        }

                        UpdateStringCache(car.AttackModeTimerStringDrawerCache, car, heightPerCar, e.Graphics);
                    }

                    if (_showEnergyRemaining)
                    {
                        car.EnergyRemainingStringDrawerCache.RecalculationRequired = true;
                        // The value is shown to one decimal with a percent sign, for example 57.26
                        // becomes "57.3%"; it is flagged on every paint because it is rewritten on
                        // every paint.
                        car.EnergyRemainingStringDrawerCache.StringValue = car.EnergyRemaining != null ? car.EnergyRemaining.Value.ToString("0.0") + "%" : "";
                        UpdateStringCache(car.EnergyRemainingStringDrawerCache, car, heightPerCar, e.Graphics);
                    }

                    if (_showDriverCategorisation)
                    {
                        var driver = car.Drivers.FirstOrDefault(x => x.DriverID == car.CurrentDriverID);

                        // A missing driver, an empty categorisation or that marker value all show
                        // a blank.
                        if (driver == null || driver.DriverCategorisation == "%^&*&^%" ||
                            driver.DriverCategorisation == "")
                        {
                            car.DriverCategorisationStringDrawerCache.StringValue = "";
                        }
                        else
                        {
                            // Only the first character is shown, for example "Platinum" becomes
                            // "P".
                            car.DriverCategorisationStringDrawerCache.StringValue = driver.DriverCategorisation[0].ToString();
                        }

                        UpdateStringCache(car.DriverCategorisationStringDrawerCache, car, heightPerCar, e.Graphics);

                        // Recomputed on each pass; after the last row it holds the widest
                        // categorisation plus spacing.
                        widthOfDriverCategorisation = myCombinedList.Max(x => x.DriverCategorisationStringDrawerCache.Width) + CELL_SPACING;
                    }
                }

                // Each column is as wide as its widest measured entry plus spacing.
                var widthToBeUsed = myCombinedList.Max(x => x.StringDrawerCache.Width) + CELL_SPACING;
                var widthOfDriver = myCombinedList.Max(x => x.DriverNameStringDrawerCache.Width) + 2 * CELL_SPACING;
                var widthOfLapNumberInStint = myCombinedList.Max(x => x.StintLapNumberCache.Width) + CELL_SPACING;
                // The out-lap column is a square one row high, reserved only while some row is on
                // an out lap.
                var widthOfOutLapIndicator = myCombinedList.Any(x => x.carStatus == eCarStatus.OutLap) ? (int)heightPerCar + CELL_SPACING : 0;

                var intervalWidths = new List<int>();

                for (int i = 0; i < myReferenceActiveCars.Count(); i++)
                {
                    // Interval widths are taken from real cars only; ghost and safety rows are
                    // left out of the maximum.
                    intervalWidths.Add(myCombinedList.Where(x => !(x is LiveCrossingOrderSafetyCar) && !(x is LiveCrossingOrderGhostCar)).Max(x => x.CarDeltasStringDrawerCaches[i].Width) + CELL_SPACING);
                }

                
                // Width reserved for the derived-class columns at the right end.
                var additionalParameterWidths = GetWidthOfAdditionalOnTrackParameters(e.Graphics, heightPerCar);

                // xCoordFinish is the right edge of the row area; the leader lines run to it and
                // the pit column starts after it.
                var xCoordFinish = (int)(xCoord + sectorWidths + CELL_SPACING + widthOfCarSymbol + widthToBeUsed + widthOfOutLapIndicator + widthOfDriverCategorisation + widthOfDriver + widthOfLapNumberInStint + additionalParameterWidths);

                xCoordFinish += intervalWidths.Sum();

                var widthOfEnergyRemaining = 0;

                if (_showEnergyRemaining)
                {
                    // If any car has an energy remaining value, then draw the default energy remaining string 
                    if (myCombinedList.Any(x => x.EnergyRemaining.HasValue))
                    {
                        // The energy column is sized from the sample "100.0%" and added only while
                        // at least one row has an energy value.
                        _defaultEnergyRemainingStringDrawerCache.RecalculationRequired = true;
                        UpdateStringCache(_defaultEnergyRemainingStringDrawerCache, null, heightPerCar, e.Graphics);
                        // The energy column is the sample's width plus spacing on both sides.
                        widthOfEnergyRemaining = _defaultEnergyRemainingStringDrawerCache.Width + 2 * CELL_SPACING;
                        xCoordFinish += widthOfEnergyRemaining;
                    }
                }

                var widthOfAttackMode = 0;

                if (_showAttackMode)
                {
                    // This uses the sample width measured earlier in this paint.
                    widthOfAttackMode = _defaultAttackModeStringDrawerCache.Width + 2 * CELL_SPACING;
                    xCoordFinish += widthOfAttackMode;
                }

                // The lowest OverallPosition among the rows; the row holding it gets the dashed
                // leader line.
                var fastestTime = int.MaxValue;

                //Find fastest time
                foreach (var car in myCombinedList)
                {
                    if (car.OverallPosition < fastestTime)
                        fastestTime = car.OverallPosition;
                }

                for (var i = 0; i < myCombinedList.Count; i++)
                {
                    // Safety rows are drawn only while deployed, with sectors, a highlight and the
                    // number. Non-deployed ones take no row, so the rows below move up.
                    if (myCombinedList[i] is LiveCrossingOrderSafetyCar)
                    {
                        // The highlight covers the car symbol and number columns.
                        if (((LiveCrossingOrderSafetyCar)myCombinedList[i]).IsDeployed)
                        {
                            // Only draw the safety car if it is active
                            var yCoord = heightPerCar * numCarsDrawn + CELL_SPACING;

                            // The track status is passed so the sector drawing can reflect it.
                            myCombinedList[i].DrawSectors(e.Graphics, heightPerCar, rectHeight, rectWidth, rectSideMargin, rectTopMargin, xCoord, yCoord, myNumberOfSectors, _trackStatus);

                            // The highlight spans the symbol and number columns only.
                            myCombinedList[i].DrawHighlightRectangle(e.Graphics, heightPerCar, rectHeight, yCoord, xCoord + (int)sectorWidths + CELL_SPACING, (int)(widthOfCarSymbol + widthToBeUsed));

                            myCombinedList[i].DrawCarNumber(e.Graphics, heightPerCar, myBlackBackground, yCoord, (int)(xCoord + (int)sectorWidths + CELL_SPACING + heightPerCar), true, CarsInBold);

                            numCarsDrawn++;
                        }
                    }
                    else if (myCombinedList[i] is LiveCrossingOrderGhostCar)
                    {
                        // Ghost rows show only their number and the first interval. Ghosts exist
                        // only while at least one reference car is active, so intervalWidths[0] is
                        // always present.
                        var yCoord = heightPerCar * numCarsDrawn + CELL_SPACING;

                        // The x position skips the symbol column, so the number lines up with the
                        // cars' numbers.
                        myCombinedList[i].DrawCarNumber(e.Graphics, heightPerCar, myBlackBackground, yCoord, (int)(xCoord + (int)sectorWidths + CELL_SPACING + heightPerCar), true, CarsInBold);

                        // The interval is placed after the stint-lap column with index 0, which
                        // holds the ghost's gap to its reference car.
                        myCombinedList[i].DrawInterval(e.Graphics, heightPerCar, myBlackBackground, yCoord, (int)(xCoord + (int)sectorWidths + CELL_SPACING + heightPerCar + widthToBeUsed + widthOfOutLapIndicator + widthOfDriver + widthOfLapNumberInStint),
                            false, 0,
                            intervalWidths[0], CarsInBold);

                        numCarsDrawn++;
                    }
                    else 
                    {
                        // Cars flagged as stopped on track are skipped entirely, appearing neither
                        // on track nor in the pit column.
                        if (!myCombinedList[i].IsStoppedOnTrack)
                        {
                            // Cars in the pits are collected here and drawn later in the pit
                            // column, so they take no track row.
                            if (myCombinedList[i].IsInPits)
                            {
                                currentPitsCars.Add(myCombinedList[i]);
                            }
                            else
                            {
                                // Only draw cars that are not in the pits
                                var yCoord = heightPerCar * numCarsDrawn + CELL_SPACING;
                                // xCoordNext advances through the columns in the same order their
                                // widths were summed.
                                var xCoordNext = xCoord;

                                var isHighlighted = false;

                                if (_showSectors)
                                {
                                    myCombinedList[i].DrawSectors(e.Graphics, heightPerCar, rectHeight, rectWidth,
                                        rectSideMargin, rectTopMargin, xCoordNext, yCoord, myNumberOfSectors,
                                        _trackStatus);
                                }

                                xCoordNext += (int)sectorWidths + CELL_SPACING;

                                // A row is highlighted when it is an active reference car or its
                                // ID contains " F".
                                if (myReferenceActiveCars != null && myReferenceActiveCars.Contains(myCombinedList[i].CarID)
                                    || (myCombinedList[i].CarID.Contains(" F") || myCombinedList[i].CarID.Contains(" F&T")))
                                {
                                    // Cars whose colour is Color.Empty are never highlighted.
                                    if (myCombinedList[i].CarColor != Color.Empty)
                                    {
                                        // The highlight runs from the symbol through the last
                                        // interval column.
                                        var highlightWidth = (int)(widthOfCarSymbol + widthToBeUsed + widthOfOutLapIndicator + widthOfDriverCategorisation + widthOfDriver + widthOfLapNumberInStint + intervalWidths.Sum());
                                        
                                        myCombinedList[i].DrawHighlightRectangle(e.Graphics, heightPerCar, rectHeight, yCoord, xCoordNext, highlightWidth);
                                        isHighlighted = true;
                                    }
                                }

                                // Drawn after the highlight so that the symbol sits on top of it.
                                myCombinedList[i].DrawCarSymbol(e.Graphics, heightPerCar, rectHeight, yCoord, xCoordNext,
                                    myUICarManager, isHighlighted);

                                // The symbol column is one row height wide, a square.
                                xCoordNext += (int)heightPerCar;
                                
                                myCombinedList[i].DrawCarNumber(e.Graphics, heightPerCar, myBlackBackground, yCoord, xCoordNext,
                                    isHighlighted, CarsInBold);
                                
                                xCoordNext += widthToBeUsed;

                                myCombinedList[i].DrawOutLapIndicator(e.Graphics, heightPerCar, myBlackBackground,
                                    yCoord, xCoordNext);

                                xCoordNext += widthOfOutLapIndicator;

                                if (_showDriverCategorisation)
                                {
                                    // Categorisation text is drawn with the driver-name routine at
                                    // the column start, calculated here directly from xCoord.
                                    myCombinedList[i].DrawDriverName(e.Graphics, heightPerCar, myBlackBackground, yCoord,
                                        (int)(xCoord + (int)sectorWidths + CELL_SPACING + heightPerCar + widthToBeUsed + widthOfOutLapIndicator),
                                        isHighlighted,
                                        myCombinedList[i].DriverCategorisationStringDrawerCache, CarsInBold);
                                }

                                // Advances by zero when categorisation is off, because the width
                                // then stays 0.
                                xCoordNext += widthOfDriverCategorisation;

                                myCombinedList[i].DrawDriverName(e.Graphics, heightPerCar, myBlackBackground, yCoord, xCoordNext,
                                    isHighlighted,
                                    myCombinedList[i].DriverNameStringDrawerCache, CarsInBold);

                                xCoordNext += widthOfDriver;

                                myCombinedList[i].DrawDriverName(e.Graphics, heightPerCar, myBlackBackground, yCoord,
                                    xCoordNext,
                                    isHighlighted,
                                    myCombinedList[i].StintLapNumberCache, CarsInBold);

                                xCoordNext += widthOfLapNumberInStint;

                                // Each interval column starts after the earlier ones. For example,
                                // widths of 40 and 45 put the second column at xCoordNext + 40.
                                for (int j = 0; j < myReferenceActiveCars.Count(); j++)
                                {
                                    // Index j selects both the cache and the column width for
                                    // reference car j.
                                    myCombinedList[i].DrawInterval(e.Graphics, heightPerCar, myBlackBackground, yCoord, xCoordNext + intervalWidths.Take(j).Sum(),
                                        isHighlighted, j,
                                        intervalWidths[j], CarsInBold);
                                }

                                if (_showEnergyRemaining)
                                {
                                    // The energy column is placed from the right edge, to the left
                                    // of the attack-mode column and the derived-class columns.
                                    myCombinedList[i].DrawEnergyRemaining(e.Graphics, heightPerCar, myBlackBackground,
                                        yCoord, (int)(xCoordFinish - widthOfAttackMode - widthOfEnergyRemaining - additionalParameterWidths), widthOfEnergyRemaining,
                                        CarsInBold);
                                }

                                if (_showAttackMode)
                                {
                                    // The attack-mode column ends where the derived-class columns
                                    // begin.
                                    myCombinedList[i].DrawAttackMode(e.Graphics, heightPerCar, myBlackBackground, yCoord,
                                        (int)(xCoordFinish - widthOfAttackMode - additionalParameterWidths), widthOfAttackMode,
                                        CarsInBold);
                                }

                                // The derived-class columns are always drawn at the right end; the
                                // base width is 0.
                                myCombinedList[i].DrawAdditionalOnTrackParameters(e.Graphics, heightPerCar, myBlackBackground, yCoord, (int)(xCoordFinish - additionalParameterWidths));

                                // The overall leader gets a dashed line along the top of its row
                                // in its category colour, as long as some car has a nonzero
                                // position.
                                if (myCombinedList[i].OverallPosition == fastestTime && SessionHasALeader())
                                {
                                    using (var pen = new Pen(myUICarManager.GetCategoryColourForCar(myCombinedList[i].CarID), 3))
                                    {
                                        pen.DashStyle = DashStyle.Dash;
                                        e.Graphics.DrawLine(pen, new Point(0, (int)yCoord), new Point(xCoordFinish, (int)yCoord));
                                    }
                                }
                                else if (myCombinedList[i].ClassPosition == 1)
                                {
                                    // Other class leaders get a solid line in their category
                                    // colour.
                                    using (var pen = new Pen(
                                               myUICarManager.GetCategoryColourForCar(myCombinedList[i].CarID), 3))
                                    {
                                        e.Graphics.DrawLine(pen, new Point(0, (int)yCoord),
                                            new Point(xCoordFinish, (int)yCoord));
                                    }
                                }

                                numCarsDrawn++;
                            }
                        }
                    }
                }

                if (!_autoScale)
                {
                    // In fixed-size mode the height fits the longer of the track rows and the pit
                    // list. For example, 12 rows, 3 pit cars and 24 px rows give 288, with at
                    // least one row.
                    var numCarsOnTrack = Math.Max(currentPitsCars.Count, numCarsDrawn);
                    var numCarsShown = Math.Max(1, numCarsOnTrack);
                    Height = (int)(heightPerCar * numCarsShown);
                }

                // The earliest pit entry is listed first.
                currentPitsCars.Sort((x, y) => x.SessionTimeOfPitIn.CompareTo(y.SessionTimeOfPitIn));

                numCarsDrawn = 0;

                // Offset from the row area, derived from the cell height; for example a cell
                // height of 27 gives 12.
                var xCoordForPitStop = (int)(rectHeight / 2.1785);
                // Despite its name this is the horizontal start of the pit column, twice the
                // offset to the right of xCoordFinish.
                var yCoordForPitStop = xCoordFinish + (xCoordForPitStop * 2);
                var maxPitWidth = 0;

                foreach (var car in currentPitsCars)
                {
                    var displayTime = 0.0;
                    // A pit-in time of MaxValue leaves the elapsed time at 0, so only the car ID
                    // is shown.
                    if (car.SessionTimeOfPitIn != Double.MaxValue)
                    {
                        displayTime = myCurrentSessionTime - car.SessionTimeOfPitIn;
                    }


                    if (displayTime > 0)
                    {
                        // For example, car 7 in the pits shows "7 - " followed by the truncated
                        // time since pit-in.
                        car.PitStopStringCache.StringValue = car.CarID + " - " +
                                         BeldeVel.Core.NETStandard.Helpers.LapTimeStrings.GetTimeStringTruncated(
                                             displayTime);
                    }
                    else
                    {
                        // Shown as just the ID when no positive elapsed time is known.
                        car.PitStopStringCache.StringValue = car.CarID;
                    }

                    // Pit entries stack from the top, one row each, in the normal text colour.
                    var boundingRect = StringWritingFunctions.WriteStringToStint(Width, car.PitStopStringCache, heightPerCar, e.Graphics, yCoordForPitStop, heightPerCar * numCarsDrawn + CELL_SPACING, standardColor, 1000, HorizontalAlignment.Left, FontStyle.Regular);

                    if (boundingRect.Width > maxPitWidth)
                        maxPitWidth = boundingRect.Width;
                    numCarsDrawn++;
                }

                // The derived-class drawing starts 10 px right of the widest pit entry.
                HandleAdditionalDrawing(e.Graphics, heightPerCar, rectHeight, yCoordForPitStop + maxPitWidth + 10, myReferenceActiveCars);
            }
            catch (Exception ex)
            {
                // Logged with a fixed tag and swallowed, so one failed frame does not stop later
                // paints.
                logger.Error(ex, "{BC1CA0AA-3089-4762-890C-39111F422508}", "Error in OnPaint in LiveCrossingOrder");
            }
        }

        /// <summary>
        /// False when every car's position is 0, and also when the list is empty, because All is
        /// then true.
        /// </summary>
        private bool SessionHasALeader()
        {
            return !myListOfCars.All(car => car.OverallPosition == 0);
        }

        /// <summary>
        /// A new ID for each instance, exposed as ControlID.
        /// </summary>
        private System.Guid myControlID = System.Guid.NewGuid();

        #region IUIUpdateControl Members

        public Guid ControlID { get { return myControlID; } }
        public bool ReinitializationFlag { get; set; }

        /// <summary>
        /// Fixed answers to the UI-update framework: painting is needed, work runs on the UI thread
        /// and bulk initialisation is used.
        /// </summary>
        public bool RequiresPaint
        {
            get { return true; }
        }

        public bool RunsInUIThread
        {
            get { return true; }
        }

        public bool UseBulkInitialization
        {
            get { return true; }
        }

        #endregion

        /// <summary>
        /// Restarted by each request, so a refresh happens 250 ms after the last request in a
        /// burst; requests less than 250 ms apart keep putting it off.
        /// </summary>
        private Timer _refreshThrottleTimer;
        private bool _pendingRefresh;
        //Throttle refresh requests to coalesce rapid updates
        private void RequestThrottledRefresh()
        {
            // Calls made before the constructor creates the timer are ignored.
            if (_refreshThrottleTimer == null) return;
            _pendingRefresh = true;
            // Stop then Start restarts the interval from now.
            _refreshThrottleTimer.Stop();
            _refreshThrottleTimer.Start();
        }

        //Refresh Timer
        private void OnRefreshThrottleTimer(object sender, EventArgs e)
        {
            // Stopped first so that each burst produces a single tick.
            _refreshThrottleTimer.Stop();
            if (_pendingRefresh)
            {
                _pendingRefresh = false;
                Refresh();
            }
        }
        #region IWorksheetControlInternal Members

        public Icon WorksheetIcon
        {
            get { return BrivoVik.WinFormsControls.Properties.Resources.ScoreboardIcon; }
        }

        /// <summary>
        /// Hides Control.Name inside this class, so assignments here go through
        /// WorksheetNameChanged; the event is raised only when the name actually changes.
        /// </summary>
        private string Name
        {
            get
            {
                return base.Name;
            }
            set
            {
                // Assigning the same name again raises nothing.
                if (base.Name != value)
                {
                    base.Name = value;
                    if (WorksheetNameChanged != null)
                        WorksheetNameChanged(this, value);
                }
            }
        }

        /// <summary>
        /// Routes through the private Name so that renames raise WorksheetNameChanged.
        /// </summary>
        public string WorksheetName
        {
            get { return this.Name; }
            set { this.Name = value; }
        }

        /// <summary>
        /// Always reports false, and the setter discards the value.
        /// </summary>
        public bool IsAddedToProject
        {
            get { return false; }
            set { }
        }

        public bool CanBeSavedInLayout
        {
            get { return true; }
        }

        public bool RenameAllowed
        {
            get { return true; }
        }

        /// <summary>
        /// This worksheet has no project object.
        /// </summary>
        public IProjectObject GetWorksheetProjectControl()
        {
            return null;
        }

        public event RequestCloseWorksheetEventHandler RequestCloseWorksheet;
        public event WorksheetNameChangedEventHandler WorksheetNameChanged;
        public event AddNewWorksheetEventHandler AddNewWorksheet;

        public DevComponents.DotNetBar.RibbonBar[] GetRibbonBar()
        {
            return new[] { RibbonBar1 };
        }

        /// <summary>
        /// Writes eleven settings as name/text pairs: booleans as "True" or "False", ScaleValue as
        /// the slider integer, and the reference cars as the raw text.
        /// </summary>
        public void SaveToXML(XmlElement parentXMLElement)
        {
            parentXMLElement.OwnerDocument.WriteToXML("BlackBackground", this.BlackBackground.ToString(), parentXMLElement);
            parentXMLElement.OwnerDocument.WriteToXML("ReferenceCar", ReferenceCar, parentXMLElement);
            parentXMLElement.OwnerDocument.WriteToXML("ScaleValue", ScaleValue.ToString(), parentXMLElement);
            parentXMLElement.OwnerDocument.WriteToXML("ShowLeaderAtTop", this.ShowLeaderAtTop.ToString(), parentXMLElement);
            parentXMLElement.OwnerDocument.WriteToXML("ShowDriverCategorisation", this.ShowDriverCategorisation.ToString(), parentXMLElement);
            parentXMLElement.OwnerDocument.WriteToXML("ShowAttackMode", this.ShowAttackMode.ToString(), parentXMLElement);
            parentXMLElement.OwnerDocument.WriteToXML("ShowEnergyRemaining", this.ShowEnergyRemaining.ToString(), parentXMLElement);
            parentXMLElement.OwnerDocument.WriteToXML("CarsInBold", this.CarsInBold.ToString(), parentXMLElement);
            parentXMLElement.OwnerDocument.WriteToXML("AutoScale", AutoScale.ToString(), parentXMLElement);
            parentXMLElement.OwnerDocument.WriteToXML("ShowSectors", ShowSectors.ToString(), parentXMLElement);
            parentXMLElement.OwnerDocument.WriteToXML("ShowCustomGhosts", ShowCustomGhosts.ToString(), parentXMLElement);
        }

        /// <summary>
        /// Applies each recognised child element through its property setter, so loading has the
        /// same side effects as clicking the ribbon. Elements are applied in document order, and
        /// unknown names are ignored. A value that fails to parse is skipped by the empty catch and
        /// the remaining elements still load.
        /// </summary>
        public void LoadFromXML(XmlElement parentXMLElement)
        {
            for (int i = 0; i <= parentXMLElement.ChildNodes.Count - 1; i++)
            {
                try
                {
                    // Element names must match the names SaveToXML writes exactly.
                    switch (parentXMLElement.ChildNodes[i].Name)
                    {
                        case "BlackBackground":
                            BlackBackground = bool.Parse(parentXMLElement.ChildNodes[i].InnerText);
                            break;
                        case "ReferenceCar":
                            ReferenceCar = parentXMLElement.ChildNodes[i].InnerText;
                            break;
                        case "ScaleValue":
                            int value = 0;
                            // A bad number skips the element without throwing.
                            if (!int.TryParse(parentXMLElement.ChildNodes[i].InnerText, out value))
                                continue;
                            ScaleValue = value;
                            break;
                        case "ShowLeaderAtTop":
                            ShowLeaderAtTop = bool.Parse(parentXMLElement.ChildNodes[i].InnerText);
                            break;
                        case "ShowAttackMode":
                            ShowAttackMode = bool.Parse(parentXMLElement.ChildNodes[i].InnerText);
                            break;
                        case "ShowEnergyRemaining":
                            ShowEnergyRemaining = bool.Parse(parentXMLElement.ChildNodes[i].InnerText);
                            break;
                        case "ShowDriverCategorisation":
                            ShowDriverCategorisation = bool.Parse(parentXMLElement.ChildNodes[i].InnerText);
                            break;
                        case "CarsInBold":
                            CarsInBold = bool.Parse(parentXMLElement.ChildNodes[i].InnerText);
                            break;
                        case "AutoScale":
                            AutoScale = bool.Parse(parentXMLElement.ChildNodes[i].InnerText);
                            break;
                        case "ShowSectors":
                            ShowSectors = bool.Parse(parentXMLElement.ChildNodes[i].InnerText);
                            break;
                        case "ShowCustomGhosts":
                            ShowCustomGhosts = bool.Parse(parentXMLElement.ChildNodes[i].InnerText);
                            break;
                        default:
                            break;
                    }
                }
                catch (Exception)
                {
                }
            }
        }
        #endregion

        #region IWorksheetControl Members

        /// <summary>
        /// Closing is always allowed.
        /// </summary>
        public bool CloseWorksheet()
        {
            return true;
        }

        public HHRibbonBar[] GetRibbonBars()
        {
            return null;
        }

        public Control WorksheetControl
        {
            get { return this; }
        }

        #endregion

        #region IUIUpdate Members

        /// <summary>
        /// This control broadcasts nothing and requests no database data, so these members return
        /// null.
        /// </summary>
        public List<IUIUpdateMessage> BroadcastUIUpdateMessages()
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

        /// <summary>
        /// Called with each session status update. It stores the session clock, takes the track
        /// status unless it is Unknown, and sets safety car colours to yellow or black according to
        /// the flash flag, which makes them blink. It then repaints synchronously.
        /// </summary>
        public void PaintControl(SessionStatusUIUpdateMessage aSessionUIUpdateMessage, bool aFlashFlag)
        {
            myCurrentSessionTime = aSessionUIUpdateMessage.SessionTime;
            // Unknown leaves the last known status in place, so a missing status does not remove
            // safety cars from the rows.
            if (aSessionUIUpdateMessage.TrackStatus != eTrackStatus.Unknown)
                _trackStatus = aSessionUIUpdateMessage.TrackStatus;

            foreach (var car in myListOfSafetyCars)
            {
                // The colour follows the flash flag on each call.
                car.CarColor = aFlashFlag ? Color.Yellow : Color.Black;
            }

            // A direct Refresh rather than a throttled one, so session time and flashing update on
            // every call.
            Refresh();
        }

        public List<IUIDbMessage> GetDatabaseMessages()
        {
            return null;
        }

        /// <summary>
        /// Every message, including a bulk wrapper, first goes to the refuel manager. For a bulk
        /// message each item is handled with anIsBulk true, so handlers skip their own Sort and
        /// refresh; then the caches are marked and Sort runs once. An exception in one item is
        /// logged and the rest still run. Single messages are handled directly, and their
        /// exceptions reach the caller.
        /// </summary>
        public void ReceiveUIUpdateMessage(IUIUpdateMessage anUpdateMessage)
        {
            // The refuel manager sees the message before any handler acts on it.
            _refuelRequiredManager.ReceiveUIUpdateMessage(anUpdateMessage);
            if (anUpdateMessage is BulkRefreshDataUIUpdateMessage)
            {
                // The items are handled in the order they appear in the bulk message.
                foreach (var msg in ((BulkRefreshDataUIUpdateMessage) anUpdateMessage).ListOfUIUpdateMessages)
                {
                    try
                    {
                        // The bulk flag tells each handler to leave sorting and repainting to the
                        // end of the batch.
                        HandleUIUpdateMessage(msg, true);
                    }
                    catch (Exception e)
                    {
                        logger.Error(e, "{32F97102-50C8-4ED6-8819-ACFF591A3165}", "Error processing bulk message in LiveCrossingOrder");
                    }
                }
                // The caches are flagged before the single Sort that follows.
                RefreshAllStringDrawerCaches();
                Sort();
            }
            else
            {
                // Single messages handle their own sorting and refreshing.
                HandleUIUpdateMessage(anUpdateMessage, false);
            }
        }
        /// <summary>
        /// Set from track map options; while false no ghosts are inserted and no time losses are
        /// computed.
        /// </summary>
        private bool _timeLostEnabled;
        private bool _canRefuelAndChangeTyresInParallel;
        /// <summary>
        /// Null until a manual strategy message arrives. Until then HandleLapUIUpdateMessage
        /// returns early and compensated time losses are not computed.
        /// </summary>
        private StrategyParameterContainer<double> _refuelRate;

        /// <summary>
        /// Dispatches on the message's runtime type. The first matching type wins, so the order of
        /// the checks matters for related message types. Derived controls can override this to
        /// handle more types.
        /// </summary>
        public virtual void HandleUIUpdateMessage(IUIUpdateMessage anUpdateMessage, bool anIsBulk)
        {
            if (anUpdateMessage is CarUIUpdateMessage)
            {
                HandleCarUIUpdateMessage((CarUIUpdateMessage)anUpdateMessage, anIsBulk);
            }
            else if (anUpdateMessage is DriverUIUpdateMessage)
            {
                HandleDriverUIUpdateMessage((DriverUIUpdateMessage) anUpdateMessage, anIsBulk);
            }
            else if (anUpdateMessage is CurrentDriverUIUpdateMessage)
            {
                HandleCurrentDriverUIUpdateMessage((CurrentDriverUIUpdateMessage)anUpdateMessage, anIsBulk);
            }
            else if (anUpdateMessage is DriverOptionsUIUpdateMessage)
            {
                HandleDriverOptionsUIUpdateMessage((DriverOptionsUIUpdateMessage)anUpdateMessage, anIsBulk);
            }
            else if (anUpdateMessage is SectorUIUpdateMessage)
            {
                HandleSectorUIUpdateMessage((SectorUIUpdateMessage)anUpdateMessage, anIsBulk);
            }
            else if (anUpdateMessage is TrackUIUpdateMessage)
            {
                var oMessage = (TrackUIUpdateMessage)anUpdateMessage;
                // The sector count from the track message replaces any count raised earlier by
                // speed-trap messages.
                myNumberOfSectors = oMessage.NumberOfSectors;

                if (!anIsBulk)
                    Refresh();
            }
            else if (anUpdateMessage is PositionUIUpdateMessage)
            {
                var oMessage = (PositionUIUpdateMessage)anUpdateMessage;
                // The car manager is updated first, then the matching car's overall or class
                // position.
                myUICarManager.HandlePositionUIUpdateMessage(oMessage);

                foreach (var car in myListOfCars.OriginalList)
                {
                    if (car.CarID == oMessage.ItemID)
                    {
                        // Any position type other than Overall is stored as the class position.
                        if (oMessage.PosType == PositionUIUpdateMessage.PositionType.Overall)
                            car.OverallPosition = oMessage.Position;
                        else
                            car.ClassPosition = oMessage.Position;

                        if (!anIsBulk)
                            _refreshRequired = true;

                        break;
                    }
                }
            }
            else if (anUpdateMessage is GapUIUpdateMessage)
            {
                // This is the count in laps, behind the leader in the overall classification, or in the specified class
                var oMessage = (GapUIUpdateMessage)anUpdateMessage;

                // Only class gaps are stored, as laps down within the class; overall gap messages
                // are ignored.
                if (oMessage.GapType != GapUIUpdateMessage.PositionType.Overall)
                {
                    foreach (var car in myListOfCars.OriginalList)
                    {
                        if (car.CarID == oMessage.ItemID)
                        {
                            // Stored as laps behind the class leader.
                            car.LapsDownClass = oMessage.LapsBack;

                            if (!anIsBulk)
                                _refreshRequired = true;

                            break;
                        }
                    }
                }
            }
            else if (anUpdateMessage is CategoryUIUpdateMessage)
            {
                var oMessage = (CategoryUIUpdateMessage)anUpdateMessage;
                // The colour is used by the leader lines and by the car symbols.
                myUICarManager.SetCategoryColour(oMessage.ItemID, oMessage.CategoryColour);
                if (!anIsBulk)
                {
                    RequestThrottledRefresh();
                }
            }
            else if (anUpdateMessage is CarStatusUIUpdateMessage)
            {
                var oMessage = (CarStatusUIUpdateMessage)anUpdateMessage;

                // Handled without a Sort; the new status shows at the next paint.
                HandleCarStatusUIUpdateMessage(oMessage);
                return;
            }
            else if (anUpdateMessage is PitstopUIUpdateMessage)
            {
                var oMessage = (PitstopUIUpdateMessage)anUpdateMessage;

                // PitIn and NewStop reset this car's gaps and blank everyone's gap to it. Other
                // pit message types change nothing.
                if (oMessage.MessageType == PitstopUIUpdateMessage.PitStopMessageType.PitIn  || oMessage.MessageType == PitstopUIUpdateMessage.PitStopMessageType.NewStop)
                {
                    foreach (var car in myListOfCars.OriginalList)
                    {
                        if (car.CarID == oMessage.ItemID)
                        {
                            // PitIn puts the car in the pit column and records when it entered;
                            // NewStop takes it out again.
                            if (oMessage.MessageType == PitstopUIUpdateMessage.PitStopMessageType.PitIn)
                            {
                                car.IsInPits = true;
                                car.SessionTimeOfPitIn = oMessage.PitInSessionTime;
                            }
                            else if (oMessage.MessageType == PitstopUIUpdateMessage.PitStopMessageType.NewStop)
                            {
                                car.IsInPits = false;
                            }

                            // Both of the car's gap maps are emptied, so no ghost can be built
                            // from this car until new gaps arrive.
                            car.GapsToCarsAhead.Clear();
                            car.GapsToCarsBehind.Clear();

                            // Need to clear gaps to cars behind, as well
                            if (!anIsBulk)
                                Sort();
                        }
                        else
                        {
                            // Need to clear the gap to cars ahead
                            if (car.GapsToCarsAhead.ContainsKey(oMessage.ItemID))
                                car.GapsToCarsAhead[oMessage.ItemID] = double.MaxValue;

                            // Other cars keep the entry but set to MaxValue, which the gap text
                            // shows as blank and the ghost code skips.
                            if (car.GapsToCarsBehind.ContainsKey(oMessage.ItemID))
                                car.GapsToCarsBehind[oMessage.ItemID] = double.MaxValue;
                        }
                    }
                }
            }
            else if (anUpdateMessage is SafetyCarUIUpdateMessage)
            {
                var scsMessage = (SafetyCarUIUpdateMessage)anUpdateMessage;
                // The Le Mans flag is taken from every safety car message.
                _isLeMans = scsMessage.IsLeMans;
                // Safety cars are matched by SafetyCarID; an unknown ID creates a new one.
                var safetyCar = myListOfSafetyCars.FirstOrDefault(x => x.SafetyCarID == scsMessage.SafetyCarID);

                if (safetyCar == null)
                {
                    // A new safety car gets one delta cache per active reference so that it has
                    // the same cache count as the cars.
                    safetyCar = new LiveCrossingOrderSafetyCar(scsMessage.SafetyCarID);
                    for (int i = 0; i < myReferenceActiveCars.Count(); i++)
                        safetyCar.CarDeltasStringDrawerCaches.Add(new StringDrawerCache());
                    myListOfSafetyCars.Add(safetyCar);
                }

                // The state is only stored here; the order changes at the next Sort.
                safetyCar.IsDeployed = scsMessage.SafetyCarDeployed;
                safetyCar.LastSectorIndexCrossing = scsMessage.CurrentSectorIndex;
                safetyCar.LastSectorTimeCrossing = scsMessage.CurrentSectorEntryTime;
                return;
            }
            else if (anUpdateMessage is CustomGhostsUIUpdateMessage message)
            {
                HandleCustomGhostsUIUpdateMessage(message);
                if (!anIsBulk)
                {
                    RequestThrottledRefresh();
                }
                return;
            }
            else if (anUpdateMessage is ResetUIUpdateMessage)
            {
                // Empties the car and safety car lists, the rows and the manager, then repaints at
                // once.
                myListOfCars.ResetList();
                myListOfSafetyCars.ResetList();
                myCombinedList.Clear();
                myUICarManager.Reset();
                Refresh();
            }
            else if (anUpdateMessage is TrackGapUIUpdateMessage)
            {
                var oMessage = (TrackGapUIUpdateMessage)anUpdateMessage;
                HandleTrackGapUIUpdateMessage(oMessage);
                return;
            }
            else if (anUpdateMessage is LapUIUpdateMessage)
            {
                var aMessage = (LapUIUpdateMessage)anUpdateMessage;
                HandleLapUIUpdateMessage(aMessage, anIsBulk);
                return;
            }
            else if (anUpdateMessage is TrackMapOptionsUIUpdateMessage)
            {
                var oMessage = (TrackMapOptionsUIUpdateMessage)anUpdateMessage;
                HandleTrackMapOptionsUIUpdateMessage(oMessage);
                return;
            }
            else if (anUpdateMessage is TrackOptionsUIUpdateMessage)
            {
                var oMessage = (TrackOptionsUIUpdateMessage)anUpdateMessage;
                HandleTrackOptionsUIUpdateMessage(oMessage);
                return;
            }
            else if (anUpdateMessage is ChampionshipParametersUIUpdateMessage)
            {
                var oMessage = (ChampionshipParametersUIUpdateMessage)anUpdateMessage;
                HandleChampionshipParametersUIUpdateMessage(oMessage);
                return;
            }
            else if (anUpdateMessage is ManualStrategyParameterUIUpdateMessage)
            {
                var oMessage = (ManualStrategyParameterUIUpdateMessage)anUpdateMessage;
                HandleManualStrategyParameterUIUpdateMessage(oMessage);
                return;
            }
            else if (anUpdateMessage is AttackModeUIUpdateMessage attackModeMsg)
            {
                HandleAttackModeUIUpdateMessage(attackModeMsg);
                return;
            }
            else if (anUpdateMessage is BulkGpsUIUpdateMessage bulkGpMessage)
            {
                // A bulk GPS message is expanded and each point is handled as a single GPS
                // message.
                foreach (var gpsMessage in BulkGpsMessageHelper.ExpandBulkGpsMessage(bulkGpMessage))
                {
                    HandleGpsUIUpdateMessage(gpsMessage);
                }
            }
            else if (anUpdateMessage is GpsUIUpdateMessage gpsMessage)
            {
                HandleGpsUIUpdateMessage(gpsMessage);
            }
        }

        /// <summary>
        /// Noncompetitive statuses are ignored, including the stored status. A Pitstop status moves
        /// the car into the pit column. An OutLap status moves it back, resets the stint lap to 1
        /// and recomputes its pit time loss. Every other status is only stored.
        /// </summary>
        private void HandleCarStatusUIUpdateMessage(CarStatusUIUpdateMessage anUpdateMessage)
        {
            // Returns before the status is stored, so the car keeps its previous one.
            if (anUpdateMessage.CarStatus == eCarStatus.Noncompetitive)
            {
                return;
            }
            foreach (var car in myListOfCars.OriginalList)
            {
                if (car.CarID == anUpdateMessage.ItemID)
                {
                    switch (anUpdateMessage.CarStatus)
                    {
                        case eCarStatus.Pitstop:
                            car.IsInPits = true;
                            break;
                        // The stint lap number is reset here because an out lap starts a new
                        // stint.
                        case eCarStatus.OutLap:
                            car.IsInPits = false;
                            // Reset stint lap number
                            car.StintLapNumber = 1;
                            car.StintLapNumberCache.StringValue = "1";
                            RefreshCarTimeLossForPitStop(car);
                            break;
                    }
                    
                    // OnPaint reads the stored status to decide whether to reserve the out-lap
                    // column.
                    car.carStatus = anUpdateMessage.CarStatus;
                }
            }
        }

        #endregion

        /// <summary>
        /// Takes energy remaining and refill time from GPS points whose antenna is valid. The
        /// refill time is the time needed to refill to 100%. For example, 40% at a rate of 2 gives
        /// 30.
        /// </summary>
        private void HandleGpsUIUpdateMessage(GpsUIUpdateMessage gpsMessage)
        {
            // Get last EnergyRemaining & EnergyRefillRate values
            if (!gpsMessage.Validity.HasFlag(eGpsPointValidity.GpsAntennaValid))
                return;

            // Points for cars not in the list are ignored.
            var car = myListOfCars.OriginalList.FirstOrDefault(x => x.CarID == gpsMessage.ItemID);

            if (car == null)
                return;

            // Points without an energy value leave both the energy value and the refill time
            // unchanged.
            if (gpsMessage.OtherData.TryGetValue("EnergyRemaining", out var energyRemaining))
            {
                car.EnergyRemaining = energyRemaining;

                // A null value, a missing rate or a rate of 0 or less gives no usable refill time.
                if (energyRemaining != null && gpsMessage.OtherData.TryGetValue("EnergyRefillRate", out var refillRate) 
                    && refillRate > 0)
                {
                    // Clamped at 0, so a value above 100% gives no negative time.
                    car.EnergyRefillTime = Math.Max(0, (100.0 - energyRemaining.Value) / refillRate.Value);
                }
                else
                {
                    // MaxValue marks the refill time as unknown.
                    car.EnergyRefillTime = double.MaxValue;
                }
            }
        }

        /// <summary>
        /// Stores the start of the car's current attack mode; a null start blanks the timer in
        /// OnPaint.
        /// </summary>
        private void HandleAttackModeUIUpdateMessage(AttackModeUIUpdateMessage attackModeMsg)
        {
            var car = myListOfCars.OriginalList
                .FirstOrDefault(x => x.CarID == attackModeMsg.ItemID);

            if (car == null)
                return;

            // The remaining time is worked out in OnPaint from this start and the session clock.
            car.SessionStartTimeOfAttackMode = attackModeMsg.StartTimeOfCurrentAttackMode;
        }

        /// <summary>
        /// The order manager receives every lap first. The rest is done only when the car exists
        /// and refuel rates have arrived: the average lap, the stint lap and time loss, the
        /// displayed stint lap, and the driver. The car keeps the message's stint lap plus one
        /// while the display shows the number as sent: 5 in the message stores 6 and shows "5".
        /// </summary>
        private void HandleLapUIUpdateMessage(LapUIUpdateMessage aMessage, bool anIsBulk)
        {
            // Handled before the early return, so crossing order stays up to date even without
            // refuel rates.
            _onTrackOrderManager.HandleLapUIUpdateMessage(aMessage);

            var car = myListOfCars.OriginalList.FirstOrDefault(x => x.CarID == aMessage.ItemID);

            // Without refuel rates nothing below runs, including the driver change.
            if (car == null || _refuelRate == null)
                return;

            // Averages of 0 or less and MaxValue are ignored, and the previous average is kept.
            if (aMessage.MovingAverageForCalculation > 0.0 && aMessage.MovingAverageForCalculation < double.MaxValue)
            {
                car.AverageLapTime = aMessage.MovingAverageForCalculation;
            }
            
            // The car keeps the stint lap plus one.
            car.StintLapNumber = aMessage.StintLapNumber + 1;

            RefreshCarTimeLossForPitStop(car);

            // The display shows the stint lap number as sent, without the plus one.
            car.StintLapNumberCache.StringValue = aMessage.StintLapNumber.ToString();

            // The driver caches are updated only when the driver changes.
            if (car.CurrentDriverID != aMessage.DriverName)
            {
                car.CurrentDriverID = aMessage.DriverName;
                car.UpateDriverStringCache();

                var driver = car.Drivers.FirstOrDefault(x => x.DriverID == aMessage.DriverName);

                if (driver != null)
                {
                    car.CurrentDriverCategorisation = driver.DriverCategorisation;
                    car.UpateDriverCategorisationStringCache();
                }
            }
        }

        /// <summary>
        /// For each entry (other car, gap) the gap goes into this car's GapsToCarsAhead, and the
        /// negated gap into the other car's GapsToCarsBehind. For example, car 7 with (12, 3.5)
        /// stores 3.5 on car 7 and -3.5 on car 12. If either car is an active reference, the
        /// other's delta cache for that reference is rewritten.
        /// </summary>
        private void HandleTrackGapUIUpdateMessage(TrackGapUIUpdateMessage aMessage)
        {
            var car = myListOfCars.OriginalList.FirstOrDefault(x => x.CarID == aMessage.ItemID);

            if (car == null)
                return;

            // Entries are applied one by one; later entries for the same car overwrite earlier
            // ones.
            foreach (var kvp in aMessage.ListOfGapsBehind)
            {
                // Existing keys are overwritten and new ones added.
                if (car.GapsToCarsAhead.ContainsKey(kvp.CarID))
                {
                    car.GapsToCarsAhead[kvp.CarID] = kvp.Gap;
                }
                else
                {
                    car.GapsToCarsAhead.Add(kvp.CarID, kvp.Gap);
                }

                // The mirror entry is written only when the other car is in the list.
                var otherCar = myListOfCars.OriginalList.FirstOrDefault(x => x.CarID == kvp.CarID);

                if (otherCar != null)
                {
                    if (otherCar.GapsToCarsBehind.ContainsKey(aMessage.ItemID))
                    {
                        // The mirror entry is the negated gap.
                        otherCar.GapsToCarsBehind[aMessage.ItemID] = kvp.Gap * -1;
                    }
                    else
                    {
                        otherCar.GapsToCarsBehind.Add(aMessage.ItemID, kvp.Gap * -1);
                    }

                    // These indexes are also the delta-cache indexes.
                    var refCarIndexAsB = myReferenceActiveCars.ToList().IndexOf(aMessage.ItemID);
                    var refCarIndexAsA = myReferenceActiveCars.ToList().IndexOf(otherCar.CarID);

                    // When this car is a reference, both caches are written relative to it; when
                    // only the other car is, they are written relative to that one.
                    if (refCarIndexAsB >= 0)
                    {
                        // And making some ridiculous assumptions that the other car will be calculated first.
                        if (otherCar != null)
                            UpdateCarGapStringCache(otherCar, refCarIndexAsB, myReferenceActiveCars[refCarIndexAsB]);
                        UpdateCarGapStringCache(car, refCarIndexAsB, myReferenceActiveCars[refCarIndexAsB]);
                    }
                    else if (refCarIndexAsA >= 0)
                    {
                        // Here the other car is the reference, so the gaps are written relative to
                        // it.
                        if (car != null)
                            UpdateCarGapStringCache(car, refCarIndexAsA, myReferenceActiveCars[refCarIndexAsA]);
                        UpdateCarGapStringCache(otherCar, refCarIndexAsA, myReferenceActiveCars[refCarIndexAsA]);
                    }
                }
            }
        }

        /// <summary>
        /// Replaces the ghost list and re-sorts at once, even inside a bulk message.
        /// </summary>
        private void HandleCustomGhostsUIUpdateMessage(CustomGhostsUIUpdateMessage message)
        {
            _customGhosts = message.CustomGhosts;
            Sort();
        }

        /// <summary>
        /// An existing driver's categorisation is updated unless the message carries the marker
        /// value. An unknown driver is added with whatever categorisation the message carries. No
        /// cache is updated here.
        /// </summary>
        private void HandleDriverUIUpdateMessage(DriverUIUpdateMessage aMessage, bool anIsBulk)
        {
            var car = myListOfCars.OriginalList.FirstOrDefault(x => x.CarID == aMessage.ItemID);
            if (car == null)
                return;

            // Drivers are matched on DriverID against the message's DriverName.
            var driver = car.Drivers.FirstOrDefault(x => x.DriverID == aMessage.DriverName);
            if (driver != null)
            {
                // That marker value leaves the stored categorisation unchanged.
                if (aMessage.DriverCategorisation != "%^&*&^%")
                {
                    // Only update if a new value is being sent
                    if (driver.DriverCategorisation != aMessage.DriverCategorisation)
                    {
                        driver.DriverCategorisation = aMessage.DriverCategorisation;
                    }
                }
            }
            else
            {
                // New drivers are added to the car's driver list as they appear.
                car.Drivers.Add(new LiveCrossingOrderDriver(aMessage.DriverName, aMessage.DriverCategorisation));
            }
        }

        /// <summary>
        /// Switches the current driver and refreshes both driver text caches.
        /// </summary>
        private void HandleCurrentDriverUIUpdateMessage(CurrentDriverUIUpdateMessage aMessage, bool anIsBulk)
        {
            var car = myListOfCars.OriginalList.FirstOrDefault(x => x.CarID == aMessage.ItemID);
            if (car == null)
                return;

            car.CurrentDriverID = aMessage.DriverName;
            car.UpateDriverStringCache();
            car.UpateDriverCategorisationStringCache();
        }

        /// <summary>
        /// Ignored when the report name is the marker value, or when the car or driver is unknown.
        /// Otherwise it sets the report name and, if the categorisation is neither empty nor the
        /// marker, the categorisation too. The text caches are refreshed only when this is the
        /// car's current driver.
        /// </summary>
        private void HandleDriverOptionsUIUpdateMessage(DriverOptionsUIUpdateMessage aMessage, bool anIsBulk)
        {
            // The marker value means no report name was sent, so the whole message is ignored.
            if (aMessage.ReportName == "%^&*&^%")
                return;

            var car = myListOfCars.OriginalList.FirstOrDefault(x => x.CarID == aMessage.ItemID);
            if (car == null)
                return;

            var driver = car.Drivers.FirstOrDefault(x => x.DriverID == aMessage.DriverID);
            if (driver == null)
                return;

            driver.DriverReportName = aMessage.ReportName;
            // An empty or marker categorisation leaves the stored one in place.
            if (aMessage.DriverCategorisation != "" && aMessage.DriverCategorisation != "%^&*&^%")
            {
                driver.DriverCategorisation = aMessage.DriverCategorisation;
            }

            // Only the current driver's text is shown, so only it needs a cache update.
            if (driver.DriverID == car.CurrentDriverID)
            {
                car.UpateDriverStringCache();
                car.UpateDriverCategorisationStringCache();
            }
        }

        /// <summary>
        /// Adds or updates the car through the manager. When a car is added outside a bulk message,
        /// the reference cars are resolved again, because the new car may be one of the configured
        /// references. Then the caches are rebuilt and a refresh is queued.
        /// </summary>
        public void HandleCarUIUpdateMessage(CarUIUpdateMessage aMessage, bool anIsBulkRefresh)
        {
            // The result tells whether the car was newly added.
            var res = myUICarManager.HandleCarUIUpdateMessage(aMessage);

            // A new car may be a configured reference that was not in the feed before.
            if (!anIsBulkRefresh && res == eCarMessageResult.ItemAdded)
            {
                //Create a list with the reference cars that we have (incase one of the reference cars leaves the data feed.
                var list = new List<string>();
                for (int i = 0; i <= (myReferenceCars.Count() - 1); i++)
                {
                    myReferenceCars[i] = myReferenceCars[i].Trim();
                    if (GetCar(myReferenceCars[i]) != null)
                    {
                        list.Add(myReferenceCars[i]);
                    }

                    var refCar = myListOfCars.FirstOrDefault(x => x.CarID == myReferenceCars[i]);
                    if (refCar != null)
                    {
                        if (!_refuelCompensatedPitTimesEnabled && _timeLostEnabled)
                        {
                            refCar.UpdateTimeLossForPitStop(_timeLostForFuelOnly, _timeLostForFuelAndTyres);
                        }
                    }
                }

                myReferenceActiveCars = list.ToArray();
                RefreshReferenceCarIntervals();

                RefreshAllStringDrawerCaches();
                RequestThrottledRefresh();
            }

        }

        /// <summary>
        /// Hook for derived controls that need a subclass of LiveCrossingOrderCar; it is called by
        /// the car manager's factory.
        /// </summary>
        protected virtual LiveCrossingOrderCar GetNewLiveCrossingOrderCar(CarUIUpdateMessage aMessage)
        {
            return new LiveCrossingOrderCar(aMessage.ItemID, aMessage.CarColor, aMessage.CategoryString, aMessage.TyreManufacturer);
        }

        /// <summary>
        /// The order manager is given each sector crossing, and the rows are re-sorted only when it
        /// returns true and the message is not part of a bulk.
        /// </summary>
        public void HandleSectorUIUpdateMessage(SectorUIUpdateMessage aMessage, bool anIsBulkRefresh)
        {
            // This is for display of the number of sector lines on a track, which is distince from the number of sectors recorded (if in India's case they don't record the first and last sectors)
            if (aMessage.SectorMode == eSectorTypes.SpeedTrap && aMessage.SectorIndex > myNumberOfSectors)
                myNumberOfSectors = aMessage.SectorIndex;

            // True from the order manager triggers a re-sort.
            if (_onTrackOrderManager.HandleSectorUIUpdateMessage(aMessage))
            {
                if (!anIsBulkRefresh)
                    Sort();
            }
        }

        /// <summary>
        /// Storing the rates lets lap messages through past their early return.
        /// </summary>
        private void HandleManualStrategyParameterUIUpdateMessage(ManualStrategyParameterUIUpdateMessage aMessage)
        {
            _refuelRate = aMessage.RefuelRates;
        }

        /// <summary>
        /// The drive-through loss is used by custom ghosts and by the compensated pit time loss.
        /// </summary>
        private void HandleTrackOptionsUIUpdateMessage(TrackOptionsUIUpdateMessage aMessage)
        {
            _timeLostForDriveThrough = aMessage.PitLaneDriveThroughTimeLoss;
        }

        /// <summary>
        /// Passed to the compensated time-loss calculation.
        /// </summary>
        private void HandleChampionshipParametersUIUpdateMessage(ChampionshipParametersUIUpdateMessage aMessage)
        {
            _canRefuelAndChangeTyresInParallel = aMessage.CanChangeTyresAndReFuelInParallel;
        }

        /// <summary>
        /// Stores the five time-loss settings, then splits the reference text again and recomputes
        /// the pit time loss for every configured reference car that is found, active or not. It
        /// does not re-sort, so the ghosts move at the next Sort.
        /// </summary>
        private void HandleTrackMapOptionsUIUpdateMessage(TrackMapOptionsUIUpdateMessage message)
        {
            _refuelCompensatedPitTimesEnabled = message.RefuelCompensatedPitTimesEnabled;
            _timeForTyreAndDriverChange = message.TimeForTyreAndDriverChange;
            _timeLostEnabled = message.TimeLostCarsEnabled;
            _timeLostForFuelOnly = message.TimeLostFuelOnly;
            _timeLostForFuelAndTyres = message.TimeLostFuelAndTyres;

            // Splitting here replaces myReferenceCars but leaves myReferenceActiveCars unchanged.
            myReferenceCars = myReferenceCar.Split(',');
            for (int i = 0; i <= (myReferenceCars.Count() - 1); i++)
            {
                myReferenceCars[i] = myReferenceCars[i].Trim();
                var refCar = myListOfCars.FirstOrDefault(x => x.CarID == myReferenceCars[i]);
                if (refCar != null)
                {
                    RefreshCarTimeLossForPitStop(refCar);
                }
            }
        }

        /// <summary>
        /// Does nothing while time-lost cars are disabled. With refuel compensation off it applies
        /// the fixed fuel-only and fuel-and-tyre losses. With compensation on it applies the
        /// drive-through loss, the car's refuel rate by category and ID, the tyre-and-driver change
        /// time and the parallel flag. With compensation on but no rates yet, the car keeps its
        /// previous losses.
        /// </summary>
        private void RefreshCarTimeLossForPitStop(LiveCrossingOrderCar carForMessage)
        {
            if (_timeLostEnabled)
            {
                // Compensation off: the fixed losses from track map options are used.
                if (!_refuelCompensatedPitTimesEnabled)
                {
                    carForMessage.UpdateTimeLossForPitStop(_timeLostForFuelOnly, _timeLostForFuelAndTyres);
                }
                else if (_refuelRate != null)
                {
                    // The refuel rate is looked up by the car's category and ID.
                    carForMessage.UpdateTimeLossForPitStop(_timeLostForDriveThrough,
                        _refuelRate.GetValue(carForMessage.CategoryID, carForMessage.CarID, ""), _timeForTyreAndDriverChange,
                        _canRefuelAndChangeTyresInParallel);
                }
            }
        }

        private void LiveCrossingOrder_SizeChanged(object sender, EventArgs e)
        {
            RefreshAllStringDrawerCaches();
        }

        /// <summary>
        /// Marks the main text caches of every current row for measuring again. Only rows in
        /// myCombinedList are covered, so call it after Sort when the rows have changed.
        /// </summary>
        private void RefreshAllStringDrawerCaches()
        {
            // Ghost and safety rows are included because they are in the list.
            foreach (var car in myCombinedList)
            {
                car.StringDrawerCache.RecalculationRequired = true;
                car.PitStopStringCache.RecalculationRequired = true;
                car.StintLapNumberCache.RecalculationRequired = true;
                car.DriverCategorisationStringDrawerCache.RecalculationRequired = true;
                car.DriverNameStringDrawerCache.RecalculationRequired = true;
                foreach (var val in car.CarDeltasStringDrawerCaches)
                {
                    val.RecalculationRequired = true;
                }
            }
        }

        #region Designer

        /// <summary>
        /// The component container that Dispose releases.
        /// </summary>
        private IContainer components;
        /// <summary>
        /// The options ribbon that GetRibbonBar returns, holding every bound setting.
        /// </summary>
        internal DevComponents.DotNetBar.RibbonBar RibbonBar1;
        internal DevComponents.DotNetBar.ItemContainer ItemContainer8;
        internal DevComponents.DotNetBar.ItemContainer ItemContainer6;
        internal DevComponents.DotNetBar.CheckBoxItem chb_BlackBackground;
        internal DevComponents.DotNetBar.ItemContainer ItemContainer9;
        internal DevComponents.DotNetBar.LabelItem LabelItem2;
        internal DevComponents.DotNetBar.TextBoxItem tb_ReferenceCar;
        internal DevComponents.DotNetBar.ItemContainer itemContainer2;
        internal DevComponents.DotNetBar.ItemContainer itemContainer5;
        internal DevComponents.DotNetBar.LabelItem labelItem3;
        private DevComponents.DotNetBar.ItemContainer itemContainer1;
        private DevComponents.DotNetBar.ItemContainer itemContainer3;
        internal DevComponents.DotNetBar.ItemContainer ItemContainer7;
        internal DevComponents.DotNetBar.SliderItem sli_Scale;
        private DevComponents.DotNetBar.CheckBoxItem chb_ShowLeaderAtTop;
        private DevComponents.DotNetBar.CheckBoxItem chb_ShowAttackMode;
        private DevComponents.DotNetBar.CheckBoxItem chb_ShowDriverCategorisation;
        private DevComponents.DotNetBar.CheckBoxItem chb_AutoScale;
        private DevComponents.DotNetBar.ItemContainer itemContainer4;
        private DevComponents.DotNetBar.ItemContainer itemContainer10;
        private DevComponents.DotNetBar.ItemContainer itemContainer11;
        private DevComponents.DotNetBar.ItemContainer itemContainer13;
        private DevComponents.DotNetBar.CheckBoxItem chb_ShowSectors;
        private DevComponents.DotNetBar.CheckBoxItem chb_CarsInBold;
        private DevComponents.DotNetBar.ItemContainer itemContainer16;
        private DevComponents.DotNetBar.CheckBoxItem chb_ShowEnergyRemaining;
        private DevComponents.DotNetBar.CheckBoxItem chb_ShowCustomGhosts;
        private DevComponents.DotNetBar.ItemContainer itemContainer12;
        private DevComponents.DotNetBar.ItemContainer itemContainer14;
        private DevComponents.DotNetBar.ItemContainer itemContainer15;

        /// <summary>
        /// Releases the component container before the base disposal.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Builds the options ribbon: four vertical groups holding the background, reference-car
        /// box, scale slider and display checkboxes. The slider runs from -10 to 10, which the
        /// ScaleValue mapping turns into 0.0 to 2.0. It must run before the constructor adds the
        /// data bindings.
        /// </summary>
        private void InitializeComponent()
        {
            RibbonBar1 = new DevComponents.DotNetBar.RibbonBar();
            ItemContainer8 = new DevComponents.DotNetBar.ItemContainer();
            ItemContainer6 = new DevComponents.DotNetBar.ItemContainer();
            chb_BlackBackground = new DevComponents.DotNetBar.CheckBoxItem();
            ItemContainer9 = new DevComponents.DotNetBar.ItemContainer();
            LabelItem2 = new DevComponents.DotNetBar.LabelItem();
            tb_ReferenceCar = new DevComponents.DotNetBar.TextBoxItem();
            itemContainer1 = new DevComponents.DotNetBar.ItemContainer();
            chb_ShowLeaderAtTop = new DevComponents.DotNetBar.CheckBoxItem();
            itemContainer2 = new DevComponents.DotNetBar.ItemContainer();
            ItemContainer7 = new DevComponents.DotNetBar.ItemContainer();
            sli_Scale = new DevComponents.DotNetBar.SliderItem();
            itemContainer5 = new DevComponents.DotNetBar.ItemContainer();
            chb_ShowAttackMode = new DevComponents.DotNetBar.CheckBoxItem();
            chb_ShowDriverCategorisation = new DevComponents.DotNetBar.CheckBoxItem();
            itemContainer3 = new DevComponents.DotNetBar.ItemContainer();
            labelItem3 = new DevComponents.DotNetBar.LabelItem();
            itemContainer4 = new DevComponents.DotNetBar.ItemContainer();
            chb_AutoScale = new DevComponents.DotNetBar.CheckBoxItem();
            itemContainer10 = new DevComponents.DotNetBar.ItemContainer();
            itemContainer11 = new DevComponents.DotNetBar.ItemContainer();
            itemContainer13 = new DevComponents.DotNetBar.ItemContainer();
            itemContainer12 = new DevComponents.DotNetBar.ItemContainer();
            itemContainer15 = new DevComponents.DotNetBar.ItemContainer();
            itemContainer14 = new DevComponents.DotNetBar.ItemContainer();
            chb_ShowSectors = new DevComponents.DotNetBar.CheckBoxItem();
            chb_CarsInBold = new DevComponents.DotNetBar.CheckBoxItem();
            chb_ShowCustomGhosts = new DevComponents.DotNetBar.CheckBoxItem();
            itemContainer16 = new DevComponents.DotNetBar.ItemContainer();
            chb_ShowEnergyRemaining = new DevComponents.DotNetBar.CheckBoxItem();
            SuspendLayout();
            // 
            // RibbonBar1
            // 
            RibbonBar1.AutoOverflowEnabled = true;
            RibbonBar1.BackgroundMouseOverStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            RibbonBar1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            RibbonBar1.ContainerControlProcessDialogKey = true;
            RibbonBar1.DragDropSupport = true;
            RibbonBar1.Items.AddRange(new DevComponents.DotNetBar.BaseItem[] { ItemContainer8, itemContainer2, itemContainer10, itemContainer16 });
            RibbonBar1.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F";
            RibbonBar1.Location = new Point(102, 133);
            RibbonBar1.Name = "RibbonBar1";
            RibbonBar1.Size = new Size(601, 98);
            RibbonBar1.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            RibbonBar1.TabIndex = 12;
            RibbonBar1.Text = "Options";
            RibbonBar1.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            RibbonBar1.TitleStyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // ItemContainer8
            // 
            ItemContainer8.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            ItemContainer8.ItemSpacing = 3;
            ItemContainer8.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical;
            ItemContainer8.Name = "ItemContainer8";
            ItemContainer8.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] { ItemContainer6, ItemContainer9, itemContainer1 });
            ItemContainer8.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            ItemContainer8.VerticalItemAlignment = DevComponents.DotNetBar.eVerticalItemsAlignment.Middle;
            // 
            // ItemContainer6
            // 
            ItemContainer6.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            ItemContainer6.Name = "ItemContainer6";
            ItemContainer6.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] { chb_BlackBackground });
            ItemContainer6.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // chb_BlackBackground
            // 
            chb_BlackBackground.GlobalItem = false;
            chb_BlackBackground.Name = "chb_BlackBackground";
            chb_BlackBackground.Text = "Black Background";
            // 
            // ItemContainer9
            // 
            ItemContainer9.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            ItemContainer9.Name = "ItemContainer9";
            ItemContainer9.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] { LabelItem2, tb_ReferenceCar });
            ItemContainer9.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // LabelItem2
            // 
            LabelItem2.Name = "LabelItem2";
            LabelItem2.Text = "Reference Car(s)";
            LabelItem2.Width = 88;
            // 
            // tb_ReferenceCar
            // 
            tb_ReferenceCar.GlobalItem = false;
            tb_ReferenceCar.Name = "tb_ReferenceCar";
            tb_ReferenceCar.Text = "TextBoxItem1";
            tb_ReferenceCar.TextBoxWidth = 100;
            tb_ReferenceCar.WatermarkColor = SystemColors.GrayText;
            // 
            // itemContainer1
            // 
            itemContainer1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            itemContainer1.Name = "itemContainer1";
            itemContainer1.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // chb_ShowLeaderAtTop
            // 
            chb_ShowLeaderAtTop.GlobalItem = false;
            chb_ShowLeaderAtTop.Name = "chb_ShowLeaderAtTop";
            chb_ShowLeaderAtTop.Text = "Show Leader at Top";
            // 
            // itemContainer2
            // 
            itemContainer2.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            itemContainer2.ItemSpacing = 3;
            itemContainer2.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical;
            itemContainer2.Name = "itemContainer2";
            itemContainer2.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] { itemContainer5, itemContainer3, itemContainer4 });
            itemContainer2.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            itemContainer2.VerticalItemAlignment = DevComponents.DotNetBar.eVerticalItemsAlignment.Middle;
            // 
            // ItemContainer7
            // 
            ItemContainer7.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            ItemContainer7.HorizontalItemAlignment = DevComponents.DotNetBar.eHorizontalItemsAlignment.Center;
            ItemContainer7.ItemSpacing = 4;
            ItemContainer7.Name = "ItemContainer7";
            ItemContainer7.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] { sli_Scale });
            ItemContainer7.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // sli_Scale
            // 
            sli_Scale.GlobalItem = false;
            sli_Scale.LabelWidth = 40;
            sli_Scale.Maximum = 10;
            sli_Scale.Minimum = -10;
            sli_Scale.Name = "sli_Scale";
            sli_Scale.Text = "Scale";
            sli_Scale.Value = 0;
            // 
            // itemContainer5
            // 
            itemContainer5.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            itemContainer5.Name = "itemContainer5";
            itemContainer5.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] { ItemContainer7 });
            itemContainer5.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // chb_ShowAttackMode
            // 
            chb_ShowAttackMode.GlobalItem = false;
            chb_ShowAttackMode.Name = "chb_ShowAttackMode";
            chb_ShowAttackMode.Text = "Show Attack Mode";
            // 
            // chb_ShowDriverCategorisation
            // 
            chb_ShowDriverCategorisation.GlobalItem = false;
            chb_ShowDriverCategorisation.Name = "chb_ShowDriverCategorisation";
            chb_ShowDriverCategorisation.Text = "Show Driver Categorisation";
            // 
            // itemContainer3
            // 
            itemContainer3.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            itemContainer3.Name = "itemContainer3";
            itemContainer3.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] { chb_AutoScale });
            itemContainer3.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // labelItem3
            // 
            labelItem3.Name = "labelItem3";
            labelItem3.Text = "100";
            labelItem3.TextAlignment = StringAlignment.Center;
            labelItem3.Visible = false;
            labelItem3.Width = 25;
            // 
            // itemContainer4
            // 
            itemContainer4.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            itemContainer4.Name = "itemContainer4";
            itemContainer4.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // chb_AutoScale
            // 
            chb_AutoScale.GlobalItem = false;
            chb_AutoScale.Name = "chb_AutoScale";
            chb_AutoScale.Text = "Auto Scale";
            // 
            // itemContainer10
            // 
            itemContainer10.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            itemContainer10.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical;
            itemContainer10.Name = "itemContainer10";
            itemContainer10.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] { itemContainer11, itemContainer13, itemContainer12, itemContainer15, itemContainer14 });
            itemContainer10.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // itemContainer11
            // 
            itemContainer11.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            itemContainer11.Name = "itemContainer11";
            itemContainer11.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] { chb_ShowLeaderAtTop });
            itemContainer11.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // itemContainer13
            // 
            itemContainer13.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            itemContainer13.Name = "itemContainer13";
            itemContainer13.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] { chb_ShowSectors, chb_ShowCustomGhosts });
            itemContainer13.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // itemContainer12
            // 
            itemContainer12.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            itemContainer12.Name = "itemContainer12";
            itemContainer12.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] { chb_ShowAttackMode });
            itemContainer12.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // itemContainer15
            // 
            itemContainer15.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            itemContainer15.Name = "itemContainer15";
            itemContainer15.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] { chb_ShowDriverCategorisation });
            itemContainer15.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // itemContainer14
            // 
            itemContainer14.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            itemContainer14.Name = "itemContainer14";
            itemContainer14.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] { chb_CarsInBold });
            itemContainer14.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // chb_CarsInBold
            // 
            chb_CarsInBold.GlobalItem = false;
            chb_CarsInBold.Name = "chb_CarsInBold";
            chb_CarsInBold.Text = "Cars in bold";
            // 
            // chb_ShowSectors
            // 
            chb_ShowSectors.Name = "chb_ShowSectors";
            chb_ShowSectors.Text = "Show Sectors";
            // 
            // chb_ShowCustomGhosts
            // 
            chb_ShowCustomGhosts.GlobalItem = false;
            chb_ShowCustomGhosts.Name = "chb_ShowCustomGhosts";
            chb_ShowCustomGhosts.Text = "Custom ghosts";
            // 
            // itemContainer16
            // 
            itemContainer16.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            itemContainer16.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical;
            itemContainer16.Name = "itemContainer16";
            itemContainer16.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] { chb_ShowEnergyRemaining });
            itemContainer16.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // chb_ShowEnergyRemaining
            // 
            chb_ShowEnergyRemaining.GlobalItem = false;
            chb_ShowEnergyRemaining.Name = "chb_ShowEnergyRemaining";
            chb_ShowEnergyRemaining.Text = "Show Energy Remaining";
            // 
            // LiveCrossingOrderControl
            // 
            AutoScaleDimensions = new SizeF(6f, 13f);
            AutoScaleMode = AutoScaleMode.Font;
            Controls.Add(RibbonBar1);
            Name = "LiveCrossingOrderControl";
            Size = new Size(783, 479);
            ResumeLayout(false);
        }

        #endregion
    }
}
