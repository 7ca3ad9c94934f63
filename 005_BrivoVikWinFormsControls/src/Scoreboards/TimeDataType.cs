/*
 * Holds one scoreboard cell's number, usually a time in seconds, together with the settings that
 * decide how it is shown, sorted and coloured. A value enters through the SetValue overloads and
 * leaves as text through ToString(IFormatProvider), which picks one display branch and then
 * CutToDecimals, FormatNumber or FormatTime. In delta mode, one cell is made the reference with
 * SetAsDeltaReference. Other cells get that value through SetAsDelta or UpdateReferenceValue and
 * then show, or colour themselves by, their difference to it. A timer started by SetValue clears
 * the highlight after a set number of seconds and raises RepaintRequired for the painting code to
 * pick up. CompareTo keeps invalid values at the end of a sort.
 */
using System;
using System.ComponentModel;
using System.Drawing;

namespace BrivoVik.WinFormsControls.Scoreboards;

public partial class TimeDataType : IComparable, IDisposable
{
    public enum eDeltaMode
    {
        None,
        Standard,
        HeatMap
    }

    public enum eDeltaValueDisplayMode
    {
        /// <summary>
        /// Delta is not shown
        /// </summary>
        None,
        /// <summary>
        /// Delta is shown in absolute values
        /// </summary>
        Absolute,
        /// <summary>
        /// Delta is shown in percentage values
        /// </summary>
        Percentage,
        /// <summary>
        /// Delta is not visible
        /// </summary>
        Hidden
    }

    /// <summary>
    /// Matching property in the backend data class
    /// </summary>
    protected string myPropertyName;
    /// <summary>
    /// The value to use as the default value for delta calculations
    /// </summary>
    private double myDefaultValueForDelta = 0;
    /// <summary>
    /// Starts at double.MaxValue, which IsValueInvalid treats as no value, so a fresh cell shows as
    /// blank and sorts last.
    /// </summary>
    private double myValue = double.MaxValue;
    /// <summary>
    /// double.MaxValue here means no position has been set, and the Position reference display then
    /// shows nothing.
    /// </summary>
    private double myPosition = double.MaxValue;
    /// <summary>
    /// Defaults to plain seconds; m:ss formatting is used only after SetDisplayInSeconds(false),
    /// and only when minutes are allowed.
    /// </summary>
    private bool myIsInSeconds = true;
    protected bool _isAllowedAverageSpeed = false;
    protected bool _isInSpeed = false;
    protected bool myIsAllowedMinutes = true;
    private bool myUseTruncated = true;
    /// <summary>
    /// Used by FormatNumber only while myNumberOfDecimals is 3 and by the speed branch; any other
    /// decimal count builds its own format.
    /// </summary>
    protected string myDoubleFormatString = "0.000";
    /// <summary>
    /// Length for speed calculation
    /// </summary>
    protected double _lengthForSpeedCalculation = 0;

    private bool myIsInBrackets = false;
    protected bool myNoDecimals = false;
    /// <summary>
    /// Min and max bound the heat-map colour range passed to HeatMap.Calculate; they are set
    /// together with the reference value.
    /// </summary>
    private double myMinValue = double.MaxValue;
    private double myMaxValue = double.MaxValue;
    private bool myIsDeltaAble = false;
    private bool myIsCategorySpecific = false;
    private bool myIsReference = false;
    /// <summary>
    /// Deltas are taken as myValue minus this value, in both absolute and percentage modes.
    /// </summary>
    private double myReferenceValue = 0; // the value that will be considered as the zero
    private eDeltaValueDisplayMode myDeltaValueDisplayMode = eDeltaValueDisplayMode.None;
    private bool myIsCustomZeroValue = false;
    private string myCustomZeroValue = "";

    private RefDisplayMode myRefDisplayMode = RefDisplayMode.NoSpecialDisplay;

    private bool myIsCurrent = false;

