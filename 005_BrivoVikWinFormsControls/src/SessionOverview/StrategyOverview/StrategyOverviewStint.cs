/*
 * Represents one driver stint as an element of a strategy overview, and keeps the display text for
 * each of its values in a set of string drawer caches. Stint update messages come in through
 * HandleStintUIUpdateMessage. It copies times, lap counts, energy figures and the driver name into
 * backing fields, formats them as plain seconds, as a truncated time string or, for lap times, as
 * a speed, and then updates the panel dimensions. Callers fetch the formatted text by display
 * parameter name through GetStringDrawerCacheForParameter. Changing LapTimeInSeconds reformats the
 * stored times, and a width change flags every cache for recalculation. Four changed flags and a
 * StintTyreSet drive tyre colours and compound letters for a 2x2 cell grid, and a mouse click
 * raises StintClicked.
 */
using BeldeVel.Core.NETStandard.Extensions;
using BeldeVel.Core.NETStandard.Helpers;
using BeldeVel.Core.WinForms.Helpers;
using BrivoVik.Core;
using BrivoVik.Core.Definitions.DataContainers;
using BrivoVik.Core.Definitions.Helpers;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using BrivoVik.WinFormsControls.SessionOverview.BaseItems;
using BrivoVik.WinFormsControls.StringDrawing;
using System;
using System.Drawing;
using System.Drawing.Text;
using System.Linq;
using System.Windows.Forms;

namespace BrivoVik.WinFormsControls.SessionOverview.StrategyOverview
{
    /// <summary>
    /// Elements are keyed by a Guid stint ID; a planned stint built from start and end times uses
    /// Guid.Empty and stint index -1 instead.
    /// </summary>
    public class StrategyOverviewStint : BaseOverviewElement< Guid, StrategyOverviewOptions>
    {


        private string myDriverID = "";
        /// <summary>
        /// Lap-time fields start at -1, so the average stays blank until a positive value is
        /// assigned, since AverageLapTime requires a value above zero.
        /// </summary>
        private double myAverageLapTime = -1;
        private double myBestLapTime = -1;
        private double myBestTheoreticalLapTime = -1;
        /// <summary>
        /// Stint start, end, duration and pit fields start at double.MaxValue and change only when
        /// SetValue stores a value that passes IsValid().
        /// </summary>
        private double myLastStintStartTime = double.MaxValue;
        private double myLastStintEndTime = double.MaxValue;
        private double myLastStintTime = double.MaxValue;
        private double myLastPitDuration = double.MaxValue;
        private double myLapTimeDegradation = -1;

        private StringDrawerCache myDriverNameCache = new();
        private StringDrawerCache myNumberOfLapsCache = new();
        private StringDrawerCache myNumberOfGreenLapsCache = new();

        /// <summary>
        /// Chooses between the plain seconds format and the truncated time format. It starts true,
        /// so a constructor passing true causes no reformat.
        /// </summary>
        private Boolean myLapTimeInSeconds = true;

        private StringDrawerCache myAverageLapTimeCache = new();
        private StringDrawerCache myBestLapTimeCache = new();
        private StringDrawerCache myBestTheoLapTimeCache = new();
        private StringDrawerCache myLastStintStartTimeCache = new();
        private StringDrawerCache myLastStintEndTimeCache = new();
        private StringDrawerCache myLastStintTimeCache = new();
        private StringDrawerCache myLastPitDurationCache = new();
        private StringDrawerCache myLapTimeDegradationCache = new();
        private StringDrawerCache _energyConsumedInStintCache = new();
        private StringDrawerCache _energyAverageCache = new();
        private StringDrawerCache _energyAverageGreenLapsCache = new();
        private StringDrawerCache _energyAverageYellowLapsCache = new();

        private MultiColouredStringDrawerCache myTyresUsedCache = new(4, Color.Gainsboro);
        /// <summary>
        /// Format helpers handed to SetValue and UpdateTimeInSeconds. 92.3456 becomes "92.346". The
        /// signed form gives "+0.250" for 0.25, "-1.500" for -1.5 and "+0.000" for zero, because
        /// zero falls in the first format section.
        /// </summary>
        protected Func<Double, String> FuncForDoubleToString = (x) => x.ToString("0.000");
        protected Func<Double, String> FuncForDoubleToStringwithSign = (x) => x.ToString("+0.000;-0.000");
        protected Func<Double, String> FuncForDoubleToTimeString = (x) => LapTimeStrings.ConvertSecondsToTruncatedStringTimeFormat(x);
        private string myDriverReportName = "";
        /// <summary>
        /// Set from update messages, and left empty when the shorter HandleStintUIUpdateMessage
        /// overload is used.
        /// </summary>
        private string _driverCategorization = "";



