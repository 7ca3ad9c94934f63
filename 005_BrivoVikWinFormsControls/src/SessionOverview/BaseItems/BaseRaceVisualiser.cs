/*
 * Provides a generic WinForms user control that lays race data along a horizontal axis of seconds
 * or laps, with a ribbon of controls bound two-way to the control's own properties through
 * INotifyPropertyChanged. Race length, extra time, axis mode and scaling are written into one
 * options object, which the SessionOverviewTimeScale also reads, and most changes end by
 * recalculating the scale and repainting. With auto scaling on, RefreshHorizontalScale derives the
 * axis units per pixel from the parent width and the chosen auto scale mode, while manual slider
 * moves switch auto scaling off. Derived visualisers supply the options instance, fill the
 * interactive shape list and override the virtual hooks, using the protected sizing and drawing
 * helpers for their painting. The mouse handlers hit-test that shape list for cursors, moving,
 * resizing, selection and clicks.
 */
using DevComponents.DotNetBar;
using DevComponents.DotNetBar.Controls;
using BeldeVel.Core.NETStandard.Extensions;
using BeldeVel.Core.WinForms.InteractiveShapes;
using BrivoVik.WinFormsControls.SessionOverview.StrategyOverview;
using MoreLinq.Extensions;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.DataAnnotations;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using BeldeVel.Core.NETStandard.Logging;
using NLog;

namespace BrivoVik.WinFormsControls.SessionOverview.BaseItems
{
    public partial class BaseRaceVisualiser<optionsType> : UserControl, INotifyPropertyChanged where optionsType : IBaseOverviewOptions
    {
        /// <summary>
        /// Static logger for this class; CopyToClipboard writes to it when drawing to the bitmap or
        /// setting the clipboard throws.
        /// </summary>
        private static readonly ExtendedLogger logger = LogManager.LogFactory.GetCurrentClassLogger<ExtendedLogger>();
        
        #region Variables
        #region private
        /// <summary>
        /// Race length in seconds, the axis length in Time mode. UpdateRaceTimeDuration only
        /// accepts values above 576 and caps them at 180000. The constructor assigns it directly
        /// without those checks.
        /// </summary>
        double myRaceDurationSeconds;
        double myExtraTimeSeconds;
        /// <summary>
        /// Always race seconds plus 612, kept in step by the constructor and
        /// UpdateRaceTimeDuration. Only the padded value sizes the control's width and GetMaxTime;
        /// the scale and finish line use the unpadded length.
        /// </summary>
        double myRaceDurationSecondsWithPadding;
        /// <summary>
        /// The 100 is replaced by the constructor argument, so it only holds before construction
        /// finishes.
        /// </summary>
        int myRaceDurationLaps = 100;
        private eAutoScaleMode _autoScaleMode ;
        /// <summary>
        /// Fraction of the race kept on screen in Window mode; the default 1 fits the whole race.
        /// </summary>
        private double _autoScaleWindow = 1;
        private double _autoScaleWindowOffset;
        bool myTimeInSeconds;
        /// <summary>
        /// Starts at MaxValue so that ElapsedTime and DisplayTime modes, which take
        /// Math.Min(current, raceDuration), show the full race until a derived class reports
        /// progress.
        /// </summary>
        protected int myCurrentLapNumber = Int32.MaxValue;
        protected double myCurrentSessionTime = double.MaxValue;
        /// <summary>
        /// Added to myScaleHeight (30) to give HeaderHeight, the y coordinate where row content and
        /// finish lines start.
        /// </summary>
        protected int myTopControlHeight;
        int myScaleHeight = 30;
        /// <summary>
        /// Built on the same options object as this control, so its CalculateScale sees every
        /// XAxisScaling and HeightForRow change made here.
        /// </summary>
        SessionOverviewTimeScale myScale;
        /// <summary>
        /// Shapes hit-tested by the mouse handlers. Derived classes reach the live list through
        /// ListOfInteractiveShapes.
        /// </summary>
        List<IInteractiveShape> myListOfIInteractiveShapes = new List<IInteractiveShape>();
        /// <summary>
        /// Set once in the constructor and never replaced. Its XAxisScaling, XAxisMode,
        /// HeightForRow and colour flags are the state that the properties below read and write.
        /// </summary>
        private optionsType myOptions;
        /// <summary>
        /// Auto scaling is on by default, so the constructor's final RefreshHorizontalScale fits
        /// the scale at once.
        /// </summary>
        bool myIsAutoScale = true;
        private bool _autoXAxisMode;
        
        /// <summary>
        /// Raised only from the BlackBackground setter, and only when the stored flag actually
        /// flips.
        /// </summary>
        public event EventHandler BlackBackgroundChanged;
        public event PropertyChangedEventHandler PropertyChanged;

        #endregion
        #endregion
        #region Properties
        /// <summary>
        /// Gets or sets the AutoScaleWindowSize variable
        /// The auto scale window size is a percentage value of the race length that should be kept on screen during auto scaling in AutoScaleMode Window<br/> 
        /// </summary>
        public double AutoScaleWindowSize
        {
            get => _autoScaleWindow;
            set
            {
                // Unchanged values return silently so the binding round trip stops here.
                if (AutoScaleWindowSize == value)
                {
                    return;
                }

                // A zero or negative size is refused. The notification still fires so the bound
                // text box reads back and shows the stored value again.
                if (value <= 0)
                {
                    OnPropertyChanged(nameof(AutoScaleWindowSize));
                    return;
                }
               
                _autoScaleWindow = value;
                
                // A new size only matters while the Window auto scale mode is active. Otherwise it
                // is stored for later use.
                if (myIsAutoScale && _autoScaleMode == eAutoScaleMode.Window)
                {
                    RefreshHorizontalScale(isRedRequired: true);
                }

                OnPropertyChanged(nameof(AutoScaleWindowSize));
            }
        }

        /// <summary>
        /// Gets or sets the AutoScaleWindowOffset variable
        /// The auto scale window offset is a percentage value of the race length that determines when during the race we are auto scanning. If set to 0 the Window starts scanning at the start of race. 1 is at the end of the race<br/> 
        /// </summary>
        public double AutoScaleWindowOffset
        {
            get => _autoScaleWindowOffset;
            set
            {
                // With this check first, a negative value that equals the stored one cannot reach
                // the branch below.
                if (_autoScaleWindowOffset == value)
                {
                    return;
                }

                // Negative offsets are ignored without a notification.
                if (value < 0)
                {
                    return;
                }

                _autoScaleWindowOffset = value;
                OnPropertyChanged(nameof(AutoScaleWindowOffset));

                // The stored offset is reported even when no rescale follows.
                // RefreshHorizontalScale does not read the offset, so the refresh here recomputes
                // the same Window span from the size.
                if (myIsAutoScale == false || _autoScaleMode != eAutoScaleMode.Window)
                {
                    return;
                }
                
                RefreshHorizontalScale(isRedRequired: true);
            }
        }

        /// <summary>
        /// Gets or sets the AutoScaleMode variable<br/>
        /// Lap=0, Window=1<br/> 
        /// </summary>
        public eAutoScaleMode RaceAutoScaleMode
        {
            get => _autoScaleMode;
            set
            {

                // Re-selecting the current mode still raises PropertyChanged, which lets the bound
                // combo box settle back onto the stored value.
                if (_autoScaleMode == value)
                {
                    OnPropertyChanged(nameof(RaceAutoScaleMode));
                    return;
                }

                // Switching modes rescales only while auto scaling is enabled. The mode is still
                // stored when it is off, for the next time auto scaling is enabled.
                _autoScaleMode = value;
                if (myIsAutoScale)
                {
                    RefreshHorizontalScale(isRedRequired: true);
                }

                OnPropertyChanged(nameof(RaceAutoScaleMode));
            }

        }

        /// <summary>
        /// Exposes the live list itself, so derived classes add and remove shapes directly in what
        /// the mouse handlers iterate.
        /// </summary>
        protected List<IInteractiveShape> ListOfInteractiveShapes => myListOfIInteractiveShapes;

        /// <summary>
        /// Gets/sets the length of the race in seconds.
        /// </summary>
        [DisplayName("Length (laps)")]
        public double RaceDurationSeconds
        {
            get
            {
                return myRaceDurationSeconds;
            }
            set
            {
                // Compares against the getter, so re-entering the current length does not call
                // SetRaceDuration.
                if (RaceDurationSeconds == value)
                {
                    return;
                }
                
                // Passes the current extra time so both time updates in SetRaceDuration run. A
                // length of 576 or less is refused there, yet the notification below still fires,
                // making the bound box show the stored length again.
                SetRaceDuration(raceTimeDuration: value, extraTime: ExtraTimeSeconds);
                OnPropertyChanged(nameof(RaceDurationSeconds));
            }
        }
        
        /// <summary>
        /// Gets/sets the extra time of the race in seconds.
        /// </summary>
        [DisplayName("Extra Time (s)")]
        public double ExtraTimeSeconds
        {
            get
            {
                return myExtraTimeSeconds;
            }
            set
            {
                if (ExtraTimeSeconds == value)
                {
                    return;
                }
                
                // The current race length is resent with the new extra time.
                // UpdateRaceTimeDuration sees no change, so only the extra time counts toward
                // hasChanged.
                SetRaceDuration(raceTimeDuration: RaceDurationSeconds, extraTime: value);
                OnPropertyChanged(nameof(ExtraTimeSeconds));
            }
        }