    /// <summary>
    /// System.Timers.Timer raises Elapsed on a thread-pool thread, so HandleTimerTick only sets
    /// flags and leaves repainting to whoever reads RepaintRequired.
    /// </summary>
    private System.Timers.Timer myTimer = new System.Timers.Timer();
    private bool myIsHighlightChange = false;
    private int myHighlightChangeDuration = 10; // seconds
    /// <summary>
    /// The default of 3 matches the three decimals of the default format string, which FormatNumber
    /// relies on when it takes the format string for a count of 3.
    /// </summary>
    private int myNumberOfDecimals = 3; // default is 3
    private bool _alwaysShowHours = true;

    /// <summary>
    /// This is for the cases where the entire cell, no matter whether current or not, needs to be highlighted.
    /// Currently used for series selection in the scoreboard. This is because some time data types can contain multiple instances e.g., in a series.
    /// The series selection e.g. only applies to one time data type, and only that cell needs to be highlighted, not other cells.
    /// </summary>
    private bool myIsHighlighted = false;

    private bool myIsCustomBackgroundColour = false;
    private Color myCustomBackgroundColor = Color.Empty;
    private bool myIsBestable = false;
    private BrivoVik.Core.Definitions.Enums.eBestType myBestType = Core.Definitions.Enums.eBestType.None;
    public bool InvertHeatMap { get; set; } = false;
    public bool RepaintRequired { get; set; } = false;
    public bool IsDeltaAble => myIsDeltaAble;
    public bool IsCategorySpecific => myIsCategorySpecific;
    public eDeltaValueDisplayMode DeltaValueDisplayMode => myDeltaValueDisplayMode;
    public bool IsReference => myIsReference;
    public double Value => myValue;
    public bool IsBestable => myIsBestable;
    public BrivoVik.Core.Definitions.Enums.eBestType InstanceBestType => myBestType;
    public bool IsCurrent => myIsCurrent;
    public bool IsHighlighted
    {
        get => myIsHighlighted;
        set => myIsHighlighted = value;
    }

    public bool IsCustomBackgroundColour
    {
        get => myIsCustomBackgroundColour;
        set => myIsCustomBackgroundColour = value;
    }

    public Color CustomBackgroundColour => myCustomBackgroundColor;
    public double MinValue => myMinValue;
    public double MaxValue => myMaxValue;

    private bool _isTimeOfDay = false;
    public bool IsTimeOfDay
    {
        get => _isTimeOfDay;
        set => _isTimeOfDay = value;
    }

    public bool HighlightChange => myIsHighlightChange;
    public bool IsAllowedMinutes => myIsAllowedMinutes;

    public TimeDataType() { }

    public TimeDataType(string aPropName)
    {
        myPropertyName = aPropName;
    }

    /// <summary>
    /// Copies every option from the initialization container. The timer is configured only when
    /// highlight change is on, with the duration in seconds turned into milliseconds; for example,
    /// a duration of 10 gives an interval of 10000.
    /// </summary>
    public TimeDataType(string propName, TimeDataTypeInitializationContainer initialization)
    {
        myPropertyName = propName;
        myNoDecimals = initialization.IsInteger;
        myIsAllowedMinutes = initialization.IsAllowedMinutes;
        myUseTruncated = initialization.IsTruncated;
        _isTimeOfDay = initialization.IsTimeOfDay;
        myIsDeltaAble = initialization.IsDeltaAble;
        myIsCategorySpecific = initialization.IsCategorySpecific;
        myDoubleFormatString = initialization.DoubleFormatString;
        _isAllowedAverageSpeed = initialization.IsAllowedSpeed;
        myRefDisplayMode = initialization.RefDisplayMode;
        myIsCustomZeroValue = initialization.IsCustomZeroValue;
        myIsBestable = initialization.IsBestable;
        InvertHeatMap = initialization.InvertHeatMap;
        myIsHighlightChange = initialization.IsHighlightChange;
        myHighlightChangeDuration = initialization.HighlightDuration;
        _alwaysShowHours = initialization.AlwaysShowHours;
        if (myIsHighlightChange)
        {
            myTimer.Interval = myHighlightChangeDuration * 1000;
            myTimer.Elapsed += HandleTimerTick;
        }
        myIsCustomBackgroundColour = initialization.IsCustomBackgroundColour;
    }