        /// <summary>
        /// All four flags start true, so until a caller clears one, GetTyreColour takes the
        /// changed-tyre branch for that corner.
        /// </summary>
        private bool myFLChanged = true;
        private bool myFRChanged = true;
        private bool myRLChanged = true;
        private bool myRRChanged = true;

        private StintTyreSet myStintTyres = new StintTyreSet();
        /// <summary>
        /// True only for stints built by the constructor that takes start and end times rather than
        /// a stint ID.
        /// </summary>
        private bool _isFutureStint = false;
        public event StintClickedEventHandler StintClicked;

        private int myStintIndex;
        private int myNumberOfGreenLaps;
        private StrategyOverviewCar myOwner;
        /// <summary>
        /// Null when the last update message carried no energy figure.
        /// </summary>
        private double? _energyConsumedInStint;

        public StrategyOverviewCar OwningCar
        {
            get { return myOwner; }
        }

        public int StintIndex
        {
            get { return myStintIndex; }
        }

        /// <summary>
        /// Stores aValue in the given backing field only when it passes IsValid(); an invalid value
        /// leaves the field as it was but blanks the cache text. isAllowedSpeed lets lap times show
        /// as a speed computed from TrackLength and the unit scheme, while start and end times,
        /// durations and degradation always stay in time form.
        /// </summary>
        protected void SetValue(double aValue, StringDrawerCache aStringCache, ref double aValueVariable, Func<Double, String> aFormatFuncForSecondsOnly, Func<Double, String> aFormatFuncForMinutes, bool isAllowedSpeed)
        {
            if (aValue.IsValid())
            {
                aValueVariable = aValue;
                if (_lapTimeAsSpeed & isAllowedSpeed)
                {
                    aStringCache.StringValue = CalculationHelpers.ConvertTimeToSpeed(aValueVariable, TrackLength, _unitScheme).ToString("0.000");
                }
                else
                {
                    if (myLapTimeInSeconds)
                        aStringCache.StringValue = aFormatFuncForSecondsOnly(aValueVariable);
                    else
                        aStringCache.StringValue = aFormatFuncForMinutes(aValueVariable);
                }
            }
            else
                aStringCache.StringValue = "";
        }

        /// <summary>
        /// Formats like the other overload but writes no backing field, so only the cache text
        /// changes.
        /// </summary>
        protected void SetValue(double aValue,StringDrawerCache aStringCache, Func<Double, String> aFormatFuncForSecondsOnly, Func<Double, String> aFormatFuncForMinutes)
        {
            if (aValue.IsValid())
            {
                if (myLapTimeInSeconds)
                    aStringCache.StringValue = aFormatFuncForSecondsOnly(aValue);
                else
                    aStringCache.StringValue = aFormatFuncForMinutes(aValue);
            }
            else
                aStringCache.StringValue = "";
        }
        /// <summary>
        /// Reformats an already stored value with the current seconds setting, and blanks the cache
        /// for a value that fails IsValid(). UpdateStringCacheTimeFormat uses it when that setting
        /// changes.
        /// </summary>
        protected void UpdateTimeInSeconds(StringDrawerCache aStringCache, double aValue, Func<Double, String> aFormatFuncForSecondsOnly, Func<Double, String> aFormatFuncForMinutes)
        {
            if (aValue.IsValid())
            {
                if (myLapTimeInSeconds)
                    aStringCache.StringValue = aFormatFuncForSecondsOnly(aValue);
                else
                    aStringCache.StringValue = aFormatFuncForMinutes(aValue);
            }
            else
                aStringCache.StringValue = "";
        }
        public double AverageLapTime
        {
            get { return myAverageLapTime; }
            set
            {
                // Assigning the current value again skips formatting entirely, so the text is
                // rebuilt only when the value differs.
                if (myAverageLapTime != value)
                {
                    myAverageLapTime = value;


                    // Zero or negative averages count as missing. For example, -1, the initial
                    // value, gives an empty string rather than a speed or a time.
                    if (myAverageLapTime.IsValid()  && myAverageLapTime>0)
                    {
                        if (_lapTimeAsSpeed)
                            myAverageLapTimeCache.StringValue = CalculationHelpers.ConvertTimeToSpeed(myAverageLapTime, TrackLength, _unitScheme).ToString("0.000");
                        else
                        {
                            if (myLapTimeInSeconds)
                                myAverageLapTimeCache.StringValue = myAverageLapTime.ToString("0.000");
                            else
                                myAverageLapTimeCache.StringValue = LapTimeStrings.ConvertSecondsToTruncatedStringTimeFormat(myAverageLapTime);
                        }
                    }
                    else
                        myAverageLapTimeCache.StringValue = "";
                }
            }
        }