        /// <summary>
        /// Gets/sets the number of laps that the race lasted for.
        /// </summary>
        [DisplayName("Length (laps)")]
        public int RaceDurationLaps
        {
            get
            {
                return myRaceDurationLaps;
            }
            set
            {

                if (RaceDurationLaps == value)
                {
                    return;
                }

                // One lap or fewer is refused. The notification makes the laps text box fall back
                // to the stored count.
                if (value <= 1)
                {
                    OnPropertyChanged(nameof(RaceDurationLaps));
                    return;
                }

                SetRaceDuration(raceLapDuration: value);
                OnPropertyChanged(nameof(RaceDurationLaps));
            }
        }

        /// <summary>
        /// Sets the length of the race in seconds.
        /// </summary>
        /// <param name="raceTimeDuration"></param>
        /// <param name="extraTime"></param>
        /// <param name="raceLapDuration"></param>
        /// <param name="aSendMessage"></param>
        public void SetRaceDuration(double? raceTimeDuration = null, double? extraTime = null, int? raceLapDuration = null, bool aSendMessage = true)
        {
            // Applies whichever durations were supplied, then reacts once if any of them really
            // changed. Setters pass aSendMessage true by default, so derived classes hear about it
            // through OnRaceDurationChanged.
            bool hasChanged = false;

            if (raceTimeDuration != null)
            {
                // The update call is placed before "|| hasChanged" so it always runs. With the
                // operands swapped, short-circuiting would skip later updates once an earlier one
                // had changed something.
                hasChanged = UpdateRaceTimeDuration(raceTimeDuration: (double)raceTimeDuration) || hasChanged;
                hasChanged = UpdateExtraTime(extraTime: (double)extraTime) || hasChanged;
            }

            if (raceLapDuration != null)
            {
                hasChanged = UpdateRaceDistanceDuration(raceDistanceDuration: (int)raceLapDuration) || hasChanged;
            }
            
            // if something changed then refresh the scale
            if (hasChanged)
            {
                if (aSendMessage)
                {
                    OnRaceDurationChanged();                    
                }

                // In auto mode the rescale also repaints. Otherwise a plain Refresh redraws with
                // the unchanged scaling against the new length.
                if (myIsAutoScale)
                {
                    RefreshHorizontalScale(isRedRequired: true);
                }
                else
                {
                    Refresh();
                }

                // All time-derived properties are announced so the hours, minutes and extra time
                // boxes resync after any change, including changes made through the hours or
                // minutes setters.
                OnPropertyChanged(nameof(RaceDurationSeconds));
                OnPropertyChanged(nameof(ExtraTimeSeconds));
                OnPropertyChanged(nameof(RaceDurationHours));
                OnPropertyChanged(nameof(RaceDurationMinutes));

            }
        }

        /// <summary>
        /// Returns true only when the lap count differs. Callers decide whether that triggers a
        /// rescale.
        /// </summary>
        private bool UpdateRaceDistanceDuration(int raceDistanceDuration)
        {
            if (raceDistanceDuration == myRaceDurationLaps)
            {
                return false;
            }

            myRaceDurationLaps = raceDistanceDuration;
            return true;
        }

        private bool UpdateRaceTimeDuration(double raceTimeDuration)
        {
            // Example: 3000 is stored with a padded value of 3612 and reports true. 500 reports
            // false and leaves both fields as they were. 200000 is capped to 180000 before the
            // comparison.
            if (raceTimeDuration <= 576d)
            {
                return false;
            }
            if (raceTimeDuration > 180000d)
            {
                raceTimeDuration = 180000d;
            }
            
            if (myRaceDurationSeconds != raceTimeDuration)
            {
                myRaceDurationSeconds = raceTimeDuration;
                myRaceDurationSecondsWithPadding = myRaceDurationSeconds + 612d;
                return true;
            }
            
            return false;
        }
        
        /// <summary>
        /// Stores any value, including negatives, and reports whether it differs from the current
        /// extra time.
        /// </summary>
        private bool UpdateExtraTime(double extraTime)
        {
            if (myExtraTimeSeconds == extraTime)
            {
                return false;
            }
            myExtraTimeSeconds = extraTime;
            return true;
        }
        
        /// <summary>
        /// Number of whole hours that the race lasts for
        /// </summary>
        public int RaceDurationHours
        {
            get
            {
                // Casting truncates toward zero, so 9000 s (2.5 h) reads as 2.
                return (int)(myRaceDurationSeconds / 3600);
            }
            set
            {
                if (RaceDurationHours == value)
                {
                    return;
                }

                if (value < 0)
                {
                    OnPropertyChanged(nameof(RaceDurationHours));
                    return;
                }

                // Keeps the fractional hour and replaces the whole hours. With 9000 s (fraction
                // 0.5) and value 4, the new length is 4.5 h = 16200 s, which goes through
                // RaceDurationSeconds and its checks.
                if ((int)Math.Floor(myRaceDurationSeconds / 3600) != value)
                {
                    var wholehours = myRaceDurationSeconds / 3600 - Math.Floor(myRaceDurationSeconds / 3600);
                    var newHours = wholehours + value;
                    RaceDurationSeconds = newHours * 3600;
                }
                OnPropertyChanged(nameof(RaceDurationHours));
            }
        }

        /// <summary>
        /// Number of minutes, excluding full hours, that the race lasts for
        /// </summary>
        public int RaceDurationMinutes
        {
            get
            {
                // Rounds the leftover fraction of an hour to minutes: 9000 s gives 0.5 × 60 = 30.
                // A length 3599 s reads 59.98, which rounds to 60.
                return (int)Math.Round((myRaceDurationSeconds / 3600 - Math.Floor(myRaceDurationSeconds / 3600)) * 60);
            }
            set
            {
                if (RaceDurationMinutes == value)
                {
                    return;
                }

                // Only 0 to 59 is accepted. Other values just re-announce so the text box reverts.
                if (value < 0 || value > 59)
                {
                    OnPropertyChanged(nameof(RaceDurationMinutes));
                    return;
                }

                if ((int)Math.Round((myRaceDurationSeconds / 3600 - Math.Floor(myRaceDurationSeconds / 3600)) * 60) != value)
                {
                    // The expression reduces to the floor of the hours. Setting 45 minutes on 9000
                    // s gives 2 + 45/60 = 2.75 h = 9900 s.
                    var wholehours = myRaceDurationSeconds / 3600 - (myRaceDurationSeconds / 3600 - Math.Floor(myRaceDurationSeconds / 3600));
                    var newHours = wholehours + value / 60.0;
                    RaceDurationSeconds = newHours * 3600;
                }
                OnPropertyChanged(nameof(RaceDurationMinutes));
            }
        }

        /// <summary>
        /// Laps per second of race. It converts a seconds-per-pixel scaling to laps-per-pixel by
        /// multiplication and back by division. For 100 laps over 3600 s it is about 0.0278.
        /// </summary>
        private double CONVERSION_TIME_TO_DISTANCE_SCALE => myRaceDurationLaps / myRaceDurationSeconds;

        /// <summary>
        /// Gets/sets the horizontal scale
        /// </summary>
        public double HorizontalResolution
        {
            get
            {
                // Without options the control reports a neutral resolution of 1.
                if (myOptions == null)
                {
                    return 1;
                }

                // Always reported in seconds per pixel. In Distance mode the stored laps-per-pixel
                // value is divided back: 0.05 laps/px with 100 laps over 3600 s gives 1.8 s/px.
                return myOptions.XAxisMode switch
                {
                    eXAxisMode.Time => myOptions.XAxisScaling,
                    eXAxisMode.Distance => myOptions.XAxisScaling / CONVERSION_TIME_TO_DISTANCE_SCALE,
                    _ => throw new NotImplementedException($"BaseRaceVisualizer does not have an implemention for eXAxisMode {myOptions.XAxisMode}")
                };
            }
            set
            {
                if (HorizontalResolution == value)
                {
                    return;
                }
                // shouldScale true makes SetHorizontalScale turn the incoming seconds-per-pixel
                // value into laps per pixel when the axis is in Distance mode.
                SetHorizontalScale(shouldScale: true, scale: value);
                OnPropertyChanged(nameof(HorizontalResolution));
            }
        }

        /// <summary>
        /// Fits the x axis into the visible width right of the titles, by the auto scale mode:
        /// the whole race (FullSession), the part run so far (ElapsedTime, DisplayTime), the share
        /// AutoScaleWindowSize of the race (Window) or one lap (Lap). Repaints when isRedRequired.
        /// </summary>
        protected void RefreshHorizontalScale(bool isRedRequired)
        {
            if (myOptions == null)
            {
                return;
            }

            // The parent's width is used when hosted because PrepareToDraw stretches this control
            // to the full race width. Fitting to its own Width would feed that stretched size back
            // into the scale.
            double visibleWidth = (Parent != null ? Parent.Width : Width) - myOptions.ElementsXOffset;
            double raceDuration = GetRaceDurationBasedOnXAxisMode(includePadding: false);
            // Progress is compared in the axis's own unit, seconds in Time mode and completed laps
            // in Distance mode.
            double current = myOptions.XAxisMode == eXAxisMode.Time ? myCurrentSessionTime : myCurrentLapNumber;
            // Example in Time mode: a 3600 s race with 100 laps gives a Lap span of 36 s and a
            // Window span of 900 s at size 0.25. In Distance mode a Lap span is 1 lap. Math.Max
            // keeps a zero lap count from dividing by zero.
            double span = _autoScaleMode switch
            {
                eAutoScaleMode.ElapsedTime or eAutoScaleMode.DisplayTime => Math.Min(current, raceDuration),
                eAutoScaleMode.Window => raceDuration * _autoScaleWindow,
                eAutoScaleMode.Lap => myOptions.XAxisMode == eXAxisMode.Time ? raceDuration / Math.Max(1, myRaceDurationLaps) : 1,
                _ => raceDuration
            };
            // Nothing changes when the control is too narrow for the title area or no progress is
            // known yet, so a zero span never produces a zero scaling.
            if (visibleWidth <= 0 || span <= 0)
            {
                return;
            }

            // Units per pixel. A 900 s span over 1000 visible pixels gives 0.9 s per pixel.
            myOptions.XAxisScaling = span / visibleWidth;
            HandleHorizontalResolutionChanged(myOptions);
            OnPropertyChanged(nameof(HorizontalResolution));
            if (isRedRequired)
            {
                Refresh();
            }
        }

