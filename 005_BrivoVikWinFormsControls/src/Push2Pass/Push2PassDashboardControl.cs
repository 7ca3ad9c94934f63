/*
 * Shows a grid of square Push2Pass car tiles that fills the control, driven by UI update messages
 * from the host. Incoming messages update one shared car list through a car manager and an
 * on-track order manager; the handlers mark which sort modes are stale and set a refresh flag
 * instead of redrawing. A five-second timer redraws only when that flag is set, while sort-mode
 * changes, resizes and filter changes redraw at once. A redraw sorts the list if the current mode
 * is stale, drops tiles for filtered-out cars and lays out the rest at the largest square size
 * that fits. Sort mode, background colour and filter are saved to and loaded from XML.
 */
using DevComponents.DotNetBar;
using DevComponents.Editors;
using BeldeVel.Core.NETStandard.Extensions;
using BeldeVel.Core.NETStandard.Helpers;
using BeldeVel.ProjectFramework.Definitions;
using BrivoVik.Core.Definitions.UIUpdate.Database;
using BrivoVik.Core.Definitions.UIUpdate.Implementations;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using BrivoVik.Desktop.Definitions.PlugInFramework;
using BrivoVik.Desktop.Definitions.Worksheet;
using BrivoVik.WinFormsControls.ElementConfiguration;
using BrivoVik.WinFormsControls.Filtering;
using BrivoVik.WinFormsControls.LiveCrossingOrder;
using BrivoVik.WinFormsControls.Workbook;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.DataAnnotations;
using System.Drawing;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Windows.Forms;
using System.Xml;
using Timer = System.Windows.Forms.Timer;

namespace BrivoVik.WinFormsControls.Push2Pass
{
    /// <summary>
    /// Acts as a worksheet, a UI update target and a filterable control, and raises PropertyChanged
    /// so the ribbon combo box and checkbox stay bound to its properties.
    /// </summary>
    public class Push2PassDashboardControl : UserControl, IUIUpdateControl, IWorksheetControlInternal, IWorksheetControl, IFilterableControl, INotifyPropertyChanged
    {
        /// <summary>
        /// Keeps _cars in step with car messages, building each new model from the message's ID,
        /// colour, category and tyre fields.
        /// </summary>
        private UICarManager<Push2PassCarModel> _carManager;
        private HHBindingList<Push2PassCarModel> _cars;
        /// <summary>
        /// Shares the _cars list and supplies the comparison used for track-position sorting.
        /// </summary>
        private OnTrackOrderManager<Push2PassCarModel> _onTrackOrderManager;
        private FilterObject _filterObject;
        private eP2PDashboardSortMode _p2PDashboardSortMode;
        private bool _blackBackground;
        /// <summary>
        /// Coalesces redraws: handlers only set RefreshFlag, and each tick redraws at most once, so
        /// a burst of messages costs one layout every five seconds.
        /// </summary>
        private Timer _refreshTimer;
        private bool RefreshFlag;
        private bool _reinitializationFlag;
        private bool _isAddedToProject;

        /// <summary>
        /// One stale flag per sort mode, all filled in the constructor so that RefreshUi can index
        /// any mode. Handlers mark modes stale even when they are not selected, so switching to one
        /// later still re-sorts.
        /// </summary>
        private readonly Dictionary<eP2PDashboardSortMode, bool> _isSortRequiredRecord = new Dictionary<eP2PDashboardSortMode, bool>();
        private readonly Guid _id = Guid.NewGuid();
        /// <summary>
        /// Tiles currently on screen, matched to cars by CarID; each one is also a child control.
        /// </summary>
        private List<Push2PassCarView> _views = new List<Push2PassCarView>();
        
