/*
 * Watches a session for cars that appear stuck or off track, and shows their ids in a large status
 * label that flashes red. ReceiveUIUpdateMessage routes car, status, pit, sector, loop crossing,
 * GPS, bulk and reset messages to a CarOffTrackCar record per car id, which GetCar creates on
 * first sight. PaintControl takes the session time from each session status message and lists the
 * cars whose estimated exit time plus the tolerance has passed, or whose GPS alarm is set.
 * Tolerance, speed threshold, GPS use, out-lap handling and loop aliases are bound to ribbon items
 * and round-trip through XML. The black list sits in a static array behind a static event, so
 * every instance of this control shares it.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using System.Xml;
using DevComponents.DotNetBar;
using DevComponents.DotNetBar.Layout;
using BeldeVel.Core.NETStandard.Helpers;
using BeldeVel.Core.WinForms.Controls;
using BeldeVel.Core.WinForms.Helpers;
using BeldeVel.ProjectFramework.Definitions;
using BrivoVik.Core.Definitions.Enums;
using BrivoVik.Core.Definitions.Helpers;
using BrivoVik.Core.Definitions.UIUpdate.Database;
using BrivoVik.Core.Definitions.UIUpdate.Implementations;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using BrivoVik.Desktop.Definitions;
using BrivoVik.Desktop.Definitions.Worksheet;
using BrivoVik.WinFormsControls.AdvancedCarStopwatch;
using BrivoVik.WinFormsControls.Workbook;
using System.ComponentModel;
using PropertyChanged;
using BrivoVik.Core;
using BrivoVik.Core.Definitions.Communication.Implementation.Messages;

namespace BrivoVik.WinFormsControls.CarOffTrack
{
    public class CarOffTrackDisplayControl :
        UserControl,
        IWorksheetControlInternal,
        IWorksheetControl,
        IUIUpdateControl,
        INotifyPropertyChanged
    {
        /// <summary>
        /// One record per car id; GetCar adds to it, and only a reset message empties it.
        /// </summary>
        private List<CarOffTrackCar> _cars = new List<CarOffTrackCar>();
        /// <summary>
        /// Static, so every instance of this control reads and writes the same list: the trimmed,
        /// comma-split entries taken from the BlackList setter.
        /// </summary>
        private static string[] _blackList = new string[] { };
        // keeps the messages that need to be submitted to the messaging framework
        private readonly object _lockObject = new object();
        /// <summary>
        /// Guarded by _lockObject; BroadcastUIUpdateMessages copies and empties it in one locked
        /// step.
        /// </summary>
        private readonly List<IUIUpdateMessage> _messagesToSubmit = new List<IUIUpdateMessage>();
        /// <summary>
        /// How late past its estimated exit time a car may be before PaintControl lists it. It is
        /// compared in the same units as the session time, and the ribbon labels it in seconds.
        /// </summary>
        private double _tolerance = 5;
        private readonly Color _fullBackgroundColor = Color.LightGray;
        public bool DuplicateAllowed => false;
        /// <summary>
        /// The last track status taken from a session status message in PaintControl.
        /// </summary>
        private eTrackStatus _currentTrackStatus;
        /// <summary>
        /// True while the last PaintControl pass found at least one car to list; it selects the red
        /// background when the flash flag is set.
        /// </summary>
        private bool _carStuck = false;
        private bool _useGPS = false;
        private bool _disableOnOutLap = false;
        /// <summary>
        /// Loop definitions edited through the loop-times dialog and saved to XML; _loopAliasLookup
        /// is rebuilt from them.
        /// </summary>
        private List<LoopTimes> _loops = new List<LoopTimes>();
        /// <summary>
        /// Maps a loop name to its display name and is handed to each car's sector and loop
        /// handlers.
        /// </summary>
        private readonly Dictionary<string, string> _loopAliasLookup = new Dictionary<string, string>();
        Color color;
        /// <summary>
        /// Updated from every session status message and reset to zero by a reset message.
        /// </summary>
        private double sessionTime = 0;
        /// <summary>
        /// The car ids last written to the status label. It is null until the first PaintControl,
        /// and CompareCarList checks against it so the label text changes only when the set of
        /// listed cars changes.
        /// </summary>
        private List<string> _lastStuckCarsSent;
        /// <summary>
        /// Speed threshold in km/h, per the ribbon label. Each new car gets it from GetCar, and
        /// existing cars get it whenever it changes.
        /// </summary>
        private double _speedThreshold = 40.0;

        public event PropertyChangedEventHandler PropertyChanged;

        public CarOffTrackDisplayControl()
        {
            InitializeComponent();
            Dock = DockStyle.Fill;
            // Set after InitializeComponent, which assigns a different Name, so this value wins
            // and becomes the initial WorksheetName.
            Name = "Car Off Track Display";

            // Tolerance and the two checkboxes push each change at once. The black list and speed
            // threshold push only on validation, so text that is half typed is not converted while
            // it is entered.
            tb_Tolerance.DataBindings.Add("Text", this, nameof(Tolerance), true, DataSourceUpdateMode.OnPropertyChanged);
            tb_blackList.DataBindings.Add("Text", this, nameof(BlackList), true, DataSourceUpdateMode.OnValidation);
            tb_ThresholdSpeed.DataBindings.Add("Text", this, nameof(SpeedThreshold), true, DataSourceUpdateMode.OnValidation);
            chb_UseGPS.DataBindings.Add("CheckedBindable", this, nameof(UseGPS), true, DataSourceUpdateMode.OnPropertyChanged);
            chb_DisableOnOutLap.DataBindings.Add("CheckedBindable", this, nameof(DisableOnOutLap), true, DataSourceUpdateMode.OnPropertyChanged);

            RibbonBar2.Visible = true;

            //Make it transparent
            SetStyle(ControlStyles.SupportsTransparentBackColor, true);
            // Double buffering with user paint lets the full-size background switch colour on each
            // flash as one drawn frame.
            SetStyle(ControlStyles.OptimizedDoubleBuffer, true);
            SetStyle(ControlStyles.UserPaint, true);

            // handle the odd black-list stuff :-/.
            BlackListChanged += OnBlackListChanged;
        }

        /// <summary>
        /// This is a bit of a wobbly handler in that in this piece of code
        /// we only know that the blacklist is changing - but not who changed it.
        /// Because of that we cannot be sure that we need to raise the
        /// property changed event for the user to update his screens. In turn
        /// that means that the user might not know that the blacklist
        /// got updated.
        /// </summary>
        /// <param name="sender">Useless</param>
        /// <param name="e">Useless</param>
        private void OnBlackListChanged(object sender, EventArgs e)
        {
            if (!ReferenceEquals(sender, this))
            {
                // we only bother to do this if we don't know that we're doing the update
                PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(BlackList)));
            }
        }

        public double SpeedThreshold
        {
            get
            {
                return _speedThreshold;
            }
            set
            {
                // Only a real change reaches the cars, so rebinding the same value does no work.
                if (_speedThreshold != value)
                {
                    _speedThreshold = value;
                    // Must run before PropertyChanged so listeners see cars already using the new
                    // threshold.
                    UpdateAllCarsSpeedThreshold();
                    OnPropertyChanged(new PropertyChangedEventArgs(nameof(SpeedThreshold)));
                }
            }
        }

        private void UpdateAllCarsSpeedThreshold()
        {
            foreach (var car in _cars)
            {
                car.UpdateDistanceTolerance(_speedThreshold);
            }
        }

        #region IWorkSheetControl implementation
        public event RequestCloseWorksheetEventHandler RequestCloseWorksheet;
        public event WorksheetNameChangedEventHandler WorksheetNameChanged;
        public event AddNewWorksheetEventHandler AddNewWorksheet;

        /// <summary>
        /// The control has no project object, in line with IsAddedToProject always being false.
        /// </summary>
        public IProjectObject GetWorksheetProjectControl()
        {
            return null;
        }

        public bool IsAddedToProject
        {
            get
            {
                // we don't need to do anything here - and should
                // never be inside a project
                return false;
            }
            set
            {
                // The getter is always false, so setting false returns at once and setting true
                // only raises PropertyChanged.
                if (IsAddedToProject == value)
                {
                    return;
                }
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(IsAddedToProject)));
            }
        }

        /// <summary>
        /// Colours the panel and label behind the status text; the label's text colour is chosen
        /// from the background by GetTextColor.
        /// </summary>
        public void SetBackgroundColor(Color aColor)
        {
            TableLayoutPanel1.BackColor = aColor;
            lbl_Status.BackColor = aColor;
            lbl_Status.ForeColor = ColorFunctionsWinForms.GetTextColor(aColor);
        }

        public string WorksheetName
        {
            get
            {
                return Name;
            }
            set
            {
                // WorksheetNameChanged fires only on a real rename, but PropertyChanged is raised
                // on every set.
                if (value != Name)
                {
                    // set to the new name
                    Name = value;
                    // inform the rest of the world that the name of the worksheet
                    // has changed
                    WorksheetNameChanged?.Invoke(this, value);
                }
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(WorksheetName)));
            }
        }

        public RibbonBar[] GetRibbonBar()
        {
            // return the ribbon bar - if we have one!
            return new[] { RibbonBar2 };
        }

        public bool CanBeSavedInLayout => true;

        /// <summary>
        /// Numbers are written with the invariant culture, so LoadFromXML parses them back the same
        /// way under any locale. Booleans use bool.ToString, which bool.Parse accepts. Loops are
        /// written under a child element named AdvancedCarStopwatchLoops.
        /// </summary>
        public void SaveToXML(XmlElement element)
        {
            XMLHelperFunctions.WriteToXML("Tolerance", Tolerance.ToStringInvariant(), element);
            XMLHelperFunctions.WriteToXML("UseGPS", UseGPS.ToString(), element);
            XMLHelperFunctions.WriteToXML("DisableOnOutLap", DisableOnOutLap.ToString(), element);
            XMLHelperFunctions.WriteToXML("SpeedThreshold", SpeedThreshold.ToStringInvariant(), element);
            var e2 = element.OwnerDocument.CreateElement("AdvancedCarStopwatchLoops");
            XMLHelperFunctions.SaveISaveableList(_loops.Cast<ISaveableToXML>().ToList(), e2, "Loops");
            element.AppendChild(e2);
        }

        /// <summary>
        /// Each known child element goes through its property setter, so bindings and existing cars
        /// pick up the loaded values; unknown names are skipped. A malformed number or boolean
        /// throws from Parse.
        /// </summary>
        public void LoadFromXML(XmlElement element)
        {
            foreach (XmlElement e in element.ChildNodes)
            {
                switch (e.Name)
                {
                    case "Tolerance":
                        Tolerance = double.Parse(e.InnerText, System.Globalization.CultureInfo.InvariantCulture);
                        break;
                    case "UseGPS":
                        UseGPS = bool.Parse(e.InnerText);
                        break;
                    case "DisableOnOutLap":
                        DisableOnOutLap = bool.Parse(e.InnerText);
                        break;
                    case "SpeedThreshold":
                        SpeedThreshold = double.Parse(e.InnerText, System.Globalization.CultureInfo.InvariantCulture);
                        break;
                    case "AdvancedCarStopwatchLoops":
                        // The loaded loops replace the current ones, and the alias lookup is
                        // rebuilt from them.
                        var list = new List<LoopTimes>();
                        XMLHelperFunctions.LoadISaveableList(list, e, "Loops");
                        _loops.Clear();
                        foreach (var l in list)
                        {
                            _loops.Add(l);
                        }
                        UpdateLoopDictionary();
                        break;
                    default:
                        // we ignore elements we don't know
                        break;
                }
            }
        }
        #endregion

        #region required properties
        public double Tolerance
        {
            get { return _tolerance; }
            set
            {
                // An unchanged value returns without raising PropertyChanged.
                if (_tolerance == value)
                {
                    return;
                }
                _tolerance = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(Tolerance)));
            }
        }

        public bool UseGPS
        {
            get { return _useGPS; }
            set
            {
                if (_useGPS == value)
                {
                    return;
                }
                _useGPS = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(UseGPS)));
            }
        }

        public bool DisableOnOutLap
        {
            get { return _disableOnOutLap; }
            set
            {
                if (_disableOnOutLap == value)
                {
                    return;
                }
                _disableOnOutLap = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(DisableOnOutLap)));
            }
        }

        // using a static is wrong!    
        static event EventHandler BlackListChanged;

        /// <summary>
        /// The list of cars that should be ignored
        /// </summary>
        /// <remarks>
        /// This one relies on the shared static bit on which list it applies to - why is that?
        /// Fundamentally that is because we don't know about the cars elsewhere in the processing
        /// and a list here doesn't work... Let's just consider this a shared resource that isn't
        /// going to be implemented properly anymore :(.
        /// </remarks>
        public string BlackList
        {
            // The getter joins without spaces while the setter trims each entry, so typing "A1,
            // B2" stores A1 and B2 and reads back as "A1,B2". An empty value splits into one empty
            // entry, which joins back to an empty string, so setting it empty a second time
            // changes nothing.
            get { return string.Join(",", _blackList); }
            set
            {
                // the trick is that there's no way to tell who is the tool
                // that is changing the black list - hence we need to
                // raise the blacklist changed event as well as property 
                // changed ourselves
                if (value != string.Join(",", _blackList))
                {
                    // first we convert the value into the static string
                    _blackList = value.Split(',').Select(c => c.Trim()).ToArray();
                    // next we instigate the the event to fire to everyone
                    // else - we need to do this first
                    BlackListChanged?.Invoke(this, EventArgs.Empty);
                }
                // Raised on every set, including when the value is unchanged, so this instance's
                // bindings refresh either way.
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(BlackList)));
            }
        }
        #endregion

        /// <summary>
        /// Fixed for the life of the instance, from myID.
        /// </summary>
        public Guid ControlID { get { return myID; } }
        public DatabaseRequest[] GetDatabaseRequests()
        {
            return null;
        }

        // compares if two sets of cars are the same - need to use when the transition between flags occur
        private bool CompareCarList(List<string> newList)
        {
            // Treats the lists as sets of equal size. It returns false if nothing has been sent
            // yet or the counts differ; otherwise it is true only when every new id is in the last
            // sent list. For example, last [A,B] and new [B,A] give true, so the label is left as
            // it is.
            if (_lastStuckCarsSent == null || _lastStuckCarsSent.Count != (newList.Count))
            {
                return false;
            }

            if (newList.Count >= _lastStuckCarsSent.Count)
            {
                foreach (string entry in newList)
                {
                    if (!_lastStuckCarsSent.Contains(entry))
                    {
                        return false;
                    }
                }
            }
            else
            {
                foreach (string entry in _lastStuckCarsSent)
                {
                    if (!newList.Contains(entry))
                    {
                        return false;
                    }
                }
            }
            return true;
        }

        public void ReceiveUIUpdateMessage(IUIUpdateMessage anUpdateMessage)
        {
            // Each recognised message type is handled and then returns. GetCar creates a record
            // for any unseen id, so status, pit, sector and loop messages also register cars.
            var cum = anUpdateMessage as CarUIUpdateMessage;
            if (cum != null)
            {
                HandleCarUpdateMessage(cum);
                return;
            }
            var csUIUpdateMessage = anUpdateMessage as CarStatusUIUpdateMessage;
            if (csUIUpdateMessage != null)
            {
                GetCar(csUIUpdateMessage.ItemID).CarStatus = csUIUpdateMessage.CarStatus;
                return;
            }
            var sectorCompleteMessage = anUpdateMessage as SectorUIUpdateMessage;

            if (sectorCompleteMessage != null)
            {
                HandleSectorUpdateMessage(sectorCompleteMessage);
                return;
            }
            if (anUpdateMessage is LoopCrossingUIUpdateMessage loopUpdateMessage)
            {
                HandleLoopUpdateMessage(loopUpdateMessage);
                return;
            }
            if (anUpdateMessage is PitstopUIUpdateMessage pitMessage)
            {
                // Only pit-in sets the car to Pit, which PaintControl then leaves out of the list.
                if (pitMessage.MessageType != PitstopUIUpdateMessage.PitStopMessageType.PitIn)
                {
                    return;
                }
                GetCar(pitMessage.ItemID).CarStatus = eCarStatus.Pit;
                return;
            }
            if (anUpdateMessage is ResetUIUpdateMessage)
            {
                // Clearing BlackList here also raises the static event, so every other instance
                // reports the emptied list too.
                sessionTime = 0;
                BlackList = string.Empty;
                _cars.Clear();
                return;
            }
            if (anUpdateMessage is BulkRefreshDataUIUpdateMessage bulkMessage)
            {
                // Only the car messages inside a bulk refresh are used; all other contents are
                // skipped.
                foreach (var m in bulkMessage.ListOfUIUpdateMessages)
                {
                    if (m is CarUIUpdateMessage message)
                    {
                        HandleCarUpdateMessage(message);
                    }
                }
            }
            else if (anUpdateMessage is BulkGpsUIUpdateMessage bulkGpsUIUpdateMessage)
            {
                // The bulk message is expanded into single GPS messages, and each passes the same
                // filter as a lone GPS message.
                var individualMessages = BulkGpsMessageHelper.ExpandBulkGpsMessage(bulkGpsUIUpdateMessage);

                foreach (var message in individualMessages)
                {
                    HandleGPSMessage(message);
                }
            }
            else
            {
                if (anUpdateMessage is GpsUIUpdateMessage gpsMessage)
                {
                    HandleGPSMessage(gpsMessage);
                }
            }
        }

        private void HandleGPSMessage(GpsUIUpdateMessage gpsMessage)
        {
            if (gpsMessage.IsSafetyCar ||
                !gpsMessage.Validity.HasFlag(eGpsPointValidity.ValidPointFromGPS))
            {
                // Ignore safety car laps and any invalid GPS points passed to us.
                return;
            }
            GetCar(gpsMessage.ItemID).HandleGPSMessage(gpsMessage);
        }

        private void HandleCarUpdateMessage(CarUIUpdateMessage aMessage)
        {
            // Only makes sure a record exists for the car.
            var car = GetCar(aMessage.ItemID);
        }

        private void HandleSectorUpdateMessage(SectorUIUpdateMessage sectorMessage)
        {
            // The alias lookup lets the car match sector names against the configured loops.
            GetCar(sectorMessage.ItemID).HandleSectorMessage(sectorMessage, _loopAliasLookup);
        }

        private void HandleLoopUpdateMessage(LoopCrossingUIUpdateMessage loopMessage)
        {
            GetCar(loopMessage.ItemID).HandleLoopUpdateMessage(loopMessage, _loopAliasLookup);
        }

        private CarOffTrackCar GetCar(string carId)
        {
            // Linear search by id. The first message for an unknown id creates the record with the
            // current speed threshold.
            var car = _cars.FirstOrDefault(x => x.CarId == carId);
            if (car == null)
            {
                car = new CarOffTrackCar(carId, _speedThreshold);
                _cars.Add(car);
            }
            return car;
        }

        private void HandleEditLoopTimes(object sender, EventArgs e)
        {
            // The dialog works on copies of the loops, so cancelling leaves _loops untouched. On
            // OK, rows with no loop name are dropped before the lookup is rebuilt.
            var dlg = new AdvancedCarStopwatchEditLoopTimesForm(_loops.Select(x => new LoopTimes(x.LoopName, x.LoopAlias, x.Keep)).ToList(), true);
            if (dlg.ShowDialog() == DialogResult.OK)
            {
                _loops = dlg.LoopTimes.Where(x => !string.IsNullOrEmpty(x.LoopName)).ToList(); ;
                UpdateLoopDictionary();
            }
        }

        private void UpdateLoopDictionary()
        {
            // With an empty loop list this returns before clearing, so the previous lookup stays
            // in place.
            if (_loops.Count == 0)
            {
                return;
            }
            _loopAliasLookup.Clear();
            foreach (var lt in _loops)
            {
                if (!string.IsNullOrEmpty(lt.LoopName))
                {
                    // If a loop name appears twice, the later entry's display name wins.
                    _loopAliasLookup[lt.LoopName] = lt.DisplayName;
                }
            }
        }

        /// <summary>
        /// Lists the cars that are overdue at their next loop by more than the tolerance (or, with
        /// UseGPS, whose GPS fixes raised the alarm), leaving out black-listed cars, cars in the
        /// pit and, with DisableOnOutLap, cars on an out lap. While any car is listed the status
        /// flashes red.
        /// </summary>
        public void PaintControl(SessionStatusUIUpdateMessage aSessionUIUpdateMessage, bool aFlashFlag)
        {
            sessionTime = aSessionUIUpdateMessage.SessionTime;
            _currentTrackStatus = aSessionUIUpdateMessage.TrackStatus;

            // With tolerance 5, a car whose EstimatedExitTime is 120 is listed once sessionTime
            // passes 125. EstimatedExitTime of double.MaxValue means there is no estimate, so the
            // time test is skipped and only the GPS alarm, when UseGPS is on, can list the car.
            List<string> stuckCars = _cars.Where(car => !_blackList.Contains(car.CarId)
                    && car.CarStatus != eCarStatus.Pit
                    && !(_disableOnOutLap && car.CarStatus == eCarStatus.OutLap)
                    && ((car.EstimatedExitTime != double.MaxValue && sessionTime > car.EstimatedExitTime + _tolerance) || (_useGPS && car.GPSAlarm)))
                .Select(car => car.CarId)
                .ToList();
            _carStuck = stuckCars.Count > 0;

            // The label text is rewritten only when the set of listed cars changes, so a reordered
            // list leaves it alone.
            if (!CompareCarList(stuckCars))
            {
                _lastStuckCarsSent = stuckCars;
                lbl_Status.Text = string.Join(", ", stuckCars);
            }

            // When aFlashFlag is false the background falls back to grey, so a caller that toggles
            // it makes the status flash while any car is listed.
            color = _carStuck && aFlashFlag ? Color.Red : _fullBackgroundColor;
            SetBackgroundColor(color);
        }

        public bool RequiresPaint => true;

        /// <summary>
        /// PaintControl writes to WinForms controls, which must be done on the UI thread.
        /// </summary>
        public bool RunsInUIThread => true;

        /// <summary>
        /// The control needs no initial messages; its state builds up from live updates.
        /// </summary>
        public List<IUIUpdateMessage> GetInitializationMessages(Guid aTargetControlID)
        {
            return null;
        }
        public bool CloseWorksheet()
        {
            return true;
        }

        public Desktop.Definitions.PlugInFramework.HHRibbonBar[] GetRibbonBars()
        {
            return null;
        }

        public bool RenameAllowed => true;

        public bool UseBulkInitialization => true;

        private bool reinitializationFlag = false;

        /// <summary>
        /// Only stored and reported through PropertyChanged; nothing else in this control reads it.
        /// </summary>
        public bool ReinitializationFlag
        {
            get
            {
                return reinitializationFlag;
            }
            set
            {
                if (reinitializationFlag != value)
                {
                    reinitializationFlag = value;
                    OnPropertyChanged(new PropertyChangedEventArgs(nameof(ReinitializationFlag)));
                }
            }
        }

        private void btn_ClearAnnouncementClick(object sender, EventArgs e)
        {

        }

        public Icon WorksheetIcon => null;

        public Control WorksheetControl { get { return this; } }

        /// <summary>
        /// The queued messages are copied to the caller and the queue is emptied inside one lock on
        /// _lockObject.
        /// </summary>
        public List<IUIUpdateMessage> BroadcastUIUpdateMessages()
        {
            List<IUIUpdateMessage> updates = new List<IUIUpdateMessage>();
            lock (_lockObject)
            {
                updates.AddRange(_messagesToSubmit);
                _messagesToSubmit.Clear();
            }
            return updates;
        }

        public List<IUIDbMessage> GetDatabaseMessages()
        {
            return null;
        }

        protected void OnPropertyChanged(PropertyChangedEventArgs eventArgs)
        {
            PropertyChanged?.Invoke(this, eventArgs);
        }

        private int _paintCounter = 1;
        private bool flash = true;
        /// <summary>
        /// A new id per instance, exposed as ControlID.
        /// </summary>
        private Guid myID = Guid.NewGuid();

        /// <summary>
        /// The handler is removed from the static event first: a static event keeps each subscribed
        /// control reachable, so a disposed control left on it would stay in memory and keep
        /// reacting to black-list changes.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            BlackListChanged -= OnBlackListChanged;
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Component Designer generated code

        /// <summary>
        /// Builds the options ribbon, with tolerance, black list and speed threshold text boxes,
        /// the two checkboxes, and the loop button wired to HandleEditLoopTimes. It also builds a
        /// one-cell table that fills the control and holds the status label, which starts as "OK".
        /// </summary>
        private void InitializeComponent()
        {
            components = new System.ComponentModel.Container();
            RibbonBar2 = new RibbonBar();
            ItemContainer1 = new ItemContainer();
            ItemContainer2 = new ItemContainer();
            LabelItem1 = new LabelItem();
            tb_Tolerance = new TextBoxItem();
            ItemContainer3 = new ItemContainer();
            labelItem2 = new LabelItem();
            tb_blackList = new TextBoxItem();
            LayoutGroup1 = new LayoutGroup();
            LayoutSpacerItem1 = new LayoutSpacerItem();
            lbl_Status = new LabelWithAutoSizeText(components);
            TableLayoutPanel1 = new TableLayoutPanel();
            itemContainer4 = new ItemContainer();
            chb_UseGPS = new CheckBoxItem();
            chb_DisableOnOutLap = new CheckBoxItem();
            labelItem3 = new LabelItem();
            tb_ThresholdSpeed = new TextBoxItem();
            itemContainer6 = new ItemContainer();
            btn_EditLoopTimes = new ButtonItem();
            TableLayoutPanel1.SuspendLayout();
            SuspendLayout();
            // 
            // RibbonBar2
            // 
            RibbonBar2.AutoOverflowEnabled = true;
            RibbonBar2.BackgroundMouseOverStyle.CornerType = eCornerType.Square;
            RibbonBar2.BackgroundStyle.CornerType = eCornerType.Square;
            RibbonBar2.ContainerControlProcessDialogKey = true;
            RibbonBar2.DragDropSupport = true;
            RibbonBar2.Items.AddRange(new BaseItem[] { ItemContainer1, btn_EditLoopTimes });
            RibbonBar2.LicenseKey = "LICENSE-KEY-PLACEHOLDER";
            RibbonBar2.Location = new Point(156, 264);
            RibbonBar2.Name = "RibbonBar2";
            RibbonBar2.Size = new Size(544, 98);
            RibbonBar2.Style = eDotNetBarStyle.StyleManagerControlled;
            RibbonBar2.TabIndex = 5;
            RibbonBar2.Text = "Stopwatch Options";
            RibbonBar2.TitleStyle.CornerType = eCornerType.Square;
            RibbonBar2.TitleStyleMouseOver.CornerType = eCornerType.Square;
            // 
            // ItemContainer1
            // 
            ItemContainer1.BackgroundStyle.CornerType = eCornerType.Square;
            ItemContainer1.ItemSpacing = 6;
            ItemContainer1.LayoutOrientation = eOrientation.Vertical;
            ItemContainer1.Name = "ItemContainer1";
            ItemContainer1.SubItems.AddRange(new BaseItem[] { ItemContainer2, ItemContainer3, itemContainer6, itemContainer4 });
            ItemContainer1.TitleStyle.CornerType = eCornerType.Square;
            // 
            // ItemContainer2
            // 
            ItemContainer2.BackgroundStyle.CornerType = eCornerType.Square;
            ItemContainer2.Name = "ItemContainer2";
            ItemContainer2.SubItems.AddRange(new BaseItem[] { LabelItem1, tb_Tolerance });
            ItemContainer2.TitleStyle.CornerType = eCornerType.Square;
            // 
            // LabelItem1
            // 
            LabelItem1.Name = "LabelItem1";
            LabelItem1.Text = "Tolerance [s]:";
            LabelItem1.Width = 150;
            // 
            // tb_Tolerance
            // 
            tb_Tolerance.GlobalItem = false;
            tb_Tolerance.Name = "tb_Tolerance";
            tb_Tolerance.Text = "TextBoxItem1";
            tb_Tolerance.TextAlign = HorizontalAlignment.Center;
            tb_Tolerance.WatermarkColor = SystemColors.GrayText;
            // 
            // ItemContainer3
            // 
            ItemContainer3.BackgroundStyle.CornerType = eCornerType.Square;
            ItemContainer3.Name = "ItemContainer3";
            ItemContainer3.SubItems.AddRange(new BaseItem[] { labelItem2, tb_blackList });
            ItemContainer3.TitleStyle.CornerType = eCornerType.Square;
            // 
            // labelItem2
            // 
            labelItem2.Name = "labelItem2";
            labelItem2.Text = "Blacklisted Cars";
            labelItem2.Width = 150;
            // 
            // tb_blackList
            // 
            tb_blackList.GlobalItem = true;
            tb_blackList.Name = "tb_blackList";
            tb_blackList.Text = "TextBoxItem1";
            tb_blackList.TextAlign = HorizontalAlignment.Center;
            tb_blackList.WatermarkColor = SystemColors.GrayText;
            // 
            // itemContainer6
            // 
            itemContainer6.BackgroundStyle.CornerType = eCornerType.Square;
            itemContainer6.Name = "itemContainer6";
            itemContainer6.SubItems.AddRange(new BaseItem[] { labelItem3, tb_ThresholdSpeed });
            // 
            // labelItem3
            // 
            labelItem3.Name = "labelItem3";
            labelItem3.Text = "Threshold Speed [km/h]";
            labelItem3.Width = 150;
            // 
            // tb_ThresholdSpeed
            // 
            tb_ThresholdSpeed.GlobalItem = false;
            tb_ThresholdSpeed.Name = "tb_ThresholdSpeed";
            tb_ThresholdSpeed.Text = "TextBoxItem1";
            tb_ThresholdSpeed.TextAlign = HorizontalAlignment.Center;
            tb_ThresholdSpeed.WatermarkColor = SystemColors.GrayText;
            // 
            // itemContainer4
            // 
            itemContainer4.BackgroundStyle.CornerType = eCornerType.Square;
            itemContainer4.Name = "itemContainer4";
            itemContainer4.SubItems.AddRange(new BaseItem[] { chb_UseGPS, chb_DisableOnOutLap });
            itemContainer4.TitleStyle.CornerType = eCornerType.Square;
            // 
            // chb_UseGPS
            // 
            chb_UseGPS.GlobalItem = false;
            chb_UseGPS.Name = "chb_UseGPS";
            chb_UseGPS.Text = "Use GPS";
            // 
            // chb_DisableOnOutLap
            // 
            chb_DisableOnOutLap.GlobalItem = false;
            chb_DisableOnOutLap.Name = "chb_DisableOnOutLap";
            chb_DisableOnOutLap.Text = "Disable on Out Lap";
            // 
            // btn_EditLoopTimes
            // 
            btn_EditLoopTimes.ButtonStyle = eButtonStyle.ImageAndText;
            btn_EditLoopTimes.Image = Properties.Resources.Strategy_48;
            btn_EditLoopTimes.ImagePosition = eImagePosition.Top;
            btn_EditLoopTimes.Name = "btn_EditLoopTimes";
            btn_EditLoopTimes.Text = "Edit Sector and Loops";
            btn_EditLoopTimes.Click += HandleEditLoopTimes;
            // 
            // LayoutGroup1
            // 
            LayoutGroup1.Height = 100;
            LayoutGroup1.MinSize = new Size(120, 32);
            LayoutGroup1.Name = "LayoutGroup1";
            LayoutGroup1.TextPosition = eLayoutPosition.Top;
            LayoutGroup1.Width = 200;
            // 
            // LayoutSpacerItem1
            // 
            LayoutSpacerItem1.Height = 32;
            LayoutSpacerItem1.Name = "LayoutSpacerItem1";
            LayoutSpacerItem1.Width = 32;
            // 
            // lbl_Status
            // 
            lbl_Status.AutoSize = true;
            lbl_Status.BackColor = Color.Transparent;
            lbl_Status.Dock = DockStyle.Fill;
            lbl_Status.Font = new Font("Microsoft Sans Serif", 300.5603F);
            lbl_Status.Location = new Point(0, 0);
            lbl_Status.Margin = new System.Windows.Forms.Padding(0);
            lbl_Status.Name = "lbl_Status";
            lbl_Status.ReferenceText = "";
            lbl_Status.Size = new Size(1244, 777);
            lbl_Status.TabIndex = 0;
            lbl_Status.Text = "OK";
            lbl_Status.TextAlign = ContentAlignment.MiddleCenter;
            // 
            // TableLayoutPanel1
            // 
            TableLayoutPanel1.ColumnCount = 1;
            TableLayoutPanel1.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100F));
            TableLayoutPanel1.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 20F));
            TableLayoutPanel1.Controls.Add(lbl_Status, 0, 0);
            TableLayoutPanel1.Dock = DockStyle.Fill;
            TableLayoutPanel1.Location = new Point(0, 0);
            TableLayoutPanel1.Name = "TableLayoutPanel1";
            TableLayoutPanel1.RowCount = 1;
            TableLayoutPanel1.RowStyles.Add(new RowStyle(SizeType.Percent, 100F));
            TableLayoutPanel1.RowStyles.Add(new RowStyle(SizeType.Absolute, 777F));
            TableLayoutPanel1.Size = new Size(1244, 777);
            TableLayoutPanel1.TabIndex = 6;
            // 
            // CarOffTrackDisplayControl
            // 
            AutoScaleDimensions = new SizeF(6F, 13F);
            AutoScaleMode = AutoScaleMode.Font;
            Controls.Add(RibbonBar2);
            Controls.Add(TableLayoutPanel1);
            Name = "CarStuckDisplayControl";
            Size = new Size(1244, 777);
            TableLayoutPanel1.ResumeLayout(false);
            TableLayoutPanel1.PerformLayout();
            ResumeLayout(false);
        }

        #endregion

        /// <summary>
        /// Owns designer components such as lbl_Status, and is disposed together with the control
        /// in Dispose.
        /// </summary>
        private IContainer components;
        private RibbonBar RibbonBar2;
        private ItemContainer ItemContainer1;
        private ItemContainer ItemContainer2;
        private ItemContainer ItemContainer3;
        private LabelItem LabelItem1;
        private TextBoxItem tb_Tolerance;
        private LayoutGroup LayoutGroup1;
        private LayoutSpacerItem LayoutSpacerItem1;
        private TableLayoutPanel TableLayoutPanel1;
        private LabelWithAutoSizeText lbl_Status;
        private LabelItem labelItem2;
        private TextBoxItem tb_blackList;
        private ItemContainer itemContainer4;
        private CheckBoxItem chb_UseGPS;
        private CheckBoxItem chb_DisableOnOutLap;
        private LabelItem labelItem3;
        private TextBoxItem tb_ThresholdSpeed;
        private ItemContainer itemContainer6;
        private ButtonItem btn_EditLoopTimes;
    }
}