        /// <summary>
        /// Writes XAxisScaling in the axis's own unit and recalculates and repaints only when the
        /// stored value actually changes.
        /// </summary>
        private void SetHorizontalScale(bool shouldScale, double scale)
        {
            if (myOptions == null)
            {
                return;
            }

            double convertedScale = scale;

            switch (myOptions.XAxisMode)
            {
                case eXAxisMode.Time:

                    convertedScale = scale;

                    break;

                case eXAxisMode.Distance:

                    // With shouldScale false the value is taken as already in laps per pixel.
                    if (shouldScale)
                    {
                        convertedScale = scale * CONVERSION_TIME_TO_DISTANCE_SCALE;
                    }
                    else
                    {
                        convertedScale = scale;
                    }
                    break;

                default:
                    throw new NotImplementedException($"BaseRaceVisualizer does not have an implemention for eXAxisMode {myOptions.XAxisMode}");
            }

            if (myOptions.XAxisScaling != convertedScale)
            {
                myOptions.XAxisScaling = convertedScale;
                HandleHorizontalResolutionChanged(myOptions);
                Refresh();
            }
        }

        /// <summary>
        /// Row height in pixels, taken from and written to the options' HeightForRow.
        /// </summary>
        public double VerticalResolution
        {
            get
            {
                if (myOptions == null)
                {
                    return 1;
                }

                return myOptions.HeightForRow;
            }
            set
            {
                if (VerticalResolution == value)
                {
                    return;
                }
                SetVerticalScale(shouldScale: true, scale: value);
                OnPropertyChanged(nameof(VerticalResolution));
            }
        }

        /// <summary>
        /// The double is truncated to whole pixels, so 49.7 becomes 49, and the comparison runs on
        /// that integer.
        /// </summary>
        private void SetVerticalScale(bool shouldScale, double scale)
        {
            if (myOptions == null)
            {
                return;
            }

            if (myOptions.HeightForRow != (int)scale)
            {
                myOptions.HeightForRow = (int)scale;
                HandleVerticalResolutionChanged(myOptions);
                Refresh();
            }
        }

        /// <summary>
        /// A display flag for derived classes. It is announced even when unchanged, so the bound
        /// check box always resyncs.
        /// </summary>
        public bool TimeInSeconds
        {
            get
            {
                return myTimeInSeconds;
            }
            set
            {
                if (myTimeInSeconds != value)
                {
                    myTimeInSeconds = value;
                    // The derived hook runs before the repaint so derived state is rebuilt first.
                    HandleLapTimeInSecondsChanged();
                    Refresh();
                }

                OnPropertyChanged(nameof(TimeInSeconds));
            }
        }

        public bool BlackBackground
        {
            get
            {
                return myOptions.BlackBackground;
            }
            set
            {
                if (BlackBackground == value)
                {
                    return;
                }

                // The colour is read back by PrepareToDraw, DrawFinishLine and
                // DrawRowHeaderBorder, so a repaint follows the change.
                if (value != myOptions.BlackBackground)
                {
                    myOptions.BlackBackground = value;
                    BlackBackgroundChanged?.Invoke(sender: this, e: new EventArgs());
                    Refresh();
                }
                OnPropertyChanged(nameof(BlackBackground));
            }
        }

        public bool OutlineRows
        {
            get
            {
                return myOptions.OutlineRows;
            }
            set
            {
                if (OutlineRows == value)
                {
                    return;
                }

                if (value != myOptions.OutlineRows)
                {
                    myOptions.OutlineRows = value;
                    Refresh();
                }
                OnPropertyChanged(nameof(OutlineRows));
            }
        }

        /// <summary>
        /// Setting this moves HeaderHeight and with it where the scale, finish line and rows begin.
        /// </summary>
        public int TopControlHeight
        {
            get
            {
                return myTopControlHeight;
            }
            set
            {
                if (myTopControlHeight != value)
                {
                    myTopControlHeight = value;
                    Refresh();
                }

                OnPropertyChanged(nameof(TopControlHeight));
            }
        }

        /// <summary>
        /// Sets the X Scale to display time or distance on the scale.
        /// </summary>
        public bool DistanceMode
        {
            get
            {
                return myOptions.XAxisMode == eXAxisMode.Distance;
            }
            set
            {
                if (DistanceMode == value)
                {
                    return;
                }

                // The mode is switched before the resolution is read back, which makes the getter
                // and setter convert the scaling. Example: 1.8 s/px in Time mode becomes 1.8 ×
                // (100/3600) = 0.05 laps/px after the switch.
                if (value == true && myOptions.XAxisMode != eXAxisMode.Distance)
                {
                    myOptions.XAxisMode = eXAxisMode.Distance;
                    HorizontalResolution = HorizontalResolution * CONVERSION_TIME_TO_DISTANCE_SCALE;

                    OnPropertyChanged(nameof(DistanceMode));
                } 
                else if (value == false && myOptions.XAxisMode != eXAxisMode.Time)
                {
                    // The reverse path: in Time mode the getter returns the raw 0.05, and dividing
                    // by the laps-per-second factor stores 1.8 s/px again.
                    myOptions.XAxisMode = eXAxisMode.Time;
                    HorizontalResolution = HorizontalResolution / CONVERSION_TIME_TO_DISTANCE_SCALE;

                    OnPropertyChanged(nameof(DistanceMode));
                }
            }
        }

        /// <summary>
        /// Pixels above the content area: the top controls plus the 30 pixel scale strip.
        /// </summary>
        protected int HeaderHeight => myTopControlHeight + myScaleHeight;
        
        public optionsType RaceVisualiserOptions => myOptions;

        public bool AutoHorizontalScale
        {
            get
            {
                return myIsAutoScale;
            }
            // Turning auto scaling on refits immediately. Turning it off keeps whatever scaling is
            // current.
            set
            {
                if (value != myIsAutoScale)
                {
                    myIsAutoScale = value;

                    if (myIsAutoScale)
                    {
                        RefreshHorizontalScale(isRedRequired: true);
                    }
                }

                OnPropertyChanged(nameof(AutoHorizontalScale));
            }
        }
        
        public bool AutoXAxisMode
        {
            get=>_autoXAxisMode;
            set
            {
                if (_autoXAxisMode == value)
                {
                    return;
                }

                if (_autoXAxisMode == value)
                {
                    return;
                }
                
                // Stored and announced before the derived hook runs, so the hook reads the new
                // value.
                _autoXAxisMode = value;
                
                OnPropertyChanged(nameof(AutoXAxisMode));
                
                AfterUpdateAutoXAxisMode();
                
            }
        }

        #endregion

        /// <summary>
        /// Called after AutoXAxisMode changes. The base class has no reaction.
        /// </summary>
        protected virtual void AfterUpdateAutoXAxisMode()
        {
            
        }

        #region Constructor
        /// <summary>
        /// default(optionsType) is null for reference types, which sends construction to
        /// GetNewOptionsInstance.
        /// </summary>
        public BaseRaceVisualiser(double aRaceDuration, int raceDurationLaps) : this(aRaceDuration, raceDurationLaps, anOptions: default) { }