        public Boolean LapTimeInSeconds
        {
            get { return myLapTimeInSeconds; }
            set
            {
                if (myLapTimeInSeconds != value)
                {
                    // The field must be assigned before UpdateStringCacheTimeFormat runs, because
                    // the formatting helpers read myLapTimeInSeconds to choose the format.
                    myLapTimeInSeconds = value;

                    UpdateStringCacheTimeFormat(value);
                }
            }
        }

        /// <summary>
        /// In speed mode the best, theoretical best, degradation and average caches are left
        /// untouched. The four stint time caches below are reformatted in every mode.
        /// </summary>
        protected virtual void UpdateStringCacheTimeFormat(bool anIsInSeconds)
        {
            if (!_lapTimeAsSpeed)
            {
                UpdateTimeInSeconds(myBestLapTimeCache, myBestLapTime, FuncForDoubleToString, FuncForDoubleToTimeString);
                UpdateTimeInSeconds(myBestTheoLapTimeCache, myBestTheoreticalLapTime, FuncForDoubleToString, FuncForDoubleToTimeString);
                // Degradation passes the signed format for both modes, so its text is the same
                // whatever the seconds setting.
                UpdateTimeInSeconds(myLapTimeDegradationCache, myLapTimeDegradation, FuncForDoubleToStringwithSign, FuncForDoubleToStringwithSign);

                if (myAverageLapTime.IsValid() && myAverageLapTime > 0)
                {
                    if (myLapTimeInSeconds)
                        myAverageLapTimeCache.StringValue = myAverageLapTime.ToString("0.000");
                    else
                        myAverageLapTimeCache.StringValue = LapTimeStrings.ConvertSecondsToTruncatedStringTimeFormat(myAverageLapTime);
                }
                else
                    myAverageLapTimeCache.StringValue = "";
            }
            UpdateTimeInSeconds(myLastStintStartTimeCache, myLastStintStartTime, FuncForDoubleToString, FuncForDoubleToTimeString);
            UpdateTimeInSeconds(myLastStintEndTimeCache, myLastStintEndTime, FuncForDoubleToString, FuncForDoubleToTimeString);
            UpdateTimeInSeconds(myLastStintTimeCache, myLastStintTime, FuncForDoubleToString, FuncForDoubleToTimeString);
            UpdateTimeInSeconds(myLastPitDurationCache, myLastPitDuration, FuncForDoubleToString, FuncForDoubleToTimeString);

        }

        public int NumberOfGreenLaps
        {
            get { return myNumberOfGreenLaps; }
            set
            {
                if (myNumberOfGreenLaps != value)
                {
                    myNumberOfGreenLaps = value;
                    // Setting the current value again, including 0 on a fresh stint, leaves the
                    // cache text as it was.
                    myNumberOfGreenLapsCache .StringValue = value.ToString();
                }
            }
        }

        public string DriverID
        {
            get { return myDriverID; }
            set
            {
                // Only the raw ID is kept. It feeds GetJSONOverviewStint and has no cache of its
                // own.
                if (myDriverID != value)
                {
                    myDriverID = value;
                }
            }
        }

        public string DriverReportName
        {
            get { return myDriverReportName; }
            set
            {
                if (myDriverReportName != value)
                {
                    myDriverReportName = value;
                    // The report name, not the ID, is what the "Driver Name" parameter shows.
                    myDriverNameCache.StringValue = value;
                }
            }
        }



        /// <summary>
        /// Builds a stint that already has an ID and an index, drawn in the car's colour.
        /// </summary>
        public StrategyOverviewStint(StrategyOverviewCar aCar, Guid aStintID,int aStintIndex,Color aCarColour,Boolean aLapTimeInSeconds,StrategyOverviewOptions anOptions,double trackLength)
            : base(aStintID, anOptions,trackLength)
        {
            myOwner = aCar;
            DrawingColour = aCarColour;

            // Set through the property so that passing false reformats the caches; passing true
            // matches the field's initial value and does nothing.
            LapTimeInSeconds = aLapTimeInSeconds;

            myStintIndex = aStintIndex;
        }

