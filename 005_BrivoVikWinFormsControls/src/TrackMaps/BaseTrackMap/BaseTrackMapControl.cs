/*
 * Keeps a per-worksheet model of race cars, drivers, pit queues and follow or ghost cars, built
 * from UI update messages, and paints it as a track map with a pit list. ReceiveUIUpdateMessage
 * routes each message by type to a handler, and the handler updates the car list, the pit queue or
 * the follow and ghost settings. The paint path is kept in derived classes, which call DrawCars to
 * render normal, followed and class-leader cars and then the text lists at the bottom. A dirty
 * flag ties these together: handlers that change pit or commit state set it, and DrawPitList
 * rebuilds its cached coloured strings only while it is set. The ribbon options are data-bound to
 * properties and saved to and loaded from layout XML.
 */
using PropertyChanged;

namespace BrivoVik.WinFormsControls.TrackMaps.BaseTrackMap;

using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Windows.Forms;
using DevComponents.DotNetBar;
using BeldeVel.Core.NETStandard.Helpers;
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
using BrivoVik.WinFormsControls.StringDrawing;
using BrivoVik.WinFormsControls.Workbook;

[AddINotifyPropertyChangedInterface]
public partial class BaseTrackMapControl : UserControl, IUIUpdateControl, IWorksheetControlInternal, IFilterableControl
{
    #region Fields
    /// <summary>
    /// Read-only view of the live car list; callers get the same list instance that the handlers
    /// change.
    /// </summary>
    public List<BaseUICar> ListOfCars => myListOfCars;
    protected List<BaseUICar> myListOfCars = [];
    protected BasicUICarManager myUICarCarManager = new(Color.White);

    /// <summary>
    /// Primary followed car IDs, split from a comma-separated option string. Only these cars get
    /// fuel, fuel-and-tyre and custom ghosts and wave-by text. Their IDs are also the prefix of
    /// every ghost ID.
    /// </summary>
    protected string[] myListOfCarsToFollow = [];

    /// <summary>
    /// Secondary followed cars are drawn with the followed cars, but get no ghosts and no wave-by
    /// text.
    /// </summary>
    protected string[] myListOfSecondaryCarsToFollow = [];

    protected const string FUEL_ONLY_STRING = "F";
    protected const string FUEL_AND_TYRES_STRING = "F&T";

    /// <summary>
    /// Follow and time-lost switches and amounts come from the track map options message; until one
    /// arrives, the amounts stay at -1, and the &gt; 0 checks in DrawFollowedCars treat that as
    /// off.
    /// </summary>
    protected bool myFollowCarsEnabled;
    protected bool myTimeLostEnabled;
    protected double myTimeLostForFuelOnly = -1.0;
    protected double myTimeLostForFuelAndTyres = -1.0;
    /// <summary>
    /// When set, ghosts are drawn even while the fixed time-lost amounts are not positive.
    /// </summary>
    protected bool _refuelCompensatedPitTimesEnabled;

    protected double _pitLaneDriveThroughTimeLoss = -1.0;
    protected double _timeForTyreAndDriverChange = -1.0;
    protected bool _canRefuelAndChangeTyresInParallel;
    protected StrategyParameterContainer<double> _refuelRates;
    /// <summary>
    /// Sees every incoming message before this control does, and answers the refuel time and stint
    /// lap queries.
    /// </summary>
    private RefuelRequiredManager _refuelRequiredManager = new();
    public bool HighlightLeadersUnderYellow { get; set; }

    private eTrackMapColorMode _colourMode = eTrackMapColorMode.Category;
    /// <summary>
    /// Setting a different mode marks the pit list dirty so that DrawPitList rebuilds its strings
    /// in the new colours. Setting the same value does nothing.
    /// </summary>
    public eTrackMapColorMode ColourMode
    {
        get
        {
            return _colourMode;
        }
        set
        {
            if (value == _colourMode) return;
            _colourMode = value;
            myQueueOfCarsInPitsChanged = true;
        }
    }

    /// <summary>
    /// Several colour choices below fall back to white on a black background and to black
    /// otherwise, so that text and borders stay visible.
    /// </summary>
    public bool BlackBackground { get; set; } = true;

    public bool PitListVisible { get; set; } = true;

    public bool PitCommitListVisible { get; set; } = true;

    public bool IsClockwise { get; set; } = true;

    public bool RadarLine { get; set; }

    public bool UseComputerTimeToDrawTrackMap { get; set; }

    /// <summary>
    /// Fixed ghosts with IDs of the form car + "-F" or car + "-F&amp;T", created for each primary
    /// followed car.
    /// </summary>
    protected List<BaseUICar> myListOfDefaultGhostCars = [];

    /// <summary>
    /// User-defined ghosts with IDs of the form car + "-" + ghost DisplayName. Emptied whenever
    /// custom ghosts are hidden.
    /// </summary>
    protected List<BaseUICar> myListOfCustomGhostCars = [];

    /// <summary>
    /// Dirty flag for the three string caches. Starts true so that the first paint builds them.
    /// </summary>
    private bool myQueueOfCarsInPitsChanged = true;
    /// <summary>
    /// Cars currently in the pits, in arrival order. A car that pits again is moved to the end, so
    /// it appears only once.
    /// </summary>
    protected List<BaseUICar> myQueueOfCarsInPits = [];

    /// <summary>
    /// Three caches hold the "In Pits", "Pit In Commit" and "Pit Out Blend" lines. They are
    /// refilled only when the dirty flag is set.
    /// </summary>
    private MultiColouredStringDrawerCache myPitStopListStringCache = new(1, 4, Color.Empty);
    private MultiColouredStringDrawerCache myPitInCommitStringCache = new(1, 4, Color.Empty);
    private MultiColouredStringDrawerCache myPitOutBlendStringCache = new(1, 4, Color.Empty);
    #endregion

    #region Public methods
    /// <summary>
    /// Builds the ribbon, binds its checkboxes two-way to the option properties, and syncs the
    /// colour combo before hooking its change handler.
    /// </summary>
    public BaseTrackMapControl()
    {
        InitializeComponent();

        Dock = DockStyle.Fill;

        // Double buffering with all painting done in WM_PAINT avoids flicker, because the whole
        // map is redrawn on each paint.
        SetStyle(ControlStyles.OptimizedDoubleBuffer |
            ControlStyles.AllPaintingInWmPaint, true);

        // OnPropertyChanged pushes a checkbox change into the property at once. The woven
        // property-changed notifications move property changes back to the checkboxes.
        chb_PitListVisible.DataBindings.Add("CheckedBindable", this, nameof(PitListVisible), false, DataSourceUpdateMode.OnPropertyChanged);
        chb_PitCommitVisible.DataBindings.Add("CheckedBindable", this, nameof(PitCommitListVisible), false, DataSourceUpdateMode.OnPropertyChanged);
        chb_BlackBackground.DataBindings.Add("CheckedBindable", this, nameof(BlackBackground), false, DataSourceUpdateMode.OnPropertyChanged);
        chb_Clockwise.DataBindings.Add("CheckedBindable", this, nameof(IsClockwise), true, DataSourceUpdateMode.OnPropertyChanged);
        chb_RadarLine.DataBindings.Add("CheckedBindable", this, nameof(RadarLine), true, DataSourceUpdateMode.OnPropertyChanged);
        chb_UseComputerTime.DataBindings.Add("CheckedBindable", this, nameof(UseComputerTimeToDrawTrackMap), false, DataSourceUpdateMode.OnPropertyChanged);
        chb_ShowCustomGhosts.DataBindings.Add("CheckedBindable", this, nameof(ShowCustomGhosts), false, DataSourceUpdateMode.OnPropertyChanged);

        // These two options stay bound and persisted, but their checkboxes are hidden from the
        // user.
        chb_PitCommitVisible.Visible = false;
        chb_UseComputerTime.Visible = false;

        // Shows the default Category mode in the combo. This runs while no handler is attached
        // yet, so ColourMode is not written back.
        SelectComboBoxIndex();

        cmb_ColourMode.SelectedIndexChanged += this.ColourModeComboBoxChanged;

        // Any filter edit re-evaluates the visibility of every car.
        myFilterObject.FilterChanged += RefreshFilter;
    }