        public BaseRaceVisualiser(double aRaceDuration, int raceDurationLaps, optionsType anOptions)
        {
            InitializeComponent();
            // Double buffering with all painting in WM_PAINT keeps the frequent Refresh calls from
            // flickering.
            SetStyle(ControlStyles.OptimizedDoubleBuffer, true);
            SetStyle(ControlStyles.AllPaintingInWmPaint, true);

            if (anOptions == null)
            {
                // This virtual call runs the derived override before the derived constructor body,
                // so the override cannot rely on anything that body sets.
                myOptions = GetNewOptionsInstance();
            }
            else
            {
                myOptions = anOptions;
            }

            myRaceDurationLaps = raceDurationLaps;
            myRaceDurationSeconds = aRaceDuration;
            myRaceDurationSecondsWithPadding = myRaceDurationSeconds + 612d;

            // The seconds display starts from the user's stored default.
            myTimeInSeconds = WinFormsControlsUserOptions.DefaultScoreboardDisplaySeconds;
            // The scale needs the options object, so it is built after myOptions is assigned.
            myScale = new SessionOverviewTimeScale(myOptions);

            // Each entry pairs a display name (Item1), taken from the enum member's
            // DisplayAttribute, with the enum value (Item2). SelectedValue is bound to
            // RaceAutoScaleMode, so picking an entry sets the mode.
            cmb_AutoScaleMode.DisplayMember = "Item1";
            cmb_AutoScaleMode.ComboBoxEx.ValueMember = "Item2";
            cmb_AutoScaleMode.ComboBoxEx.DataSource = Enum.GetValues(typeof(eAutoScaleMode)).Cast<Enum>().Select(x => new Tuple<String, Enum>(x.GetAttribute<DisplayAttribute>().Name, x)).ToList();
            cmb_AutoScaleMode.ComboBoxEx.DataBindings.Add(propertyName: "SelectedValue", dataSource: this, dataMember: nameof(RaceAutoScaleMode), formattingEnabled: false, updateMode: DataSourceUpdateMode.OnPropertyChanged);

            // OnPropertyChanged update mode writes each edit straight into the property. Rejected
            // values come back through the PropertyChanged the setters raise.
            tb_RaceDurationHours.DataBindings.Add(new Binding(propertyName: "Text", dataSource: this, dataMember: nameof(RaceDurationHours), formattingEnabled: true, dataSourceUpdateMode: DataSourceUpdateMode.OnPropertyChanged));
            tb_RaceDurationLaps.DataBindings.Add(new Binding(propertyName: "Text", dataSource: this, dataMember: nameof(RaceDurationLaps), formattingEnabled: true, dataSourceUpdateMode: DataSourceUpdateMode.OnPropertyChanged));
            tb_ExtraTime.DataBindings.Add(new Binding(propertyName: "Text", dataSource: this, dataMember: nameof(ExtraTimeSeconds), formattingEnabled: true, dataSourceUpdateMode: DataSourceUpdateMode.OnPropertyChanged));

            var rdm_binding = new Binding(propertyName: "Text", dataSource: this, dataMember: nameof(RaceDurationMinutes), formattingEnabled: true, dataSourceUpdateMode: DataSourceUpdateMode.OnPropertyChanged);
            tb_RaceDurationMinutes.DataBindings.Add(rdm_binding);
            // The slider drives HorizontalResolution, which is in seconds per pixel whatever the
            // axis mode.
            sli_HorizontalResolution.DataBindings.Add(new Binding(propertyName: "Value", dataSource: this, dataMember: nameof(HorizontalResolution), formattingEnabled: true, dataSourceUpdateMode: DataSourceUpdateMode.OnPropertyChanged));
            sli_VerticalResolution.DataBindings.Add(new Binding(propertyName: "Value", dataSource: this, dataMember: nameof(VerticalResolution), formattingEnabled: true, dataSourceUpdateMode: DataSourceUpdateMode.OnPropertyChanged));
            chb_LapTimeInSeconds.DataBindings.Add(new Binding(propertyName: "CheckedBindable", dataSource: this, dataMember: nameof(TimeInSeconds), formattingEnabled: false, dataSourceUpdateMode: DataSourceUpdateMode.OnPropertyChanged));
            chb_AutoScale.DataBindings.Add(propertyName: "CheckedBindable", dataSource: this, dataMember: nameof(AutoHorizontalScale), formattingEnabled: false, updateMode: DataSourceUpdateMode.OnPropertyChanged);
            chb_AutoXAxisMode.DataBindings.Add(propertyName: "CheckedBindable", dataSource: this,
                dataMember: nameof(AutoXAxisMode), formattingEnabled: false, updateMode: DataSourceUpdateMode.OnPropertyChanged);
            chb_BlackBackground.DataBindings.Add(propertyName: "CheckedBindable", dataSource: this, dataMember: nameof(BlackBackground), formattingEnabled: false, updateMode: DataSourceUpdateMode.OnPropertyChanged);
            chb_DistanceMode.DataBindings.Add(propertyName: "CheckedBindable", dataSource: this, dataMember: nameof(DistanceMode), formattingEnabled: false, updateMode: DataSourceUpdateMode.OnPropertyChanged);
            chb_OutlineCars.DataBindings.Add(new Binding(propertyName: "CheckedBindable", dataSource: this, dataMember: nameof(OutlineRows), formattingEnabled: true, dataSourceUpdateMode: DataSourceUpdateMode.OnPropertyChanged));
            tb_AutoScaleWindowSize.DataBindings.Add("Text", this, nameof(AutoScaleWindowSize), true, DataSourceUpdateMode.OnPropertyChanged);
            tb_AutoScaleWindowOffset.DataBindings.Add("Text", this, nameof(AutoScaleWindowOffset), true, DataSourceUpdateMode.OnPropertyChanged);

            // Only the minutes box gets the zero-padding formatter.
            rdm_binding.Format += HandleMinutesBindingFormat;

            SizeChanged += HandleSizeChanged;
            MouseMove += HandleMouseMove;
            MouseDown += HandleMouseDown;
            MouseUp += HandleMouseUp;

            MouseDoubleClick += HandleMouseDoubleClick;
            MouseClick += HandleMouseClick;

            // The horizontal slider turns auto scaling off when moved by the user. See
            // sli_HorizontalResolution_ValueChanging.
            sli_HorizontalResolution.ValueChanging += sli_HorizontalResolution_ValueChanging;
            sli_VerticalResolution.ValueChanging += sli_VerticalResolution_ValueChanging;
            btn_CopyToClipboard.Click += btn_CopyToClipboard_Click;

            // Fits the scale to the initial size. This does nothing while the options are null or
            // the span is zero.
            RefreshHorizontalScale(isRedRequired: true);
        }

        #region Event handlers

        /// <summary>
        /// Pads the minutes to two digits for display, turning 5 into "05"; 30 is left as is.
        /// </summary>
        private void HandleMinutesBindingFormat(Object sender, ConvertEventArgs e)
        {
            var val = e.Value.ToString();

            while (val.Length < 2)
            {
                val = "0" + val;
            }

            e.Value = val;
        }

        #endregion

        /// <summary>
        /// Detaches the bindings of the hours box, the horizontal slider and the seconds check box.
        /// Derived classes can extend it.
        /// </summary>
        public virtual void Close()
        {
            tb_RaceDurationHours.DataBindings.Clear();
            sli_HorizontalResolution.DataBindings.Clear();
            chb_LapTimeInSeconds.DataBindings.Clear();
        }

        /// <summary>
        /// Each derived visualiser must override this whenever it is constructed without an options
        /// object.
        /// </summary>
        protected virtual optionsType GetNewOptionsInstance()
        {
            // this is just a "safety" - it should never get called when we overload the base class correctly in derived classes
            throw new MissingMethodException($"GetNewOptionsInstance must be overridden in all derived race visualizers");
        }

        /// <summary>
        /// Hook run when TimeInSeconds changes, before the repaint.
        /// </summary>
        protected virtual void HandleLapTimeInSecondsChanged()
        {
            // base class does nothing
        }

        #endregion

        #region Draw methods

        /// <summary>
        /// Any size change, including the one PrepareToDraw makes, refits the scale to the new
        /// width and repaints.
        /// </summary>
        public void HandleSizeChanged(object sender, EventArgs e)
        {
            RefreshHorizontalScale(isRedRequired: true);
        }

        /// <summary>
        /// Grows the control to at least the parent's visible area, or larger when the content or
        /// the padded race needs more room, and sets the background colour.
        /// </summary>
        protected void PrepareToDraw(int aHeightOfContent)
        {
            if (Parent == null)
            {
                return;
            }

            double parentHeight = 1;
            double parentWidth = 1;
            if (Parent != null)
            {
                parentHeight = Parent.Height;
                parentWidth = Parent.Width;
                // When the parent scrolls, 17 pixels are taken off for each visible scroll bar,
                // provided the dimension is above 18.
                if (typeof(ScrollableControl).IsAssignableFrom(Parent.GetType()))
                {
                    ScrollableControl scroller = (ScrollableControl)Parent;
                    if (scroller.VerticalScroll.Visible && parentWidth > 18)
                    {
                        parentWidth -= 17;
                    }

                    if (scroller.HorizontalScroll.Visible && parentHeight > 18)
                    {
                        parentHeight -= 17;
                    }
                }
            }

            // Height is the header plus the caller's content height, but never less than the
            // parent's height.
            double newHeight = Math.Max(HeaderHeight + aHeightOfContent, parentHeight);
            double newWidth = Math.Max(GetRightMostPointFromScale(), parentWidth);
            // Width is clamped to Int16.MaxValue (32767) pixels however long the race or fine the
            // scale.
            if (newWidth > Int16.MaxValue)
            {
                newWidth = Int16.MaxValue;
            }
            Size = new Size(width: (int)newWidth, height: (int)newHeight);

            if (myOptions.BlackBackground)
            {
                BackColor = Color.Black;
            }
            else
            {
                BackColor = Color.White;
            }
        }
        
        /// <summary>
        /// Example: a padded 4212 s at 1.8 s/px is 2340 pixels, plus an ElementsXOffset of 200
        /// gives 2540.
        /// </summary>
        protected virtual double GetRightMostPointFromScale()
        {
            return GetRaceDurationBasedOnXAxisMode(includePadding: true) * (1 / myOptions.XAxisScaling) + myOptions.ElementsXOffset;
        }

        /// <summary>
        /// Returns the axis length in its own unit. Padding applies only in Time mode; Distance
        /// mode always returns the lap count.
        /// </summary>
        private double GetRaceDurationBasedOnXAxisMode(bool includePadding)
        {
            return myOptions.XAxisMode switch
            {
                eXAxisMode.Time => includePadding? myRaceDurationSecondsWithPadding: myRaceDurationSeconds,
                eXAxisMode.Distance => myRaceDurationLaps,
                _ => throw new NotImplementedException($"BaseRaceVisualizer does not have an implemention for eXAxisMode {myOptions.XAxisMode}")
            };
        }