        /// <summary>
        /// Builds a planned stint from a start time, an end time, a starting lap and a lap count,
        /// with no stint message behind it.
        /// </summary>
        public StrategyOverviewStint(StrategyOverviewCar aCar, Color aCarColour, Double aStartTime, Double anEndTime, Int32 startingLap, Int32 aNumberOfLaps, Boolean aLapTimeInSeconds, StrategyOverviewOptions anOptions, BaseOverviewElementVerticalPlacement anType, double trackLength)
            : base(Guid.Empty, aStartTime, anEndTime, startingLap, aNumberOfLaps, anOptions, anType, trackLength)
        {
            _isFutureStint = true;

            myOwner = aCar;
            DrawingColour = aCarColour;
            NumberOfLaps = aNumberOfLaps;

            LapTimeInSeconds = aLapTimeInSeconds;

            // Index -1 sets these stints apart from those built with an index.
            myStintIndex = -1;
            // Fills the lap count cache directly, since no StintUIUpdateMessage reaches this
            // constructor to set it.
            myNumberOfLapsCache.StringValue = NumberOfLaps.ToString();
        }
        public virtual void HandleStintUIUpdateMessage(StintUIUpdateMessage aMessage, StrategyOverviewOptions anOptions, string aDriverReportName, double aYCoordinate)
        {
            // Passes an empty categorization, which GetDriverColorByCategorization treats as
            // having no category.
            HandleStintUIUpdateMessage(aMessage, anOptions, aDriverReportName, "", aYCoordinate);
        }
        public virtual void HandleStintUIUpdateMessage(StintUIUpdateMessage aMessage, StrategyOverviewOptions anOptions,string aDriverReportName, string driverCategorization, double aYCoordinate)
        {
            // Start and end times move only when DrivingTime is not double.MaxValue; otherwise the
            // element keeps its previous span. For example, StartTime 3600 and StintTimeInCar 2700
            // give EndTime 6300.
            if (aMessage.DrivingTime != double.MaxValue)
            {
                StartTime = aMessage.StartTime;
                EndTime = aMessage.StartTime + aMessage.StintTimeInCar;
            }
            // The message's lap number is stored one lower, so a message StartingLap of 12 gives
            // StartingLap 11.
            StartingLap = aMessage.StartingLap - 1;
            NumberOfLaps = aMessage.TotalNumberOfLaps;
            NumberOfGreenLaps = aMessage.NumberOfGreenLaps;
            DriverID = aMessage.DriverID;
            DriverReportName = aDriverReportName;
            _driverCategorization = driverCategorization;

            // Here double.MaxValue means no average yet, and the previous average and its text are
            // kept.
            if (aMessage.SanitizedAverageLaptime != double.MaxValue)
            {
                AverageLapTime = aMessage.SanitizedAverageLaptime;
            }

            // Written on every message, whether or not NumberOfLaps changed.
            myNumberOfLapsCache.StringValue = aMessage.TotalNumberOfLaps.ToString();

            // Best and theoretical best lap times may show as a speed; degradation always uses the
            // signed time format.
            SetValue(aMessage.BestLapTime, myBestLapTimeCache,ref myBestLapTime,FuncForDoubleToString, FuncForDoubleToTimeString,true);
            SetValue(aMessage.StintTheoreticalBestLapTime, myBestTheoLapTimeCache,ref myBestTheoreticalLapTime,FuncForDoubleToString, FuncForDoubleToTimeString, true);
            SetValue(aMessage.LaptimeDegradation, myLapTimeDegradationCache, ref myLapTimeDegradation, FuncForDoubleToStringwithSign, FuncForDoubleToStringwithSign,false);

            // This outer check keeps the last start time text when the message has no valid start
            // time. SetValue alone would blank it.
            if (aMessage.StartTime.IsValid())
                SetValue(aMessage.StartTime, myLastStintStartTimeCache, ref myLastStintStartTime, FuncForDoubleToString, FuncForDoubleToTimeString,false);

            // End time and driving time are filled only for end-of-stint messages with a valid end
            // time, so a stint in progress keeps these caches as they were.
            if (aMessage.StintMessageType == StintUIUpdateMessage.StintMessageTypeEnum.EndOfStint)
            {
                if (aMessage.EndTime.IsValid())
                {
                    SetValue(aMessage.EndTime, myLastStintEndTimeCache, ref myLastStintEndTime, FuncForDoubleToString, FuncForDoubleToTimeString, false);
                    SetValue(aMessage.DrivingTime, myLastStintTimeCache, ref myLastStintTime, FuncForDoubleToString, FuncForDoubleToTimeString, false);
                }
            }
            // A null figure clears both the field and the text; 12.345 shows as "12.3%".
            if (aMessage.EnergyConsumedInStint != null)
            {
                _energyConsumedInStint = aMessage.EnergyConsumedInStint.Value;
                _energyConsumedInStintCache.StringValue = _energyConsumedInStint.Value.ToString("0.0") + "%";
            }
            else
            {
                _energyConsumedInStint = null;
                _energyConsumedInStintCache.StringValue = "";
            }

            // Unlike the consumed figure, a missing average shows "No data" rather than an empty
            // string; 1.234 shows as "1.23%".
            _energyAverageCache.StringValue = GetEnergyAverageString(aMessage.EnergyAveragePerLap, "0.00");
            _energyAverageGreenLapsCache.StringValue = GetEnergyAverageString(aMessage.EnergyAveragePerGreenLap, "0.00");
            _energyAverageYellowLapsCache.StringValue = GetEnergyAverageString(aMessage.EnergyAveragePerYellowLap, "0.00");

            // Runs last, after all values of this message are stored.
            UpdatePanelDimensions(anOptions, aYCoordinate);
        }