    public TimeDataType(string aPropName, bool aIsInteger, bool aIsAllowedMinutes)
    {
        myPropertyName = aPropName;
        myNoDecimals = aIsInteger;
        myIsAllowedMinutes = aIsAllowedMinutes;
    }

    public TimeDataType(string aPropName, bool aIsInteger, bool aIsAllowedMinutes, bool aIsTruncated)
    {
        myPropertyName = aPropName;
        myNoDecimals = aIsInteger;
        myIsAllowedMinutes = aIsAllowedMinutes;
        myUseTruncated = aIsTruncated;
    }

    public TimeDataType(string aPropName, bool aIsInteger, bool aIsAllowedMinutes, bool aIsTruncated, bool aIsDeltaAble)
    {
        myPropertyName = aPropName;
        myNoDecimals = aIsInteger;
        myIsAllowedMinutes = aIsAllowedMinutes;
        myUseTruncated = aIsTruncated;
        myIsDeltaAble = aIsDeltaAble;
    }

    /// <summary>
    /// aDefaultValue becomes the starting value of the cell, so the cell is not blank before its
    /// first SetValue.
    /// </summary>
    public TimeDataType(string aPropName, bool aIsInteger, bool aIsAllowedMinutes, bool aIsTruncated, bool aIsDeltaAble, double aDefaultValue)
    {
        myPropertyName = aPropName;
        myNoDecimals = aIsInteger;
        myIsAllowedMinutes = aIsAllowedMinutes;
        myUseTruncated = aIsTruncated;
        myIsDeltaAble = aIsDeltaAble;
        myValue = aDefaultValue;
    }

    public TimeDataType(string aPropName, bool aIsInteger, bool aIsAllowedMinutes, bool aIsTruncated, bool aIsDeltaAble, string aDoubleFormatString)
    {
        myPropertyName = aPropName;
        myNoDecimals = aIsInteger;
        myIsAllowedMinutes = aIsAllowedMinutes;
        myUseTruncated = aIsTruncated;
        myIsDeltaAble = aIsDeltaAble;
        myDoubleFormatString = aDoubleFormatString;
    }

    public TimeDataType(string aPropName, bool aIsInteger, bool aIsAllowedMinutes, bool aIsTruncated, bool aIsDeltaAble, string aDoubleFormatString, RefDisplayMode aRefDisplayMode)
    {
        myPropertyName = aPropName;
        myNoDecimals = aIsInteger;
        myIsAllowedMinutes = aIsAllowedMinutes;
        myUseTruncated = aIsTruncated;
        myIsDeltaAble = aIsDeltaAble;
        myDoubleFormatString = aDoubleFormatString;
        myRefDisplayMode = aRefDisplayMode;
    }

    public TimeDataType(string aPropName, bool aIsInteger, bool aIsAllowedMinutes, bool aIsTruncated, bool aIsDeltaAble, string aDoubleFormatString, RefDisplayMode aRefDisplayMode, bool aIsCustomZeroValue)
    {
        myPropertyName = aPropName;
        myNoDecimals = aIsInteger;
        myIsAllowedMinutes = aIsAllowedMinutes;
        myUseTruncated = aIsTruncated;
        myIsDeltaAble = aIsDeltaAble;
        myDoubleFormatString = aDoubleFormatString;
        myRefDisplayMode = aRefDisplayMode;
        myIsCustomZeroValue = aIsCustomZeroValue;
    }