        /// <summary>
        /// Derived classes may override this; the base returns the padded axis length.
        /// </summary>
        protected virtual double GetMaxTime()
        {
            return GetRaceDurationBasedOnXAxisMode(includePadding:true);
        }

        /// <summary>
        /// Only stores the time. Nothing is rescaled until RefreshHorizontalScale next runs.
        /// </summary>
        protected virtual void UpdateCurrentSessionTime(double aCurrentSessionTime)
        {
            myCurrentSessionTime = aCurrentSessionTime;
        }

        /// <summary>
        /// Only stores the lap count, which ElapsedTime and DisplayTime modes read in Distance
        /// mode.
        /// </summary>
        protected virtual void UpdateCurrentLapsCompleted(int numberOfLapsCompleted)
        {
            myCurrentLapNumber = numberOfLapsCompleted;
        }

        /// <summary>
        /// The scale is painted over the unpadded race length.
        /// </summary>
        protected void DrawScale(Graphics g)
        {
            myScale.PaintScale(g, Size, GetRaceDurationBasedOnXAxisMode(false), myScaleHeight, myTopControlHeight);
        }

        protected void DrawFinishLine(Graphics g)
        {
            // Three 4 pixel lines are drawn first in the background colour at offset −4, 0 and +4,
            // then overdrawn with dashes in the contrasting colour.
            int lineWidth = 4;
            Color baseColor = Color.White;
            if (myOptions.BlackBackground)
            {
                baseColor = Color.Black;
            }
            using (Pen penLineLeft = new Pen(color: baseColor, width: lineWidth))
            {
                // Race end in pixels: duration divided by units per pixel plus the title offset.
                double offset = GetRaceDurationBasedOnXAxisMode(includePadding: false) * (1 / myOptions.XAxisScaling) + myOptions.ElementsXOffset;
                g.DrawLine(pen: penLineLeft, pt1: new Point(x: (int)(offset - lineWidth), y: HeaderHeight), pt2: new Point(x: (int)(offset - lineWidth), y: Height));
                g.DrawLine(pen: penLineLeft, pt1: new Point(x: (int)offset, y: HeaderHeight), pt2: new Point(x: (int)offset, y: Height));
                g.DrawLine(pen: penLineLeft, pt1: new Point(x: (int)(offset + lineWidth), y: HeaderHeight), pt2: new Point(x: (int)(offset + lineWidth), y: Height));
            }

            baseColor = Color.Black;
            if (myOptions.BlackBackground)
            {
                baseColor = Color.White;
            }

            // GDI+ dash lengths are multiples of pen width, so {1, 1} gives 4 pixel dashes and 4
            // pixel gaps. The middle line starts 4 pixels lower, so its dashes alternate with
            // those of its neighbours.
            float[] dashValues = { 1, 1 };
            using (Pen penLineRight = new Pen(color: baseColor, width: lineWidth))
            {
                double offset = GetRaceDurationBasedOnXAxisMode(includePadding: false) * (1 / myOptions.XAxisScaling) + myOptions.ElementsXOffset;
                penLineRight.DashPattern = dashValues;
                g.DrawLine(pen: penLineRight, pt1: new Point(x: (int)(offset - lineWidth), y: HeaderHeight), pt2: new Point(x: (int)(offset - lineWidth), y: Height));
                g.DrawLine(pen: penLineRight, pt1: new Point(x: (int)offset, y: HeaderHeight + lineWidth), pt2: new Point(x: (int)offset, y: Height));
                g.DrawLine(pen: penLineRight, pt1: new Point(x: (int)(offset + lineWidth), y: HeaderHeight), pt2: new Point(x: (int)(offset + lineWidth), y: Height));
            }
        }

        /// <summary>
        /// Draws a 4 pixel vertical line in the contrasting colour at the title offset, moved by
        /// the caller's scroll offset.
        /// </summary>
        protected void DrawRowHeaderBorder(Graphics g, int aScrollOffset)
        {
            using (Pen penLineRight = new Pen(color: myOptions.BlackBackground ? Color.White : Color.Black, width: 4))
            {
                g.DrawLine(pen: penLineRight, pt1: new Point(x: myOptions.ElementsXOffset + aScrollOffset, y: 0), pt2: new Point(x: myOptions.ElementsXOffset + aScrollOffset, y: Height));
            }
        }
        #endregion

        /// <summary>
        /// Recalculates the scale. Overrides should call the base so the scale strip stays
        /// consistent with the new scaling.
        /// </summary>
        protected virtual void HandleHorizontalResolutionChanged(optionsType anOptions)
        {
            myScale.CalculateScale();
        }

        protected virtual void HandleVerticalResolutionChanged(optionsType anOptions)
        {
            myScale.CalculateScale();
        }

        #region Event handling

        /// <summary>
        /// Only user-driven changes disable auto scaling. Code and binding updates report
        /// eEventSource.Code, so auto scaling can keep writing the slider without switching itself
        /// off.
        /// </summary>
        void sli_HorizontalResolution_ValueChanging(object sender, CancelIntValueEventArgs e)
        {
            // make sure auto scaling does not interfere with the manual changes
            if (e.EventSource != eEventSource.Code)
            {
                AutoHorizontalScale = false;
            }
        }

        void sli_VerticalResolution_ValueChanging(object sender, CancelIntValueEventArgs e)
        {
            var eventSource = e.EventSource;
        }

        #region Copy to clipboard
        /// <summary>
        /// Renders the control's client area to a bitmap and puts it on the clipboard. If either
        /// step throws, the error is logged and no alert is shown.
        /// </summary>
        private void CopyToClipboard()
        {
            // Create a Bitmap and draw the control on it.  
            Bitmap bitmap = new Bitmap(ClientSize.Width, ClientSize.Height);
            try
            {
                DrawToBitmap(bitmap, ClientRectangle);
            }
            catch (Exception ex)
            {
                logger.Error(ex, "{6FEC0535-4401-41A6-A44A-C7F319B706DB}", "Error drawing base race visualizer to a bitmap");
                return;
            }

            try
            {
                Clipboard.SetImage(bitmap);
            }
            catch (Exception ex)
            {
                logger.Error(ex, "{5E6114C7-9A03-4CE2-97AF-A72CAA65719B}", "Error copying base race visualizer bitmap to the Clipboard");
                return;
            }

            DesktopAlert.Show(message: "The strategy overview has been copied to your clipboard", colorScheme: eDesktopAlertColor.Gray, position: eAlertPosition.TopRight);
        }
        #endregion

        /// <summary>
        /// Toggled around the clipboard capture and announced through PropertyChanged.
        /// </summary>
        private bool _ignoreScrollOffset;
        protected bool IgnoreScrollOffset
        {
            get => _ignoreScrollOffset;
            set
            {
                if (_ignoreScrollOffset == value)
                {
                    return;
                }
                
                _ignoreScrollOffset = value;
                OnPropertyChanged(nameof(IgnoreScrollOffset));
            }
        }

        private void btn_CopyToClipboard_Click(object sender, EventArgs e)
        {
            // The parent is repainted with the flag set before the capture and repainted again
            // after it is cleared, so only the snapshot is drawn in that state.
            IgnoreScrollOffset = true;
            Parent.Refresh();
            CopyToClipboard();
            IgnoreScrollOffset = false;
            Parent.Refresh();
        }

        #region Mouse event handling

        /// <summary>
        /// Iterates over a copy so derived callbacks may change the shape list. A later shape
        /// overrides an earlier one's cursor, and a repaint happens only when a shape was hovered
        /// or dragged.
        /// </summary>
        private void HandleMouseMove(object sender, MouseEventArgs e)
        {
            var newCursor = Cursors.Arrow;
            var isHandled = false;

            foreach (IInteractiveShape shape in myListOfIInteractiveShapes.ToList())
            {
                if (shape.IsCollision(e.Location))
                {
                    var rect = shape.BoundingRect;
                    // Within 5 pixels of a shape's right edge, a resizable shape offers width
                    // resizing, which takes priority over moving.
                    if (Math.Abs(e.Location.X - (rect.X + rect.Width)) < 5 && shape.AllowResize)
                    {
                        newCursor = Cursors.SizeWE;
                        isHandled = true;
                    }
                    else if (shape.AllowMove)
                    {
                        newCursor = Cursors.SizeAll;
                        isHandled = true;
                    }
                }

                if (shape.Dragging)
                {
                    switch (shape.DraggingMode)
                    {
                        case eDraggingMode.Position:
                            // MouseOffset, captured on mouse down, keeps the grab point under the
                            // cursor while the shape moves.
                            shape.Location = new Point(e.Location.X - shape.MouseOffset.X, e.Location.Y - shape.MouseOffset.Y);

                            ItemDragging(shape, eDraggingMode.Position, e);
                            isHandled = true;
                            break;

                        case eDraggingMode.Width:
                            var r = shape.BoundingRect;
                            // The new width runs from the shape's left edge to the cursor and is
                            // clamped at 0 when the cursor crosses left of it.
                            var newWidth = e.Location.X - r.X;
                            if (newWidth < 0)
                            {
                                newWidth = 0;
                            }
                            shape.SetNewResizedWidth(newWidth);
                            ItemDragging(shape, eDraggingMode.Width, e);
                            isHandled = true;
                            break;
                    }
                }
            }

            Cursor = newCursor;
            if (isHandled)
            {
                Refresh();
            }
        }