        /// <summary>
        /// Pit duration arrives separately from the stint message and is always shown in time form,
        /// never as a speed.
        /// </summary>
        public void UpdatePitDuration(double duration)
        {
            SetValue(duration, myLastPitDurationCache, ref myLastPitDuration, FuncForDoubleToString, FuncForDoubleToTimeString,false);
        }
        /// <summary>
        /// After the base handler runs, marks each of the sixteen caches that
        /// GetStringDrawerCacheForParameter can return as needing recalculation.
        /// </summary>
        protected override void HandleElementWidthChanged()
        {
            base.HandleElementWidthChanged();
            myDriverNameCache.RecalculationRequired = true;
            myNumberOfLapsCache.RecalculationRequired = true;
            myNumberOfGreenLapsCache.RecalculationRequired = true;
            myAverageLapTimeCache.RecalculationRequired = true;
            myBestLapTimeCache.RecalculationRequired = true;
            myBestTheoLapTimeCache.RecalculationRequired = true;
            myLapTimeDegradationCache.RecalculationRequired = true;
            myTyresUsedCache.RecalculationRequired = true;
            myLastStintEndTimeCache.RecalculationRequired = true;
            myLastStintTimeCache.RecalculationRequired = true;
            myLastStintStartTimeCache.RecalculationRequired = true;
            myLastPitDurationCache.RecalculationRequired = true;
            _energyConsumedInStintCache.RecalculationRequired = true;
            _energyAverageCache.RecalculationRequired = true;
            _energyAverageGreenLapsCache.RecalculationRequired = true;
            _energyAverageYellowLapsCache.RecalculationRequired = true;
        }

        /// <summary>
        /// Shared by all three energy averages: null gives "No data", and any value gets the given
        /// format plus a percent sign.
        /// </summary>
        private static string GetEnergyAverageString(double? energyAveragePerLap, string format)
        {
            if (energyAveragePerLap == null)
            {
                return "No data";
            }

            return energyAveragePerLap.Value.ToString(format) + "%";
        }

        /// <summary>
        /// Matches the display parameter name exactly and case-sensitively, as a C# string switch
        /// does. Any other name, including one in different case, returns null, so callers must
        /// handle a missing cache. The tyres entry returns the multi-coloured cache through the
        /// same interface.
        /// </summary>
        public virtual IStringDrawerCache GetStringDrawerCacheForParameter(String aParamName)
        {
            switch (aParamName)
            {
                case "Driver Name":
                    return myDriverNameCache;
                case "Sanitized Avg Lap Time":
                    return myAverageLapTimeCache;
                case "Number of Laps in Stint":
                    return myNumberOfLapsCache;
                case "Number of Green Laps in Stint":
                    return myNumberOfGreenLapsCache;
                case "Best Lap Time":
                    return myBestLapTimeCache;
                case "Best Theoretical Lap Time":
                    return myBestTheoLapTimeCache;
                case "Lap Time Degradation":
                    return myLapTimeDegradationCache;
                case "Tyres Used":
                    return myTyresUsedCache;
                case "Stint Start Time":
                    return myLastStintStartTimeCache;
                case "Stint End Time":
                    return myLastStintEndTimeCache;
                case "Stint Time":
                    return myLastStintTimeCache;
                case "Pit Stop Duration":
                    return myLastPitDurationCache;
                case "Energy Consumed in Stint":
                    return _energyConsumedInStintCache;
                case "Energy average":
                    return _energyAverageCache;
                case "Energy average Green Laps":
                    return _energyAverageGreenLapsCache;
                case "Energy average Yellow Laps":
                    return _energyAverageYellowLapsCache;
                default:
                    return null;
            }
        }