    public TimeDataType(string aPropName, bool aIsInteger, bool aIsAllowedMinutes, bool aIsTruncated, bool aIsDeltaAble, string aDoubleFormatString, RefDisplayMode aRefDisplayMode, bool aIsCustomZeroValue, bool aIsBestable)
    {
        myPropertyName = aPropName;
        myNoDecimals = aIsInteger;
        myIsAllowedMinutes = aIsAllowedMinutes;
        myUseTruncated = aIsTruncated;
        myIsDeltaAble = aIsDeltaAble;
        myDoubleFormatString = aDoubleFormatString;
        myRefDisplayMode = aRefDisplayMode;
        myIsCustomZeroValue = aIsCustomZeroValue;
        myIsBestable = aIsBestable;
    }

    public TimeDataType(string aPropName, bool aIsInteger, bool aIsAllowedMinutes, bool aIsTruncated, bool aIsDeltaAble, string aDoubleFormatString, RefDisplayMode aRefDisplayMode, bool aIsCustomZeroValue, bool aIsBestable, bool aIsHighlightChange, int aHighlightDuration)
    {
        myPropertyName = aPropName;
        myNoDecimals = aIsInteger;
        myIsAllowedMinutes = aIsAllowedMinutes;
        myUseTruncated = aIsTruncated;
        myIsDeltaAble = aIsDeltaAble;
        myDoubleFormatString = aDoubleFormatString;
        myRefDisplayMode = aRefDisplayMode;
        myIsCustomZeroValue = aIsCustomZeroValue;
        myIsBestable = aIsBestable;
        myIsHighlightChange = aIsHighlightChange;
        myHighlightChangeDuration = aHighlightDuration;
        myTimer.Interval = myHighlightChangeDuration * 1000;
        myTimer.Elapsed += HandleTimerTick;
    }

    public TimeDataType(string aPropName, bool aIsInteger, bool aIsAllowedMinutes, bool aIsTruncated, bool aIsDeltaAble, string aDoubleFormatString, RefDisplayMode aRefDisplayMode, bool aIsCustomZeroValue, bool aIsBestable, bool aIsHighlightChange, int aHighlightDuration, bool aIsCustomBackgroundColour)
    {
        myPropertyName = aPropName;
        myNoDecimals = aIsInteger;
        myIsAllowedMinutes = aIsAllowedMinutes;
        myUseTruncated = aIsTruncated;
        myIsDeltaAble = aIsDeltaAble;
        myDoubleFormatString = aDoubleFormatString;
        myRefDisplayMode = aRefDisplayMode;
        myIsCustomZeroValue = aIsCustomZeroValue;
        myIsBestable = aIsBestable;
        myIsHighlightChange = aIsHighlightChange;
        myHighlightChangeDuration = aHighlightDuration;

        if (myIsHighlightChange)
        {
            myTimer.Interval = myHighlightChangeDuration * 1000;
            myTimer.Elapsed += HandleTimerTick;
        }
        
        myIsCustomBackgroundColour = aIsCustomBackgroundColour;
    }

    public TimeDataType(string aPropName, bool aIsInteger, bool aIsAllowedMinutes, bool aIsTruncated, bool aIsDeltaAble, string aDoubleFormatString, RefDisplayMode aRefDisplayMode, bool aIsCustomZeroValue, bool aIsBestable, bool aIsHighlightChange, int aHighlightDuration, bool aIsCustomBackgroundColour, int aNumberOfDecimals)
    {
        myPropertyName = aPropName;
        myNoDecimals = aIsInteger;
        myIsAllowedMinutes = aIsAllowedMinutes;
        myUseTruncated = aIsTruncated;
        myIsDeltaAble = aIsDeltaAble;
        myDoubleFormatString = aDoubleFormatString;
        myRefDisplayMode = aRefDisplayMode;
        myIsCustomZeroValue = aIsCustomZeroValue;
        myIsBestable = aIsBestable;
        myIsHighlightChange = aIsHighlightChange;
        myHighlightChangeDuration = aHighlightDuration;
        
        if (myIsHighlightChange)
        {
            myTimer.Interval = myHighlightChangeDuration * 1000;
            myTimer.Elapsed += HandleTimerTick;
        }
        
        myIsCustomBackgroundColour = aIsCustomBackgroundColour;
        myNumberOfDecimals = aNumberOfDecimals;
    }