    /// <summary>
    /// Derived maps must supply the concrete car type. The base version throws, so an Add message
    /// reaching a map that doesn't override it fails here.
    /// </summary>
    protected virtual BaseUICar GetNewCar(CarUIUpdateMessage aCarMessage)
    {
        throw new NotImplementedException("GetNewCar must be overridden in derived class");
    }
    /// <summary>
    /// Creates a ghost car object for a given full ghost ID; the suffix is the ghost kind ("F",
    /// "F&amp;T" or a custom ghost name).
    /// </summary>
    protected virtual BaseUICar GetNewCarForGhost(string anID, string aSuffix)
    {
        throw new NotImplementedException("GetNewCarForGhost must be overridden in derived class");
    }
    /// <summary>
    /// Custom ghost definitions, replaced as a whole by each CustomGhostsUIUpdateMessage.
    /// </summary>
    protected List<CustomGhost> _customGhosts = [];

    private bool _showCustomGhosts = true;
    /// <summary>
    /// Changing the value rebuilds or clears the custom ghost cars and repaints at once.
    /// </summary>
    public bool ShowCustomGhosts
    {
        get => _showCustomGhosts;
        set
        {
            if (_showCustomGhosts == value) return;

            _showCustomGhosts = value;
            UpdateCustomGhostVisibility();
        }
    }

    /// <summary>
    /// Both branches end by calling the OnCustomGhostsUpdated hook and a synchronous Refresh, so
    /// derived maps and the screen catch up in the same call.
    /// </summary>
    private void UpdateCustomGhostVisibility()
    {
        if (!_showCustomGhosts)
        {
            // remove all the CustomGhost cars
            myListOfCustomGhostCars.Clear();
            OnCustomGhostsUpdated();
            Refresh();
            return;
        }

        // CheckAllCustomGhosts also re-checks ShowCustomGhosts, but here it is known to be true,
        // so it creates and prunes ghost cars.
        CheckAllCustomGhosts();
        OnCustomGhostsUpdated();
        Refresh();
    }

    #endregion

    #region Protected methods

    /// <summary>
    /// Passing int.MaxValue for both limits asks the manager for its time without a cap taken from
    /// this control.
    /// </summary>
    protected double GetRefuelRateForCar(string aCarID)
    {
        return _refuelRequiredManager.GetRefueltimeForCar(aCarID, int.MaxValue, int.MaxValue);
    }

    protected int GetCarStintLapNumber(string aCarID)
    {
        return _refuelRequiredManager.GetStintLapsForCar(aCarID);
    }

    /// <summary>
    /// Linear search that returns the first car with a matching ID, or null. Every handler below
    /// depends on this null when the car has not been added yet.
    /// </summary>
    protected BaseUICar GetCar(string anID)
    {
        foreach (BaseUICar car in myListOfCars)
        {
            if (car.CarID == anID)
            {
                return car;
            }
        }

        return null;
    }
    /// <summary>
    /// Looks only in the list chosen by isCustom, so the same ID can exist once as a default ghost
    /// and once as a custom ghost.
    /// </summary>
    protected BaseUICar GetGhostCar(string anID, bool isCustom)
    {
        return isCustom ? myListOfCustomGhostCars.FirstOrDefault(x => x.CarID == anID) : myListOfDefaultGhostCars.FirstOrDefault(x => x.CarID == anID);
    }

    /// <summary>
    /// Messages for unknown cars are ignored. The cast assumes GetNewCar creates BaseTrackMapCar
    /// instances.
    /// </summary>
    private void HandleCarStatusUIUpdateMessage(CarStatusUIUpdateMessage aMessage)
    {
        BaseTrackMapCar bc = (BaseTrackMapCar)GetCar(aMessage.ItemID);
        if (bc == null)
        {
            return;
        }

        // PitOutBlend is not stored as the car's status, so a car keeps its previous status while
        // it blends. Its blend state arrives through PitCommitBlendUIUpdateMessage instead.
        if (aMessage.CarStatus != eCarStatus.PitOutBlend)
        {
            bc.CarStatus = aMessage.CarStatus;
        }
        switch (aMessage.CarStatus)
        {
            case eCarStatus.PitIn:
                // Car is in the pits.

                bc.SetPitIn();
                // Remove before Add keeps each car in the queue once and moves a repeat pit-in to
                // the end. For example, A, B then A again gives [B, A].
                myQueueOfCarsInPits.Remove(bc);
                myQueueOfCarsInPits.Add(bc);
                myQueueOfCarsInPitsChanged = true;
                break;
            case eCarStatus.PitOut:
                // Car has left the pits.

                bc.SetPitOut();
                // Removing a car that is not queued is harmless; the list is still marked dirty.
                myQueueOfCarsInPits.Remove(bc);
                myQueueOfCarsInPitsChanged = true;
                break;
        }
    }

    /// <summary>
    /// Add creates a car only for a new ID. Every other type amends an existing car and is ignored
    /// for unknown IDs.
    /// </summary>
    private void HandleCarUIUpdateMessage(CarUIUpdateMessage aMessage)
    {
        // The message contains the color that was written onto the
        // transponder for this car, and the transponder ID.

        // What I will do is to check to see if I already have a 'car' 
        // object in my collection of cars.

        switch (aMessage.CarMessageType)
        {
            case CarUIUpdateMessage.MessageType.Add:
                // Create car if it does not exist.
                if (GetCar(aMessage.ItemID) == null)
                {
                    // The car with this ID does not already exist.

                    // Create new car.
                    BaseUICar newCar = GetNewCar(aMessage);
                    // Set the properties.
                    if (newCar != null)
                    {
                        newCar.ReportName = aMessage.ReportName;
                        // Add the car to my collection.
                        myListOfCars.Add(newCar);
                        // The colour manager is told about each new car so that per-car text
                        // colours can be looked up later. A filter pass decides at once whether
                        // the new car is visible.
                        myUICarCarManager.AddCar(newCar);
                        RefreshFilter();
                        // Now, when the Paint method gets called, 
                        // a new car will be displayed.
                    }
                }
                break;
            // Delete and Rename take the same path as OnlyUpdate. None of them removes the car
            // from myListOfCars.
            case CarUIUpdateMessage.MessageType.OnlyUpdate:
            case CarUIUpdateMessage.MessageType.Delete:
            case CarUIUpdateMessage.MessageType.Rename:
                // Car exists. We will amend its information.
                BaseUICar car = GetCar(aMessage.ItemID);
                if (car != null)
                {
                    // Set the car's colour and name.
                    car.CarColor = aMessage.CarColor;
                    // A category equal to that fixed marker string leaves the stored category as
                    // it is. A real change reruns the filter, because filters can select by
                    // category.
                    if (aMessage.CategoryString != "%^&*&^%" && car.CategoryID != aMessage.CategoryString)
                    {
                        car.CategoryID = aMessage.CategoryString;
                        RefreshFilter();
                    }

                    car.TyreManufacturerID = aMessage.TyreManufacturer;
                    
                    // The report name changes only on Rename. Plain updates keep the name set at
                    // Add.
                    if (aMessage.CarMessageType == CarUIUpdateMessage.MessageType.Rename)
                    {
                        car.ReportName = aMessage.ReportName;
                    }
                }
                break;
        }
    }