        /// <summary>
        /// Returns null for a stint whose start is not before its end, for example a span from 500
        /// to 500. Only stints with a positive length are exported, with driver ID, lap count and
        /// average lap time.
        /// </summary>
        public JSONStintItem GetJSONOverviewStint()
        {
            if (StartTime >= EndTime)
                return null;
            return new JSONStintItem(StartTime, EndTime, myDriverID, NumberOfLaps, myAverageLapTime);
        }

        public override string ToString()
        {
            // For example, 20 laps from 100 to 1900 give "# Laps: 20; Start Time: 100; End Time:
            // 1900; Duration: 1800".
            return "# Laps: " + NumberOfLaps.ToString() + "; Start Time: " + StartTime.ToString() + "; End Time: " + EndTime.ToString() + "; Duration: " + (EndTime - StartTime).ToString();
        }

        public override void SetNewResizedWidth(double aWidth)
        {

        }

        /// <summary>
        /// Raises StintClicked with this stint as the sender; with no subscribers the click is
        /// ignored.
        /// </summary>
        public override void HandleMouseClick(MouseEventArgs e)
        {
            if (StintClicked != null)
                StintClicked(this, e);
        }

        #region Tyres
        /// <summary>
        /// Each changed flag marks the tyres cache for recalculation only when its value actually
        /// changes.
        /// </summary>
        public Boolean FLChanged
        {
            get { return myFLChanged; }
            set
            {
                if (myFLChanged != value)
                {
                    myFLChanged = value;
                    RefreshTyresUsedCacheStringValue();
                }
            }
        }

        public Boolean FRChanged
        {
            get { return myFRChanged; }
            set
            {
                if (myFRChanged != value)
                {
                    myFRChanged = value;
                    RefreshTyresUsedCacheStringValue();
                }
            }
        }

        public Boolean RLChanged
        {
            get { return myRLChanged; }
            set
            {
                if (myRLChanged != value)
                {
                    myRLChanged = value;
                    RefreshTyresUsedCacheStringValue();
                }
            }
        }


        public Boolean RRChanged
        {
            get { return myRRChanged; }
            set
            {
                if (myRRChanged != value)
                {
                    myRRChanged = value;
                    RefreshTyresUsedCacheStringValue();
                }
            }
        }


        /// <summary>
        /// Unlike the flags, assigning tyres always triggers a refresh, even when the same set is
        /// assigned again.
        /// </summary>
        public StintTyreSet StintTyres
        {
            get { return myStintTyres; }
            set
            {
                myStintTyres = value;
                RefreshTyresUsedCacheStringValue();
            }
        }

        /// <summary>
        /// Only raises RecalculationRequired on the tyres cache and writes no string value.
        /// </summary>
        public void RefreshTyresUsedCacheStringValue()
        {
            myTyresUsedCache.RecalculationRequired = true;
        }

        /// <summary>
        /// Returns true when at least one tyre in this stint has Type information.
        /// </summary>
        private bool HasTyreData()
        {
            // A null tyre entry in AllTyres() counts as having no type rather than throwing.
            return myStintTyres != null && myStintTyres.AllTyres().Any(t => !string.IsNullOrEmpty(t?.TyreType));
        }

        /// <summary>
        /// Maps a tyre specification string to a single-letter compound code
        /// that will be drawn inside the tyre column. Unknown compounds are
        /// returned unchanged.
        /// </summary>
        private static string AbbreviateCompound(string spec)
        {
            // Null and empty come back unchanged. Matching ignores case, so "soft" and "Soft" both
            // give "S", while "C3" stays "C3".
            if (string.IsNullOrEmpty(spec))
                return spec;

            switch (spec.ToUpperInvariant())
            {
                case "SOFT":
                    return "S";
                case "MEDIUM":
                    return "M";
                case "HARD":
                    return "H";
                case "INTERMEDIATE":
                    return "I";
                case "WET":
                // Both wet-weather names map to the same letter.
                case "RAIN":
                    return "W";
                default:
                    return spec;
            }
        }