    /// <summary>
    /// Fires once per highlight period; stopping the timer makes it one-shot until the next
    /// SetValue starts it again.
    /// </summary>
    void HandleTimerTick(object sender, System.Timers.ElapsedEventArgs e)
    {
        myIsHighlighted = false;
        RepaintRequired = true;
        myTimer.Stop();
    }

    public void SetCustomBackgroundColour(Color aColour)
    {
        myCustomBackgroundColor = aColour;
    }

    public void SetBestType(BrivoVik.Core.Definitions.Enums.eBestType aBestType)
    {
        myBestType = aBestType;
    }

    /// <summary>
    /// Passes the current best type back in, so a new value keeps its best marking instead of
    /// having it reset.
    /// </summary>
    public void SetValue_LeaveBest(double aValue)
    {
        SetValue(aValue, myBestType);
    }

    /// <summary>
    /// Resets the best type to None, so any earlier best marking is dropped with the new value.
    /// </summary>
    public void SetValue(double aValue)
    {
        SetValue(aValue, BrivoVik.Core.Definitions.Enums.eBestType.None);
    }

    public void SetValue(double aValue, BrivoVik.Core.Definitions.Enums.eBestType aBestType)
    {
        SetValue(aValue, aBestType, true);
    }

    /// <summary>
    /// Every overload ends here. Any value set clears the current flag, and the best type is always
    /// replaced by the argument.
    /// </summary>
    public void SetValue(double aValue, BrivoVik.Core.Definitions.Enums.eBestType aBestType, bool allowHighlightChange)
    {
        myBestType = aBestType;
        myIsCurrent = false;
        // The highlight is set whenever allowHighlightChange is true. Only the timer clears it,
        // and the timer runs only with highlight change enabled; otherwise the flag stays until
        // IsHighlighted is set to false.
        if (allowHighlightChange)
            myIsHighlighted = true;
        myValue = aValue;

        // Stopping and then starting restarts the interval, so a value arriving mid-highlight
        // keeps the cell highlighted for a full period after the latest update.
        if (myIsHighlightChange && allowHighlightChange)
        {
            myTimer.Stop();
            myTimer.Start();
        }
    }

    public void SetCurrent(bool aIsCurrent)
    {
        if (myIsCurrent == aIsCurrent)
            return;
        myIsCurrent = aIsCurrent;
    }

    /// <summary>
    /// Compares by enum order and lowers the best type to the given maximum only when it is above
    /// it; a best type already at or below the maximum is kept.
    /// </summary>
    public void DegradeBestType(BrivoVik.Core.Definitions.Enums.eBestType aMaximumBestType)
    {
        if (myBestType > aMaximumBestType)
            myBestType = aMaximumBestType;
    }

    /// <summary>
    /// A cell that is not allowed minutes is forced back to seconds whatever the argument is.
    /// </summary>
    public void SetDisplayInSeconds(bool aIsInSeconds)
    {
        if (!myIsAllowedMinutes)
        {
            myIsInSeconds = true;
            return;
        }
        myIsInSeconds = aIsInSeconds;
    }

    /// <summary>
    /// Speed display is refused, and any earlier speed setting is turned off, unless the cell was
    /// created as allowing speed.
    /// </summary>
    public void SetDisplaySpeed(bool isInSpeed)
    {
        if (!_isAllowedAverageSpeed)
        {
            _isInSpeed = false;
            return;
        }
        _isInSpeed = isInSpeed;
    }

    /// <summary>
    /// The speed branch of ToString converts with this length, which starts at 0, so it should be
    /// set before SetDisplaySpeed(true) takes effect.
    /// </summary>
    public void SetLengthForSpeedCalculation(double length)
    {
        _lengthForSpeedCalculation = length;
    }

    public void SetTruncated(bool isTruncated)
    {
        myUseTruncated = isTruncated;
    }