        /// <summary>
        /// The item is being dragged. The mouse event still has the initial location before the dragging started
        /// </summary>
        /// <param name="aShape"></param>
        /// <param name="aDragMode"></param>
        /// <param name="e"></param>
        protected virtual void ItemDragging(IInteractiveShape aShape, eDraggingMode aDragMode, MouseEventArgs e)
        {
            // base does nothing
        }

        /// <summary>
        /// Every shape under the cursor is selected and starts dragging; all others are deselected.
        /// The mode follows the same 5 pixel edge rule as the cursor, and a shape that can neither
        /// resize nor move stays selected but not dragging.
        /// </summary>
        private void HandleMouseDown(object sender, MouseEventArgs e)
        {
            foreach (IInteractiveShape shape in myListOfIInteractiveShapes.ToList())
            {
                if (shape.IsCollision(e.Location))
                {
                    shape.Dragging = true;
                    var rect = shape.BoundingRect;
                    var offset = new Point(e.Location.X - rect.X, e.Location.Y - rect.Y);
                    shape.MouseOffset = offset;
                    if (Math.Abs(e.Location.X - (rect.X + rect.Width)) < 5 && shape.AllowResize)
                    {
                        shape.DraggingMode = eDraggingMode.Width;
                    }
                    else if (shape.AllowMove)
                    {
                        shape.DraggingMode = eDraggingMode.Position;
                    }
                    else
                    {
                        shape.Dragging = false;
                    }

                    shape.IsSelected = true;
                }
                else
                {
                    shape.IsSelected = false;
                }
            }
        }

        /// <summary>
        /// Ends every drag. Only position drags report completion and reset their mode to None;
        /// width drags end without the callback.
        /// </summary>
        private void HandleMouseUp(object sender, MouseEventArgs e)
        {
            foreach (IInteractiveShape shape in myListOfIInteractiveShapes.ToList())
            {
                if (shape.Dragging)
                {
                    shape.Dragging = false;
                    if (shape.DraggingMode == eDraggingMode.Position)
                    {
                        ItemDraggingCompleted(shape, shape.DraggingMode, e);
                        shape.DraggingMode = eDraggingMode.None;
                    }
                }
            }
        }

        /// <summary>
        /// The item has been moved. The mouse event still has the initial location before the dragging started
        /// </summary>
        /// <param name="aShape"></param>
        /// <param name="aDragMode"></param>
        /// <param name="e"></param>
        protected virtual void ItemDraggingCompleted(IInteractiveShape aShape, eDraggingMode aDragMode, MouseEventArgs e)
        {
            // base does nothing
        }

        /// <summary>
        /// Visible shapes under the cursor get the double click. Every StrategyOverviewCar not hit
        /// gets HandleAdditionalItemClick instead.
        /// </summary>
        private void HandleMouseDoubleClick(object sender, MouseEventArgs e)
        {
            foreach (IInteractiveShape shape in myListOfIInteractiveShapes.ToList())
            {
                if (shape.Visible && shape.IsCollision(e.Location))
                {
                    shape.HandleDoubleClick(e);
                }
                else
                {
                    if (shape is StrategyOverviewCar car)
                    {
                        car.HandleAdditionalItemClick(sender, e);
                    }
                }
            }
        }

        /// <summary>
        /// Hit shapes handle the click and are then reported to OnItemClicked. Cars that were not
        /// hit receive HandleAdditionalItemClick only for the right button.
        /// </summary>
        private void HandleMouseClick(object sender, MouseEventArgs e)
        {
            foreach (IInteractiveShape shape in myListOfIInteractiveShapes.ToList())
            {
                if (shape.Visible && shape.IsCollision(e.Location))
                {
                    shape.HandleMouseClick(e);
                    OnItemClicked(shape, e);
                }
                else
                {
                    if (shape is StrategyOverviewCar car && e.Button == MouseButtons.Right)
                    {
                        car.HandleAdditionalItemClick(sender, e);
                    }
                }
            }
        }

        /// <summary>
        /// Hook called for each visible shape under a click, after the shape's own handler.
        /// </summary>
        protected virtual void OnItemClicked(IInteractiveShape item, MouseEventArgs e)
        {
            // do nothing in the base class
        }
        #endregion

        #endregion

        #region Notify other classes
        /// <summary>
        /// Called from SetRaceDuration when a duration changed and aSendMessage is true.
        /// </summary>
        protected virtual void OnRaceDurationChanged()
        {
            // do nothing in the base class
        }

        /// <summary>
        /// Every bound ribbon control listens to this event, so each setter's notification
        /// refreshes its control.
        /// </summary>
        protected void OnPropertyChanged(string propertyName)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }
        #endregion