        /// <summary>
        /// Draws the stint's four tyres inside the tyres column as a 2x2 grid of
        /// square cells. Each cell shows the compound in its top half and the tyre's
        /// age in its bottom half, over the tyre colour.
        /// The grid is laid out in the usual LF/RF over LR/RR order.
        /// </summary>
        private void DrawTyresAsColumn(System.Drawing.Graphics g, float colWidth)
        {
            // Each corner pairs its tyre with its own changed flag.
            Color flColour = GetTyreColour(myStintTyres.FLTyre, FLChanged);
            Color frColour = GetTyreColour(myStintTyres.FRTyre, FRChanged);
            Color rlColour = GetTyreColour(myStintTyres.RLTyre, RLChanged);
            Color rrColour = GetTyreColour(myStintTyres.RRTyre, RRChanged);

            string flCompound = AbbreviateCompound(myStintTyres.FLTyre.TyreType);
            string frCompound = AbbreviateCompound(myStintTyres.FRTyre.TyreType);
            string rlCompound = AbbreviateCompound(myStintTyres.RLTyre.TyreType);
            string rrCompound = AbbreviateCompound(myStintTyres.RRTyre.TyreType);

            string flAge = FormatTyreAge(myStintTyres.FLTyre);
            string frAge = FormatTyreAge(myStintTyres.FRTyre);
            string rlAge = FormatTyreAge(myStintTyres.RLTyre);
            string rrAge = FormatTyreAge(myStintTyres.RRTyre);

            // Worked example: Height 40 and colWidth 50 give availableHeight 34 and availableSpan
            // 42, so side = min(17, 21) = 17. The grid is then 36 wide including the 2-pixel gap,
            // and starts 3 pixels in from the left edge.
            float availableHeight = Height - 6f;
            float availableSpan = colWidth - 6f - 2f;
            float side = Math.Min(availableHeight / 2f, availableSpan / 2f);

            float colLeft = LeftMostCoordinate + 3f;
            // Centres the two rows plus the gap vertically; with Height 40 and side 17 the top
            // sits 2 pixels below TopMostCoordinate.
            float gridTop = TopMostCoordinate + (Height - side * 2f - 2f) / 2f;

            // Font sizes scale with the square, with a minimum size so small squares remain legible.
            float compoundSize = Math.Max(5f, side * 0.42f);
            // With side 17 the compound font is 7.14 and the age font 6.12. Below a side of about
            // 11.9 the compound floor of 5 applies, and below about 11.1 the age floor of 4.
            float ageSize = Math.Max(4f, side * 0.36f);
            Font compoundFont = DrawingFunctions.GetSharedFont(compoundSize, FontStyle.Bold);
            Font ageFont = DrawingFunctions.GetSharedFont(ageSize, FontStyle.Regular);

            // The pen and string format are shared by all four cells and disposed after the last
            // one. The fonts come from the shared font helper and are not disposed here.
            using (Pen borderPen = new Pen(Color.Black))
            using (StringFormat sf = new StringFormat()
            {
                Alignment = StringAlignment.Center,
                LineAlignment = StringAlignment.Center,
            })
            {
                DrawTyreRect(g, borderPen, compoundFont, ageFont, sf, flColour, flCompound, flAge, colLeft, gridTop, side);
                // Right-hand cells sit one side plus the 2-pixel gap to the right, and rear cells
                // sit the same distance lower.
                DrawTyreRect(g, borderPen, compoundFont, ageFont, sf, frColour, frCompound, frAge, colLeft + side + 2f, gridTop, side);
                DrawTyreRect(g, borderPen, compoundFont, ageFont, sf, rlColour, rlCompound, rlAge, colLeft, gridTop + side + 2f, side);
                DrawTyreRect(g, borderPen, compoundFont, ageFont, sf, rrColour, rrCompound, rrAge, colLeft + side + 2f, gridTop + side + 2f, side);
            }
        }

        private static string FormatTyreAge(StintTyre aStintTyre)
        {
            // A tyre with no type gets no age text. Its compound is empty too, so its cell is
            // drawn as a plain coloured square.
            if (aStintTyre == null || string.IsNullOrEmpty(aStintTyre.TyreType))
                return "";
            return aStintTyre.AgeLifetime.ToString();
        }