    public void SetInBrackets(bool inBrackets)
    {
        myIsInBrackets = inBrackets;
    }

    public void SetAsInteger(bool asInteger)
    {
        myNoDecimals = asInteger;
    }

    public void SetNumberOfDecimals(int numberOfDecimals)
    {
        myNumberOfDecimals = numberOfDecimals;
    }

    public override string ToString()
    {
        return ToString(System.Globalization.CultureInfo.CurrentCulture);
    }

    /// <summary>
    /// The cell's text: blank for no value; a delta cell shows its difference to the reference
    /// (absolute with a sign, or in percent); the reference cell shows what RefDisplayMode asks
    /// (the value, nothing, or its position); otherwise speed, whole numbers, seconds or m:ss.fff
    /// (h:mm:ss.fff from an hour with AlwaysShowHours, else minutes past 59), cut or rounded to the
    /// set decimals.
    /// </summary>
    public string ToString(IFormatProvider aFormatProvider)
    {
        // Invalid values give an empty string before any other rule applies, including the custom
        // zero and the brackets.
        if (IsValueInvalid()) return "";
        string text;
        // The reference cell's display follows RefDisplayMode only for Blank and Position; for any
        // other mode it falls through to the normal value branches below.
        if (myIsDeltaAble && myIsReference && myRefDisplayMode == RefDisplayMode.Blank)
        {
            text = "";
        }
        else if (myIsDeltaAble && myIsReference && myRefDisplayMode == RefDisplayMode.Position)
        {
            text = myPosition == double.MaxValue ? "" : myPosition.ToString("0", aFormatProvider);
        }
        else if (myIsDeltaAble && !myIsReference && myDeltaValueDisplayMode == eDeltaValueDisplayMode.Absolute)
        {
            // Only positive deltas get a plus sign added, because the formatter already writes the
            // minus. For example, a value of 62.5 against a reference of 60 gives a delta of 2.5,
            // shown as "+2.500" with the defaults. The custom zero text replaces an exact zero
            // delta only.
            double delta = myValue - myReferenceValue;
            text = myIsCustomZeroValue && delta == 0 ? myCustomZeroValue : (delta > 0 ? "+" : "") + FormatNumber(delta, aFormatProvider);
        }
        else if (myIsDeltaAble && !myIsReference && myDeltaValueDisplayMode == eDeltaValueDisplayMode.Percentage)
        {
            // A zero reference yields 0 rather than a division by zero. For example, a value of 66
            // against a reference of 60 gives (6 / 60) * 100 = 10, shown as "+10.0%".
            double percent = myReferenceValue == 0 ? 0 : (myValue - myReferenceValue) / myReferenceValue * 100;
            text = (percent > 0 ? "+" : "") + percent.ToString("0.0", aFormatProvider) + "%";
        }
        else if (myIsCustomZeroValue && myValue == 0)
        {
            // Checked after the delta branches, so in delta mode a zero value still shows its
            // delta rather than the custom text.
            text = myCustomZeroValue;
        }
        else if (_isTimeOfDay)
        {
            // Drops the fraction and wraps into one day. For example, 90061.7 becomes 90061 %
            // 86400 = 3661 seconds, shown as "01:01:01".
            text = TimeSpan.FromSeconds(Math.Floor(myValue) % 86400).ToString(@"hh\:mm\:ss", aFormatProvider);
        }
        else if (_isInSpeed)
        {
            // Speed takes precedence over the integer, seconds and minute formats, and uses the
            // format string directly without CutToDecimals.
            text = ConvertTimeToSpeed(myValue).ToString(myDoubleFormatString, aFormatProvider);
        }
        else if (myNoDecimals)
        {
            text = myValue.ToString("0", aFormatProvider);
        }
        else if (myIsInSeconds || !myIsAllowedMinutes)
        {
            // Seconds are also forced when minutes are not allowed, even if myIsInSeconds was set
            // false before that.
            text = FormatNumber(myValue, aFormatProvider);
        }
        else
        {
            // Reached only when minutes are allowed and seconds display is off.
            text = FormatTime(myValue, aFormatProvider);
        }
        // Brackets are added only around non-empty text, so blank cells stay blank.
        return myIsInBrackets && text != "" ? "(" + text + ")" : text;
    }