    /// <summary>
    /// Replaces both follow lists, stores the time-lost settings, then creates and prunes ghost
    /// cars to match the new primary list.
    /// </summary>
    private void HandleTrackMapOptionsUIUpdateMessage(TrackMapOptionsUIUpdateMessage message)
    {
        string aList = message.CarToFollowOnTrackMap;
        if (aList == null)
        {
            this.myListOfCarsToFollow = [];
        }
        else
        {
            // The split does no trimming, so "7,12" gives ["7","12"] but "7, 12" gives ["7","
            // 12"]. The IDs must match CarID exactly.
            this.myListOfCarsToFollow = aList.Split(new char[] { ',' });
        }

        // An empty secondary string gives no IDs. The primary list is emptied only when its string
        // is null.
        if (string.IsNullOrEmpty(message.SecondaryCarToFollowOnTrackMap))
        {
            this.myListOfSecondaryCarsToFollow = [];
        }
        else
        {
            this.myListOfSecondaryCarsToFollow = message.SecondaryCarToFollowOnTrackMap.Split(new char[] { ',' });
        }

        this.myFollowCarsEnabled = message.CarFollowingOnTrackMapEnabled;
        this.myTimeLostEnabled = message.TimeLostCarsEnabled;
        this.myTimeLostForFuelOnly = message.TimeLostFuelOnly;
        this.myTimeLostForFuelAndTyres = message.TimeLostFuelAndTyres;
        this._refuelCompensatedPitTimesEnabled = message.RefuelCompensatedPitTimesEnabled;
        this._timeForTyreAndDriverChange = message.TimeForTyreAndDriverChange;

        // Creates any missing "-F" and "-F&T" default ghosts for each primary car. The suffixes
        // here must match the ones DrawFollowedCars strips.
        CheckForGhost("F", false);
        CheckForGhost("F&T", false);

        CheckAllCustomGhosts();

        // Walks backwards so that RemoveAt does not shift entries still to be checked.
        for (int i = myListOfDefaultGhostCars.Count - 1; i >= 0; i--)
        {
            // Both strips are needed. For "7-F&T", removing "-F" gives "7&T", which fails the
            // first test, but removing "-F&T" gives "7", which passes the second. A ghost is
            // removed only when neither form names a primary followed car.
            if (!this.myListOfCarsToFollow.Contains(myListOfDefaultGhostCars[i].CarID.Replace("-F", "")) && !this.myListOfCarsToFollow.Contains(myListOfDefaultGhostCars[i].CarID.Replace("-F&T", "")))
            {
                // remove it from the list
                myListOfDefaultGhostCars.RemoveAt(i);
            }
        }
    }

    /// <summary>
    /// Creates ghosts for enabled custom definitions, then drops ghost cars whose followed car or
    /// definition no longer qualifies. With custom ghosts hidden, it simply empties the list.
    /// </summary>
    protected virtual void CheckAllCustomGhosts()
    {
        // check the custom ghosts are enabled
        if (!ShowCustomGhosts)
        {
            //clear the custom ghost cars
            myListOfCustomGhostCars.Clear();
            return;
        }

        foreach (CustomGhost customGhost in _customGhosts)
        {
            // check the custom ghost car is enabled

            if (customGhost.IsEnabled)
            {
                CheckForGhost(customGhost.DisplayName, true);
            }
        }

        // The part before the first "-" must still be a primary followed car, and the second part
        // names the definition. A ghost whose name no longer appears in _customGhosts at all is
        // kept, because the null-conditional comparison is then false, not true.
        var carsToRemove = myListOfCustomGhostCars.Where(x =>
        {
            var splitCarId = x.CarID.Split("-");
            if (splitCarId.Length == 0)
            {
                return true;
            }

            // check if the ghost car is still in the list of cars to follow
            if (!myListOfCarsToFollow.Contains(splitCarId[0]))
            {
                return true;
            }

            // check if the ghost car is still enabled
            if (splitCarId.Length > 1)
            {
                var ghost = _customGhosts.FirstOrDefault(a => a.DisplayName == splitCarId[1]);
                if (ghost?.IsEnabled == false)
                {
                    return true;
                }
            }

            return false;
        }).ToList();

        // Removal happens after ToList so that the list is not changed while the Where query is
        // still being enumerated.
        foreach (var car in carsToRemove)
        {
            myListOfCustomGhostCars.Remove(car);
        }
    }

    /// <summary>
    /// Only adds ghosts. It never removes them, so callers prune stale ghosts afterwards. A null
    /// from GetNewCarForGhost is skipped, and no ghost is stored for that car.
    /// </summary>
    protected void CheckForGhost(string modifier, bool isCustom)
    {
        foreach (string carId in myListOfCarsToFollow)
        {
            // The ID pattern car + "-" + modifier, for example "7-F", is what GetGhostCar and the
            // drawing code look up later.
            if (GetGhostCar(carId + "-" + modifier, isCustom) == null)
            {
                var ghostCar = GetNewCarForGhost(carId + "-" + modifier, modifier);
                if (ghostCar != null)
                {
                    if (isCustom)
                    {
                        myListOfCustomGhostCars.Add(ghostCar);
                    }
                    else
                    {
                        myListOfDefaultGhostCars.Add(ghostCar);
                    }
                }
            }
        }
    }

    /// <summary>
    /// Sets the current driver on the first car with this ID. GetCarColour uses that driver in the
    /// Driver and DriverCategorisation colour modes.
    /// </summary>
    private void HandleCurrentDriverUIUpdateMessage(CurrentDriverUIUpdateMessage aMessage)
    {
        // Find the car with the matching ID.
        foreach (BaseUICar car in myListOfCars)
        {
            if (car.CarID == aMessage.ItemID)
            {
                // Car found. Set the current driver.
                ((BaseTrackMapCar)car).CurrentDriverID = aMessage.DriverName;
                break;
            }
        }
    }

    /// <summary>
    /// Drivers are matched by name. An existing driver only gets a new categorisation, and an
    /// unknown one is added. Cars with a null driver list are skipped.
    /// </summary>
    private void HandleDriverUIUpdateMessage(DriverUIUpdateMessage aMessage)
    {
        // Locate the race car.
        BaseTrackMapCar car = (BaseTrackMapCar)GetCar(aMessage.ItemID);
        if (car != null && car.Drivers != null)
        {
            // Create a new driver and add it to the car's drivers.
            // First see if the driver already exists. If yes, set its ID.
            BaseTrackMapDriver driver = car.Drivers.FirstOrDefault(x=>x.DriverID == aMessage.DriverName);
            if (driver!=null)
            {
                // The same marker string as in the car handler means "no categorisation given" and
                // keeps the current value.
                if (aMessage.DriverCategorisation !="%^&*&^%" && driver.DriverCategorisation != aMessage.DriverCategorisation)
                {
                    driver.DriverCategorisation = aMessage.DriverCategorisation;
                }
                return;
            }
            car.Drivers.Add(new BaseTrackMapDriver(aMessage.DriverName, aMessage.DriverCategorisation));
        }
    }

    /// <summary>
    /// Like the driver handler, but keyed on DriverID, and it always sets the driver's colour, both
    /// for an existing driver and for a new one.
    /// </summary>
    private void HandleDriverOptionsUIUpdateMessage(DriverOptionsUIUpdateMessage aMessage)
    {
        // Locate the race car.
        BaseTrackMapCar car = (BaseTrackMapCar)GetCar(aMessage.ItemID);
        if (car != null)
        {
            // Create a new driver and add it to the car's drivers.
            // First see if the driver already exists. If yes, set its ID.
            BaseTrackMapDriver driver = car.Drivers.FirstOrDefault(x => x.DriverID == aMessage.DriverID);
            if (driver != null)
            {
                if (aMessage.DriverCategorisation != "%^&*&^%" && driver.DriverCategorisation != aMessage.DriverCategorisation)
                {
                    driver.DriverCategorisation = aMessage.DriverCategorisation;
                }
                driver.Colour = aMessage.DriverColour;
                return;
            }
            car.Drivers.Add(new BaseTrackMapDriver(aMessage.DriverID, aMessage.DriverCategorisation)
            {
                Colour = aMessage.DriverColour
            });
        }
    }

