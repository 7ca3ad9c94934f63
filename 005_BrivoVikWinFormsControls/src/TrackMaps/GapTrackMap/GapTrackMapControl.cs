/*
 * Draws a time-gap map around one reference car: each track is a straight line from MinGap to
 * MaxGap seconds with ticks, and the other cars sit on it at their gap ahead of or behind the
 * reference. ReceiveUIUpdateMessage sends each message to a handler that stores measured gaps, pit
 * status, track status, safety-car deployment or the track contour, then always passes it on to
 * the base class. PaintControl runs with each session status update. It projects the stored gaps
 * forward to the current session time, writes pixel positions into each car's xAhead and xBehind
 * lists (one slot per lap track), raises blue-flag alarms and calls Refresh, which leads to
 * OnPaint. The ribbon items are bound to the properties in the constructor, and SaveToXML and
 * LoadFromXML persist the settings.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq;
using System.Windows.Forms;
using System.Xml;
using DevComponents.DotNetBar;
using BeldeVel.Core.NETStandard.Helpers;
using BeldeVel.Core.WinForms.Helpers;
using BrivoVik.Core;
using BrivoVik.Core.Definitions;
using BrivoVik.Core.Definitions.DataContainers;
using BrivoVik.Core.Definitions.Enums;
using BrivoVik.Core.Definitions.Helpers;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using BrivoVik.WinFormsControls.ElementConfiguration;
using BrivoVik.WinFormsControls.TrackMaps.BaseTrackMap;

namespace BrivoVik.WinFormsControls.TrackMaps.GapTrackMap
{
    public partial class GapTrackMapControl : BaseTrackMapControl, INotifyPropertyChanged
    {
        #region Data Members

        /// <summary>
        /// Only the Offset and NumberOfLapsAheadToShow setters raise this event directly; every
        /// setter, those two included, also calls OnPropertyChanged, which the bindings made in the
        /// constructor rely on.
        /// </summary>
        public event PropertyChangedEventHandler? PropertyChanged;

        // Settings
        private bool _isHorizontal = true;
        /// <summary>
        /// PaintControl overwrites this with its aFlashFlag on every call. OnPaint uses it to
        /// switch deployed safety cars between yellow and a colour that contrasts with the
        /// background, and passes it to HandleAdditionalPainting.
        /// </summary>
        private bool _flashFlag = true;
        /// <summary>
        /// Backing field for ShowPitStopCar; OnPaint checks it before drawing the pit-stop and
        /// custom ghosts, and only on the first track.
        /// </summary>
        private bool _showPitStopCar;

        // Gap messaging
        private int myBlueFlagWarningGapThreshold = 10;
        /// <summary>
        /// Compared with the relative lap-time difference in CalculateGapsToAllOnTrackCars. The
        /// default 0.03 means a blue-flag alarm needs the two average lap times to differ by more
        /// than 3 percent, in the direction that closes the gap.
        /// </summary>
        private double myBlueFlagGapGradientThreshold = 0.03;
        /// <summary>
        /// Each alarm with visual warnings enabled adds 40, and PaintControl takes off one per call
        /// once the gaps are computed. HandleBackgroundColour flashes while the value is positive,
        /// switching every 10 calls. Example: counter/10 gives 4 at 40 (coloured), 3 from 39 to 30
        /// (plain), 2 from 29 to 20 (coloured), and so on down to 0 from 9 to 1 (coloured).
        /// </summary>
        private int myBlueFlagFlashCounter;
        /// <summary>
        /// Backing field for BlueFlagWarningVisualWarningEnabled; it decides whether an alarm adds
        /// to myBlueFlagFlashCounter.
        /// </summary>
        private bool myBlueFlagWarningVisualWarningEnabled;
        /// <summary>
        /// Backing field for BlueFlagWarningAudibleWarningEnabled; it decides whether an alarm
        /// plays _simpleSound.
        /// </summary>
        private bool myBlueFlagWarningAudibleWarningEnabled;
        /// <summary>
        /// Created once in the constructor from an embedded sound resource. Every alarm that passes
        /// the audible check plays it again.
        /// </summary>
        private System.Media.SoundPlayer _simpleSound;
        /// <summary>
        /// Enables alarms for cars behind the reference that are closing in. It starts true, unlike
        /// the cars-ahead setting.
        /// </summary>
        private bool myBlueFlagWarningToCarsBehind = true;
        /// <summary>
        /// When set, HandleBackgroundColour flashes ReferenceCarColor instead of blue.
        /// </summary>
        private bool myUseCarColorAlarm;
        /// <summary>
        /// Enables alarms for slower cars ahead that the reference is catching.
        /// </summary>
        private bool myBlueFlagWarningToCarsAhead;
        /// <summary>
        /// Passed to each car's DrawAheadCar in OnPaint. Safety cars always get false.
        /// </summary>
        private bool myShowTimeToBeCatchedByReference;
        /// <summary>
        /// Passed to DrawAheadCar like the time flag. It also decides whether
        /// CalculateGapsToAllOnTrackCars updates the catch line on lap 0.
        /// </summary>
        private bool myShowLineToBeCatchedByReference;

        // Map Settings

        private string myReferenceCarID = WinFormsControlsUserOptions.DefaultReferenceCar;
        /// <summary>
        /// HandleCarUIUpdateMessage refreshes this from messages about the reference car. It
        /// colours the alarm flash when UseCarColorAlarm is on.
        /// </summary>
        private Color myReferenceCarColor = Color.Blue;

        /// <summary>
        /// Spacing of the tick marks in seconds. The setter keeps it positive because GetTickPoints
        /// divides by it and steps its loop with it.
        /// </summary>
        private int myTickInterval = 5;
        /// <summary>
        /// Upper end of the visible range in seconds; positive gaps lie on this side of the
        /// reference. The MaxGap and MinGap setters keep it above myMinGap, so the divisor
        /// secondsToShow stays positive.
        /// </summary>
        private int myMaxGap = 20;
        /// <summary>
        /// Lower end of the visible range; cars behind the reference are placed at negative values.
        /// Zero is the reference position, and the reference is marked only when it falls strictly
        /// inside the range.
        /// </summary>
        private int myMinGap = -20;
        /// <summary>
        /// Built from each TrackContourUIUpdateMessage2 and set to null when the message has no
        /// definition or no points. UpdateLoopToBeCatched needs its MainTrackContourContainer to
        /// work out a catch line.
        /// </summary>
        private TrackMapDefinitionContainer myTrackMapDefinitionContainer;
        /// <summary>
        /// Seconds added to every gap ahead and taken off every gap behind before plotting.
        /// PlaceGhostBehindReference also adds it to the ghost positions, so it shifts the whole
        /// picture along the track.
        /// </summary>
        private double _offset = 0;

        /// <summary>
        /// Extra tracks drawn under the first one; OnPaint draws this value plus one tracks, and
        /// each car's xAhead and xBehind need that many slots.
        /// </summary>
        private int _numberOfLapsAheadToShow = 0;


        // SafetyCar stuff
        private eTrackStatus myTrackStatus = eTrackStatus.Green;
        /// <summary>
        /// Session track status taken from PaintControl. Once it becomes Chequered it no longer
        /// changes. OnPaint draws safety cars only while it is SafetyCar. It is separate from
        /// myTrackStatus, which comes from sector and lap messages and decides whether gaps are
        /// projected forward.
        /// </summary>
        private eTrackStatus _trackStatus;
        /// <summary>
        /// Ghost showing where the reference would be after a fuel-only stop.
        /// CalculateGapsRefCarOnTrack sets it, or sets it to null when the time lost is off or not
        /// positive. CalculateGapsRefCarInPits always clears it.
        /// </summary>
        private GapTrackMapCar myFuelOnlyGhostCar;
        /// <summary>
        /// Same as the fuel-only ghost, but for a stop that also changes tyres. Its time comes from
        /// the refuel-compensated formula when refuel rates are available.
        /// </summary>
        private GapTrackMapCar myFuelAndTyresGhostCar;
        /// <summary>
        /// Every new GapTrackMapCar gets this list instance. HandleEditTrackZones refills it in
        /// place, and SaveToXML and LoadFromXML persist it.
        /// </summary>
        private List<GapTrackMapZone> _trackZones = new();

        //Custom gaps
        private List<GapTrackMapCar> _customGapGhosts = new();
        /// <summary>
        /// Filled by HandleSafetyCarUIUpdateMessage, which adds one GapTrackMapSafetyCar per new
        /// SafetyCarID. Other code enumerates it as GapTrackMapCar or GapTrackMapSafetyCar, and
        /// GetReferenceCar searches it when no regular car matches the reference ID.
        /// </summary>
        private List<BaseUICar> _safetyCars = new();

        #endregion

        #region Properties

        /// <summary>
        /// Chooses between horizontal tracks and vertical tracks that run bottom to top. OnPaint,
        /// PaintControl and GetTickPoints each recompute their geometry from it, so a change needs
        /// a repaint before the next PaintControl call.
        /// </summary>
        public bool IsHorizontal
        {
            get { return _isHorizontal; }
            set
            {
                if (value != _isHorizontal)
                {
                    _isHorizontal = value;
                    OnPropertyChanged(nameof(IsHorizontal));
                    // The stored pixel positions were computed for the old orientation. Refresh
                    // redraws with the new layout, and the next PaintControl call recomputes the
                    // positions.
                    Refresh();
                }
            }
        }

        /// <summary>
        /// Only stores the value and notifies. The ghosts appear or disappear on the next paint
        /// that PaintControl triggers.
        /// </summary>
        public bool ShowPitStopCar
        {
            get { return _showPitStopCar; }
            set
            {
                if (_showPitStopCar == value) return;
                _showPitStopCar = value;
                OnPropertyChanged(nameof(ShowPitStopCar));
            }
        }

        /// <summary>
        /// Bound to the gradient text box. With DataSourceUpdateMode.OnPropertyChanged, every edit
        /// that parses to zero or less shows the message box and keeps the old value.
        /// </summary>
        public double BlueFlagGapGradientThreshold
        {
            get { return myBlueFlagGapGradientThreshold; }
            set
            {
                if (myBlueFlagGapGradientThreshold == value)
                {
                    return;
                }

                // A zero or negative threshold would let the closing-rate test in
                // CalculateGapsToAllOnTrackCars pass even for cars that are not converging, so
                // such values are refused.
                if (value <= 0)
                {
                    MessageBox.Show("Please enter a value that is greater than 0.");
                    return;
                }

                myBlueFlagGapGradientThreshold = value;
                OnPropertyChanged(nameof(BlueFlagGapGradientThreshold));
            }
        }

        /// <summary>
        /// Gap in whole seconds. An alarm fires when a car's estimated gap crosses inward past this
        /// value on lap 0, for example from 10.2 to 9.9 with the default 10.
        /// </summary>
        public int BlueFlagWarningGapThreshold
        {
            get { return myBlueFlagWarningGapThreshold; }
            set
            {
                if (myBlueFlagWarningGapThreshold == value)
                {
                    return;
                }

                // Refused values leave the field as it was. Because the text box updates on every
                // change, typing "0" on the way to "05" shows the message.
                if (value <= 0)
                {
                    MessageBox.Show("Please enter a value that is greater than 0.");
                    return;
                }

                myBlueFlagWarningGapThreshold = value;
                OnPropertyChanged(nameof(BlueFlagWarningGapThreshold));
            }
        }

        
        /// <summary>
        /// Together with the audible flag, this decides what an alarm does: each alarm checks both,
        /// so either one, both or neither can be active.
        /// </summary>
        public bool BlueFlagWarningVisualWarningEnabled
        {
            get { return myBlueFlagWarningVisualWarningEnabled; }
            set
            {
                if (myBlueFlagWarningVisualWarningEnabled == value)
                {
                    return;
                }

                myBlueFlagWarningVisualWarningEnabled = value;
                OnPropertyChanged(nameof(BlueFlagWarningVisualWarningEnabled));
            }
        }

        public bool BlueFlagWarningAudibleWarningEnabled
        {
            get { return myBlueFlagWarningAudibleWarningEnabled; }
            set
            {
                if (myBlueFlagWarningAudibleWarningEnabled == value)
                {
                    return;
                }

                myBlueFlagWarningAudibleWarningEnabled = value;
                OnPropertyChanged(nameof(BlueFlagWarningAudibleWarningEnabled));
            }
        }

        /// <summary>
        /// Gates the cars-behind alarm branch in CalculateGapsToAllOnTrackCars; the behind
        /// positions are computed whatever its value.
        /// </summary>
        public bool BlueFlagWarningToCarsBehind
        {
            get { return myBlueFlagWarningToCarsBehind; }
            set
            {
                if (myBlueFlagWarningToCarsBehind == value)
                {
                    return;
                }

                myBlueFlagWarningToCarsBehind = value;
                OnPropertyChanged(nameof(BlueFlagWarningToCarsBehind));
            }
        }

        /// <summary>
        /// Read only by HandleBackgroundColour while the flash counter is in a coloured phase.
        /// </summary>
        public bool UseCarColorAlarm
        {
            get { return myUseCarColorAlarm; }
            set
            {
                if (myUseCarColorAlarm == value)
                {
                    return;
                }

                myUseCarColorAlarm = value;
                OnPropertyChanged(nameof(UseCarColorAlarm));
            }
        }

        /// <summary>
        /// Gates only the alarm in the cars-ahead branch; positions and catch times are computed
        /// whatever its value.
        /// </summary>
        public bool BlueFlagWarningToCarsAhead
        {
            get { return myBlueFlagWarningToCarsAhead; }
            set
            {
                if (myBlueFlagWarningToCarsAhead == value)
                {
                    return;
                }

                myBlueFlagWarningToCarsAhead = value;
                OnPropertyChanged(nameof(BlueFlagWarningToCarsAhead));
            }
        }

        /// <summary>
        /// Only forwarded to DrawAheadCar in OnPaint. TimeToBeCatchedByReference is computed
        /// whatever its value.
        /// </summary>
        public bool ShowTimeToBeCatchedByReference
        {
            get { return myShowTimeToBeCatchedByReference; }
            set
            {
                if (myShowTimeToBeCatchedByReference == value)
                {
                    return;
                }

                myShowTimeToBeCatchedByReference = value;
                OnPropertyChanged(nameof(ShowTimeToBeCatchedByReference));
            }
        }

        /// <summary>
        /// Besides drawing, this also decides whether CalculateGapsToAllOnTrackCars calls
        /// UpdateLoopToBeCatched for cars in range on lap 0.
        /// </summary>
        public bool ShowLineToBeCatchedByReference
        {
            get { return myShowLineToBeCatchedByReference; }
            set
            {
                if (myShowLineToBeCatchedByReference == value)
                {
                    return;
                }

                myShowLineToBeCatchedByReference = value;
                OnPropertyChanged(nameof(ShowLineToBeCatchedByReference));
            }
        }

        /// <summary>
        /// Changing the reference changes the meaning of every stored gap. The setter notifies,
        /// sets the base class's ReinitializationFlag, calls the OnReferenceCarUpdated hook and
        /// rebuilds the custom gap ghosts in the reference's colours.
        /// </summary>
        public string ReferenceCarID
        {
            get { return myReferenceCarID; }
            set
            {
                if (myReferenceCarID != value)
                {
                    myReferenceCarID = value;
                    OnPropertyChanged(nameof(ReferenceCarID));


                    ReinitializationFlag = true;
                    OnReferenceCarUpdated(myReferenceCarID);
                    // ResetCustomGhosts needs GetReferenceCar to find the new ID. If that car is
                    // not known yet, the ghost list stays empty until the next reference change or
                    // custom-ghost update.
                    ResetCustomGhosts();
                }
            }
        }

        public Color ReferenceCarColor
        {
            get { return myReferenceCarColor; }
            set
            {
                if (myReferenceCarColor != value)
                {
                    myReferenceCarColor = value;
                    OnPropertyChanged(nameof(ReferenceCarColor));
                }
            }
        }

        /// <summary>
        /// Empty hook that receives the new ID after the setter has stored it and notified; derived
        /// controls can override it.
        /// </summary>
        protected virtual void OnReferenceCarUpdated(string aNewReferenceCarID)
        {

        }

        /// <summary>
        /// After the base class updates its ghost models, the GapTrackMapCar copies used for
        /// drawing are rebuilt from them.
        /// </summary>
        protected override void OnCustomGhostsUpdated()
        {
            base.OnCustomGhostsUpdated();
            ResetCustomGhosts();
        }

        /// <summary>
        /// Clears and rebuilds _customGapGhosts. The list stays empty when custom ghosts are
        /// switched off or there is no reference car. Otherwise it gets one car per enabled ghost
        /// model, named by the model's DisplayName and coloured and categorised like the reference.
        /// </summary>
        protected void ResetCustomGhosts()
        {
            _customGapGhosts.Clear();
            if (!ShowCustomGhosts)
            {
                return;
            }


            var referenceCar = GetReferenceCar();
            if (referenceCar == null)
            {
                return;
            }


            foreach (var ghostModel in _customGhosts)
            {
                if (!ghostModel.IsEnabled)
                {
                    continue;
                }

                // CalculateGapsRefCarOnTrack finds these ghosts again by CarID equal to
                // DisplayName, so two enabled models with the same name share the first ghost.
                _customGapGhosts.Add(new GapTrackMapCar(ghostModel.DisplayName, referenceCar.CarColor, referenceCar.CategoryID, string.Empty, 0));

            }
        }



        /// <summary>
        /// Zero and negative values are ignored without a message, because GetTickPoints divides by
        /// this value and steps its loop with it.
        /// </summary>
        public int TickInterval
        {
            get { return myTickInterval; }
            set
            {
                if (myTickInterval != value && value > 0)
                {
                    myTickInterval = value;
                    OnPropertyChanged(nameof(TickInterval));
                    Refresh();
                }
            }
        }

        /// <summary>
        /// Must stay above MinGap. An equal value would make secondsToShow zero, and that is the
        /// divisor for pixels per second in OnPaint and PaintControl.
        /// </summary>
        public int MaxGap
        {
            get { return myMaxGap; }
            set
            {
                if (myMaxGap == value) return;
                // The comparison uses the field, so the check is always against the current
                // MinGap, whichever bound the user edits first.
                if (value <= myMinGap)
                {
                    MessageBox.Show("Value must be greater than the minimum gap.");
                    return;
                }

                myMaxGap = value;
                OnPropertyChanged(nameof(MaxGap));
                Refresh();
            }
        }

        /// <summary>
        /// Mirror of MaxGap: it must stay below MaxGap, and a change repaints at once. Stored pixel
        /// positions use the old scale until the next PaintControl call.
        /// </summary>
        public int MinGap
        {
            get { return myMinGap; }
            set
            {
                if (myMinGap == value) return;
                if (value >= myMaxGap)
                {
                    MessageBox.Show("Value must be less than the maximum gap.");
                    return;
                }

                myMinGap = value;
                OnPropertyChanged(nameof(MinGap));
                Refresh();
            }
        }

        /// <summary>
        /// No repaint here. The next PaintControl applies the new shift to the ahead gaps, the
        /// behind gaps and the ghosts.
        /// </summary>
        public double Offset
        {
            get { return _offset; }
            set
            {
                if (_offset != value)
                {
                    _offset = value;
                    OnPropertyChanged(nameof(Offset));
                    PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(Offset)));
                }
            }
        }

        /// <summary>
        /// Negative values are ignored. On a change, every car and safety car has xAhead and
        /// xBehind padded with double.MaxValue until each holds value plus one entries, so the
        /// per-lap indexing in the gap code stays in range. Lowering the value leaves the extra
        /// entries in place. Example: going from 0 to 2 turns a list of one entry into three.
        /// </summary>
        public int NumberOfLapsAheadToShow
        {
            get { return _numberOfLapsAheadToShow; }
            set
            {
                if (_numberOfLapsAheadToShow == value)
                {
                    return;
                }

                if (value < 0)
                {
                    return;
                }

                if (_numberOfLapsAheadToShow != value)
                {
                    _numberOfLapsAheadToShow = value;
                    OnPropertyChanged(nameof(NumberOfLapsAheadToShow));


                    // The foreach casts each entry to GapTrackMapCar. GetNewCar creates the cars
                    // with that type.
                    foreach (GapTrackMapCar car in myListOfCars)
                    {
                        while (car.xAhead.Count <= _numberOfLapsAheadToShow)
                        {
                            car.xAhead.Add(double.MaxValue);
                        }
                        while (car.xBehind.Count <= _numberOfLapsAheadToShow)
                        {
                            car.xBehind.Add(double.MaxValue);
                        }
                    }


                    // Safety cars are padded the same way, since CalculateGapsToAllOnTrackCars
                    // also runs over _safetyCars with the same lap indexes.
                    foreach (GapTrackMapCar car in _safetyCars)
                    {
                        while (car.xAhead.Count <= _numberOfLapsAheadToShow)
                        {
                            car.xAhead.Add(double.MaxValue);
                        }
                        while (car.xBehind.Count <= _numberOfLapsAheadToShow)
                        {
                            car.xBehind.Add(double.MaxValue);
                        }
                    }

                    PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(NumberOfLapsAheadToShow)));
                    // The number of track rows depends on this value, so the layout is redrawn
                    // straight away.
                    Refresh();
                }
            }
        }
        #endregion

        #region Constructors

        /// <summary>
        /// Builds the ribbon, fills the host, hides three inherited ribbon items that this map does
        /// not use and binds each ribbon item to its property. Every binding pushes changes on each
        /// edit, so property validation and message boxes run as the user types.
        /// </summary>
        public GapTrackMapControl()
        {
            InitializeComponent();
            Dock = DockStyle.Fill;

            Name = "Gap Track Map";
            chb_Clockwise.Visible = false;
            chb_UseSectorLengthFromActiveTrackMap.Visible = false;
            chb_PitListVisible.Visible = false;
            
            

            // Text boxes bound to int properties parse the text through the binding. Text that
            // does not parse never reaches the setters.
            tb_TickInterval.DataBindings.Add(new Binding("Text", this, nameof(TickInterval), false, DataSourceUpdateMode.OnPropertyChanged));
            tb_ReferenceCar.DataBindings.Add(new Binding("Text", this, nameof(ReferenceCarID), false, DataSourceUpdateMode.OnPropertyChanged));
            tb_GapAhead.DataBindings.Add(new Binding("Text", this, nameof(MaxGap), false, DataSourceUpdateMode.OnPropertyChanged));
            tb_GapBehind.DataBindings.Add(new Binding("Text", this, nameof(MinGap), false, DataSourceUpdateMode.OnPropertyChanged));

            // Handle blue flag
            chb_VisualWarningEnabled.DataBindings.Add(new Binding("CheckedBindable", this, nameof(BlueFlagWarningVisualWarningEnabled), false, DataSourceUpdateMode.OnPropertyChanged));
            chb_AudibleWarningEnabled.DataBindings.Add(new Binding("CheckedBindable", this, nameof(BlueFlagWarningAudibleWarningEnabled), false, DataSourceUpdateMode.OnPropertyChanged));
            tb_GapThreshold.DataBindings.Add(new Binding("Text", this, nameof(BlueFlagWarningGapThreshold), false, DataSourceUpdateMode.OnPropertyChanged));
            tb_GapGradientThreshold.DataBindings.Add(new Binding("Text", this, nameof(BlueFlagGapGradientThreshold), false, DataSourceUpdateMode.OnPropertyChanged));
            chb_ShowPitStopCar.DataBindings.Add("CheckedBindable", this, nameof(ShowPitStopCar), false, DataSourceUpdateMode.OnPropertyChanged);
            chb_BlueWarningAhead.DataBindings.Add("CheckedBindable", this, nameof(BlueFlagWarningToCarsAhead), false, DataSourceUpdateMode.OnPropertyChanged);
            chb_BlueWarningBehind.DataBindings.Add("CheckedBindable", this, nameof(BlueFlagWarningToCarsBehind), false, DataSourceUpdateMode.OnPropertyChanged);
            chb_UseCarColorAlarm.DataBindings.Add("CheckedBindable", this, nameof(UseCarColorAlarm), false, DataSourceUpdateMode.OnPropertyChanged);
            chb_ShowTimeBeCatchedByReference.DataBindings.Add("CheckedBindable", this, nameof(ShowTimeToBeCatchedByReference), false, DataSourceUpdateMode.OnPropertyChanged);
            chb_ShowLineToBeCatchedByReference.DataBindings.Add("CheckedBindable", this, nameof(ShowLineToBeCatchedByReference), false, DataSourceUpdateMode.OnPropertyChanged);

            // The only binding created with formatting enabled, so the double Offset is formatted
            // and parsed by the binding.
            tb_MapOffset.DataBindings.Add("Text", this, nameof(Offset), true, DataSourceUpdateMode.OnPropertyChanged);


            tb_NumberOfLapsAheadToShow.DataBindings.Add("Text", this, nameof(NumberOfLapsAheadToShow), false, DataSourceUpdateMode.OnPropertyChanged);


            // The switch's Value maps to IsHorizontal; on means horizontal, matching the default
            // of true.
            swb_Orientation.DataBindings.Add("Value", this, nameof(IsHorizontal), false, DataSourceUpdateMode.OnPropertyChanged);

            // Loaded once and reused for every alarm.
            _simpleSound = new System.Media.SoundPlayer(Properties.Resources.BlueFlag_3Beep);

        }

        #endregion

        #region Functions

        /// <summary>
        /// Does nothing more when the base class refuses to close. Otherwise it removes the
        /// bindings of the four map-setting text boxes; the other bindings are left as they are.
        /// </summary>
        public override bool CloseWorksheet()
        {
            var toReturn = base.CloseWorksheet();
            if (!toReturn)
            {
                return false;
            }

            tb_ReferenceCar.DataBindings.Clear();
            tb_GapAhead.DataBindings.Clear();
            tb_GapBehind.DataBindings.Clear();
            tb_TickInterval.DataBindings.Clear();
            return true;
        }

        /// <summary>
        /// Every car gets one slot per drawn track, numberOfLapsAheadToShow plus one. It also
        /// receives the shared _trackZones list, which HandleEditTrackZones refills in place.
        /// </summary>
        protected override BaseUICar? GetNewCar(CarUIUpdateMessage aCarMessage)
        {
            return new GapTrackMapCar(aCarMessage.ItemID,
                                      aCarMessage.CarColor,
                                      aCarMessage.CategoryString,
                                      aCarMessage.TyreManufacturer,
                                      _numberOfLapsAheadToShow + 1,
                                      _trackZones
                                      );
        }

        /// <summary>
        /// Draws one track: the main line and every tick line with a 5-pixel pen, and each tick
        /// label in the same colour at its precomputed rectangle.
        /// </summary>
        private void DrawTrack(Graphics aGraphics, Color aTrackColour, PointF aTrackStart, PointF aTrackEnd, List<TickPointElement> aTickCoordinates, Font aFont)
        {
            using (Pen trackPen = new Pen(aTrackColour, 5))
            {


                using (Brush br = new SolidBrush(aTrackColour))
                {
                    aGraphics.DrawLine(trackPen, aTrackStart, aTrackEnd);

                    foreach (var tickPointElement in aTickCoordinates)
                    {
                        aGraphics.DrawLine(trackPen, tickPointElement.LineStart, tickPointElement.LineEnd);
                        aGraphics.DrawString(tickPointElement.TickString, aFont, br, tickPointElement.TextRectangle.Location);
                    }
                }
            }
        }

        /// <summary>
        /// Returns the track colour and sets BackColor as a side effect. Normally the track
        /// contrasts with the background (black on white, or white on black). During a coloured
        /// flash phase the background becomes blue, or the reference colour when UseCarColorAlarm
        /// is set. Example: a counter of 25 gives 25/10 = 2, which is even, so the background is
        /// flashed.
        /// </summary>
        private Color HandleBackgroundColour()
        {

            Color toReturn;
            if (BlackBackground == false)
            {
                toReturn = Color.Black;
                if (myBlueFlagFlashCounter > 0 && myBlueFlagFlashCounter / 10 % 2 == 0)
                {
                    if (UseCarColorAlarm)
                    {
                        BackColor = ReferenceCarColor;
                    }
                    else
                    {
                        BackColor = Color.Blue;
                    }
                }
                else
                {
                    BackColor = Color.White;
                }
            }
            else
            {
                toReturn = Color.White;
                if (myBlueFlagFlashCounter > 0 && myBlueFlagFlashCounter / 10 % 2 == 0)
                {
                    if (UseCarColorAlarm)
                    {
                        BackColor = ReferenceCarColor;
                    }
                    else
                    {
                        BackColor = Color.Blue;
                    }
                }
                else
                {
                    BackColor = Color.Black;
                }
            }

            return toReturn;
        }

        /// <summary>
        /// Chooses the fill colour for a car from ColourMode. When a lookup finds nothing, such as
        /// no tyre colour, no current driver or an unknown categorisation, it falls back to white
        /// on a black background and black otherwise.
        /// </summary>
        protected Color GetCarColour(GapTrackMapCar aCar)
        {
            Color toReturn = new Color();


            // Looks up the entry in aCar.Drivers whose DriverID matches CurrentDriverID; it is
            // null when none matches, which the Driver and DriverCategorisation cases handle.
            var leaderBoardDriverInfo = aCar.Drivers.FirstOrDefault(x => x.DriverID == aCar.CurrentDriverID);
            switch (ColourMode)
            {
                case eTrackMapColorMode.Car:
                    toReturn = aCar.CarColor;
                    break;
                case eTrackMapColorMode.Category:
                    toReturn = myUICarCarManager.GetCategoryColour(aCar.CategoryID);
                    break;
                case eTrackMapColorMode.Tyre:
                    toReturn = myUICarCarManager.GetTyreManufacturerColour(aCar.TyreManufacturerID);
                    if (toReturn == Color.Empty)
                    {
                        if (BlackBackground)
                        {
                            toReturn = Color.White;
                        }
                        else
                        {
                            toReturn = Color.Black;
                        }
                    }
                    break;
                case eTrackMapColorMode.Driver:
                    if (leaderBoardDriverInfo != null)
                    {
                        toReturn = leaderBoardDriverInfo.Colour;
                    }
                    else
                    {
                        toReturn = BlackBackground ? Color.White : Color.Black; ;
                    }
                    break;
                case eTrackMapColorMode.DriverCategorisation:
                    if (leaderBoardDriverInfo == null)
                    {
                        toReturn = BlackBackground ? Color.White : Color.Black;
                        break;
                    }

                    // Lower-casing makes the match case-insensitive; a null categorisation becomes
                    // an empty string and goes to the default branch. Example: "Gold" gives
                    // Color.Gold.
                    var categorisationLower = leaderBoardDriverInfo.DriverCategorisation?.ToLower() ?? string.Empty; ;

                    switch (categorisationLower)
                    {
                        case "platinum":
                            toReturn = Color.FromArgb(229, 228, 226);
                            break;
                        case "gold":
                            toReturn = Color.Gold;
                            break;
                        case "silver":
                            toReturn = Color.Silver;
                            break;
                        case "bronze":
                            toReturn = Color.FromArgb(205, 127, 50);
                            break;
                        default:
                            toReturn = BlackBackground ? Color.White : Color.Black;
                            break;
                    }
                    break;
                default:
                    toReturn = myUICarCarManager.GetCategoryColour(aCar.CategoryID);
                    break;
            }

            return toReturn;
        }


        /// <summary>
        /// Draws one track per lap, from 0 to NumberOfLapsAheadToShow. On each track it draws the
        /// ticks, then deployed safety cars (first track only), then the other cars, then the
        /// ghosts (first track only), then the reference marker and its name, then the
        /// derived-class painting. Cars are drawn at the xAhead and xBehind slots that PaintControl
        /// computed for that lap.
        /// </summary>
        protected override void OnPaint(PaintEventArgs e)
        {
            Color trackBackgroundColor = new Color();
            Graphics g = e.Graphics;
            g.SmoothingMode = SmoothingMode.HighQuality;
            // Called first because it also sets BackColor for the alarm flash before anything is
            // drawn.
            trackBackgroundColor = HandleBackgroundColour();

            for (int lapAheadToDraw = 0; lapAheadToDraw < _numberOfLapsAheadToShow + 1; lapAheadToDraw++)
            {
                float x1, x2, constantTrackDimension;
                PointF lineStart;
                PointF lineEnd;
                if (IsHorizontal)
                {
                    // The track fills 96 percent of the width. Example: a width of 1616 gives x1 =
                    // 32.32 and x2 = 1583.68.
                    x1 = (float)(base.Width * 0.02);
                    x2 = (float)(base.Width * 0.98);



                    // Height / (count) is integer division, and the tracks are spaced from 50
                    // pixels down. Example: a height of 471 with one extra lap gives 471/2 = 235,
                    // so the tracks sit at y = 50 and y = 285.
                    constantTrackDimension = (50 + (lapAheadToDraw * (base.Height / (_numberOfLapsAheadToShow + 1))));
                    lineStart = new PointF(x1, constantTrackDimension);
                    lineEnd = new PointF(x2, constantTrackDimension);
                }
                else
                {
                    // In vertical mode x1 is near the bottom and x2 near the top, so trackLength
                    // and pixelsPerSecond are negative and larger gaps are drawn higher up.
                    x2 = (float)(base.Height * 0.02);
                    x1 = (float)(base.Height * 0.98);

                    constantTrackDimension = (60 + (lapAheadToDraw * (base.Width / (_numberOfLapsAheadToShow + 1))));
                    lineStart = new PointF(constantTrackDimension, x1);
                    lineEnd = new PointF(constantTrackDimension, x2);
                }


                float trackLength = x2 - x1;
                int secondsToShow = myMaxGap - myMinGap;
                // Example: a length of 1551.36 over MinGap -20 to MaxGap 20 gives 40 seconds, or
                // about 38.78 pixels per second.
                float pixelsPerSecond = trackLength / secondsToShow;

                // A new list per track. Every draw call on this track gets the same instance.
                List<RectangleF> listOfTextRectanglesAhead = new List<RectangleF>();

                using (Font textFont = new Font("Arial", 10))
                {
                    // The ticks and the line are drawn before the reference car check, so the
                    // track and its scale still show when there is no reference car or no slot for
                    // this lap.
                    List<TickPointElement> tickPoints = GetTickPoints(g, textFont, constantTrackDimension, pixelsPerSecond, secondsToShow, x1);
                    DrawTrack(e.Graphics, trackBackgroundColor, lineStart, lineEnd, tickPoints, textFont);


                    var referenceCar = GetReferenceCar();

                    if (referenceCar == null)
                    {
                        continue;
                    }

                    // Skips the cars on any track whose slot the reference car's xAhead list does
                    // not have.
                    if (referenceCar.xAhead.Count <= lapAheadToDraw)
                    {
                        continue;
                    }



                    RectangleF nameRectangle = new RectangleF();
                    float averageLapTimePixelLocation = x1;
                    // The reference sits at gap zero, so its marker and name are placed only when
                    // zero is strictly inside the range. Example: MinGap -20 at 38.78 pixels per
                    // second puts it 775.6 pixels from x1.
                    if (myMinGap < 0 && myMaxGap > 0)
                    {
                        averageLapTimePixelLocation = x1 + (-1 * myMinGap * pixelsPerSecond);
                        if (IsHorizontal)
                        {
                            nameRectangle = DrawingFunctions.GetRectangleForStringFromTopCenter(new PointF(averageLapTimePixelLocation, constantTrackDimension + 16), g, referenceCar.CarID, textFont);
                        }
                        else
                        {
                            nameRectangle = DrawingFunctions.GetRectangleForStringFromLeftCenter(new PointF(constantTrackDimension + 16, averageLapTimePixelLocation), g, referenceCar.CarID, textFont);
                        }
                    }


                    // Safety cars appear only on the first track, only while the session status
                    // says SafetyCar, and only when deployed; a safety car that is the reference
                    // is skipped.
                    if (_trackStatus == eTrackStatus.SafetyCar && lapAheadToDraw == 0)
                    {
                        foreach (GapTrackMapSafetyCar safetyCar in _safetyCars)
                        {
                            if (safetyCar == referenceCar || !safetyCar.Deployed)
                            {
                                continue;
                            }



                            // Flashes between yellow and black or white as _flashFlag changes
                            // between PaintControl calls.
                            Color color = Color.Yellow;
                            if (_flashFlag)
                            {
                                if (BlackBackground)
                                {
                                    color = Color.White;
                                }
                                else
                                {
                                    color = Color.Black;
                                }
                            }

                            using Pen sectorPen = new Pen(color, 10);
                            using SolidBrush sectorSolidBrush = new SolidBrush(color);
                            using SolidBrush sectorBrushInverted = new SolidBrush(ColorFunctionsWinForms.GetTextColor(color));


                            safetyCar.DrawAheadCar(g, referenceCar, constantTrackDimension, IsHorizontal, textFont, sectorPen, sectorSolidBrush, sectorBrushInverted, listOfTextRectanglesAhead, lapAheadToDraw, false, false);
                            safetyCar.DrawBehindCar(g, referenceCar, constantTrackDimension, IsHorizontal, textFont, sectorPen, sectorSolidBrush, sectorBrushInverted, listOfTextRectanglesAhead, lapAheadToDraw);
                        }
                    }

                    foreach (GapTrackMapCar car in myListOfCars)
                    {

                        // Cars in the pits, hidden cars and the reference itself are left off
                        // every track.
                        if (car == referenceCar || !car.IsVisible || car.IsInPits)
                        {
                            continue;
                        }

                        Color sectorColor = GetCarColour(car);

                        using (Pen sectorPen = new Pen(sectorColor, 10))
                        using (SolidBrush sectorSolidBrush = new SolidBrush(sectorColor))
                        using (SolidBrush sectorBrushInverted = new SolidBrush(ColorFunctionsWinForms.GetTextColor(sectorColor)))
                        {

                            // Each car draws both its ahead and its behind position for this lap;
                            // the catch time and catch line options apply only to the ahead
                            // drawing.
                            car.DrawAheadCar(g, referenceCar, constantTrackDimension, IsHorizontal, textFont, sectorPen, sectorSolidBrush, sectorBrushInverted, listOfTextRectanglesAhead, lapAheadToDraw, myShowTimeToBeCatchedByReference, myShowLineToBeCatchedByReference);
                            car.DrawBehindCar(g, referenceCar, constantTrackDimension, IsHorizontal, textFont, sectorPen, sectorSolidBrush, sectorBrushInverted, listOfTextRectanglesAhead, lapAheadToDraw);
                        }
                    }

                    // Ghosts only have a lap-0 slot, so they are drawn on the first track only.
                    if (ShowPitStopCar && lapAheadToDraw == 0)
                    {
                        DrawGhostCar(myFuelOnlyGhostCar, referenceCar, g, constantTrackDimension, textFont, listOfTextRectanglesAhead);
                        DrawGhostCar(myFuelAndTyresGhostCar, referenceCar, g, constantTrackDimension, textFont, listOfTextRectanglesAhead);

                        if (ShowCustomGhosts)
                        {
                            foreach (var ghostCar in _customGapGhosts)
                            {
                                DrawGhostCar(ghostCar, referenceCar, g, constantTrackDimension, textFont, listOfTextRectanglesAhead);
                            }
                        }
                    }

                    // Drawn after the other cars so the reference marker and name stay on top. The
                    // name uses the track colour so it contrasts with the background.
                    if (myMinGap < 0 && myMaxGap > 0)
                    {
                        Color toDraw = referenceCar.CarColor;
                        using (Pen sectorPen = new Pen(toDraw, 10))
                        using (SolidBrush sectorSolidBrush = new SolidBrush(toDraw))
                        using (SolidBrush sectorBrushInverted = new SolidBrush(trackBackgroundColor))
                        {
                            if (IsHorizontal)
                            {
                                g.DrawLine(sectorPen, new PointF(averageLapTimePixelLocation, constantTrackDimension - 10), new PointF(averageLapTimePixelLocation, constantTrackDimension + 10));
                            }
                            else
                            {
                                g.DrawLine(sectorPen, new PointF(constantTrackDimension - 10, averageLapTimePixelLocation), new PointF(constantTrackDimension + 10, averageLapTimePixelLocation));
                            }

                            g.DrawString(referenceCar.CarID, textFont, sectorBrushInverted, nameRectangle.Location);
                        }
                    }

                    // Called once per track that has a reference car and a slot for that lap,
                    // after all built-in drawing.
                    HandleAdditionalPainting(g, listOfTextRectanglesAhead, textFont, constantTrackDimension, _flashFlag, lapAheadToDraw);

                }

            }

        }

        /// <summary>
        /// Draws a ghost in the reference's colours, using its lap-0 behind position. A null ghost,
        /// or one whose GapBehindReference is not strictly between MinGap and MaxGap, is skipped.
        /// Example: with a range of -20 to 20, a ghost at -22 is not drawn.
        /// </summary>
        private void DrawGhostCar(GapTrackMapCar? ghost, GapTrackMapCar refCar, Graphics graphics, float trackConstantCoordinate, Font f, List<RectangleF> listOfTextRectanglesAhead)
        {
            if (ghost == null || myMinGap >= ghost.GapBehindReference || myMaxGap <= ghost.GapBehindReference)
            {
                return;
            }

            Color toDraw = refCar.CarColor;
            using (Pen sectorPen = new Pen(toDraw, 10))
            using (SolidBrush sectorSolidBrush = new SolidBrush(toDraw))
            using (SolidBrush sectorBrushInverted = new SolidBrush(ColorFunctionsWinForms.GetTextColor(toDraw)))
            {

                ghost.DrawBehindCar(graphics, refCar, trackConstantCoordinate, IsHorizontal, f, sectorPen, sectorSolidBrush, sectorBrushInverted, listOfTextRectanglesAhead, 0);
            }
        }

        /// <summary>
        /// Empty hook; derived maps get the track's shared label rectangle list and its coordinate
        /// to add their own drawing.
        /// </summary>
        protected virtual void HandleAdditionalPainting(Graphics aGraphics, List<RectangleF> aListOfTextRectanglesAhead, Font aFont, float aTrackConstantCoordinate, bool aFlashFlag, int lapAheadToDraw)
        {
            //  Nothing to do here for the Gap Track Map, but intended for overriding classes.
        }

        /// <summary>
        /// Looks in the regular cars first and falls back to a safety car with the same ID, so a
        /// safety car can also be the reference. It is null when neither list has a match.
        /// </summary>
        protected GapTrackMapCar? GetReferenceCar()
        {
            var toReturn = GetCar(ReferenceCarID) as GapTrackMapCar;
            if (toReturn == null)
            {
                toReturn = _safetyCars.FirstOrDefault(x => x.CarID == ReferenceCarID) as GapTrackMapCar;
            }
            return toReturn;
        }

        /// <summary>
        /// Runs once per session status update. It latches the session track status until it is
        /// Chequered, updates each car's sector status and flash flag, and recomputes the track
        /// scale. Unless there is no reference car, it then updates the reference car's sector
        /// ratio, computes all positions, repaints and counts the flash down by one.
        /// </summary>
        public override void PaintControl(SessionStatusUIUpdateMessage aSessionUIUpdateMessage, bool aFlashFlag)
        {

            // Once Chequered is stored, later statuses are ignored for OnPaint's safety-car check.
            // Cars still receive every status below.
            if (_trackStatus != eTrackStatus.Chequered)
            {
                _trackStatus = aSessionUIUpdateMessage.TrackStatus;
            }

            foreach (GapTrackMapCar car in myListOfCars)
            {
                car.UpdateTrackStatusOnSector(aSessionUIUpdateMessage.TrackStatus);
            }



            _flashFlag = aFlashFlag;
            float x1, x2;
            if (IsHorizontal)
            {
                // This geometry must match OnPaint exactly, because the pixel positions computed
                // here are drawn there without being converted again.
                x1 = (float)(base.Width * 0.02);
                x2 = (float)(base.Width * 0.98);
            }
            else
            {
                x2 = (float)(base.Height * 0.02);
                x1 = (float)(base.Height * 0.98);
            }

            float trackLength = x2 - x1;
            int secondsToShow = myMaxGap - myMinGap;
            float pixelsPerSecond = trackLength / secondsToShow;

            var referencCar = GetReferenceCar();
            // With no reference car the method returns before Refresh and before the flash
            // countdown, so the countdown pauses until a reference is found.
            if (referencCar == null)
            {
                return;
            }


            // Updates the reference car's progress through its current loop sector from the
            // session time, its last loop crossing and the expected sector time.
            referencCar.CalculateCurrentSectorRatio(aSessionUIUpdateMessage.SessionTime, referencCar.LastTimeOfLoopCrossing, referencCar.LoopSectorExpectedTime);


            // In the pits, the reference has no measured gaps to use, so positions are estimated
            // from start/finish crossings instead.
            if (referencCar.IsInPits)
            {
                CalculateGapsRefCarInPits(referencCar, aSessionUIUpdateMessage, pixelsPerSecond, x1);
            }
            else
            {
                CalculateGapsRefCarOnTrack(referencCar, aSessionUIUpdateMessage, pixelsPerSecond, x1);
            }
            Refresh();
            // The countdown happens after painting, so the last visible flash phase matches the
            // counter value used in this paint.
            if (myBlueFlagFlashCounter > 0)
            {
                myBlueFlagFlashCounter--;
            }
        }

        /// <summary>
        /// Passes the refuel-compensation settings, the reference car's refuel rate and the
        /// fuel-only time lost to TrackGhostsHelpers and returns its result.
        /// </summary>
        private double GetFuelTimeForCustomGhost(GapTrackMapCar refCar)
        {
            return TrackGhostsHelpers.GetFuelTimeForCustomGhost(_refuelCompensatedPitTimesEnabled, _refuelRates != null, GetRefuelRateForCar(refCar.CarID), myTimeLostEnabled, myTimeLostForFuelOnly);
        }

        /// <summary>
        /// For each car other than the reference, and for each lap slot, it projects the last
        /// measured gap ahead and gap behind to now. It then stores in-range pixel positions, or
        /// double.MaxValue when out of range. On lap 0 it also keeps the estimate, the catch time
        /// and the alarm state. The ahead side runs only when MaxGap is positive, and the behind
        /// side only when MinGap is negative.
        /// </summary>
        private void CalculateGapsToAllOnTrackCars(GapTrackMapCar refCar, SessionStatusUIUpdateMessage aSessionUIUpdateMessage, float aPixelsPerSecond, float aTrackBegin, List<BaseUICar> aListOfGapTrackMapCars)
        {
            foreach (GapTrackMapCar car in aListOfGapTrackMapCars)
            {
                for (int lap = 0; lap < _numberOfLapsAheadToShow + 1; lap++)
                {
                    if (car.CarID != ReferenceCarID)
                    {

                        if (myMaxGap > 0)
                        {

                            // Projection needs a positive, known average lap time and a gap update
                            // time. A car that has just been sent to the pits has its update time
                            // set to double.MaxValue and takes the unprojected branch.
                            if (car.AverageLapTime < double.MaxValue && car.UpdateTimeOfGapAhead < double.MaxValue && car.AverageLapTime > 0)
                            {
                                // Relative difference in pace, measured against the reference's
                                // lap time. Example: a reference at 100 s and a car at 102 s give
                                // (100 - 102) / 100 = -0.02.
                                double differenceRatio = (refCar.AverageLapTime - car.AverageLapTime) / refCar.AverageLapTime;

                                double gapToPlot = 0;


                                if (myTrackStatus == eTrackStatus.Green || myTrackStatus == eTrackStatus.Finish)
                                {
                                    // The gap moves by the pace difference for the time since the
                                    // gap was measured, plus one full lap-time difference for each
                                    // lap track. Example: a gap of 5 measured 10 s ago with a
                                    // ratio of -0.02 gives 4.8 on lap 0, and 4.8 - 2 = 2.8 on lap
                                    // 1.
                                    gapToPlot = car.GapAheadOfReference + _offset + (differenceRatio * (aSessionUIUpdateMessage.SessionTime - car.UpdateTimeOfGapAhead)) + ((refCar.AverageLapTime - car.AverageLapTime) * lap);
                                }
                                else
                                {
                                    // Under any track status other than Green or Finish the gap is
                                    // frozen at its last measured value plus Offset.
                                    gapToPlot = car.GapAheadOfReference + _offset;
                                }
                                if (gapToPlot <= myMaxGap && gapToPlot >= myMinGap)
                                {
                                    // Example: a gap of 4.8 with MinGap -20 and 38.78 pixels per
                                    // second gives 32.32 + 24.8 * 38.78, about 994.
                                    car.xAhead[lap] = aTrackBegin + (gapToPlot - myMinGap) * aPixelsPerSecond;
                                    // Alarms only when the previous lap-0 estimate was outside the
                                    // threshold, the new gap is inside it and the car is slower
                                    // than the reference by more than the gradient threshold.
                                    // Example: 10.2 then 9.9 with a threshold of 10 and a ratio of
                                    // -0.04 fires.
                                    if (myBlueFlagWarningToCarsAhead && car.EstimatedGapAheadReference > myBlueFlagWarningGapThreshold && gapToPlot < myBlueFlagWarningGapThreshold && differenceRatio < -1 * myBlueFlagGapGradientThreshold)
                                    {
                                        // Repeats for the same car are held back for 10 seconds of
                                        // wall-clock time, and only lap 0 may alarm.
                                        if ((DateTime.Now - car.TimeOfLastBlueFlagWarning).TotalSeconds > 10 && lap == 0)
                                        {
                                            if (myBlueFlagWarningAudibleWarningEnabled)
                                            {
                                                _simpleSound.Play();
                                            }
                                            if (myBlueFlagWarningVisualWarningEnabled)
                                                myBlueFlagFlashCounter += 40;

                                            car.TimeOfLastBlueFlagWarning = DateTime.Now;
                                        }
                                    }

                                    if (lap == 0)
                                    {
                                        if (car.AverageLapTime > refCar.AverageLapTime)
                                        {
                                            // Time for the faster reference to close the gap.
                                            // Example: a gap of 4.8 s, a lap-time difference of 2
                                            // s and a reference lap of 100 s give 4.8 / 2 * 100 =
                                            // 240 s.
                                            car.TimeToBeCatchedByReference = gapToPlot / (car.AverageLapTime - refCar.AverageLapTime) * refCar.AverageLapTime;
                                        }
                                        else
                                        {
                                            car.TimeToBeCatchedByReference = double.MaxValue;
                                        }

                                        if (myShowLineToBeCatchedByReference)
                                        {
                                            UpdateLoopToBeCatched(car, aSessionUIUpdateMessage.TrackStatus, aSessionUIUpdateMessage.SessionTime - car.UpdateTimeOfGapAhead);
                                        }
                                    }
                                }
                                else
                                {
                                    // Out-of-range slots hold double.MaxValue, the same value
                                    // NumberOfLapsAheadToShow uses for padding.
                                    car.xAhead[lap] = double.MaxValue;
                                }

                                if (lap == 0)
                                {
                                    // The estimate is stored on lap 0 even when out of range, so
                                    // the next call's crossing test compares with the latest
                                    // value.
                                    car.EstimatedGapAheadReference = gapToPlot;
                                }
                            }
                            else
                            {
                                double gapToPlot = 0;

                                // Without a usable lap time or update time there is no projection
                                // and no alarm; only the measured gap plus Offset is placed.
                                gapToPlot = car.GapAheadOfReference + _offset;

                                if (gapToPlot <= myMaxGap && gapToPlot >= myMinGap)
                                {
                                    car.xAhead[lap] = aTrackBegin + (gapToPlot - myMinGap) * aPixelsPerSecond;
                                }
                                else
                                {
                                    car.xAhead[lap] = double.MaxValue;
                                }
                            }
                        }
                        else
                        {
                            // With no positive range there is nothing ahead to show, so the
                            // estimate, catch time and slot are reset, and the catch line is
                            // recomputed from the reset value.
                            car.EstimatedGapAheadReference = double.MaxValue;
                            UpdateLoopToBeCatched(car, aSessionUIUpdateMessage.TrackStatus, aSessionUIUpdateMessage.SessionTime - car.UpdateTimeOfGapAhead);
                            car.TimeToBeCatchedByReference = double.MaxValue;
                            car.xAhead[lap] = double.MaxValue;
                        }



                        if (myMinGap < 0)
                        {
                            if (car.AverageLapTime < double.MaxValue && car.UpdateTimeOfGapBehind < double.MaxValue && car.AverageLapTime > 0)
                            {
                                // The ratio is taken against the car's own lap time here. Example:
                                // a car at 97 s behind a reference at 100 s gives -3/97, about
                                // -0.031.
                                double differenceRatio = (car.AverageLapTime - refCar.AverageLapTime) / car.AverageLapTime;
                                double gapBehind = 0;

                                if (myTrackStatus == eTrackStatus.Green || myTrackStatus == eTrackStatus.Finish)
                                {

                                    // Offset is subtracted because the behind gap is negated
                                    // afterwards. Example: a gap of 12 measured 5 s ago with a
                                    // ratio of -0.031 gives 11.845, which is plotted at -11.845.
                                    gapBehind = car.GapBehindReference - _offset + (differenceRatio * (aSessionUIUpdateMessage.SessionTime - car.UpdateTimeOfGapBehind)) + ((car.AverageLapTime - refCar.AverageLapTime) * lap);
                                }
                                else
                                {
                                    gapBehind = car.GapBehindReference - _offset;
                                }
                                // Behind gaps are stored positive and plotted on the negative side
                                // of the reference.
                                gapBehind *= -1;
                                if (gapBehind <= myMaxGap && gapBehind >= myMinGap)
                                {
                                    car.xBehind[lap] = aTrackBegin + (gapBehind - myMinGap) * aPixelsPerSecond;
                                    // Mirror of the ahead test: the previous estimate was below
                                    // -threshold, the new one is above it, and the car behind is
                                    // faster by more than the gradient. Example: -10.1 then -9.8
                                    // with a threshold of 10 and a ratio of -0.031 fires.
                                    if (myBlueFlagWarningToCarsBehind && car.EstimatedGapBehindReference < -1 * myBlueFlagWarningGapThreshold && gapBehind > -1 * myBlueFlagWarningGapThreshold && differenceRatio < -1 * myBlueFlagGapGradientThreshold)
                                    {
                                        if ((DateTime.Now - car.TimeOfLastBlueFlagWarning).TotalSeconds > 10 && lap == 0)
                                        {
                                            if (myBlueFlagWarningAudibleWarningEnabled)
                                            {
                                                _simpleSound.Play();
                                            }
                                            if (myBlueFlagWarningVisualWarningEnabled)
                                                myBlueFlagFlashCounter += 40;

                                            car.TimeOfLastBlueFlagWarning = DateTime.Now;
                                        }
                                    }
                                }
                                else
                                {
                                    car.xBehind[lap] = double.MaxValue;
                                }
                                if (lap == 0)
                                {
                                    // Kept for the next call's crossing test, as on the ahead
                                    // side.
                                    car.EstimatedGapBehindReference = gapBehind;
                                }
                            }
                            else
                            {
                                double gapBehind = 0;

                                // Without a usable lap time or update time the measured gap is
                                // only shifted and negated, with no projection and no alarm.
                                gapBehind = car.GapBehindReference - _offset;

                                gapBehind *= -1;
                                if (gapBehind <= myMaxGap && gapBehind >= myMinGap)
                                {
                                    car.xBehind[lap] = aTrackBegin + (gapBehind - myMinGap) * aPixelsPerSecond;
                                }
                                else
                                {
                                    car.xBehind[lap] = double.MaxValue;
                                }
                            }
                        }
                        else
                        {
                            // With no negative range there is nothing behind to show, so the
                            // estimate and slot are reset.
                            car.EstimatedGapBehindReference = double.MaxValue;
                            car.xBehind[lap] = double.MaxValue;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Sets the car's catch-line text from the reference's LineWhereACarWillBeCatched, using
        /// the catch time, the contour's sectors, the track status and the time since the gap
        /// update. It sets an empty string when there is no reference or no contour.
        /// </summary>
        private void UpdateLoopToBeCatched(GapTrackMapCar car, eTrackStatus trackStatus, double deltaTimeOfUpdate)
        {


            var referenceCar = GetReferenceCar();
            if (referenceCar == null || myTrackMapDefinitionContainer?.MainTrackContourContainer == null)
            {
                car.LineToBeCatchedByReference = string.Empty;
                return;
            }
            car.LineToBeCatchedByReference = referenceCar.LineWhereACarWillBeCatched(car.TimeToBeCatchedByReference, myTrackMapDefinitionContainer.MainTrackContourContainer.SectorsPP, trackStatus, deltaTimeOfUpdate);
        }

        /// <summary>
        /// While the reference is in the pits, gaps relative to it are wiped, so only lap-0
        /// positions are estimated. A car that crossed start/finish t seconds ago is placed at +t
        /// and at -(lap time - t). Cars in the pits or without a crossing time keep their previous
        /// slots.
        /// </summary>
        private void CalculateGapsRefCarInPits(GapTrackMapCar refCar, SessionStatusUIUpdateMessage aSessionUIUpdateMessage, float aPixelsPerSecond, float aTrackBegin)
        {
            // Pit-stop ghosts make no sense while the reference is already stopping, so both are
            // dropped and OnPaint skips them.
            myFuelOnlyGhostCar = null;
            myFuelAndTyresGhostCar = null;



            foreach (GapTrackMapCar car in myListOfCars)
            {
                if (car.CarID != ReferenceCarID)
                {
                    if ((car.AverageLapTime < double.MaxValue && car.AverageLapTime > 0) || (car.ProjectedLapTime != double.MaxValue))
                    {
                        if (car.LastStartFinishElapsedTime != double.MaxValue && (!car.IsInPits))
                        {
                            double timeSinceCarPassed = aSessionUIUpdateMessage.SessionTime - car.LastStartFinishElapsedTime;
                            double combinedLapTime = 0;
                            if (car.AverageLapTime < double.MaxValue && car.AverageLapTime > 0 && car.ProjectedLapTime != double.MaxValue)
                            {
                                // When both are known, the slower of the average and projected lap
                                // times is used. Example: 98 and 101 give 101.
                                combinedLapTime = Math.Max(car.AverageLapTime, car.ProjectedLapTime);
                            }
                            else if (car.AverageLapTime < double.MaxValue && car.AverageLapTime > 0)
                            {
                                combinedLapTime = car.AverageLapTime;
                            }
                            else
                            {
                                combinedLapTime = car.ProjectedLapTime;
                            }
                            double timeBetweenCarAndRefCarAhead = timeSinceCarPassed;
                            // Example: a car that crossed 30 s ago on a 100 s lap gives +30 and
                            // -70; both are outside -20..20, so both slots become double.MaxValue.
                            double timeBetweenCarAndRefCarBehind = (combinedLapTime - timeSinceCarPassed) * -1;
                            if (timeBetweenCarAndRefCarAhead <= myMaxGap && timeBetweenCarAndRefCarAhead >= myMinGap)
                            {
                                car.xAhead[0] = aTrackBegin + (timeBetweenCarAndRefCarAhead - myMinGap) * aPixelsPerSecond;
                            }
                            else
                            {
                                car.xAhead[0] = double.MaxValue;
                            }
                            if (timeBetweenCarAndRefCarBehind <= myMaxGap && timeBetweenCarAndRefCarBehind >= myMinGap)
                            {
                                car.xBehind[0] = aTrackBegin + (timeBetweenCarAndRefCarBehind - myMinGap) * aPixelsPerSecond;
                            }
                            else
                            {
                                car.xBehind[0] = double.MaxValue;
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Places the pit-stop and custom ghosts behind the reference car, then every car and
        /// safety car from the latest measured gaps.
        /// </summary>
        private void CalculateGapsRefCarOnTrack(GapTrackMapCar refCar, SessionStatusUIUpdateMessage aSessionUIUpdateMessage, float aPixelsPerSecond, float aTrackBegin)
        {
            // Without refuel compensation, the configured time-lost values are used as they stand.
            double fuelOnlyTime = myTimeLostForFuelOnly;
            double fuelAndTyresTime = myTimeLostForFuelAndTyres;
            if (_refuelCompensatedPitTimesEnabled && _refuelRates != null)
            {
                // With refuel rates the stop is the drive-through loss plus the refuel time; tyres
                // and driver change add to it, or overlap it when both may run in parallel.
                double refuelTime = GetRefuelRateForCar(refCar.CarID);
                // double.MaxValue means no rate is known for this car, so the configured times are
                // kept. Example: a drive-through of 20, tyres of 15 and refuelling of 25 give 45
                // in parallel and 60 in sequence.
                if (refuelTime != double.MaxValue)
                {
                    fuelOnlyTime = _pitLaneDriveThroughTimeLoss + refuelTime;
                    fuelAndTyresTime = _canRefuelAndChangeTyresInParallel
                        ? _pitLaneDriveThroughTimeLoss + Math.Max(_timeForTyreAndDriverChange, refuelTime)
                        : _pitLaneDriveThroughTimeLoss + _timeForTyreAndDriverChange + refuelTime;
                }
            }

            // With time lost disabled, -1 makes PlaceGhostBehindReference return null, so the
            // field is cleared and OnPaint skips the ghost.
            myFuelOnlyGhostCar = PlaceGhostBehindReference(myFuelOnlyGhostCar, FUEL_ONLY_STRING, refCar, myTimeLostEnabled ? fuelOnlyTime : -1, aPixelsPerSecond, aTrackBegin);
            myFuelAndTyresGhostCar = PlaceGhostBehindReference(myFuelAndTyresGhostCar, FUEL_AND_TYRES_STRING, refCar, myTimeLostEnabled ? fuelAndTyresTime : -1, aPixelsPerSecond, aTrackBegin);

            // Only enabled models are placed, matching how ResetCustomGhosts builds
            // _customGapGhosts.
            foreach (var ghostModel in _customGhosts.Where(x => x.IsEnabled))
            {
                var ghost = _customGapGhosts.FirstOrDefault(x => x.CarID == ghostModel.DisplayName);
                if (ghost != null)
                {
                    // The ghost time depends on the model, the reference's stint lap number, the
                    // pit-lane loss, the fuel time from GetFuelTimeForCustomGhost and the
                    // reference's energy refill time.
                    double ghostTime = TrackGhostsHelpers.GetGhostTime(ghostModel, GetCarStintLapNumber(refCar.CarID), _pitLaneDriveThroughTimeLoss, GetFuelTimeForCustomGhost(refCar), refCar.EnergyRefillTime);
                    if (PlaceGhostBehindReference(ghost, ghost.CarID, refCar, ghostTime, aPixelsPerSecond, aTrackBegin) == null)
                    {
                        // Off the range, so DrawGhostCar leaves it out.
                        ghost.GapBehindReference = double.MaxValue;
                    }
                }
            }

            // Runs after the ghosts, and for the regular cars before the safety cars. Both lists
            // share the same range, offset and alarm settings.
            CalculateGapsToAllOnTrackCars(refCar, aSessionUIUpdateMessage, aPixelsPerSecond, aTrackBegin, myListOfCars);
            CalculateGapsToAllOnTrackCars(refCar, aSessionUIUpdateMessage, aPixelsPerSecond, aTrackBegin, _safetyCars);
        }

        /// <summary>
        /// A ghost stands aTimeLost seconds behind the reference, moved by Offset like the cars
        /// behind; GapBehindReference holds that signed position, which DrawGhostCar tests against
        /// the range. A time of zero or less, or an unset one, gives no ghost.
        /// </summary>
        private GapTrackMapCar? PlaceGhostBehindReference(GapTrackMapCar? ghost, string aGhostID, GapTrackMapCar refCar, double aTimeLost, float aPixelsPerSecond, float aTrackBegin)
        {
            // Zero, negative and double.MaxValue times all mean no ghost.
            if (aTimeLost <= 0 || aTimeLost == double.MaxValue)
            {
                return null;
            }

            // An existing ghost is reused so the same object carries its position from one update
            // to the next.
            ghost ??= new GapTrackMapCar(aGhostID, refCar.CarColor, refCar.CategoryID, string.Empty, 0);
            // Example: Offset 0 and 22 s lost give -22, outside a -20 range, so DrawGhostCar skips
            // it; Offset 5 gives -17, drawn 3 seconds' worth of pixels from the start.
            ghost.GapBehindReference = _offset - aTimeLost;
            ghost.xBehind[0] = aTrackBegin + (ghost.GapBehindReference - myMinGap) * aPixelsPerSecond;
            return ghost;
        }

        /// <summary>
        /// One tick every TickInterval seconds, at its multiples from MinGap to MaxGap: a
        /// 20-pixel line across the track with its seconds above it, or left of it when vertical.
        /// Example: MinGap -20, MaxGap 20 and interval 5 give nine ticks, -20 to 20.
        /// </summary>
        private List<TickPointElement> GetTickPoints(Graphics aGraphics, Font aFont, float aTrackConstantCoordinate, float aPixelsPerSecond, int aSecondsToShow, float aTrackBegin)
        {
            var toReturn = new List<TickPointElement>();
            // Rounds MinGap up to the next multiple of the interval. Example: -17 with an interval
            // of 5 gives ceiling(-3.4) = -3, so the first tick is at -15.
            int firstTick = (int)Math.Ceiling((double)myMinGap / myTickInterval) * myTickInterval;
            // myMinGap + aSecondsToShow equals MaxGap, so a tick at a multiple equal to MaxGap is
            // included.
            for (int seconds = firstTick; seconds <= myMinGap + aSecondsToShow; seconds += myTickInterval)
            {
                float position = aTrackBegin + (seconds - myMinGap) * aPixelsPerSecond;
                string tickString = seconds.ToString();
                if (IsHorizontal)
                {
                    toReturn.Add(new TickPointElement(new PointF(position, aTrackConstantCoordinate - 10), new PointF(position, aTrackConstantCoordinate + 10),
                        DrawingFunctions.GetRectangleForStringFromBottomCenter(new PointF(position, aTrackConstantCoordinate - 12), aGraphics, tickString, aFont), tickString));
                }
                else
                {
                    toReturn.Add(new TickPointElement(new PointF(aTrackConstantCoordinate - 10, position), new PointF(aTrackConstantCoordinate + 10, position),
                        DrawingFunctions.GetRectangleForStringFromRightCenter(new PointF(aTrackConstantCoordinate - 12, position), aGraphics, tickString, aFont), tickString));
                }
            }

            return toReturn;
        }

        /// <summary>
        /// Only keeps ReferenceCarColor in step with the reference car. ReceiveUIUpdateMessage also
        /// passes the same message to the base class.
        /// </summary>
        private void HandleCarUIUpdateMessage(CarUIUpdateMessage aMessage)
        {
            if (aMessage.ItemID == ReferenceCarID)
            {
                ReferenceCarColor = aMessage.CarColor;
            }
        }

        /// <summary>
        /// Keeps pit state and out-lap state per car. When the reference enters the pits, every
        /// car's gaps and update times are cleared, because they were measured against it. When
        /// another car enters, only its own are cleared. A repeated Pit status returns early,
        /// before the out-lap step.
        /// </summary>
        private void HandleCarStatusUIUpdateMessage(CarStatusUIUpdateMessage aMessage)
        {
            var car = GetCar(aMessage.ItemID) as GapTrackMapCar;
            if (car == null)
            {
                return;
            }


            if (aMessage.ItemID == ReferenceCarID)
            {
                switch (aMessage.CarStatus)
                {
                    // A Blue status takes the car out of the pits again, and so does InPits.
                    case eCarStatus.Blue:
                        car.IsInPits = false;
                        break;
                    case eCarStatus.Pit:
                        if (car.IsInPits == true)
                        {
                            return;
                        }
                        car.IsInPits = true;
                        // Clearing the update times also sends these cars into the unprojected
                        // branch of CalculateGapsToAllOnTrackCars until new gaps arrive.
                        foreach (GapTrackMapCar otherCar in myListOfCars)
                        {
                            otherCar.GapAheadOfReference = double.MaxValue;
                            otherCar.GapBehindReference = double.MaxValue;
                            otherCar.UpdateTimeOfGapAhead = double.MaxValue;
                            otherCar.UpdateTimeOfGapBehind = double.MaxValue;
                        }
                        break;
                    case eCarStatus.InPits:
                        car.IsInPits = false;
                        break;
                }
            }
            else
            {
                switch (aMessage.CarStatus)
                {
                    case eCarStatus.Blue:
                        car.IsInPits = false;
                        break;
                    case eCarStatus.Pit:
                        if (car.IsInPits == true)
                        {
                            return;
                        }
                        car.IsInPits = true;
                        car.GapAheadOfReference = double.MaxValue;
                        car.GapBehindReference = double.MaxValue;
                        car.UpdateTimeOfGapAhead = double.MaxValue;
                        car.UpdateTimeOfGapBehind = double.MaxValue;
                        break;
                    case eCarStatus.InPits:
                        car.IsInPits = false;

                        break;
                }


            }

            // Any stop, retirement, finish or Out status marks an out lap; every other status
            // clears it.
            if (aMessage.CarStatus == eCarStatus.Pit ||
                aMessage.CarStatus == eCarStatus.Retired ||
                aMessage.CarStatus == eCarStatus.InPits ||
                aMessage.CarStatus == eCarStatus.Finish ||
                aMessage.CarStatus == eCarStatus.Out)
            {
                car.IsOutLap = true;
            }
            else
            {
                car.IsOutLap = false;
            }

        }

        /// <summary>
        /// Stores measured gaps unless the reference car is in the pits. For the reference's own
        /// message, each named car and deployed safety car takes its ListOfGapsBehind entry as
        /// GapAheadOfReference. For another car's message, the entry naming the reference becomes
        /// that car's GapBehindReference. Update times are stored with every gap for projection.
        /// </summary>
        private void HandleTrackGapMessage(TrackGapUIUpdateMessage aMessage)
        {
            // Only regular cars are checked here, so a safety car as reference never blocks gap
            // updates.
            var referenceCar = GetCar(ReferenceCarID) as GapTrackMapCar;
            if (referenceCar != null && referenceCar.IsInPits)
            {
                return;
            }

            //Is the message about the reference Car?
            if (aMessage.ItemID == ReferenceCarID)
            {
                foreach (GapTrackMapCar car in myListOfCars)
                {
                    if (!car.IsInPits)
                    {

                        foreach (GapInformationItem gap in aMessage.ListOfGapsBehind)
                        {
                            if (gap.CarID == car.CarID)
                            {
                                car.GapAheadOfReference = gap.Gap;
                                car.UpdateTimeOfGapAhead = gap.SessionTimeOfUpdate;
                                // Stops at the first entry for that car; later duplicates are
                                // ignored.
                                break;
                            }
                        }
                    }
                }

                foreach (GapTrackMapSafetyCar safetyCar in _safetyCars)
                {
                    // Undeployed safety cars keep their old gaps.
                    if (!safetyCar.Deployed)
                    {
                        continue;
                    }

                    foreach (GapInformationItem gap in aMessage.ListOfGapsBehind)
                    {
                        if (gap.CarID == safetyCar.CarID)
                        {
                            safetyCar.GapAheadOfReference = gap.Gap;
                            safetyCar.UpdateTimeOfGapAhead = gap.SessionTimeOfUpdate;
                            break;
                        }
                    }
                }

            }
            else
            {
                foreach (GapTrackMapCar car in myListOfCars)
                {
                    // The first car with the message's ID handles it and the method returns, so
                    // the safety cars are searched only when no regular car matches.
                    if (car.CarID == aMessage.ItemID)
                    {
                        if (car.IsInPits)
                        {
                            return;
                        }
                        // No break here, so when the list names the reference more than once the
                        // last entry wins.
                        foreach (GapInformationItem gap in aMessage.ListOfGapsBehind)
                        {
                            if (gap.CarID == ReferenceCarID)
                            {
                                car.GapBehindReference = gap.Gap;
                                car.UpdateTimeOfGapBehind = gap.SessionTimeOfUpdate;
                            }
                        }
                        return;
                    }
                }

                foreach (GapTrackMapSafetyCar safetyCar in _safetyCars)
                {
                    if (safetyCar.CarID == aMessage.ItemID)
                    {
                        if (!safetyCar.Deployed)
                        {
                            return;
                        }

                        foreach (GapInformationItem gap in aMessage.ListOfGapsBehind)
                        {
                            if (gap.CarID == ReferenceCarID)
                            {
                                safetyCar.GapBehindReference = gap.Gap;
                                safetyCar.UpdateTimeOfGapBehind = gap.SessionTimeOfUpdate;
                            }
                        }
                        return;
                    }
                }
            }
        }

        /// <summary>
        /// Hands the loop crossing to the car if it is a known GapTrackMapCar; other IDs are
        /// ignored.
        /// </summary>
        private void HandleLoopCrossingUIUpdateMessage(LoopCrossingUIUpdateMessage message)
        {
            var car = GetCar(message.ItemID) as GapTrackMapCar;
            if (car == null)
            {
                return;
            }

            car.HandleLoopUIUpdateMessage(message);
        }

        private void HandleSectorMessage(SectorUIUpdateMessage aSectorMessage)
        {
            // Only loop-mode sector messages are used. They update myTrackStatus even when the car
            // is unknown.
            if (aSectorMessage.SectorMode != eSectorTypes.Loop)
            {
                return;
            }

            myTrackStatus = aSectorMessage.TrackStatus;

            var car = GetCar(aSectorMessage.ItemID) as GapTrackMapCar;
            if (car == null)
            {
                return;
            }

            car.HandleSectorUIUpdateMessage(aSectorMessage);
        }

        private void HandleLapUIUpdateMessage(LapUIUpdateMessage aMessage)
        {
            // Also updates myTrackStatus before looking up the car, so lap messages and loop
            // sector messages both decide whether gaps are projected.
            myTrackStatus = aMessage.TrackStatus;


            var car = GetCar(aMessage.ItemID) as GapTrackMapCar;
            if (car == null)
            {
                return;
            }

            car.HandleLapUIUpdateMessage(aMessage);

        }

        /// <summary>
        /// Creates a yellow safety car with category "SafetyCar" the first time an ID is seen and
        /// keeps it afterwards; each message only updates its deployment flag.
        /// </summary>
        private void HandleSafetyCarUIUpdateMessage(SafetyCarUIUpdateMessage aSafetyCarUIUpdateMessage)
        {
            var safetyCarControl = _safetyCars.FirstOrDefault(x => x.CarID == aSafetyCarUIUpdateMessage.SafetyCarID) as GapTrackMapSafetyCar;
            if (safetyCarControl == null)
            {
                safetyCarControl = new GapTrackMapSafetyCar(aSafetyCarUIUpdateMessage.SafetyCarID, Color.Yellow, "SafetyCar", "", _numberOfLapsAheadToShow);
                _safetyCars.Add(safetyCarControl);

            }

            safetyCarControl.Deployed = aSafetyCarUIUpdateMessage.SafetyCarDeployed;
        }

        /// <summary>
        /// Dispatches by message type, and only the first matching type is handled. Every message,
        /// handled or not, is then passed to the base class.
        /// </summary>
        public override void ReceiveUIUpdateMessage(IUIUpdateMessage anUpdateMessage)
        {
            if (anUpdateMessage is TrackGapUIUpdateMessage)
            {
                HandleTrackGapMessage((TrackGapUIUpdateMessage)anUpdateMessage);
            }
            else if (anUpdateMessage is SectorUIUpdateMessage)
            {
                HandleSectorMessage((SectorUIUpdateMessage)anUpdateMessage);
            }
            else if (anUpdateMessage is LoopCrossingUIUpdateMessage)
            {
                HandleLoopCrossingUIUpdateMessage((LoopCrossingUIUpdateMessage)anUpdateMessage);
            }
            else if (anUpdateMessage is LapUIUpdateMessage)
            {
                HandleLapUIUpdateMessage((LapUIUpdateMessage)anUpdateMessage);
            }
            else if (anUpdateMessage is CarUIUpdateMessage)
            {
                HandleCarUIUpdateMessage((CarUIUpdateMessage)anUpdateMessage);
            }
            else if (anUpdateMessage is CarStatusUIUpdateMessage)
            {
                HandleCarStatusUIUpdateMessage((CarStatusUIUpdateMessage)anUpdateMessage);
            }
            else if (anUpdateMessage is SafetyCarUIUpdateMessage)
            {
                HandleSafetyCarUIUpdateMessage((SafetyCarUIUpdateMessage)anUpdateMessage);
            }
            else if (anUpdateMessage is TrackContourUIUpdateMessage2 trackContourMessage)
            {
                // An empty or missing contour clears the stored definition, which turns off
                // catch-line calculation.
                if (trackContourMessage.Definition == null || trackContourMessage.Definition.Points.Count < 1)
                {
                    myTrackMapDefinitionContainer = null;
                }
                else
                {
                    // Wraps a clone of the message's definition rather than the definition object
                    // itself.
                    myTrackMapDefinitionContainer = new TrackMapDefinitionContainer((TrackMapDefinition)trackContourMessage.Definition.Clone());
                }
            }

            base.ReceiveUIUpdateMessage(anUpdateMessage);
        }

        public override RibbonBar[] GetRibbonBar()
        {
            // Blue-flag bar, then the inherited bar, then map settings.
            return new[] { RibbonBar3, RibbonBar2, RibbonBar1 };
        }

        /// <summary>
        /// Writes the base settings, then one element per setting and a TrackZones element holding
        /// each zone. Offset uses the invariant culture, while BlueFlagGapGradientThreshold is
        /// written with the current culture and read back with it in LoadFromXML.
        /// </summary>
        public override void SaveToXML(XmlElement parentXMLElement)
        {
            base.SaveToXML(parentXMLElement);
            XMLHelperFunctions.WriteToXML(parentXMLElement.OwnerDocument, "ReferenceCar", ReferenceCarID, parentXMLElement);
            XMLHelperFunctions.WriteToXML(parentXMLElement.OwnerDocument, "MaxGap", myMaxGap.ToString(), parentXMLElement);
            XMLHelperFunctions.WriteToXML(parentXMLElement.OwnerDocument, "MinGap", myMinGap.ToString(), parentXMLElement);
            XMLHelperFunctions.WriteToXML(parentXMLElement.OwnerDocument, "TickInterval", TickInterval.ToString(), parentXMLElement);
            XMLHelperFunctions.WriteToXML(parentXMLElement.OwnerDocument, "IsHorizontal", IsHorizontal.ToString(), parentXMLElement);
            XMLHelperFunctions.WriteToXML(parentXMLElement.OwnerDocument, "Offset", PropertyHelper.ToStringInvariant(Offset), parentXMLElement);

            XMLHelperFunctions.WriteToXML(parentXMLElement.OwnerDocument, "ShowPitStopCar", ShowPitStopCar.ToString(), parentXMLElement);

            XMLHelperFunctions.WriteToXML(parentXMLElement.OwnerDocument, "NumberOfLapsAheadToShow", NumberOfLapsAheadToShow.ToString(), parentXMLElement);

            XMLHelperFunctions.WriteToXML(parentXMLElement.OwnerDocument, "BlueFlagGapGradientThreshold", BlueFlagGapGradientThreshold.ToString(), parentXMLElement);
            XMLHelperFunctions.WriteToXML(parentXMLElement.OwnerDocument, "BlueFlagWarningGapThreshold", BlueFlagWarningGapThreshold.ToString(), parentXMLElement);
            XMLHelperFunctions.WriteToXML(parentXMLElement.OwnerDocument, "BlueFlagWarningAudibleWarningEnabled", BlueFlagWarningAudibleWarningEnabled.ToString(), parentXMLElement);
            XMLHelperFunctions.WriteToXML(parentXMLElement.OwnerDocument, "BlueFlagWarningVisualWarningEnabled", BlueFlagWarningVisualWarningEnabled.ToString(), parentXMLElement);
            XMLHelperFunctions.WriteToXML(parentXMLElement.OwnerDocument, "BlueFlagWarningToCarsAhead", BlueFlagWarningToCarsAhead.ToString(), parentXMLElement);
            XMLHelperFunctions.WriteToXML(parentXMLElement.OwnerDocument, "BlueFlagWarningToCarsBehind", BlueFlagWarningToCarsBehind.ToString(), parentXMLElement);
            XMLHelperFunctions.WriteToXML(parentXMLElement.OwnerDocument, "UseCarColorAlarm", UseCarColorAlarm.ToString(), parentXMLElement);
            XMLHelperFunctions.WriteToXML(parentXMLElement.OwnerDocument, "ShowTimeToBeCatchedByReference", ShowTimeToBeCatchedByReference.ToString(), parentXMLElement);
            XMLHelperFunctions.WriteToXML(parentXMLElement.OwnerDocument, "ShowLineToBeCatchedByReference", ShowLineToBeCatchedByReference.ToString(), parentXMLElement);

            var trackZonesElement = parentXMLElement.OwnerDocument.CreateElement("TrackZones");
            parentXMLElement.AppendChild(trackZonesElement);
            XMLHelperFunctions.SaveISaveableList(_trackZones, trackZonesElement, "TrackZone");
        }

        /// <summary>
        /// Reads the child elements in document order. Gap bounds, tick interval, thresholds,
        /// warning flags and orientation go straight into fields, with no validation, notification
        /// or repaint. ReferenceCarID, Offset, ShowPitStopCar, NumberOfLapsAheadToShow and the
        /// remaining flags go through their setters.
        /// </summary>
        public override void LoadFromXML(XmlElement parentXMLElement)
        {
            base.LoadFromXML(parentXMLElement);
            for (int i = 0; i <= parentXMLElement.ChildNodes.Count - 1; i++)
            {
                switch (parentXMLElement.ChildNodes[i].Name)
                {
                    case "ReferenceCar":
                        ReferenceCarID = parentXMLElement.ChildNodes[i].InnerText;
                        break;
                    // Alternative element names: MaxGapAheadToShow maps to MaxGap, and
                    // MaxGapBehindToShow holds a positive value that is negated. Example: 15 gives
                    // MinGap -15.
                    case "MaxGapAheadToShow":
                        myMaxGap = int.Parse(parentXMLElement.ChildNodes[i].InnerText);
                        break;
                    case "MaxGapBehindToShow":
                        myMinGap = int.Parse(parentXMLElement.ChildNodes[i].InnerText) * -1;
                        break;
                    case "MaxGap":
                        myMaxGap = int.Parse(parentXMLElement.ChildNodes[i].InnerText);
                        break;
                    case "MinGap":
                        myMinGap = int.Parse(parentXMLElement.ChildNodes[i].InnerText);
                        break;
                    case "TickInterval":
                        myTickInterval = int.Parse(parentXMLElement.ChildNodes[i].InnerText);
                        break;
                    case "BlueFlagWarningGapThreshold":
                        myBlueFlagWarningGapThreshold = int.Parse(parentXMLElement.ChildNodes[i].InnerText);
                        break;
                    case "BlueFlagGapGradientThreshold":
                        myBlueFlagGapGradientThreshold = double.Parse(parentXMLElement.ChildNodes[i].InnerText);
                        break;
                    case "BlueFlagWarningAudibleWarningEnabled":
                        // Text that is not a valid bool turns the warning off instead of stopping
                        // the load; the parses without try blocks throw on bad text.
                        try
                        {
                            myBlueFlagWarningAudibleWarningEnabled = bool.Parse(parentXMLElement.ChildNodes[i].InnerText);
                        }
                        catch (Exception)
                        {
                            myBlueFlagWarningAudibleWarningEnabled = false;
                        }
                        break;
                    case "BlueFlagWarningVisualWarningEnabled":
                        try
                        {
                            myBlueFlagWarningVisualWarningEnabled = bool.Parse(parentXMLElement.ChildNodes[i].InnerText);
                        }
                        catch (Exception)
                        {
                            myBlueFlagWarningVisualWarningEnabled = false;
                        }
                        break;
                    case "BlueFlagWarningToCarsAhead":
                        try
                        {
                            BlueFlagWarningToCarsAhead = bool.Parse(parentXMLElement.ChildNodes[i].InnerText);
                        }
                        catch (Exception)
                        {
                            BlueFlagWarningToCarsAhead = false;
                        }
                        break;
                    case "BlueFlagWarningToCarsBehind":
                        try
                        {
                            BlueFlagWarningToCarsBehind = bool.Parse(parentXMLElement.ChildNodes[i].InnerText);
                        }
                        catch (Exception)
                        {
                            BlueFlagWarningToCarsBehind = false;
                        }
                        break;
                    case "UseCarColorAlarm":
                        try
                        {
                            UseCarColorAlarm = bool.Parse(parentXMLElement.ChildNodes[i].InnerText);
                        }
                        catch (Exception)
                        {
                            UseCarColorAlarm = false;
                        }
                        break;
                    case "IsHorizontal":
                        _isHorizontal = bool.Parse(parentXMLElement.ChildNodes[i].InnerText);
                        break;
                    case "Offset":
                        Offset = double.Parse(parentXMLElement.ChildNodes[i].InnerText, System.Globalization.CultureInfo.InvariantCulture);
                        break;
                    case "ShowPitStopCar":
                        ShowPitStopCar = bool.Parse(parentXMLElement.ChildNodes[i].InnerText);
                        break;
                    case "NumberOfLapsAheadToShow":
                        // Goes through the setter so every existing car's lap lists are padded to
                        // the loaded count.
                        NumberOfLapsAheadToShow = int.Parse(parentXMLElement.ChildNodes[i].InnerText);
                        break;
                    case "ShowTimeToBeCatchedByReference":
                        try
                        {
                            ShowTimeToBeCatchedByReference = bool.Parse(parentXMLElement.ChildNodes[i].InnerText);
                        }
                        catch (Exception)
                        {
                            ShowTimeToBeCatchedByReference = false;
                        }
                        break;
                    case "ShowLineToBeCatchedByReference":
                        try
                        {
                            ShowLineToBeCatchedByReference = bool.Parse(parentXMLElement.ChildNodes[i].InnerText);
                        }
                        catch (Exception)
                        {
                            ShowLineToBeCatchedByReference = false;
                        }
                        break;
                    case "TrackZones":
                        // Zones are read into the same _trackZones list that the cars received in
                        // GetNewCar.
                        XMLHelperFunctions.LoadISaveableList(_trackZones, (XmlElement)parentXMLElement.ChildNodes[i], "TrackZone");
                        break;
                }
            }
        }

        public override Icon WorksheetIcon
        {
            get { return null; }
        }

        /// <summary>
        /// Returns null, so this path builds no ghost car here; the gap ghosts are built by
        /// ResetCustomGhosts and PlaceGhostBehindReference.
        /// </summary>
        protected override BaseUICar? GetNewCarForGhost(string anID, string aSuffix)
        {
            return null;
        }

        /// <summary>
        /// Click handler of the Edit Track Zones button. The dialog edits a copy of the list, so
        /// cancelling changes nothing. On OK the shared list is cleared and refilled in place, so
        /// the same instance stays in use.
        /// </summary>
        public void HandleEditTrackZones(object sender, EventArgs e)
        {
            GapTrackMapEditZonesForm createEditZones = new GapTrackMapEditZonesForm(_trackZones.ToList());
            if (createEditZones.ShowDialog() == DialogResult.OK)
            {
                _trackZones.Clear();
                _trackZones.AddRange(createEditZones.TrackZones);
            }
        }
        #endregion

        #region Inner Classes

        /// <summary>
        /// One tick from GetTickPoints: the 20-pixel line across the track, the rectangle for its
        /// label and the label text, which DrawTrack draws.
        /// </summary>
        private class TickPointElement
        {
            public TickPointElement(PointF aLineStart, PointF aLineEnd, RectangleF aTextRectangle, string aTickString)
            {
                LineStart = aLineStart;
                LineEnd = aLineEnd;
                TextRectangle = aTextRectangle;
                TickString = aTickString;
            }

            public PointF LineStart { get; set; }
            public PointF LineEnd { get; set; }
            public RectangleF TextRectangle { get; set; }
            public string TickString { get; set; }
        }


        #endregion
    }
}