    private double CutToDecimals(double aValue)
    {
        // The factor is used only on the truncating path; rounding passes the decimal count
        // straight to Math.Round.
        double factor = Math.Pow(10, myNumberOfDecimals);
        // Rounding to 6 places before truncating absorbs binary error. For example, 0.57 with 2
        // decimals gives 0.57 * 100 = 56.99999999999999, which rounds to 57 and becomes 0.57
        // instead of 0.56. The other path rounds half away from zero, so 2.5 with 0 decimals gives
        // 3.
        return myUseTruncated ? Math.Truncate(Math.Round(aValue * factor, 6)) / factor : Math.Round(aValue, myNumberOfDecimals, MidpointRounding.AwayFromZero);
    }

    private string FormatNumber(double aValue, IFormatProvider aFormatProvider)
    {
        // Only a count of exactly 3 uses the configured format string. For other counts the format
        // is "0." followed by that many zeros, or just "0" for zero decimals; for example, 2
        // decimals gives "0.00".
        string format = myNumberOfDecimals == 3 ? myDoubleFormatString : "0" + (myNumberOfDecimals > 0 ? "." + new string('0', myNumberOfDecimals) : "");
        return CutToDecimals(aValue).ToString(format, aFormatProvider);
    }

    private string FormatTime(double aSeconds, IFormatProvider aFormatProvider)
    {
        // The magnitude is cut first so that hours, minutes and seconds are split from the
        // displayed value; the sign is added back at the end.
        double value = CutToDecimals(Math.Abs(aSeconds));
        // Without AlwaysShowHours the hours stay 0 and the minutes grow past 59. For example,
        // 3725.456 gives "1:02:05.456" with it and "62:05.456" without it.
        int hours = _alwaysShowHours ? (int)(value / 3600) : 0;
        int minutes = (int)((value - hours * 3600) / 60);
        // Seconds keep the fraction and are padded to two digits. For example, 3725.456 - 3600 -
        // 120 = 5.456 gives "05.456".
        double seconds = value - hours * 3600 - minutes * 60;
        string secondsFormat = "00" + (myNumberOfDecimals > 0 ? "." + new string('0', myNumberOfDecimals) : "");
        string text = hours > 0
            ? hours.ToString(aFormatProvider) + ":" + minutes.ToString("00", aFormatProvider) + ":" + seconds.ToString(secondsFormat, aFormatProvider)
            : minutes.ToString(aFormatProvider) + ":" + seconds.ToString(secondsFormat, aFormatProvider);
        // The sign is taken from the uncut input, so -75.5 is shown as "-1:15.500".
        return (aSeconds < 0 ? "-" : "") + text;
    }

    /// <summary>
    /// The value deltas are taken from: the reference's own value, else the stored reference.
    /// </summary>
    public double GetReferenceValue() => myIsReference ? myValue : myReferenceValue;

    /// <summary>
    /// The result depends on both the stored length and the global units scheme in the user
    /// options.
    /// </summary>
    double ConvertTimeToSpeed(double aValue)
    {
        return BrivoVik.Core.Definitions.Helpers.CalculationHelpers.ConvertTimeToSpeed(aValue, _lengthForSpeedCalculation, WinFormsControlsUserOptions.UnitsScheme);
    }

    public void UpdateRefDisplayMode(RefDisplayMode refDisplayMode)
    {
        myRefDisplayMode = refDisplayMode;
    }

    public void UpdatePosition(int position)
    {
        myPosition = position;
    }

    public bool IsValueInvalid()
    {
        // Treats the sentinel extremes, NaN and both infinities as no value; the NaN pattern
        // matches any NaN.
        return myValue is double.MaxValue or double.MinValue or double.NaN or double.NegativeInfinity or double.PositiveInfinity;
    }