        public Push2PassDashboardControl()
        {
            InitializeComponent();

            Name = "P2P Dashboard";
            
            InitializeFiltering();

            Dock = DockStyle.Fill;
            
            this.Resize += Push2PassDashboardControl_Resize;
            
            this.SetStyle(ControlStyles.OptimizedDoubleBuffer, true);
            this.SetStyle(ControlStyles.AllPaintingInWmPaint, true);
            
            
            // The stale-flag table must be filled before the bindings below, because a bound value
            // can set P2PDashboardSortMode, whose setter runs RefreshUi and reads this table.
            foreach (eP2PDashboardSortMode x in Enum.GetValues(typeof(eP2PDashboardSortMode)).Cast<eP2PDashboardSortMode>())
            {
                _isSortRequiredRecord.Add(x, false);
            }
            
            _cars = new HHBindingList<Push2PassCarModel>();
            // _cars and the managers must also exist before the bindings, since a redraw sorts and
            // filters _cars.
            _carManager =
                new UICarManager<Push2PassCarModel>(Color.Black, _cars, x => new Push2PassCarModel(x.ItemID, x.CarColor, x.CategoryString, x.TyreManufacturer));

            _onTrackOrderManager = new OnTrackOrderManager<Push2PassCarModel>(_cars);

            // Each combo entry is a tuple of the enum's DisplayAttribute name (shown) and the enum
            // value (bound), so SelectedValue maps straight onto P2PDashboardSortMode.
            cmb_SortMode.DisplayMember = "Item1";
            cmb_SortMode.ComboBoxEx.ValueMember = "Item2";

            cmb_SortMode.ComboBoxEx.DataSource = Enum.GetValues(typeof(eP2PDashboardSortMode)).Cast<Enum>().Select(x => new Tuple<string, Enum>(x.GetAttribute<DisplayAttribute>().Name, x)).ToList();
            
            // OnPropertyChanged pushes a user's pick into the property at once; the property's
            // PropertyChanged event carries code-side changes back to the combo.
            cmb_SortMode.ComboBoxEx.DataBindings.Add("SelectedValue", this, "P2PDashboardSortMode", false, DataSourceUpdateMode.OnPropertyChanged);

            chb_BlackBackground.DataBindings.Add("CheckedBindable", this, "BlackBackground", false, DataSourceUpdateMode.OnPropertyChanged);

            _refreshTimer = new Timer();
            _refreshTimer.Interval = 5000;
            _refreshTimer.Tick += _refreshTimer_Tick;

            _refreshTimer.Start();
            
            // Sets the field directly, so the start-up default neither raises PropertyChanged nor
            // sets the refresh flag; the colour still has to be applied by hand.
            _blackBackground = WinFormsControlsUserOptions.DefaultScoreboardBlackBackground;
            SetBackgroundColour();
        }

        private void InitializeFiltering()
        {
            _filterObject = new FilterObject();
            _filterObject.FilterChanged += UpdateFilter;
        }