        #region Windows Form designer
        /// <summary>
        /// Disposes the designer container along with the control.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Builds the ribbon bar with five top-level groups: the copy button, the scale sliders
        /// with the duration boxes, the display check boxes, the auto options, and the auto-scale
        /// mode and window boxes. The extra time row and the replay label are hidden. The
        /// horizontal slider runs from 1 to 80 starting at 7, and the vertical slider runs from 15
        /// to 150 starting at 50.
        /// </summary>
        private void InitializeComponent()
        {
            this.rbn_1 = new DevComponents.DotNetBar.RibbonBar();
            this.btn_CopyToClipboard = new DevComponents.DotNetBar.ButtonItem();
            this.ItemContainer8 = new DevComponents.DotNetBar.ItemContainer();
            this.ItemContainer7 = new DevComponents.DotNetBar.ItemContainer();
            this.sli_HorizontalResolution = new DevComponents.DotNetBar.SliderItem();
            this.lbl_ReplaySpeed = new DevComponents.DotNetBar.LabelItem();
            this.ItemContainer72 = new DevComponents.DotNetBar.ItemContainer();
            this.sli_VerticalResolution = new DevComponents.DotNetBar.SliderItem();
            this.ItemContainer25 = new DevComponents.DotNetBar.ItemContainer();
            this.LabelItem7 = new DevComponents.DotNetBar.LabelItem();
            this.tb_RaceDurationHours = new DevComponents.DotNetBar.TextBoxItem();
            this.LabelItem1 = new DevComponents.DotNetBar.LabelItem();
            this.tb_RaceDurationMinutes = new DevComponents.DotNetBar.TextBoxItem();
            this.itemContainer12 = new DevComponents.DotNetBar.ItemContainer();
            this.labelItem5 = new DevComponents.DotNetBar.LabelItem();
            this.tb_RaceDurationLaps = new DevComponents.DotNetBar.TextBoxItem();
            this.itemContainerExtraTime = new DevComponents.DotNetBar.ItemContainer();
            this.labelItemExtraTime = new DevComponents.DotNetBar.LabelItem();
            this.tb_ExtraTime = new DevComponents.DotNetBar.TextBoxItem();
            this.ItemContainer2 = new DevComponents.DotNetBar.ItemContainer();
            this.ItemContainer3 = new DevComponents.DotNetBar.ItemContainer();
            this.chb_LapTimeInSeconds = new DevComponents.DotNetBar.CheckBoxItem();
            this.ItemContainer4 = new DevComponents.DotNetBar.ItemContainer();
            this.chb_BlackBackground = new DevComponents.DotNetBar.CheckBoxItem();
            this.ItemContainer1 = new DevComponents.DotNetBar.ItemContainer();
            this.chb_DistanceMode = new DevComponents.DotNetBar.CheckBoxItem();
            this.itemContainer5 = new DevComponents.DotNetBar.ItemContainer();
            this.itemContainer13 = new DevComponents.DotNetBar.ItemContainer();
            this.chb_AutoXAxisMode = new DevComponents.DotNetBar.CheckBoxItem();
            this.itemContainer6 = new DevComponents.DotNetBar.ItemContainer();
            this.chb_AutoScale = new DevComponents.DotNetBar.CheckBoxItem();
            this.itemContainer9 = new DevComponents.DotNetBar.ItemContainer();
            this.labelItem2 = new DevComponents.DotNetBar.LabelItem();
            this.cmb_AutoScaleMode = new DevComponents.DotNetBar.ComboBoxItem();
            this.itemContainer52 = new DevComponents.DotNetBar.ItemContainer();
            this.itemContainer10 = new DevComponents.DotNetBar.ItemContainer();
            this.labelItem3 = new DevComponents.DotNetBar.LabelItem();
            this.tb_AutoScaleWindowSize = new DevComponents.DotNetBar.TextBoxItem();
            this.itemContainer11 = new DevComponents.DotNetBar.ItemContainer();
            this.labelItem4 = new DevComponents.DotNetBar.LabelItem();
            this.tb_AutoScaleWindowOffset = new DevComponents.DotNetBar.TextBoxItem();
            this.chb_ShowCarOutlines = new DevComponents.DotNetBar.ItemContainer();
            this.chb_OutlineCars = new DevComponents.DotNetBar.CheckBoxItem();
            this.SuspendLayout();
            // rbn_1
            this.rbn_1.AutoOverflowEnabled = true;
            this.rbn_1.BackgroundMouseOverStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.rbn_1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.rbn_1.ContainerControlProcessDialogKey = true;
            this.rbn_1.DragDropSupport = true;
            this.rbn_1.Items.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.btn_CopyToClipboard,
            this.ItemContainer8,
            this.ItemContainer2,
            this.itemContainer5,
            this.itemContainer52});
            this.rbn_1.ItemSpacing = 4;
            this.rbn_1.LicenseKey = "<DOTNETBAR-LICENSE-KEY>";
            this.rbn_1.Location = new System.Drawing.Point(209, 199);
            this.rbn_1.Name = "rbn_1";
            this.rbn_1.Size = new System.Drawing.Size(967, 100);
            this.rbn_1.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2013;
            this.rbn_1.TabIndex = 7;
            this.rbn_1.Text = "Appearance";
            this.rbn_1.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.rbn_1.TitleStyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // btn_CopyToClipboard
            this.btn_CopyToClipboard.GlobalItem = false;
            this.btn_CopyToClipboard.Image = global::BrivoVik.WinFormsControls.Properties.Resources.Camera_48;
            this.btn_CopyToClipboard.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top;
            this.btn_CopyToClipboard.Name = "btn_CopyToClipboard";
            this.btn_CopyToClipboard.SubItemsExpandWidth = 14;
            this.btn_CopyToClipboard.Text = "Copy to Clipboard";
            // ItemContainer8
            this.ItemContainer8.BackgroundStyle.BorderBottomWidth = 1;
            this.ItemContainer8.BackgroundStyle.BorderColor2SchemePart = DevComponents.DotNetBar.eColorSchemePart.BarDockedBorder;
            this.ItemContainer8.BackgroundStyle.BorderColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemPressedBackground;
            this.ItemContainer8.BackgroundStyle.BorderLeftColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemDisabledBackground;
            this.ItemContainer8.BackgroundStyle.BorderLeftWidth = 1;
            this.ItemContainer8.BackgroundStyle.BorderRightColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemDisabledBackground;
            this.ItemContainer8.BackgroundStyle.BorderRightWidth = 1;
            this.ItemContainer8.BackgroundStyle.BorderTopWidth = 1;
            this.ItemContainer8.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Rounded;
            this.ItemContainer8.HorizontalItemAlignment = DevComponents.DotNetBar.eHorizontalItemsAlignment.Center;
            this.ItemContainer8.ItemSpacing = 4;
            this.ItemContainer8.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical;
            this.ItemContainer8.Name = "ItemContainer8";
            this.ItemContainer8.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.ItemContainer7,
            this.ItemContainer72,
            this.ItemContainer25,
            this.itemContainer12,
            this.itemContainerExtraTime});
            this.ItemContainer8.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.ItemContainer8.VerticalItemAlignment = DevComponents.DotNetBar.eVerticalItemsAlignment.Middle;
            // ItemContainer7
            this.ItemContainer7.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.ItemContainer7.HorizontalItemAlignment = DevComponents.DotNetBar.eHorizontalItemsAlignment.Center;
            this.ItemContainer7.ItemSpacing = 4;
            this.ItemContainer7.Name = "ItemContainer7";
            this.ItemContainer7.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.sli_HorizontalResolution});
            this.ItemContainer7.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // sli_HorizontalResolution
            this.sli_HorizontalResolution.GlobalItem = false;
            this.sli_HorizontalResolution.LabelWidth = 90;
            this.sli_HorizontalResolution.Maximum = 80;
            this.sli_HorizontalResolution.Minimum = 1;
            this.sli_HorizontalResolution.Name = "sli_HorizontalResolution";
            this.sli_HorizontalResolution.Text = "Horizontal Scale";
            this.sli_HorizontalResolution.Value = 7;
            // lbl_ReplaySpeed
            this.lbl_ReplaySpeed.Name = "lbl_ReplaySpeed";
            this.lbl_ReplaySpeed.Text = "100";
            this.lbl_ReplaySpeed.TextAlignment = System.Drawing.StringAlignment.Center;
            this.lbl_ReplaySpeed.Visible = false;
            this.lbl_ReplaySpeed.Width = 25;
            // ItemContainer72
            this.ItemContainer72.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.ItemContainer72.HorizontalItemAlignment = DevComponents.DotNetBar.eHorizontalItemsAlignment.Center;
            this.ItemContainer72.ItemSpacing = 4;
            this.ItemContainer72.Name = "ItemContainer72";
            this.ItemContainer72.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.sli_VerticalResolution,
            this.lbl_ReplaySpeed});
            this.ItemContainer72.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // sli_VerticalResolution
            this.sli_VerticalResolution.GlobalItem = false;
            this.sli_VerticalResolution.LabelWidth = 90;
            this.sli_VerticalResolution.Maximum = 150;
            this.sli_VerticalResolution.Minimum = 15;
            this.sli_VerticalResolution.Name = "sli_VerticalResolution";
            this.sli_VerticalResolution.Text = "Vertical Scale";
            this.sli_VerticalResolution.Value = 50;
            // ItemContainer25
            this.ItemContainer25.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.ItemContainer25.HorizontalItemAlignment = DevComponents.DotNetBar.eHorizontalItemsAlignment.Center;
            this.ItemContainer25.ItemSpacing = -2;
            this.ItemContainer25.Name = "ItemContainer25";
            this.ItemContainer25.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.LabelItem7,
            this.tb_RaceDurationHours,
            this.LabelItem1,
            this.tb_RaceDurationMinutes});
            this.ItemContainer25.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // LabelItem7
            this.LabelItem7.Name = "LabelItem7";
            this.LabelItem7.Text = "Race Duration (HH:MM)";
            this.LabelItem7.Width = 130;
            // tb_RaceDurationHours
            this.tb_RaceDurationHours.GlobalItem = false;
            this.tb_RaceDurationHours.Name = "tb_RaceDurationHours";
            this.tb_RaceDurationHours.Text = "TextBoxItem2";
            this.tb_RaceDurationHours.TextAlign = System.Windows.Forms.HorizontalAlignment.Center;
            this.tb_RaceDurationHours.TextBoxWidth = 30;
            this.tb_RaceDurationHours.WatermarkColor = System.Drawing.SystemColors.GrayText;
            // LabelItem1
            this.LabelItem1.Name = "LabelItem1";
            this.LabelItem1.Text = ":";
            this.LabelItem1.TextAlignment = System.Drawing.StringAlignment.Center;
            this.LabelItem1.Width = 8;
            // tb_RaceDurationMinutes
            this.tb_RaceDurationMinutes.GlobalItem = false;
            this.tb_RaceDurationMinutes.Name = "tb_RaceDurationMinutes";
            this.tb_RaceDurationMinutes.Text = "TextBoxItem2";
            this.tb_RaceDurationMinutes.TextAlign = System.Windows.Forms.HorizontalAlignment.Center;
            this.tb_RaceDurationMinutes.TextBoxWidth = 30;
            this.tb_RaceDurationMinutes.WatermarkColor = System.Drawing.SystemColors.GrayText;
            // itemContainer12
            this.itemContainer12.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.itemContainer12.HorizontalItemAlignment = DevComponents.DotNetBar.eHorizontalItemsAlignment.Center;
            this.itemContainer12.ItemSpacing = -2;
            this.itemContainer12.Name = "itemContainer12";
            this.itemContainer12.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.labelItem5,
            this.tb_RaceDurationLaps});
            this.itemContainer12.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // labelItem5
            this.labelItem5.Name = "labelItem5";
            this.labelItem5.Text = "Race Duration (Laps)";
            this.labelItem5.Width = 130;
            // tb_RaceDurationLaps
            this.tb_RaceDurationLaps.GlobalItem = false;
            this.tb_RaceDurationLaps.Name = "tb_RaceDurationLaps";
            this.tb_RaceDurationLaps.Text = "TextBoxItem2";
            this.tb_RaceDurationLaps.TextAlign = System.Windows.Forms.HorizontalAlignment.Center;
            this.tb_RaceDurationLaps.TextBoxWidth = 70;
            this.tb_RaceDurationLaps.WatermarkColor = System.Drawing.SystemColors.GrayText;
            // itemContainerExtraTime
            this.itemContainerExtraTime.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.itemContainerExtraTime.HorizontalItemAlignment = DevComponents.DotNetBar.eHorizontalItemsAlignment.Center;
            this.itemContainerExtraTime.ItemSpacing = -2;
            this.itemContainerExtraTime.Name = "itemContainerExtraTime";
            this.itemContainerExtraTime.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.labelItemExtraTime,
            this.tb_ExtraTime});
            this.itemContainerExtraTime.Visible = false;
            this.itemContainerExtraTime.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // labelItemExtraTime
            this.labelItemExtraTime.Name = "labelItemExtraTime";
            this.labelItemExtraTime.Text = "Extra Time (s)";
            this.labelItemExtraTime.Width = 130;
            this.labelItemExtraTime.Visible = false;
            // tb_ExtraTime
            this.tb_ExtraTime.GlobalItem = false;
            this.tb_ExtraTime.Name = "tb_ExtraTime";
            this.tb_ExtraTime.Text = "tb_ExtraTime";
            this.tb_ExtraTime.TextAlign = System.Windows.Forms.HorizontalAlignment.Center;
            this.tb_ExtraTime.TextBoxWidth = 70;
            this.tb_ExtraTime.Visible = false;
            this.tb_ExtraTime.WatermarkColor = System.Drawing.SystemColors.GrayText;
            // ItemContainer2
            this.ItemContainer2.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.ItemContainer2.ItemSpacing = 4;
            this.ItemContainer2.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical;
            this.ItemContainer2.Name = "ItemContainer2";
            this.ItemContainer2.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.ItemContainer3,
            this.ItemContainer4,
            this.ItemContainer1});
            this.ItemContainer2.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // ItemContainer3
            this.ItemContainer3.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.ItemContainer3.Name = "ItemContainer3";
            this.ItemContainer3.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.chb_LapTimeInSeconds});
            this.ItemContainer3.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // chb_LapTimeInSeconds
            this.chb_LapTimeInSeconds.GlobalItem = false;
            this.chb_LapTimeInSeconds.Name = "chb_LapTimeInSeconds";
            this.chb_LapTimeInSeconds.Text = "Time In Seconds";
            // ItemContainer4
            this.ItemContainer4.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.ItemContainer4.Name = "ItemContainer4";
            this.ItemContainer4.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.chb_BlackBackground});
            this.ItemContainer4.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // chb_BlackBackground
            this.chb_BlackBackground.GlobalItem = false;
            this.chb_BlackBackground.Name = "chb_BlackBackground";
            this.chb_BlackBackground.Text = "Black Background";
            // ItemContainer1
            this.ItemContainer1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.ItemContainer1.Name = "ItemContainer1";
            this.ItemContainer1.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.chb_DistanceMode});
            this.ItemContainer1.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // chb_DistanceMode
            this.chb_DistanceMode.GlobalItem = false;
            this.chb_DistanceMode.Name = "chb_DistanceMode";
            this.chb_DistanceMode.Text = "Distance Mode";
            // itemContainer5
            this.itemContainer5.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.itemContainer5.ItemSpacing = 4;
            this.itemContainer5.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical;
            this.itemContainer5.Name = "itemContainer5";
            this.itemContainer5.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.itemContainer13,
            this.itemContainer6,
            this.chb_ShowCarOutlines});
            this.itemContainer5.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // itemContainer13
            this.itemContainer13.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.itemContainer13.Name = "itemContainer13";
            this.itemContainer13.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.chb_AutoXAxisMode});
            this.itemContainer13.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // chb_AutoXAxisMode
            this.chb_AutoXAxisMode.GlobalItem = false;
            this.chb_AutoXAxisMode.Name = "chb_AutoXAxisMode";
            this.chb_AutoXAxisMode.Text = "X Axis Mode Auto";
            // itemContainer6
            this.itemContainer6.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.itemContainer6.Name = "itemContainer6";
            this.itemContainer6.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.chb_AutoScale});
            this.itemContainer6.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // chb_AutoScale
            this.chb_AutoScale.GlobalItem = false;
            this.chb_AutoScale.Name = "chb_AutoScale";
            this.chb_AutoScale.Text = "Auto Scale Enabled";
            // itemContainer9
            this.itemContainer9.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.itemContainer9.Name = "itemContainer9";
            this.itemContainer9.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.labelItem2,
            this.cmb_AutoScaleMode});
            this.itemContainer9.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // labelItem2
            this.labelItem2.Name = "labelItem2";
            this.labelItem2.Text = "Auto Scale Mode:";
            // cmb_AutoScaleMode
            this.cmb_AutoScaleMode.ComboWidth = 120;
            this.cmb_AutoScaleMode.DropDownHeight = 106;
            this.cmb_AutoScaleMode.GlobalItem = false;
            this.cmb_AutoScaleMode.ItemHeight = 14;
            this.cmb_AutoScaleMode.Name = "cmb_AutoScaleMode";
            // itemContainer52
            this.itemContainer52.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.itemContainer52.ItemSpacing = 4;
            this.itemContainer52.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical;
            this.itemContainer52.Name = "itemContainer52";
            this.itemContainer52.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.itemContainer9,
            this.itemContainer10,
            this.itemContainer11});
            this.itemContainer52.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // itemContainer10
            this.itemContainer10.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.itemContainer10.Name = "itemContainer10";
            this.itemContainer10.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.labelItem3,
            this.tb_AutoScaleWindowSize});
            this.itemContainer10.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // labelItem3
            this.labelItem3.Name = "labelItem3";
            this.labelItem3.Text = "Auto Scale Window Size:";
            // tb_AutoScaleWindowSize
            this.tb_AutoScaleWindowSize.GlobalItem = false;
            this.tb_AutoScaleWindowSize.Name = "tb_AutoScaleWindowSize";
            this.tb_AutoScaleWindowSize.Text = "textBoxItem1";
            this.tb_AutoScaleWindowSize.WatermarkColor = System.Drawing.SystemColors.GrayText;
            // itemContainer11
            this.itemContainer11.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.itemContainer11.Name = "itemContainer11";
            this.itemContainer11.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.labelItem4,
            this.tb_AutoScaleWindowOffset});
            this.itemContainer11.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // labelItem4
            this.labelItem4.Name = "labelItem4";
            this.labelItem4.Text = "Auto Scale Window Offset:";
            // tb_AutoScaleWindowOffset
            this.tb_AutoScaleWindowOffset.GlobalItem = false;
            this.tb_AutoScaleWindowOffset.Name = "tb_AutoScaleWindowOffset";
            this.tb_AutoScaleWindowOffset.WatermarkColor = System.Drawing.SystemColors.GrayText;
            // chb_ShowCarOutlines
            this.chb_ShowCarOutlines.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.chb_ShowCarOutlines.Name = "chb_ShowCarOutlines";
            this.chb_ShowCarOutlines.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.chb_OutlineCars});
            this.chb_ShowCarOutlines.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // chb_OutlineCars
            this.chb_OutlineCars.Name = "chb_OutlineCars";
            this.chb_OutlineCars.Text = "Outline Cars";
            // BaseRaceVisualiser
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.rbn_1);
            this.Name = "BaseRaceVisualiser";
            this.Size = new System.Drawing.Size(1263, 498);
            this.ResumeLayout(false);

        }

        /// <summary>
        /// Designer container released in Dispose.
        /// </summary>
        private System.ComponentModel.IContainer components;
        /// <summary>
        /// The ribbon holding all settings controls, public so hosts can reach it.
        /// </summary>
        public DevComponents.DotNetBar.RibbonBar rbn_1;
        internal DevComponents.DotNetBar.ButtonItem btn_CopyToClipboard;
        internal DevComponents.DotNetBar.ItemContainer ItemContainer8;
        internal DevComponents.DotNetBar.ItemContainer ItemContainer7;
        internal DevComponents.DotNetBar.ItemContainer ItemContainer72;
        /// <summary>
        /// Bound to HorizontalResolution. User moves disable auto scaling.
        /// </summary>
        internal DevComponents.DotNetBar.SliderItem sli_HorizontalResolution;
        /// <summary>
        /// Bound to VerticalResolution, so its range limits the row heights a user can pick.
        /// </summary>
        internal DevComponents.DotNetBar.SliderItem sli_VerticalResolution;
        internal DevComponents.DotNetBar.LabelItem lbl_ReplaySpeed;
        internal DevComponents.DotNetBar.ItemContainer ItemContainer25;
        internal DevComponents.DotNetBar.LabelItem LabelItem7;
        internal DevComponents.DotNetBar.TextBoxItem tb_RaceDurationHours;
        internal DevComponents.DotNetBar.LabelItem LabelItem1;
        internal DevComponents.DotNetBar.TextBoxItem tb_RaceDurationMinutes;
        internal DevComponents.DotNetBar.ItemContainer ItemContainer2;
        internal DevComponents.DotNetBar.ItemContainer ItemContainer3;
        internal DevComponents.DotNetBar.CheckBoxItem chb_LapTimeInSeconds;
        internal DevComponents.DotNetBar.ItemContainer ItemContainer1;
        internal DevComponents.DotNetBar.CheckBoxItem chb_AutoScale;
        internal DevComponents.DotNetBar.ItemContainer ItemContainer4;
        internal DevComponents.DotNetBar.CheckBoxItem chb_BlackBackground;
        internal DevComponents.DotNetBar.ItemContainer itemContainer5;
        internal DevComponents.DotNetBar.ItemContainer itemContainer52;
        internal DevComponents.DotNetBar.ItemContainer itemContainer6;
        internal DevComponents.DotNetBar.ItemContainer itemContainer9;
        private DevComponents.DotNetBar.LabelItem labelItem2;
        /// <summary>
        /// Lists the eAutoScaleMode values by display name. SelectedValue is bound to
        /// RaceAutoScaleMode.
        /// </summary>
        private DevComponents.DotNetBar.ComboBoxItem cmb_AutoScaleMode;
        internal DevComponents.DotNetBar.ItemContainer itemContainer10;
        private DevComponents.DotNetBar.LabelItem labelItem3;
        private DevComponents.DotNetBar.TextBoxItem tb_AutoScaleWindowSize;
        internal DevComponents.DotNetBar.ItemContainer itemContainer11;
        private DevComponents.DotNetBar.LabelItem labelItem4;
        private DevComponents.DotNetBar.TextBoxItem tb_AutoScaleWindowOffset;
        internal DevComponents.DotNetBar.ItemContainer itemContainer12;
        internal DevComponents.DotNetBar.LabelItem labelItem5;
        internal DevComponents.DotNetBar.TextBoxItem tb_RaceDurationLaps;
        internal DevComponents.DotNetBar.ItemContainer itemContainerExtraTime;
        internal DevComponents.DotNetBar.LabelItem labelItemExtraTime;
        internal DevComponents.DotNetBar.TextBoxItem tb_ExtraTime;
        internal DevComponents.DotNetBar.CheckBoxItem chb_DistanceMode;
        private DevComponents.DotNetBar.ItemContainer itemContainer13;
        internal DevComponents.DotNetBar.CheckBoxItem chb_AutoXAxisMode;
        private DevComponents.DotNetBar.ItemContainer chb_ShowCarOutlines;
        /// <summary>
        /// Bound to OutlineRows and protected so derived classes can reach it.
        /// </summary>
        protected DevComponents.DotNetBar.CheckBoxItem chb_OutlineCars;
        #endregion
    }
}