    public int CompareTo(object obj)
    {
        if (obj is TimeDataType instance)
        {
            // Always put invalid values in the end, including when the values of both cells are invalid.

            var valueInvalid = IsValueInvalid();
            var instanceValueInvalid = instance.IsValueInvalid();

            // Two invalid cells are equal, so their relative order is left to the sort.
            if (valueInvalid && instanceValueInvalid)
                return 0;

            if (valueInvalid)
                return 1;

            if (instanceValueInvalid)
                return -1;

            // Valid values compare in plain ascending numeric order.
            return myValue.CompareTo(instance.Value);
        }
        throw new InvalidOperationException("Cannot compare TimeDataType with " + obj.GetType());
    }

    public int CompareTo(object obj, ListSortDirection aDirection)
    {
        if (obj is TimeDataType instance)
        {
            // Always put invalid values in the end, including when the values of both cells are invalid.

            var valueInvalid = IsValueInvalid();
            var instanceValueInvalid = instance.IsValueInvalid();

            if (valueInvalid && instanceValueInvalid)
                return 0;

            // Only the invalid cases depend on the direction: with Descending an invalid value
            // compares as smaller, -1, and a valid one against an invalid one as larger, 1.
            if (valueInvalid)
                return aDirection == ListSortDirection.Ascending ? 1 : -1;

            if (instanceValueInvalid)
                return aDirection == ListSortDirection.Ascending ? -1 : 1;

            // Valid pairs compare ascending whatever the direction.
            return myValue.CompareTo(instance.Value);
        }
        throw new InvalidOperationException("Cannot compare TimeDataType with " + obj.GetType());
    }

    public void SetAsDeltaReference(eDeltaValueDisplayMode aDeltaValueDisplayMode)
    {
        // Cells that are not delta-capable ignore every delta role change, so their display never
        // switches to delta mode.
        if (!myIsDeltaAble) return;
        myIsReference = true;
        myDeltaValueDisplayMode = aDeltaValueDisplayMode;
    }

    public void SetAsDelta(double aReferenceValue, double aMinValue, double aMaxValue, eDeltaValueDisplayMode aDeltaValueDisplayMode)
    {
        if (!myIsDeltaAble) return;
        myIsReference = false;
        myDeltaValueDisplayMode = aDeltaValueDisplayMode;
        myReferenceValue = aReferenceValue;
        myMinValue = aMinValue;
        myMaxValue = aMaxValue;
    }

    /// <summary>
    /// Refreshes the base and the heat-map bounds without checking delta capability and without
    /// changing the reference role or the display mode.
    /// </summary>
    public void UpdateReferenceValue(double aReferenceValue, double aMinValue, double aMaxValue)
    {
        myReferenceValue = aReferenceValue;
        myMinValue = aMinValue;
        myMaxValue = aMaxValue;
    }

    public void ClearDelta()
    {
        if (!myIsDeltaAble) return;
        myIsReference = false;
        myDeltaValueDisplayMode = eDeltaValueDisplayMode.None;
    }

    public Color GetColourForDelta()
    {
        // Hidden deltas give Color.Empty, meaning no colour; every other mode, including None,
        // still computes a heat-map colour.
        if (myDeltaValueDisplayMode == eDeltaValueDisplayMode.Hidden) return Color.Empty;
        // The XOR combines the cell and global inversion settings, so setting both cancels out and
        // the normal direction is used.
        return Helpers.HeatMap.Calculate(myValue, myReferenceValue, myMinValue, myMaxValue, InvertHeatMap ^ WinFormsControlsUserOptions.GlobalInvertHeatMap);
    }

    bool myIsDisposed = false;
    public void Dispose()
    {
        // Stops the timer and detaches the handler before disposing it, so no tick can reach this
        // cell afterwards.
        if (myIsDisposed) return;
        myTimer.Stop();
        myTimer.Elapsed -= HandleTimerTick;
        myTimer.Dispose();
    }
}