    /// <summary>
    /// Only SuperSector2 messages are used. They update safety-car values and the stint lap count,
    /// and may end a pit-in commit.
    /// </summary>
    private void HandleSectorMessage(SectorUIUpdateMessage aMessage)
    {
        if (aMessage.SectorMode != eSectorTypes.SuperSector2) return;
        
        // Find the car with the matching ID.
        BaseTrackMapCar car = (BaseTrackMapCar)GetCar(aMessage.ItemID);

        if (car == null) return;
        car.UpdateSafetyCarValues(aMessage);
        car.NumberOfLapsInCurrentStint = aMessage.StintLapNumber;

        // The pit list is marked dirty only when a commit was actually cleared, so the commit line
        // is rebuilt without needless work.
        if (car.ClearPitCommit())
        {
            myQueueOfCarsInPitsChanged = true;
        }
    }

    private void HandleTrackOptionsUIUpdateMessage(TrackOptionsUIUpdateMessage aMessage)
    {
        _pitLaneDriveThroughTimeLoss = aMessage.PitLaneDriveThroughTimeLoss;
    }

    private void HandleManualStrategyParameterUIUpdateMessage(ManualStrategyParameterUIUpdateMessage aMessage)
    {
        this._refuelRates = aMessage.RefuelRates;
    }

    private void HandleChampionshipParametersUIUpdateMessage(ChampionshipParametersUIUpdateMessage aMessage)
    {
        this._canRefuelAndChangeTyresInParallel = aMessage.CanChangeTyresAndReFuelInParallel;
    }

    /// <summary>
    /// The car itself decides its commit or blend state from the message. The pit list is always
    /// marked dirty afterwards.
    /// </summary>
    private void HandlePitCommitBlendUIUpdateMessage(PitCommitBlendUIUpdateMessage pitCommitBlendUIUpdateMessage)
    {
        BaseTrackMapCar car = (BaseTrackMapCar)GetCar(pitCommitBlendUIUpdateMessage.ItemID);

        if (car == null) return;
       
        car.HandlePitCommitBlendUIUpdateMessage(pitCommitBlendUIUpdateMessage);
             
        this.myQueueOfCarsInPitsChanged = true;
    }

    /// <summary>
    /// The stored power mode is read first by GetCarColour and can override every colour mode.
    /// </summary>
    private void HandleKilowattUIUpdateMessage(KilowattUIUpdateMessage kwMessage)
    {
        BaseTrackMapCar car = (BaseTrackMapCar)GetCar(kwMessage.ItemID);
        if (car == null) return;
        car.CurrentPowerMode = kwMessage.PowerMode;
    }

    /// <summary>
    /// Points without the GPS validity flag, cars that are not known yet and messages without an
    /// EnergyRemaining value are ignored.
    /// </summary>
    private void HandleGpsUIUpdateMessage(GpsUIUpdateMessage gpsMessage)
    {
        if(!gpsMessage.Validity.HasFlag(eGpsPointValidity.GPS))
        {
            return;
        }

        BaseTrackMapCar car = (BaseTrackMapCar) GetCar(gpsMessage.ItemID);
        if (car == null) return;

        double? energyRemaining;
        bool got_energy = gpsMessage.OtherData.TryGetValue("EnergyRemaining", out energyRemaining);
        if(!got_energy)
        {
            // no energy data
            return;
        }

        double? refillRate;
        var got_rate = gpsMessage.OtherData.TryGetValue("EnergyRefillRate", out refillRate);
        // A refill time is computed only when both values are present and the rate is positive, so
        // there is no division by zero. Otherwise the previous time stays.
        if(got_rate && refillRate != null && refillRate > 0 && energyRemaining != null)
        {
            // Energy still needed, clamped at zero. For example, remaining 40 and rate 2 give (100
            // - 40) / 2 = 30, and remaining 120 gives 0.
            var needed = Math.Max(0, 100-(double) energyRemaining!);
            var remain = needed / ((double)refillRate)!;
            car.EnergyRefillTime = remain;
        }
    }

    private void ColourModeComboBoxChanged(object sender, EventArgs e)
    {
        ColourModeComboBoxChanged();
    }

    /// <summary>
    /// Combo indexes follow the order of the combo items: Category, Car, Tyre Manufacturer, Driver,
    /// Driver Categorisation. An index outside 0 to 4, such as -1 with nothing selected, leaves the
    /// mode unchanged.
    /// </summary>
    private void ColourModeComboBoxChanged()
    {
        switch (this.cmb_ColourMode.SelectedIndex)
        {
            case 0:
                this.ColourMode = eTrackMapColorMode.Category;
                break;
            case 1:
                this.ColourMode = eTrackMapColorMode.Car;
                break;
            case 2:
                this.ColourMode = eTrackMapColorMode.Tyre;
                break;
            case 3:
                this.ColourMode = eTrackMapColorMode.Driver;
                break;
            case 4:
                this.ColourMode = eTrackMapColorMode.DriverCategorisation;
                break;
        }
    }

    /// <summary>
    /// Shows ColourMode in the combo without feeding it back. Called after loading a layout,
    /// because the ColourMode setter does not update the combo.
    /// </summary>
    protected void SelectComboBoxIndex()
    {
        // The handler is detached so that setting SelectedIndex does not re-enter
        // ColourModeComboBoxChanged.
        this.cmb_ColourMode.SelectedIndexChanged -= this.ColourModeComboBoxChanged;
        switch (this.ColourMode)
        {
            case eTrackMapColorMode.Category:
                this.cmb_ColourMode.SelectedIndex = 0;
                break;
            case eTrackMapColorMode.Car:
                this.cmb_ColourMode.SelectedIndex = 1;
                break;
            case eTrackMapColorMode.Tyre:
                this.cmb_ColourMode.SelectedIndex = 2;
                break;
            case eTrackMapColorMode.Driver:
                this.cmb_ColourMode.SelectedIndex = 3;
                break;
            case eTrackMapColorMode.DriverCategorisation:
                this.cmb_ColourMode.SelectedIndex = 4;
                break;
        }
        this.cmb_ColourMode.SelectedIndexChanged += this.ColourModeComboBoxChanged;
    }

    /// <summary>
    /// A new ID for each instance, returned by ControlID.
    /// </summary>
    protected Guid myControlID = Guid.NewGuid();

    public Guid ControlID
    {
        get { return myControlID; }
    }

    public virtual void PaintControl(SessionStatusUIUpdateMessage aSessionUIUpdateMessage, bool aFlashFlag)
    {
    }