        /// <summary>
        /// A new mode is marked stale before ForceRefresh, so the redraw sorts by it at once
        /// instead of waiting for the timer. Setting the current mode again does nothing.
        /// </summary>
        public eP2PDashboardSortMode P2PDashboardSortMode
        {
            get => _p2PDashboardSortMode;
            set
            {
                if (_p2PDashboardSortMode == value)
                    return;
                
                _p2PDashboardSortMode = value;
                _isSortRequiredRecord[_p2PDashboardSortMode] = true;
                
                ForceRefresh();
                
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Changing this recolours the control at once, but the tiles only take the new value on
        /// the next timer redraw or paint pass.
        /// </summary>
        public bool BlackBackground
        {
            get => _blackBackground;
            set
            {
                if (_blackBackground == value)
                    return;

                _blackBackground = value;
                SetBackgroundColour();
                
                SetRefreshFlag();
                
                OnPropertyChanged();
            }
        }

        #region IUIUpdateControl Members

        public bool RunsInUIThread { get { return true; } }

        public Guid ControlID { get { return _id; } }

        public bool UseBulkInitialization { get { return true; } }
        public bool RequiresPaint { get { return true; } }

        public bool ReinitializationFlag
        {
            get { return _reinitializationFlag; }
            set
            {
                if (_reinitializationFlag == value)
                    return;

                _reinitializationFlag = value;
                OnPropertyChanged();
            }
        }

        #endregion

        #region IWorksheetControl Members

        /// <summary>
        /// The rename event fires only on a real change, while PropertyChanged is raised on every
        /// set, even with the same name.
        /// </summary>
        public string WorksheetName
        {
            get => Name;
            set
            {
                if (value != Name)
                {
                    Name = value;
                    WorksheetNameChanged?.Invoke(this, value);
                }
                OnPropertyChanged();
            }
        }

        public bool RenameAllowed { get { return true; } }
        public bool CanBeSavedInLayout { get { return true; } }

        /// <summary>
        /// Gets/set whether this worksheet has been added to the project tree by user or was created by PiTimingDashboard automatically
        /// </summary>
        public bool IsAddedToProject
        {
            get { return _isAddedToProject; }
            set
            {
                if (_isAddedToProject == value)
                    return;

                _isAddedToProject = value;
                OnPropertyChanged();
            }
        }

        public Icon WorksheetIcon { get { return null; } }
        public Control WorksheetControl { get { return this; } }
        public FilterObject FilterObject => _filterObject;

        public event RequestCloseWorksheetEventHandler RequestCloseWorksheet;
        public event WorksheetNameChangedEventHandler WorksheetNameChanged;
        public event AddNewWorksheetEventHandler AddNewWorksheet;
        public event PropertyChangedEventHandler PropertyChanged;

        #endregion

        #region IWorksheetControlInternal Members

        /// <summary>
        /// The dashboard neither sends messages nor asks for data, so these queries all return
        /// null.
        /// </summary>
        public List<IUIUpdateMessage> BroadcastUIUpdateMessages()
        {
            return null;
        }

        /// <summary>
        /// Stops the timer so no redraw runs after the worksheet closes; closing is never refused.
        /// </summary>
        public bool CloseWorksheet()
        {
            _refreshTimer.Stop();
            return true;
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

        public RibbonBar[] GetRibbonBar()
        {
            return new[] {RibbonBar2};
        }

        public HHRibbonBar[] GetRibbonBars()
        {
            return null;
        }

        public IProjectObject GetWorksheetProjectControl()
        {
            return null;
        }

        /// <summary>
        /// Each host paint pass hands every tile the flash state and the background choice;
        /// Push2Pass values updated on a car model reach the screen this way, not through the
        /// refresh flag.
        /// </summary>
        public void PaintControl(SessionStatusUIUpdateMessage aSessionUIUpdateMessage, Boolean aFlashFlag)
        {
            foreach (Push2PassCarView x in _views)
            {
                x.Update(aFlashFlag, _blackBackground);
            }
        }

        /// <summary>
        /// For a bulk message every inner message is handled with refresh blocked, then the flag is
        /// set once, so a full resync costs one redraw. Single messages may set the flag
        /// themselves.
        /// </summary>
        public void ReceiveUIUpdateMessage(IUIUpdateMessage anUpdateMessage)
        {
            if (anUpdateMessage is BulkRefreshDataUIUpdateMessage bulkMsg)
            {
                foreach (IUIUpdateMessage message in bulkMsg.ListOfUIUpdateMessages)
                {
                    ProcessMessage(message, true);
                }

                SetRefreshFlag();
            }
            else
            {
                ProcessMessage(anUpdateMessage, false);
            }
        }

        #endregion
        

        /// <summary>
        /// Each child node is parsed on its own, so a malformed value only skips that node.
        /// "ShowLeaderAtTop" is read as a sort-mode name like "P2PDashboardSortMode", and setting
        /// that property redraws at once.
        /// </summary>
        public void LoadFromXML(XmlElement parentXMLElement)
        {
            foreach (XmlNode node in parentXMLElement.ChildNodes)
            {
                try
                {
                    switch (node.Name)
                    {
                        case "FilterObject":
                            _filterObject.LoadXML(node);
                            break;
                        case "BlackBackground":
                            BlackBackground = Boolean.Parse(node.InnerText);
                            break;
                        case "P2PDashboardSortMode":
                        case "ShowLeaderAtTop":
                            P2PDashboardSortMode = (eP2PDashboardSortMode)Enum.Parse(typeof(eP2PDashboardSortMode), node.InnerText);
                            break;
                    }
                }
                catch (Exception)
                {
                    continue;
                }
            }
            // Needed when the loaded colour equals the current one, since the property setter then
            // returns without recolouring.
            SetBackgroundColour();
        }

        /// <summary>
        /// Writes the same three node names that LoadFromXML reads.
        /// </summary>
        public void SaveToXML(XmlElement parentXMLElement)
        {
            XMLHelperFunctions.WriteToXML(parentXMLElement.OwnerDocument, "P2PDashboardSortMode", P2PDashboardSortMode.ToString(), parentXMLElement);
            XMLHelperFunctions.WriteToXML(parentXMLElement.OwnerDocument, "BlackBackground", BlackBackground.ToString(), parentXMLElement);
            var tmpElement = parentXMLElement.OwnerDocument.CreateElement("FilterObject");
            _filterObject.SaveXML(tmpElement);
            parentXMLElement.AppendChild(tmpElement);
        }
        
        /// <summary>
        /// Messages of any other type are ignored.
        /// </summary>
        private void ProcessMessage(IUIUpdateMessage message, bool blockRefresh)
        {
            if (message is CarUIUpdateMessage carMsg)
            {
                HandleCarUIUpdateMessage(carMsg, blockRefresh);
            }
            else if (message is PushToPassUIUpdateMessage ballMsg)
            {
                HandlePushToPassUIUpdateMessage(ballMsg, blockRefresh);
            }
            else if (message is SectorUIUpdateMessage sectorMsg)
            {
                HandleSectorUIUpdateMessage(sectorMsg, blockRefresh);
            }
            else if (message is PositionUIUpdateMessage posMsg)
            {
                HandlePositionUIUpdateMessage(posMsg, blockRefresh);
            }
            else if (message is ResetUIUpdateMessage)
            {
                // A reset clears the car manager's state and drops every tile; Controls.Clear
                // removes all child controls of this control.
                _carManager.HandleResetUIUpdateMessage();
                _views.Clear();
                Controls.Clear();
            }
        }

        private void HandleCarUIUpdateMessage(CarUIUpdateMessage message, bool blockRefresh)
        {
            // Only a newly added car changes the car-number order; updates to known cars leave
            // sorting and refresh alone.
            if (_carManager.HandleCarUIUpdateMessage(message) == eCarMessageResult.ItemAdded)
            {
                _isSortRequiredRecord[eP2PDashboardSortMode.CarNumber] = true;

                if (!blockRefresh)
                    SetRefreshFlag();
            }
        }

        private void HandlePushToPassUIUpdateMessage(PushToPassUIUpdateMessage message, bool blockRefresh)
        {
            // Messages for unknown car IDs are dropped. The model is updated in place and no
            // refresh is requested, as tile order and size do not change.
            Push2PassCarModel car = _carManager.GetCarByID(message.ItemID);

            if (car == null)
                return;
            
            car.HandlePush2PassMessage(message);
        }

        private void HandleSectorUIUpdateMessage(SectorUIUpdateMessage sectorMsg, bool blockRefresh)
        {
            // Checking if sort is current to avoid flood of refreshing/sorting too much
            if (_onTrackOrderManager.HandleSectorUIUpdateMessage(sectorMsg))
                if (P2PDashboardSortMode == eP2PDashboardSortMode.TrackPosition)
                {
                    _isSortRequiredRecord[eP2PDashboardSortMode.TrackPosition] = true;
                    
                    if (!blockRefresh)
                        SetRefreshFlag();
                }
        }

        private void HandlePositionUIUpdateMessage(PositionUIUpdateMessage message, bool blockRefresh)
        {
            // Only overall positions are used; other position types, unknown cars and unchanged
            // positions cause no re-sort or refresh.
            if (message.PosType != PositionUIUpdateMessage.PositionType.Overall)
                return;
            
            Push2PassCarModel car = _carManager.GetCarByID(message.ItemID);
            if (car != null && car.Position != message.Position)
            {
                car.Position = message.Position;
                _isSortRequiredRecord[eP2PDashboardSortMode.Position] = true;

                if (!blockRefresh)
                    SetRefreshFlag();
            }
        }

        private void SortCarList()
        {
            switch (P2PDashboardSortMode)
            {
                case eP2PDashboardSortMode.CarNumber:
                    // Two numeric IDs compare as numbers, so "9" sorts before "10"; if either does
                    // not parse, both compare as strings, so "9" and "10A" give "10A" first.
                    _cars.Sort((x, y) =>
                    {
                        //Trying to sort by int since Comparison has trouble with sorting strings consisting of numb
                        if (int.TryParse(x.CarID, out int xInt) && int.TryParse(y.CarID, out int yInt))
                        {
                            return xInt.CompareTo(yInt);
                        }

                        return string.Compare(x.CarID, y.CarID);
                    });
                    break;
                case eP2PDashboardSortMode.Position:
                    _cars.Sort(x => x.Position);
                    break;
                case eP2PDashboardSortMode.TrackPosition:
                    // After sorting, every car ahead of the car in position 1 is moved to the end
                    // in its existing order, rotating the list so it starts with that car.
                    // Example: A, B, P1, C becomes P1, C, A, B. With no position-1 car, every car
                    // is moved once and the order stays as it was.
                    _cars.Sort(_onTrackOrderManager.CompareCarsForOnTrackOrder);

                    // Creating reverse sort with moving cars around in order to adhere to iRacing
                    foreach (Push2PassCarModel item in _cars.ToList())
                    {
                        if (item.Position == 1)
                        {
                            break;
                        }
                        else
                        {
                            _cars.Remove(item);
                            _cars.Add(item);
                        }
                    }
                    break;
            }
            
            // Only the selected mode is cleared; other modes stay stale until they are selected
            // and sorted.
            _isSortRequiredRecord[P2PDashboardSortMode] = false;
        }

        private void _refreshTimer_Tick(object sender, EventArgs e)
        {
            if (!RefreshFlag)
                return;
            
            // The flag is cleared only after a redraw, so a flag set while the timer is idle still
            // leads to exactly one redraw on the next tick.
            RefreshUi();
            RefreshFlag = false;
        }

        /// <summary>
        /// Redraws now and clears the flag, as any pending changes are drawn by this call.
        /// </summary>
        private void ForceRefresh()
        {
            RefreshUi();
            RefreshFlag = false;
        }

        private void SetRefreshFlag()
        {
            RefreshFlag = true;
        }

        private void RefreshUi()
        {
            if (_isSortRequiredRecord[P2PDashboardSortMode])
            {
                SortCarList();
            }
            
            // Both sequences are lazy, so the filter runs again on each pass: once for Count() and
            // once in the layout loop.
            IEnumerable<Push2PassCarModel> IncludedCars = _cars.Where(x => _filterObject.ShouldCarBeShown(x.CarID, false));
            IEnumerable<Push2PassCarModel> ExcludedCars = _cars.Where(x => _filterObject.ShouldCarBeShown(x.CarID, false) == false);
            
            // Tile side is the largest square that fits the count in the control. Example: 800 by
            // 400 with 8 cars gives 200, so 4 tiles per row.
            var bestSize = (int)Math.Floor(FitSquares(Width, Height, IncludedCars.Count()));
            var maxWidth = (int)Math.Floor((double)Width / bestSize);
            
            var index=0;

            // Remove excluded cars from views
            foreach (Push2PassCarModel item in ExcludedCars)
            {
                // Tiles of filtered-out cars are removed from the list and from Controls; the car
                // models stay in _cars.
                Push2PassCarView matchingView = _views.FirstOrDefault(x => x.Push2PassCarModel.CarID == item.CarID);
                if (matchingView != null)
                {
                    _views.Remove(matchingView);
                    Controls.Remove(matchingView);
                }
            }

            // A tile wider than the control leaves no column to place it in, so layout stops after
            // the removals.
            if (maxWidth <= 0)
                return;
            
            foreach (Push2PassCarModel item in IncludedCars)
            {
                // Tiles fill rows left to right. Each step moves back one pixel so neighbouring
                // borders overlap: with 200-pixel tiles and 4 per row, index 5 lands at (199,
                // 199).
                var xPos = index % maxWidth;
                var yPos = index / maxWidth;

                var xOffset = xPos * -1;
                var yOffset = yPos * -1;

                var ctl = GetViewForCar(item);
                ctl.Size = new Size(bestSize, bestSize);
                ctl.Location = new Point(bestSize * xPos + xOffset, bestSize * yPos + yOffset);

                index++;
            }
        }

        /// <summary>
        /// Reuses the tile whose model has the same CarID, else creates one, records it and adds it
        /// as a child control, so each car gets at most one tile.
        /// </summary>
        private Push2PassCarView GetViewForCar(Push2PassCarModel car)
        {
            foreach (Push2PassCarView x in _views)
            {
                if (x.Push2PassCarModel.CarID == car.CarID)
                {
                    return x;
                }
            }

            var view = new Push2PassCarView(car);

            _views.Add(view);

            Controls.Add(view);
            return view;
        }

        private void Push2PassDashboardControl_Resize(object sender, EventArgs e)
        {
            HandleResize();
        }

        /// <summary>
        /// A size change redraws at once so tiles rescale without waiting for the timer.
        /// </summary>
        private void HandleResize()
        {
            ForceRefresh();
        }
        
        /// <summary>
        /// CallerMemberName fills in the calling property's name, which the data bindings use to
        /// match the event.
        /// </summary>
        protected virtual void OnPropertyChanged([CallerMemberName] string propertyName = null)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }

        public void RefreshFilter()
        {
            ForceRefresh();
        }

        private void UpdateFilter(object sender, FilterChangedEventArgs e)
        {
            ForceRefresh();
        }
        
        /// <summary>
        /// Returns the largest square side at which n squares fit in an x by y area. One pass picks
        /// a column count from the aspect ratio, the other a row count; if the rounded-up count
        /// lacks room, the side is shrunk to fit the other dimension, and the larger result of the
        /// two passes wins. Example: 800 by 400 with n = 8 gives c1 = 4, first = 200, r2 = 2,
        /// second = 200.
        /// </summary>
        private double FitSquares(double x, double y, int n)
        {
            double first, second;

            // "first" arrangement of squares
            {
                // find the number of columns to fit the most squares;
                // this is equal to the square root of the number
                // of squares, where the squares have the same aspect
                // ratio as the picture;
                // we want to round up because if there are not enough
                // squares we have a problem
                var c1 = Math.Ceiling(Math.Sqrt((n * x) / y));

                // check to see if it fits
                if ((Math.Floor((c1 * y) / x) * c1) < n)
                {
                    // adjust column width to fit
                    first = y / Math.Ceiling((c1 * y) / x);
                }
                else
                {
                    first = x / c1;
                }
            }

            // "second" arrangement, the same as the first, but start with rows
            {
                var r2 = Math.Ceiling(Math.Sqrt((n * y) / x));
                if ((Math.Floor((r2 * x) / y) * r2) < n)
                {
                    second = x / Math.Ceiling((x * r2) / y);
                }
                else
                {
                    second = y / r2;
                }
            }
            return Math.Max(first, second);
        }

        private void SetBackgroundColour()
        {
            if (_blackBackground)
            {
                BackColor = Color.Black;
            }
            else
            {
                BackColor = Color.White;
            }
        }

        /// <summary>
        /// Explicit implementation that reads and writes the same Name used by WorksheetName.
        /// </summary>
        string IFilterableControl.Name
        {
            get => base.Name;
            set => base.Name = value;
        }

        #region Designer

        private IContainer components;
        public RibbonBar RibbonBar2;
        public ItemContainer ItemContainer12;
        private ItemContainer itemContainer1;
        public ItemContainer ItemContainer13;
        public LabelItem LabelItem1;
        public ComboBoxItem cmb_SortMode;
        public ComboItem ComboItem1;
        public ComboItem ComboItem2;
        public ComboItem ComboItem3;
        private ItemContainer itemContainer2;
        private CheckBoxItem chb_BlackBackground;

        /// <summary>
        /// Disposes the designer container when disposing, then lets the base control release its
        /// handle and child controls.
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
        /// Designer layout: a ribbon bar holding the black-background checkbox, the sort label with
        /// its combo, and an empty container. It is also returned to the host by GetRibbonBar.
        /// </summary>
        private void InitializeComponent()
        {
            this.RibbonBar2 = new RibbonBar();
            this.ItemContainer12 = new ItemContainer();
            this.itemContainer1 = new ItemContainer();
            this.ItemContainer13 = new ItemContainer();
            this.LabelItem1 = new LabelItem();
            this.cmb_SortMode = new ComboBoxItem();
            this.ComboItem1 = new ComboItem();
            this.ComboItem2 = new ComboItem();
            this.ComboItem3 = new ComboItem();
            this.itemContainer2 = new ItemContainer();
            this.chb_BlackBackground = new CheckBoxItem();
            this.SuspendLayout();
            // 
            // RibbonBar2
            // 
            this.RibbonBar2.AutoOverflowEnabled = true;
            this.RibbonBar2.BackgroundMouseOverStyle.CornerType = eCornerType.Square;
            this.RibbonBar2.BackgroundStyle.CornerType = eCornerType.Square;
            this.RibbonBar2.ContainerControlProcessDialogKey = true;
            this.RibbonBar2.DragDropSupport = true;
            this.RibbonBar2.Items.AddRange(new BaseItem[] { this.ItemContainer12 });
            this.RibbonBar2.ItemSpacing = 3;
            this.RibbonBar2.LicenseKey = "YOUR-DOTNETBAR-LICENSE-KEY";
            this.RibbonBar2.Location = new Point(73, 131);
            this.RibbonBar2.Name = "RibbonBar2";
            this.RibbonBar2.Size = new Size(475, 98);
            this.RibbonBar2.Style = eDotNetBarStyle.StyleManagerControlled;
            this.RibbonBar2.TabIndex = 11;
            this.RibbonBar2.Text = "Options";
            this.RibbonBar2.TitleStyle.CornerType = eCornerType.Square;
            this.RibbonBar2.TitleStyleMouseOver.CornerType = eCornerType.Square;
            // 
            // ItemContainer12
            // 
            this.ItemContainer12.BackgroundStyle.CornerType = eCornerType.Square;
            this.ItemContainer12.ItemSpacing = 4;
            this.ItemContainer12.LayoutOrientation = eOrientation.Vertical;
            this.ItemContainer12.Name = "ItemContainer12";
            this.ItemContainer12.SubItems.AddRange(new BaseItem[] { this.itemContainer1, this.ItemContainer13, this.itemContainer2 });
            this.ItemContainer12.TitleStyle.CornerType = eCornerType.Square;
            this.ItemContainer12.VerticalItemAlignment = eVerticalItemsAlignment.Middle;
            // 
            // itemContainer1
            // 
            this.itemContainer1.BackgroundStyle.CornerType = eCornerType.Square;
            this.itemContainer1.Name = "itemContainer1";
            this.itemContainer1.SubItems.AddRange(new BaseItem[] { this.chb_BlackBackground });
            this.itemContainer1.TitleStyle.CornerType = eCornerType.Square;
            // 
            // ItemContainer13
            // 
            this.ItemContainer13.BackgroundStyle.CornerType = eCornerType.Square;
            this.ItemContainer13.HorizontalItemAlignment = eHorizontalItemsAlignment.Center;
            this.ItemContainer13.Name = "ItemContainer13";
            this.ItemContainer13.SubItems.AddRange(new BaseItem[] { this.LabelItem1, this.cmb_SortMode });
            this.ItemContainer13.TitleStyle.CornerType = eCornerType.Square;
            // 
            // LabelItem1
            // 
            this.LabelItem1.Name = "LabelItem1";
            this.LabelItem1.Stretch = true;
            this.LabelItem1.Text = "Sort Mode:";
            this.LabelItem1.TextAlignment = StringAlignment.Center;
            // 
            // cmb_SortMode
            // 
            this.cmb_SortMode.ComboWidth = 120;
            this.cmb_SortMode.DropDownHeight = 106;
            this.cmb_SortMode.DropDownWidth = 120;
            this.cmb_SortMode.GlobalItem = false;
            this.cmb_SortMode.Items.AddRange(new object[] { this.ComboItem1, this.ComboItem2, this.ComboItem3 });
            this.cmb_SortMode.Name = "cmb_SortMode";
            this.cmb_SortMode.Text = "ComboBoxItem1";
            // 
            // ComboItem1
            // 
            this.ComboItem1.Text = "Category";
            // 
            // ComboItem2
            // 
            this.ComboItem2.Text = "Car";
            // 
            // ComboItem3
            // 
            this.ComboItem3.Text = "Tyre Manufacturer";
            // 
            // itemContainer2
            // 
            this.itemContainer2.BackgroundStyle.CornerType = eCornerType.Square;
            this.itemContainer2.Name = "itemContainer2";
            this.itemContainer2.TitleStyle.CornerType = eCornerType.Square;
            // 
            // chb_BlackBackground
            // 
            this.chb_BlackBackground.GlobalItem = false;
            this.chb_BlackBackground.Name = "chb_BlackBackground";
            this.chb_BlackBackground.Text = "Black Background";
            // 
            // Push2PassDashboardControl
            // 
            this.AutoScaleDimensions = new SizeF(6F, 13F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.BackColor = Color.LightGray;
            this.Controls.Add(this.RibbonBar2);
            this.DoubleBuffered = true;
            this.Margin = new System.Windows.Forms.Padding(0);
            this.Name = "Push2PassDashboardControl";
            this.Size = new Size(793, 360);
            this.ResumeLayout(false);
        }

        #endregion
    }
}