        /// <summary>
        /// Fills and outlines a single square tyre cell. The background uses the
        /// tyre colour and the text colour is picked from the background via
        /// <see cref="ColorFunctionsWinForms.GetTextColor(Color)"/> so white shows
        /// on dark backgrounds and black shows on light backgrounds. When
        /// <paramref name="ageText"/> is supplied the square is treated as
        /// two-line: the compound abbreviation sits in the top half and the age
        /// sits in the bottom half; without age data the compound is drawn
        /// centered in the whole square.
        /// </summary>
        private static void DrawTyreRect(System.Drawing.Graphics g, Pen pen, Font compoundFont, Font ageFont, StringFormat sf, Color color, string compoundText, string ageText, float x, float y, float side)
        {
            using (SolidBrush fillBrush = new SolidBrush(color))
            {
                // The fill comes first, so the outline is drawn on top of it.
                g.FillRectangle(fillBrush, x, y, side, side);
            }
            g.DrawRectangle(pen, x, y, side, side);

            // An empty compound leaves a bare coloured, outlined square, even if age text was
            // passed.
            if (string.IsNullOrEmpty(compoundText))
                return;

            Color textColour = ColorFunctionsWinForms.GetTextColor(color);
            using (SolidBrush textBrush = new SolidBrush(textColour))
            {
                if (!string.IsNullOrEmpty(ageText))
                {
                    g.DrawString(compoundText, compoundFont, textBrush,
                        new RectangleF(x, y, side, side / 2f), sf);
                    g.DrawString(ageText, ageFont, textBrush,
                        new RectangleF(x, y + side / 2f, side, side / 2f), sf);
                }
                else
                {
                    g.DrawString(compoundText, compoundFont, textBrush,
                        new RectangleF(x, y, side, side), sf);
                }
            }
        }

        private Color GetTyreColour(StintTyre aStintTyre, bool anIsChanged)
        {
            // The specification option overrides the changed and new state entirely; anIsChanged
            // is read only in the other branch.
            if (Options.ColourTyresBySpecification)
            {
                // Mapped colours are keyed either by the full specification name or by
                // its one-letter compound code. Try the raw string first, then the
                // abbreviation; anything unmapped or empty renders as black.
                if (!string.IsNullOrEmpty(aStintTyre.TyreType))
                {
                    if (Options.TyreSpecificationColours.ContainsKey(aStintTyre.TyreType))
                        return ColorFunctionsWinForms.GetColourFromHTMLString(
                            Options.TyreSpecificationColours[aStintTyre.TyreType]);

                    string abbreviation = AbbreviateCompound(aStintTyre.TyreType);
                    if (Options.TyreSpecificationColours.ContainsKey(abbreviation))
                        return ColorFunctionsWinForms.GetColourFromHTMLString(
                            Options.TyreSpecificationColours[abbreviation]);
                }

                return Color.Black;
            }
            else
            {
                // An unchanged tyre always gets UnchangedTyreColour. A changed one gets
                // NewTyreColour if it is new, else UsedInPreviousSessionTyreColour if it was used
                // at the start of the session, else UsedTyreColour.
                if (anIsChanged)
                {
                    if (aStintTyre.IsNew)
                        return Options.NewTyreColour;
                    else
                    {
                        if (aStintTyre.UsedAtBeginningOfSession)
                            return Options.UsedInPreviousSessionTyreColour;
                        else
                            return Options.UsedTyreColour;
                    }
                }
                else
                    return Options.UnchangedTyreColour;
            }
        }
        #endregion


        /// <summary>
        /// Picks a driver colour from the categorization, ignoring case, so "Gold" and "GOLD" both
        /// give Color.Gold.
        /// </summary>
        private Color GetDriverColorByCategorization(StrategyOverviewOptions anOptions)
        {
            if (string.IsNullOrEmpty(_driverCategorization))
            {
                // With no categorization the result is white when BlackBackground is false and
                // black when it is true.
                return (!anOptions.BlackBackground) ? Color.White : Color.Black;
            }

            switch (_driverCategorization.ToLower())
            {
                case "bronze":
                    return Color.DarkGoldenrod;
                case "silver":
                    return Color.Silver;
                case "gold":
                    return Color.Gold;
                case "platinum":
                    return Color.LightSteelBlue;
                default:
                {
                    // An unknown category falls back the same way as an empty one; on a black
                    // background the break reaches the final Color.Black.
                    if (anOptions.BlackBackground == false)
                    {
                        return Color.White;
                    }
                    break;
                }
            }

            return Color.Black;
        }




        /// <summary>
        /// Signature for StintClicked handlers: the clicked stint as the sender, and the mouse
        /// arguments of the click.
        /// </summary>
        public delegate void StintClickedEventHandler(object sender, MouseEventArgs e);
    }
}