    /// <summary>
    /// Type dispatch for every incoming message. The refuel manager sees all of them first, then
    /// the first matching branch handles the message.
    /// </summary>
    public virtual void ReceiveUIUpdateMessage(IUIUpdateMessage anUpdateMessage)
    {
        _refuelRequiredManager.ReceiveUIUpdateMessage(anUpdateMessage);

        // For a category position, position 1 marks the class leader. The filter runs again only
        // when that flag really changes, because leaders can be shown by filter rules.
        if (anUpdateMessage is PositionUIUpdateMessage && ((PositionUIUpdateMessage)anUpdateMessage).PosType == PositionUIUpdateMessage.PositionType.Category)
        {
            PositionUIUpdateMessage aPosMessage = (PositionUIUpdateMessage)anUpdateMessage;
            foreach (BaseUICar car in myListOfCars)
            {
                if (car.CarID == aPosMessage.ItemID)
                {
                    bool isClassLeader = ((PositionUIUpdateMessage)anUpdateMessage).Position == 1;
                    if (car.IsClassLeader != isClassLeader)
                    {
                        car.IsClassLeader = isClassLeader;
                        RefreshFilter();
                    }
                }
            }
        }
        else if (anUpdateMessage is PositionUIUpdateMessage && ((PositionUIUpdateMessage)anUpdateMessage).PosType == PositionUIUpdateMessage.PositionType.Overall)
        {
            // Overall leadership affects only the border colour, so no filter pass follows.
            PositionUIUpdateMessage aPosMessage = (PositionUIUpdateMessage)anUpdateMessage;
            foreach (BaseUICar car in myListOfCars)
            {
                if (car.CarID == aPosMessage.ItemID)
                {
                    car.IsOverallLeader = ((PositionUIUpdateMessage)anUpdateMessage).Position == 1;
                }
            }
        }
        else if (anUpdateMessage is CarStatusUIUpdateMessage)
        {
            HandleCarStatusUIUpdateMessage((CarStatusUIUpdateMessage)anUpdateMessage);
        }
        else if (anUpdateMessage is ResetUIUpdateMessage)
        {
            // Reset empties the cars, the pit queue and the colour manager. The next paint then
            // rebuilds an empty pit list.
            myListOfCars.Clear();
            myQueueOfCarsInPits.Clear();
            myQueueOfCarsInPitsChanged = true;
            myUICarCarManager.Reset();
        }
        else if (anUpdateMessage is CategoryUIUpdateMessage)
        {
            CategoryUIUpdateMessage catMessage = (CategoryUIUpdateMessage)anUpdateMessage;
            myUICarCarManager.SetCategoryColour(catMessage.ItemID, ((CategoryUIUpdateMessage)anUpdateMessage).CategoryColour);
        }
        else if (anUpdateMessage is CarUIUpdateMessage)
        {
            HandleCarUIUpdateMessage((CarUIUpdateMessage)anUpdateMessage);
        }
        else if (anUpdateMessage is TrackMapOptionsUIUpdateMessage)
        {
            HandleTrackMapOptionsUIUpdateMessage((TrackMapOptionsUIUpdateMessage)anUpdateMessage);
        }
        else if (anUpdateMessage is SectorUIUpdateMessage)
        {
            HandleSectorMessage((SectorUIUpdateMessage)anUpdateMessage);
        }
        else if (anUpdateMessage is CurrentDriverUIUpdateMessage)
        {
            HandleCurrentDriverUIUpdateMessage((CurrentDriverUIUpdateMessage)anUpdateMessage);
        }
        else if (anUpdateMessage is DriverUIUpdateMessage)
        {
            HandleDriverUIUpdateMessage((DriverUIUpdateMessage)anUpdateMessage);
        }
        else if (anUpdateMessage is DriverOptionsUIUpdateMessage)
        {
            HandleDriverOptionsUIUpdateMessage((DriverOptionsUIUpdateMessage)anUpdateMessage);
        }
        else if (anUpdateMessage is TyreUIUpdateMessage)
        {
            var message = anUpdateMessage as TyreUIUpdateMessage;
            myUICarCarManager.SetTyreManufacturerColour(message.ItemID, message.TyreColour);
        }
        else if (anUpdateMessage is TrackOptionsUIUpdateMessage)
        {
            HandleTrackOptionsUIUpdateMessage((TrackOptionsUIUpdateMessage)anUpdateMessage);
        }
        else if (anUpdateMessage is ManualStrategyParameterUIUpdateMessage)
        {
            HandleManualStrategyParameterUIUpdateMessage((ManualStrategyParameterUIUpdateMessage)anUpdateMessage);
        }
        else if (anUpdateMessage is ChampionshipParametersUIUpdateMessage)
        {
            HandleChampionshipParametersUIUpdateMessage((ChampionshipParametersUIUpdateMessage)anUpdateMessage);
        }
        else if (anUpdateMessage is PitCommitBlendUIUpdateMessage)
        {
            HandlePitCommitBlendUIUpdateMessage((PitCommitBlendUIUpdateMessage)anUpdateMessage);
        }
        else if (anUpdateMessage is KilowattUIUpdateMessage kwMessage)
        {
            HandleKilowattUIUpdateMessage(kwMessage);
        }
        else if (anUpdateMessage is CustomGhostsUIUpdateMessage customGhostsMessage)
        {
            // The new definitions replace the old ones, then ghost cars are created or cleared and
            // the map repaints.
            _customGhosts = customGhostsMessage.CustomGhosts;
            UpdateCustomGhostVisibility();
        }
        else if (anUpdateMessage is BulkGpsUIUpdateMessage bulkGpsMessage)
        {
            // A bulk message is expanded into single GPS messages, and each goes through the same
            // handler in turn.
            foreach(var gpsMessage in BulkGpsMessageHelper.ExpandBulkGpsMessage(bulkGpsMessage))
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
    /// Hook for derived maps, called after custom ghost cars change and before the repaint.
    /// </summary>
    protected virtual void OnCustomGhostsUpdated()
    {
    }

    /// <summary>
    /// Both flags are true, so the update framework paints this control and calls it on the UI
    /// thread.
    /// </summary>
    public bool RequiresPaint
    {
        get { return true; }
    }

    public bool RunsInUIThread
    {
        get { return true; }
    }

    public List<IUIUpdateMessage> GetInitializationMessages(Guid aTargetControlID)
    {
        return null;
    }

    public bool CanBeSavedInLayout
    {
        get { return true; }
    }

    /// <summary>
    /// Gets the Ribbon bar to be displayed when this <see cref="IWorksheetControl"/> is the 
    /// active <see cref="IWorksheetControl"/>.
    /// </summary>
    /// <returns>The ribbon bars that are displayed when the <see cref="IWorksheetControl"/> is active.</returns>
    public virtual RibbonBar[] GetRibbonBar()
    {
        // Only the designer-built "Map Appearance" ribbon bar is returned.
        return [this.RibbonBar2];
    }

    public IProjectObject GetWorksheetProjectControl()
    {
        return null;
    }

    public bool IsAddedToProject
    {
        get { return false; }
        set
        {
            if (IsAddedToProject == value) return;
        }
    }

    /// <summary>
    /// Hides the base Name so that a rename raises WorksheetNameChanged. Setting the same name
    /// raises nothing.
    /// </summary>
    public new string Name
    {
        get
        {
            return base.Name;
        }
        set
        {
            if (value != base.Name)
            {
                base.Name = value;
                this.WorksheetNameChanged?.Invoke(this, value);
            }
        }
    }

    public string WorksheetName
    {
        get
        {
            return Name;
        }
        set
        {
            // Ordinal comparison, so a change of case alone still counts as a rename.
            if (string.Equals(WorksheetName, value, StringComparison.Ordinal))
            {
                return;
            }

            Name = value;
        }
    }

    public event RequestCloseWorksheetEventHandler RequestCloseWorksheet;

    public event WorksheetNameChangedEventHandler WorksheetNameChanged;
    public event AddNewWorksheetEventHandler AddNewWorksheet;

    private FilterObject myFilterObject = new();
    public FilterObject FilterObject => myFilterObject;

    public void RefreshFilter(object sender, FilterChangedEventArgs e)
    {
        RefreshFilter();
    }

    /// <summary>
    /// A car is visible if its category or its ID is listed in the filter. It is also visible if it
    /// is a class leader and either all leaders or leaders of its class are requested. With all
    /// lists empty and no leader option, every car is hidden.
    /// </summary>
    public void RefreshFilter()
    {
        foreach (var car in myListOfCars)
        {
            if (myFilterObject.ListOfCategories.Contains(car.CategoryID) || myFilterObject.ListOfCars.Contains(car.CarID) || (myFilterObject.ShowClassLeaders && car.IsClassLeader) || (car.IsClassLeader && myFilterObject.ClassesToShowLeader.Contains(car.CategoryID)))
            {
                car.IsVisible = true;
            }
            else
            {
                car.IsVisible = false;
            }
        }
    }
    /// <summary>
    /// Applies each known child element by name and ignores the rest. bool.Parse and Enum.Parse
    /// throw on malformed text, which stops the load part way.
    /// </summary>
    public virtual void LoadFromXML(System.Xml.XmlElement parentXMLElement)
    {
        for (int i = 0; i <= parentXMLElement.ChildNodes.Count - 1; i++)
        {
            switch (parentXMLElement.ChildNodes[i].Name)
            {
                case nameof(BlackBackground):
                    BlackBackground = bool.Parse(parentXMLElement.ChildNodes[i].InnerText);
                    break;
                // Goes through the property setter, so the pit list is marked dirty, but the combo
                // is synced only at the end.
                case nameof(ColourMode):
                    ColourMode = (eTrackMapColorMode)Enum.Parse(typeof(eTrackMapColorMode), parentXMLElement.ChildNodes[i].InnerText);
                    break;
                case nameof(IsClockwise):
                    IsClockwise = bool.Parse(parentXMLElement.ChildNodes[i].InnerText);
                    break;
                case nameof(PitListVisible):
                    PitListVisible = bool.Parse(parentXMLElement.ChildNodes[i].InnerText);
                    break;
                case nameof(PitCommitListVisible):
                    PitCommitListVisible = bool.Parse(parentXMLElement.ChildNodes[i].InnerText);
                    break;
                case nameof(RadarLine):
                    RadarLine = bool.Parse(parentXMLElement.ChildNodes[i].InnerText);
                    break;
                case nameof(UseComputerTimeToDrawTrackMap):
                    UseComputerTimeToDrawTrackMap = bool.Parse(parentXMLElement.ChildNodes[i].InnerText);
                    break;
                case nameof(ShowCustomGhosts):
                    ShowCustomGhosts = bool.Parse(parentXMLElement.ChildNodes[i].InnerText);
                    break;
            }
        }
        // The filter reads its own settings from the same parent element, then the combo is
        // brought in line with the loaded mode.
        myFilterObject.LoadXML(parentXMLElement);
        SelectComboBoxIndex();
    }

    /// <summary>
    /// Element names come from nameof, matching the switch in LoadFromXML. Renaming a property
    /// therefore renames its element, and older layouts no longer set that option.
    /// </summary>
    public virtual void SaveToXML(System.Xml.XmlElement parentXMLElement)
    {
        XMLHelperFunctions.WriteToXML(parentXMLElement.OwnerDocument, nameof(BlackBackground), this.BlackBackground.ToString(), parentXMLElement);
        XMLHelperFunctions.WriteToXML(parentXMLElement.OwnerDocument, nameof(ColourMode), this.ColourMode.ToString(), parentXMLElement);
        XMLHelperFunctions.WriteToXML(parentXMLElement.OwnerDocument, nameof(IsClockwise), this.IsClockwise.ToString(), parentXMLElement);
        XMLHelperFunctions.WriteToXML(parentXMLElement.OwnerDocument, nameof(PitListVisible), this.PitListVisible.ToString(), parentXMLElement);
        XMLHelperFunctions.WriteToXML(parentXMLElement.OwnerDocument, nameof(PitCommitListVisible), this.PitCommitListVisible.ToString(), parentXMLElement);
        XMLHelperFunctions.WriteToXML(parentXMLElement.OwnerDocument, nameof(RadarLine), this.RadarLine.ToString(), parentXMLElement);
        XMLHelperFunctions.WriteToXML(parentXMLElement.OwnerDocument, nameof(UseComputerTimeToDrawTrackMap), this.UseComputerTimeToDrawTrackMap.ToString(), parentXMLElement);
        XMLHelperFunctions.WriteToXML(parentXMLElement.OwnerDocument, nameof(ShowCustomGhosts), this.ShowCustomGhosts.ToString(), parentXMLElement);
        myFilterObject.SaveXML(parentXMLElement);
    }


    public DatabaseRequest[] GetDatabaseRequests()
    {
        return null;
    }

    /// <summary>
    /// Power modes take priority over the colour mode: mode 250 gives orange, and the
    /// user-configured Formula E power mode gives blue.
    /// </summary>
    protected virtual Color GetCarColour(BaseTrackMapCar car)
    {
        if (car.CurrentPowerMode == 250)
        {
            return Color.Orange;
        }

        if (car.CurrentPowerMode == WinFormsControlsUserOptions.FormulaEPowerMode)
        {
            return Color.Blue;
        }

        var result = Color.Empty;
        var driver = car.Drivers.FirstOrDefault(x => x.DriverID == car.CurrentDriverID);
        // The driver is the current driver looked up by ID, and may be null. Modes without a
        // driver colour fall back to a background contrast colour.
        switch (this.ColourMode)
        {
            case eTrackMapColorMode.Car:
                result = car.CarColor;
                break;
            case eTrackMapColorMode.Category:
                // An unset category colour, returned as Color.Empty, falls back to the car's own
                // colour.
                result = myUICarCarManager.GetCategoryColour(car.CategoryID);
                if (result == Color.Empty) result = car.CarColor;
                break;
            case eTrackMapColorMode.Tyre:
                result = myUICarCarManager.GetTyreManufacturerColour(car.TyreManufacturerID);
                if (result == Color.Empty) result = this.BlackBackground ? Color.White : Color.Black;
                break;
            case eTrackMapColorMode.Driver:
                result = driver?.Colour ?? (this.BlackBackground ? Color.White : Color.Black);
                break;
            case eTrackMapColorMode.DriverCategorisation:
                if (driver == null)
                {
                    result = this.BlackBackground ? Color.White : Color.Black;
                }
                else
                {
                    // Case-insensitive match, so "Gold" and "GOLD" both give gold. A null or
                    // unknown categorisation gives the contrast colour.
                    switch (driver.DriverCategorisation?.ToLower() ?? "")
                    {
                        case "platinum":
                            result = Color.FromArgb(229, 228, 226);
                            break;
                        case "gold":
                            result = Color.Gold;
                            break;
                        case "silver":
                            result = Color.Silver;
                            break;
                        case "bronze":
                            result = Color.FromArgb(205, 127, 50);
                            break;
                        default:
                            result = this.BlackBackground ? Color.White : Color.Black;
                            break;
                    }
                }

                break;
            default:
                result = car.CarColor;
                break;
        }
        return result;
    }

    /// <summary>
    /// A PitOut status gives a yellow border before leadership is checked. Leaders get the contrast
    /// colour. Empty means no special border.
    /// </summary>
    protected virtual Color GetBorderColour(BaseTrackMapCar car)
    {
        if (car.CarStatus == eCarStatus.PitOut)
        {
            // box box
            return Color.Yellow;
        }

        if (car.IsOverallLeader || car.IsClassLeader)
        {
            // set the border of the leader
            return this.BlackBackground ? Color.White : Color.Black;
        }

        return Color.Empty;
    }

    /// <summary>
    /// With the commit list shown, cars in pit-in commit or pit-out blend are listed as text and
    /// not drawn on the map. With the list hidden, every car passes.
    /// </summary>
    protected virtual bool IsCarAllowedToBeDrawnDueToPitCommit(BaseTrackMapCar car) => !this.PitCommitListVisible || (this.PitCommitListVisible && !car.IsPitInCommit && !car.IsPitOutBlend);

    /// <summary>
    /// Derived maps can return false to stop fuel and custom ghosts being drawn.
    /// ShouldHighlightLeaders is passed to every Draw call.
    /// </summary>
    protected virtual bool DrawFuelCarsOnMap() => true;
    protected virtual bool ShouldHighlightLeaders() => false;
    #endregion
    #region Private methods
    /// <summary>
    /// Draw order sets stacking: normal cars first, then followed cars and their ghosts, then class
    /// leaders on top when the list is unsorted. The pit list comes last, together with the wave-by
    /// text from the followed cars.
    /// </summary>
    protected void DrawCars(Graphics aGraphics, double aTrackMapScaleValue, double aRefTrackMapScaleValue, bool listIsSorted)
    {
        // With a sorted list, class leaders are drawn here in list order, and DrawClassLeaderCars
        // is skipped below.
        this.DrawNormalCars(aGraphics, aTrackMapScaleValue, listIsSorted);
        string stringForWaveBy = "";

        stringForWaveBy = this.DrawFollowedCars(aGraphics, aRefTrackMapScaleValue, stringForWaveBy);

        //draw the class leader cars second, so they appear ontop of other cars
        if (!listIsSorted)
        {
            // Leaders that are followed are left out here, because DrawFollowedCars already drew
            // them.
            DrawClassLeaderCars(aGraphics, aTrackMapScaleValue);
        }

        if (this.PitListVisible)
        {
            DrawPitList(aGraphics, stringForWaveBy);
        }
    }
    #endregion

    /// <summary>
    /// Rebuilds the three string caches only when the dirty flag is set, then writes the lines
    /// along the bottom edge.
    /// </summary>
    private void DrawPitList(Graphics aGraphics, string stringForWaveBy)
    {
        if (this.myQueueOfCarsInPitsChanged)
        {
            var pitListItems = new List<MultiColouredTextElement>()
            {
                new ("In Pits:",  this.BlackBackground ? Color.White : Color.Black)
            };
            // Walks the queue backwards so that the car that entered most recently is listed
            // first. Queue [A, B] gives "In Pits: B A". Hidden cars are left out.
            for (int i = myQueueOfCarsInPits.Count - 1; i >= 0; i--)
            {
                if (myQueueOfCarsInPits[i].IsVisible)
                {
                    Color carStringColour = GetCarStringColour(myQueueOfCarsInPits[i]);
                    pitListItems.Add(new (myQueueOfCarsInPits[i].CarID, carStringColour));
                }
            }

            // Commit and blend lines are built from all visible cars, not from the pit queue. A
            // car in both states appears only under Pit In Commit.
            if (this.PitCommitListVisible)
            {
                var pitInCommitPitListItems = new List<MultiColouredTextElement>()
                {
                    new ("Pit In Commit:",  this.BlackBackground ? Color.White : Color.Black)
                };
                var pitOutBlendPitListItems = new List<MultiColouredTextElement>()
                {
                    new ("Pit Out Blend:",  this.BlackBackground ? Color.White : Color.Black)
                };
                foreach (BaseTrackMapCar car in this.myListOfCars)
                { 
                    if (!car.IsVisible) continue;
                    if (car.IsPitInCommit)
                    {
                        pitInCommitPitListItems.Add(new (car.CarID, GetCarStringColour(car)));
                    }
                    else if (car.IsPitOutBlend)
                    {
                        pitOutBlendPitListItems.Add(new (car.CarID, GetCarStringColour(car)));
                    }
                }

                myPitInCommitStringCache.UpdateTextElements(pitInCommitPitListItems);
                myPitInCommitStringCache.RecalculationRequired = true;

                myPitOutBlendStringCache.UpdateTextElements(pitOutBlendPitListItems);
                myPitOutBlendStringCache.RecalculationRequired = true;
            }
            else
            {
                // With the commit list hidden, both commit caches get null elements, so nothing is
                // written for them.
                myPitInCommitStringCache.UpdateTextElements(null);
                myPitInCommitStringCache.RecalculationRequired = true;

                myPitOutBlendStringCache.UpdateTextElements(null);
                myPitOutBlendStringCache.RecalculationRequired = true;
            }

            myPitStopListStringCache.UpdateTextElements(pitListItems);
            myPitStopListStringCache.RecalculationRequired = true;

            // Cleared only after all caches are refilled. Changes that don't set the flag, such as
            // a filter edit, are not shown until a later handler sets it.
            myQueueOfCarsInPitsChanged = false;
        }

        using (Font font = new ("Arial", 10.0f, FontStyle.Bold))
        {
            using (Brush aBrush = new SolidBrush(this.BlackBackground ? Color.White : Color.Black))
            {
                int xCoordinate = 4;
                // Rows are 18 pixels high. Alone, the pit list sits at Height - 18. With commit
                // lines, the pit list sits at Height - 36, Pit In Commit at Height - 54 and Pit
                // Out Blend at Height - 18.
                int yCoordinate = this.Height - 18;

                if (this.PitCommitListVisible)
                {
                    yCoordinate = this.Height - 36;
                    StringWritingFunctions.WriteStringToStint(this.Width, myPitInCommitStringCache, 18, aGraphics, xCoordinate, yCoordinate - 18, Color.White, 10f, System.Windows.Forms.HorizontalAlignment.Left, FontStyle.Bold);
                    StringWritingFunctions.WriteStringToStint(this.Width, myPitOutBlendStringCache, 18, aGraphics, xCoordinate, yCoordinate + 18, Color.White, 10f, System.Windows.Forms.HorizontalAlignment.Left, FontStyle.Bold);
                }
                else
                {
                    yCoordinate = this.Height - 18;
                }

                StringWritingFunctions.WriteStringToStint(this.Width, myPitStopListStringCache, 18, aGraphics, xCoordinate, yCoordinate, Color.White, 10f, System.Windows.Forms.HorizontalAlignment.Left, FontStyle.Bold);
                StringFormat format = new();
                format.Alignment = StringAlignment.Near;
                format.LineAlignment = StringAlignment.Near;

                // A text of length 0 or 1 is not drawn. The text goes one row above the pit list.
                if (stringForWaveBy.Length > 1)
                {
                    aGraphics.DrawString(stringForWaveBy, font, aBrush, new PointF(xCoordinate, yCoordinate - 18), format);
                }
            }
        }
    }

    /// <summary>
    /// Draws visible followed cars and, for primary cars, their ghosts first, so that the car lies
    /// on top of them. It also adds each primary car's wave-by status to the string passed in and
    /// returns the result.
    /// </summary>
    protected virtual string DrawFollowedCars(Graphics aGraphics, double aRefTrackMapScaleValue, string stringForWaveBy)
    {
        foreach (BaseTrackMapCar uiCar in myListOfCars)
        {
            // When following is off, nothing is drawn here. DrawNormalCars and DrawClassLeaderCars
            // then draw those cars instead, so every car is drawn once.
            if (!uiCar.IsVisible || !this.myFollowCarsEnabled) continue;
            {
                if (!this.myListOfCarsToFollow.Contains(uiCar.CarID) && !this.myListOfSecondaryCarsToFollow.Contains(uiCar.CarID))
                {
                    continue;
                }

                // Cars in the pits or held back by the commit rule are skipped, and so are their
                // ghosts and wave-by text.
                if (uiCar.IsInPits || this.IsCarAllowedToBeDrawnDueToPitCommit(uiCar) == false)
                {
                    continue;
                }
                bool isPrimaryCar = this.myListOfCarsToFollow.Contains(uiCar.CarID);

                Color aCarColour;
                // Followed cars always use their own colour, whatever ColourMode is set.
                aCarColour = uiCar.CarColor;

                if (isPrimaryCar && this.DrawFuelCarsOnMap())
                {
                    #region Draw Fuel Only Ghost cars

                    // Fuel-only ghosts are drawn when a positive fixed loss is set or refuel
                    // compensation is on. -1 counts as unset.
                    if (myTimeLostEnabled)
                    {
                        if (this.myTimeLostForFuelOnly > 0.0 || this._refuelCompensatedPitTimesEnabled)
                        {
                            foreach (BaseTrackMapCar ghostCar in myListOfDefaultGhostCars)
                            {
                                // Stripping "-F" matches only fuel-only ghosts. "7-F" becomes "7",
                                // while "7-F&T" becomes "7&T", which no car ID of "7" matches.
                                if (ghostCar.CarID.Replace("-F", "") == uiCar.CarID)
                                {
                                    ghostCar.Draw(aGraphics, aCarColour, GetBorderColour(uiCar), myUICarCarManager.GetCategoryColour(uiCar.CategoryID), this.BlackBackground, false, true, aRefTrackMapScaleValue, this.ShouldHighlightLeaders());
                                }
                            }
                        }
                    }
                    
                    #endregion

                    #region Draw Fuel And Tyres Only Ghost cars

                    // Fuel-and-tyre ghosts also need either a positive fixed loss, or compensation
                    // together with a positive tyre and driver change time.
                    if (myTimeLostEnabled)
                    {
                        if (this.myTimeLostForFuelAndTyres > 0.0 || (_refuelCompensatedPitTimesEnabled && _timeForTyreAndDriverChange > 0))
                        {
                            foreach (BaseTrackMapCar ghostCar in myListOfDefaultGhostCars)
                            {
                                if (ghostCar.CarID.Replace("-F&T", "") == uiCar.CarID)
                                {
                                    ghostCar.Draw(aGraphics, aCarColour, GetBorderColour(uiCar), myUICarCarManager.GetCategoryColour(uiCar.CategoryID), this.BlackBackground, false, true, aRefTrackMapScaleValue, this.ShouldHighlightLeaders());
                                }
                            }
                        }
                    }
                    
                    #endregion

                    #region Draw Custom Ghost cars

                    // Every definition is checked, but only those with a ghost car object are
                    // drawn. CheckAllCustomGhosts creates those objects only for enabled
                    // definitions.
                    foreach (var customGhost in _customGhosts)
                    {
                        if (ShowCustomGhosts)
                        {
                            if (GetGhostCar(uiCar.CarID + "-" + customGhost.DisplayName, true) is BaseTrackMapCar ghostCar)
                            {
                                ghostCar.Draw(aGraphics, aCarColour, GetBorderColour(uiCar), myUICarCarManager.GetCategoryColour(uiCar.CategoryID), this.BlackBackground, false, true, aRefTrackMapScaleValue, this.ShouldHighlightLeaders());
                            }
                        }
                    }

                    #endregion
                }

                // A positive crossing order adds "ID: NO Wave By" or "ID: Wave By ALLOWED", plus
                // any cars to pit in braces. For example, car 7 with "12,15" gives "7: NO Wave By;
                // {12,15} | ".
                if (isPrimaryCar && uiCar.SafetyCarCrossingOrder > 0)
                {
                    string safetyCarWaveByStatusString = null;
                    if (uiCar.SafetyCarWaveByAllowed == false)
                    {
                        safetyCarWaveByStatusString = "NO Wave By";
                    }
                    else
                    {
                        safetyCarWaveByStatusString = "Wave By ALLOWED";
                    }

                    if (uiCar.CarsToPitForWaveBy.Length > 0)
                    {
                        stringForWaveBy += uiCar.CarID + ": " + safetyCarWaveByStatusString + "; {" + uiCar.CarsToPitForWaveBy + "} | ";
                    }
                    else
                    {
                        stringForWaveBy += uiCar.CarID + ": " + safetyCarWaveByStatusString + " | ";
                    }
                } else if (isPrimaryCar && uiCar.SafetyCarWaveByAllowed == true)
                {
                    // Without a crossing order, an allowed wave-by is reported as likely.
                    stringForWaveBy += uiCar.CarID + ": Wave By LIKELY |";
                }

                // Followed cars use the reference scale, not the map scale, and pass different
                // Draw flags from the ghosts and normal cars.
                uiCar.Draw(aGraphics, aCarColour, GetBorderColour(uiCar), this.myUICarCarManager.GetCategoryColour(uiCar.CategoryID), this.BlackBackground, true, false, aRefTrackMapScaleValue, this.ShouldHighlightLeaders());
            }
        }

        return stringForWaveBy;
    }

    /// <summary>
    /// Draws the class leader cars (apart from the cars that are being followed).
    /// </summary>
    /// <param name="aGraphics"></param>
    /// <param name="aTrackMapScaleValue"></param>
    protected virtual void DrawClassLeaderCars(Graphics aGraphics, double aTrackMapScaleValue)
    {
        // Draws visible class leaders that are not being followed, with the same pit and commit
        // rules as normal cars.
        foreach (BaseTrackMapCar uiCar in this.myListOfCars)
        {
            if (!uiCar.IsVisible || uiCar.IsClassLeader == false) continue;
            if (this.myFollowCarsEnabled == false ||
                (this.myListOfCarsToFollow.Contains(uiCar.CarID) == false && this.myListOfSecondaryCarsToFollow.Contains(uiCar.CarID) == false))
            {
                if (uiCar.IsInPits || this.IsCarAllowedToBeDrawnDueToPitCommit(uiCar) == false)
                {
                    continue;
                }
                Color aCarColour = this.GetCarColour(uiCar);

                Color carBorderColour = this.GetBorderColour(uiCar);
                uiCar.Draw(aGraphics,
                    aCarColour, carBorderColour,
                    this.myUICarCarManager.GetCategoryColour(uiCar.CategoryID),
                    this.BlackBackground, false, false, aTrackMapScaleValue, this.ShouldHighlightLeaders());
            }
        }
    }

    /// <summary>
    /// Drawsthe cars that are not class leaders.
    /// </summary>
    /// <param name="aGraphics"></param>
    /// <param name="aTrackMapScaleValue"></param>
    protected virtual void DrawNormalCars(Graphics aGraphics, double aTrackMapScaleValue, bool listIsSorted)
    {
        // Draws the visible cars that are not followed. Class leaders are left out unless the list
        // is sorted, and cars in the pits or held back by the commit rule are skipped.
        foreach (BaseTrackMapCar uiCar in this.myListOfCars)
        {
            if (!uiCar.IsVisible || (uiCar.IsClassLeader && !listIsSorted)) continue;
            if (this.myFollowCarsEnabled == false ||
                (this.myListOfCarsToFollow.Contains(uiCar.CarID) == false && this.myListOfSecondaryCarsToFollow.Contains(uiCar.CarID) == false))
            {
                if (uiCar.IsInPits || this.IsCarAllowedToBeDrawnDueToPitCommit(uiCar) == false)
                {
                    continue;
                }

                Color aCarColour = this.GetCarColour(uiCar);
                Color carBorderColour = this.GetBorderColour(uiCar);

                uiCar.Draw(aGraphics,
                    aCarColour,
                    carBorderColour,
                    this.myUICarCarManager.GetCategoryColour(uiCar.CategoryID),
                    this.BlackBackground, false, false, aTrackMapScaleValue, this.ShouldHighlightLeaders());
            }
        }
    }

    /// <summary>
    /// Text colour for pit list entries. Driver-based modes fall through to the per-car colour. An
    /// unset category or tyre colour comes back as Color.Empty.
    /// </summary>
    private Color GetCarStringColour(BaseUICar car)
    {
        var aColour1 = Color.White;
        switch (this.ColourMode)
        {
            case eTrackMapColorMode.Car:
            default:
                aColour1 = myUICarCarManager.GetColourForCar(car.CarID);
                break;
            case eTrackMapColorMode.Category:
                aColour1 = myUICarCarManager.GetCategoryColour(car.CategoryID);
                break;
            case eTrackMapColorMode.Tyre:
                aColour1 = myUICarCarManager.GetTyreManufacturerColour(car.TyreManufacturerID);
                break;
        }
        return aColour1;
    }

    public bool RenameAllowed => true;

    public bool UseBulkInitialization => false;

    public bool ReinitializationFlag { get; set; }

    public virtual Icon WorksheetIcon => null;


    /// <summary>
    /// Removes four of the checkbox bindings and always allows the worksheet to close.
    /// </summary>
    public virtual bool CloseWorksheet()
    {
        this.chb_BlackBackground.DataBindings.Clear();
        this.chb_Clockwise.DataBindings.Clear();
        this.chb_UseSectorLengthFromActiveTrackMap.DataBindings.Clear();
        this.chb_UseComputerTime.DataBindings.Clear();

        return true;
    }

    public HHRibbonBar[] GetRibbonBars()
    {
        return null;
    }

    public Control WorksheetControl => this;

    /// <summary>
    /// This control broadcasts no messages and requests no database data; both methods return null.
    /// </summary>
    public List<IUIUpdateMessage> BroadcastUIUpdateMessages()
    {
        return null;
    }

    public List<IUIDbMessage> GetDatabaseMessages()
    {
        return null;
    }
}
