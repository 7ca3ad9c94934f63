/*
 * Stores the per-series display and filter options of a scatter plot together with a CarID string,
 * and exposes them with Category and DisplayName attributes read by designer grids such as
 * PropertyGrid. Each option setter ignores a value equal to the current one; otherwise it stores
 * the value and raises PropertyChanged with the property name, so listeners only hear of real
 * changes. PostprocessDataPoint applies the X and Y range filters to single values. CopyOptions
 * moves every option over from another container through those setters, and SaveToXML and
 * LoadFromXML write and read the options as child elements named after the properties.
 */
using BeldeVel.Core.NETStandard.Helpers;
using System;
using System.Xml;
using ComponentModel = System.ComponentModel;

namespace BrivoVik.WinFormsControls.Graphing.ScatterPlot
{
    public partial class ScatterPlotSeriesSettingsContainer : IPlotSeriesSettingsContainer, ISaveableToXML
    {
        /// <summary>
        /// Browsable(false) hides this from property grids. The text constructor sets it to the
        /// same string as Text. It is saved and loaded with the options but is not copied by
        /// CopyOptions.
        /// </summary>
        [ComponentModel.Browsable(false)]
        public string CarID { get; set; }

        /// <summary>
        /// Starts true from its field initializer. It is written to XML under the element name
        /// BasicVisible rather than its property name, so the literal in SaveToXML and the case
        /// label in LoadFromXML must stay identical.
        /// </summary>
        [ComponentModel.Category("Series Visibility")]
        [ComponentModel.Description("")]
        [ComponentModel.DisplayName("Basic Series Visible")]
        public bool BasicGraphSeriesVisible
        {
            get => _basicGraphSeriesVisible;
            set
            {
                // Returning early on an equal value keeps PropertyChanged from firing when nothing
                // changed, for example when LoadFromXML or CopyOptions reassigns the current
                // value. Every option setter below repeats this check.
                if (value == _basicGraphSeriesVisible)
                {
                    return;
                }

                _basicGraphSeriesVisible = value;
                // The event argument carries the property name via nameof, so renaming the
                // property changes the string that listeners receive.
                PropertyChanged?.Invoke(this, new(nameof(BasicGraphSeriesVisible)));
            }
        }

        [ComponentModel.Category("Series Visibility")]
        [ComponentModel.Description("")]
        [ComponentModel.DisplayName("Show Basic Series With Markers Only")]
        public bool ShowBasicGraphSeriesAsScatter
        {
            get => _showBasicGraphSeriesAsScatter;
            set
            {
                if (value == _showBasicGraphSeriesAsScatter)
                {
                    return;
                }

                _showBasicGraphSeriesAsScatter = value;
                PropertyChanged?.Invoke(this, new(nameof(ShowBasicGraphSeriesAsScatter)));
            }
        }

        [ComponentModel.Category("Series Visibility")]
        [ComponentModel.Description("")]
        [ComponentModel.DisplayName("Show Markers on Basic Series")]
        public bool ShowPointsOnBasicGraphSeries
        {
            get => _showPointsOnBasicGraphSeries;
            set
            {
                if (value == _showPointsOnBasicGraphSeries)
                {
                    return;
                }

                _showPointsOnBasicGraphSeries = value;
                PropertyChanged?.Invoke(this, new(nameof(ShowPointsOnBasicGraphSeries)));
            }
        }

        [ComponentModel.Category("Series Visibility")]
        [ComponentModel.Description("")]
        [ComponentModel.DisplayName("Show Markers on Moving Average Series")]
        public bool ShowPointsOnMovingAverageSeries
        {
            get => _showPointsOnMovingAverageSeries;
            set
            {
                if (value == _showPointsOnMovingAverageSeries)
                {
                    return;
                }

                _showPointsOnMovingAverageSeries = value;
                PropertyChanged?.Invoke(this, new(nameof(ShowPointsOnMovingAverageSeries)));
            }
        }

        /// <summary>
        /// Defaults to true from its field initializer, while the scatter and marker switches above
        /// start false.
        /// </summary>
        [ComponentModel.Category("Series Visibility")]
        [ComponentModel.Description("")]
        [ComponentModel.DisplayName("Break Line Between Null Points")]
        public bool BreakLineBetweenNullPoints
        {
            get => _breakLineBetweenNullPoints;
            set
            {
                if (value == _breakLineBetweenNullPoints)
                {
                    return;
                }

                _breakLineBetweenNullPoints = value;
                PropertyChanged?.Invoke(this, new(nameof(BreakLineBetweenNullPoints)));
            }
        }

        /// <summary>
        /// PostprocessDataPoint compares against the private fields such as _xUpperLimit, not these
        /// properties, so those fields are what the filter actually uses.
        /// </summary>
        [ComponentModel.Category("Data Filter")]
        [ComponentModel.DisplayName("X Upper Limit")]
        public partial double XUpperLimit { get; set; }

        [ComponentModel.Category("Data Filter")]
        [ComponentModel.DisplayName("X Lower Limit")]
        public partial double XLowerLimit { get; set; }

        [ComponentModel.Category("Data Filter")]
        [ComponentModel.DisplayName("Y Upper Limit")]
        public partial double YUpperLimit { get; set; }

        [ComponentModel.Category("Data Filter")]
        [ComponentModel.DisplayName("Y Lower Limit")]
        public partial double YLowerLimit { get; set; }

        /// <summary>
        /// Only switches the Y range check in PostprocessDataPoint on or off; the limits keep their
        /// values while it is false.
        /// </summary>
        [ComponentModel.Category("Data Filter")]
        [ComponentModel.DisplayName("Y Filter Enabled")]
        public bool YDataPointFilterEnabled
        {
            get => _yDataPointFilterEnabled;
            set
            {
                if (value == _yDataPointFilterEnabled)
                {
                    return;
                }

                _yDataPointFilterEnabled = value;
                PropertyChanged?.Invoke(this, new(nameof(YDataPointFilterEnabled)));
            }
        }

        [ComponentModel.Category("Data Filter")]
        [ComponentModel.DisplayName("X Filter Enabled")]
        public bool XDataPointFilterEnabled
        {
            get => _xDataPointFilterEnabled;
            set
            {
                if (value == _xDataPointFilterEnabled)
                {
                    return;
                }

                _xDataPointFilterEnabled = value;
                PropertyChanged?.Invoke(this, new(nameof(XDataPointFilterEnabled)));
            }
        }

        /// <summary>
        /// Raised by the option setters after the new value is stored, so a handler that reads the
        /// property sees the new value.
        /// </summary>
        public event EventHandler<ComponentModel.PropertyChangedEventArgs> PropertyChanged;

        [ComponentModel.Category("Series Visibility")]
        [ComponentModel.Description("")]
        [ComponentModel.DisplayName("Linear Fit Curve Visible")]
        public bool BestFitVisible
        {
            get => _bestFitVisible;
            set
            {
                if (value == _bestFitVisible)
                {
                    return;
                }

                _bestFitVisible = value;
                PropertyChanged?.Invoke(this, new(nameof(BestFitVisible)));
            }
        }

        [ComponentModel.Category("Series Visibility")]
        [ComponentModel.Description("")]
        [ComponentModel.DisplayName("Moving Average Series Visible")]
        public bool MovingAverageVisible
        {
            get => _movingAverageVisible;
            set
            {
                if (value == _movingAverageVisible)
                {
                    return;
                }

                _movingAverageVisible = value;
                PropertyChanged?.Invoke(this, new(nameof(MovingAverageVisible)));
            }
        }

        /// <summary>
        /// The setter silently drops negatives, so setting -1 leaves the old value and raises no
        /// event; zero is accepted and is the default.
        /// </summary>
        [ComponentModel.Category("Moving Average")]
        [ComponentModel.DisplayName("Laps After")]
        public int MovingAverageLapsAfter
        {
            get => _movingAverageLapsAfter;
            set
            {
                // This check runs for every caller, including CopyOptions and LoadFromXML, so a
                // negative count read from a file parses but is then discarded here.
                if (value == _movingAverageLapsAfter || value < 0)
                {
                    return;
                }

                _movingAverageLapsAfter = value;
                PropertyChanged?.Invoke(this, new(nameof(MovingAverageLapsAfter)));
            }
        }

        [ComponentModel.Category("Moving Average")]
        [ComponentModel.DisplayName("Laps Before")]
        public int MovingAverageLapsBefore
        {
            get => _movingAverageLapsBefore;
            set
            {
                // Same rule as MovingAverageLapsAfter: equal or negative values return without
                // storing or notifying.
                if (value == _movingAverageLapsBefore || value < 0)
                {
                    return;
                }

                _movingAverageLapsBefore = value;
                PropertyChanged?.Invoke(this, new(nameof(MovingAverageLapsBefore)));
            }
        }


        /// <summary>
        /// Defaults to true, as does RemoveOutLaps, so new containers start with both of these
        /// removal flags set; RemoveTLW starts false.
        /// </summary>
        [ComponentModel.Category("Data Filter")]
        [ComponentModel.Description("When this is set to true, in laps will not be displayed")]
        [ComponentModel.DisplayName("Remove IN Laps")]
        public bool RemoveInLaps
        {
            get => _removeInLaps;
            set
            {
                if (value == _removeInLaps)
                {
                    return;
                }

                _removeInLaps = value;
                PropertyChanged?.Invoke(this, new(nameof(RemoveInLaps)));
            }
        }

        [ComponentModel.Category("Data Filter")]
        [ComponentModel.Description("When this is set to true, out laps will not be displayed")]
        [ComponentModel.DisplayName("Remove OUT Laps")]
        public bool RemoveOutLaps
        {
            get => _removeOutLaps;
            set
            {
                if (value == _removeOutLaps)
                {
                    return;
                }

                _removeOutLaps = value;
                PropertyChanged?.Invoke(this, new(nameof(RemoveOutLaps)));
            }
        }

        [ComponentModel.Category("Data Filter")]
        [ComponentModel.Description("When this is set to true, laps with Track Limits will not be displayed")]
        [ComponentModel.DisplayName("Remove TLW")]
        public bool RemoveTLW
        {
            get => _removeTLW;
            set
            {
                if (value == _removeTLW)
                {
                    return;
                }

                _removeTLW = value;
                PropertyChanged?.Invoke(this, new(nameof(RemoveTLW)));
            }
        }

        [ComponentModel.Category("Series Visibility")]
        [ComponentModel.Description("")]
        [ComponentModel.DisplayName("Raising Average Series Visible")]
        public bool RASeriesVisible
        {
            get => _raSeriesVisible;
            set
            {
                if (value == _raSeriesVisible)
                {
                    return;
                }

                _raSeriesVisible = value;
                PropertyChanged?.Invoke(this, new(nameof(RASeriesVisible)));
            }
        }

        /// <summary>
        /// Starts true from its field initializer, unlike the raising-average visibility and marker
        /// switches, which start false.
        /// </summary>
        [ComponentModel.Category("Raising Average")]
        [ComponentModel.Description("")]
        [ComponentModel.DisplayName("Calculate Average")]
        public bool CalculateAverage
        {
            get => _calculateAverage;
            set
            {
                if (value == _calculateAverage)
                {
                    return;
                }

                _calculateAverage = value;
                PropertyChanged?.Invoke(this, new(nameof(CalculateAverage)));
            }
        }

        [ComponentModel.Category("Series Visibility")]
        [ComponentModel.Description("")]
        [ComponentModel.DisplayName("Show Markers on Raising Average Series")]
        public bool ShowPointsOnRASeries
        {
            get => _showPointsOnRASeries;
            set
            {
                if (value == _showPointsOnRASeries)
                {
                    return;
                }

                _showPointsOnRASeries = value;
                PropertyChanged?.Invoke(this, new(nameof(ShowPointsOnRASeries)));
            }
        }

        /// <summary>
        /// Plain auto-property with no change notification; CopyOptions does not copy it and
        /// SaveToXML does not write it.
        /// </summary>
        public string Text { get; set; }

        /// <summary>
        /// These field initializers set the defaults that a new container starts from, and that a
        /// loaded one keeps for any element the file lacks. Only BasicGraphSeriesVisible,
        /// BreakLineBetweenNullPoints, RemoveInLaps, RemoveOutLaps and CalculateAverage begin true,
        /// and every number begins at zero.
        /// </summary>
        private bool _basicGraphSeriesVisible = true;
        private bool _showBasicGraphSeriesAsScatter;
        private bool _showPointsOnBasicGraphSeries;
        private bool _showPointsOnMovingAverageSeries;
        private bool _breakLineBetweenNullPoints = true;
        /// <summary>
        /// PostprocessDataPoint compares against these values. While they hold their default 0, an
        /// enabled filter lets only 0 (or NaN) through.
        /// </summary>
        private double _xUpperLimit;
        private double _xLowerLimit;
        private double _yUpperLimit;
        private double _yLowerLimit;
        private bool _xDataPointFilterEnabled;
        private bool _yDataPointFilterEnabled;
        private bool _bestFitVisible;
        private bool _movingAverageVisible;
        private int _movingAverageLapsAfter;
        private int _movingAverageLapsBefore;
        private bool _removeInLaps = true;
        private bool _removeOutLaps = true;
        private bool _removeTLW;
        private bool _raSeriesVisible;
        private bool _calculateAverage = true;
        private bool _showPointsOnRASeries;

        /// <summary>
        /// Uses the one string for both Text and CarID, so a container made this way is identified
        /// by its text.
        /// </summary>
        public ScatterPlotSeriesSettingsContainer(string text)
        {
            Text = text;
            CarID = text;
        }

        /// <summary>
        /// Leaves Text and CarID null and every option at its field default; LoadFromXML can then
        /// fill in CarID and the options.
        /// </summary>
        public ScatterPlotSeriesSettingsContainer()
        {

        }

        /// <summary>
        /// Applies the range filter for one axis: isY selects the Y flag and limits, otherwise the
        /// X ones are used. A value outside the inclusive range from lower to upper becomes null,
        /// and anything else is returned unchanged. Example: with Y enabled, lower 60 and upper
        /// 120, the value 125 becomes null while 120 and 60 are kept.
        /// </summary>
        public double? PostprocessDataPoint(double value, bool isY)
        {
            if (isY)
            {
                // Both bounds are inclusive because only strict comparisons reject. If lower
                // exceeds upper, say lower 10 and upper 5, every number fails one of the two tests
                // and is dropped. NaN fails both comparisons and so is always returned.
                if (_yDataPointFilterEnabled && (value > _yUpperLimit || value < _yLowerLimit))
                    return null;
            }
            else
            {
                // Same test against the X fields. When the flag is off, the value is returned even
                // if it lies outside the limits.
                if (_xDataPointFilterEnabled && (value > _xUpperLimit || value < _xLowerLimit))
                    return null;
            }
            return value;
        }

        /// <summary>
        /// Acts only when source is a ScatterPlotSeriesSettingsContainer or a derived type. Any
        /// other implementation, or null, makes it return without changes, because the is-not
        /// pattern fails on null.
        /// </summary>
        public virtual void CopyOptions(IPlotSeriesSettingsContainer source)
        {
            if (source is not ScatterPlotSeriesSettingsContainer settings)
            {
                return;
            }
            // Assigning through the setters makes PropertyChanged fire once for each option that
            // differs, in this order. A handler reacting to XDataPointFilterEnabled, for instance,
            // still sees the old X limits, which are copied on the next two lines.
            BasicGraphSeriesVisible = settings.BasicGraphSeriesVisible;
            BestFitVisible = settings.BestFitVisible;
            BreakLineBetweenNullPoints = settings.BreakLineBetweenNullPoints;
            ShowBasicGraphSeriesAsScatter = settings.ShowBasicGraphSeriesAsScatter;
            ShowPointsOnBasicGraphSeries = settings.ShowPointsOnBasicGraphSeries;
            XDataPointFilterEnabled = settings.XDataPointFilterEnabled;
            XLowerLimit = settings.XLowerLimit;
            XUpperLimit = settings.XUpperLimit;
            YDataPointFilterEnabled = settings.YDataPointFilterEnabled;
            YLowerLimit = settings.YLowerLimit;
            YUpperLimit = settings.YUpperLimit;
            MovingAverageLapsAfter = settings.MovingAverageLapsAfter;
            MovingAverageLapsBefore = settings.MovingAverageLapsBefore;
            MovingAverageVisible = settings.MovingAverageVisible;
            RASeriesVisible = settings.RASeriesVisible;
            RemoveInLaps = settings.RemoveInLaps;
            RemoveOutLaps = settings.RemoveOutLaps;
            RemoveTLW = settings.RemoveTLW;
            CalculateAverage = settings.CalculateAverage;
            ShowPointsOnRASeries = settings.ShowPointsOnRASeries;
            ShowPointsOnMovingAverageSeries = settings.ShowPointsOnMovingAverageSeries;
        }
        /// <summary>
        /// Writes one child element per option through XMLHelperFunctions.WriteToXML. Booleans are
        /// written as bool.ToString text (True or False), which bool.Parse in LoadFromXML reads
        /// back.
        /// </summary>
        public virtual void SaveToXML(XmlElement anElement)
        {
            XMLHelperFunctions.WriteToXML(nameof(CarID), CarID, anElement);
            XMLHelperFunctions.WriteToXML("BasicVisible", BasicGraphSeriesVisible.ToString(), anElement);
            XMLHelperFunctions.WriteToXML(nameof(BestFitVisible), BestFitVisible.ToString(), anElement);
            XMLHelperFunctions.WriteToXML(nameof(BreakLineBetweenNullPoints), BreakLineBetweenNullPoints.ToString(), anElement);
            XMLHelperFunctions.WriteToXML(nameof(ShowBasicGraphSeriesAsScatter), ShowBasicGraphSeriesAsScatter.ToString(), anElement);
            XMLHelperFunctions.WriteToXML(nameof(ShowPointsOnBasicGraphSeries), ShowPointsOnBasicGraphSeries.ToString(), anElement);
            XMLHelperFunctions.WriteToXML(nameof(XDataPointFilterEnabled), XDataPointFilterEnabled.ToString(), anElement);
            XMLHelperFunctions.WriteToXML(nameof(YDataPointFilterEnabled), YDataPointFilterEnabled.ToString(), anElement);
            // Numbers go through PropertyHelper.ToStringInvariant, and LoadFromXML parses them
            // with CultureInfo.InvariantCulture, so both sides must keep using the same format for
            // a saved file to load.
            XMLHelperFunctions.WriteToXML(nameof(XLowerLimit), PropertyHelper.ToStringInvariant(XLowerLimit), anElement);
            XMLHelperFunctions.WriteToXML(nameof(XUpperLimit), PropertyHelper.ToStringInvariant(XUpperLimit), anElement);
            XMLHelperFunctions.WriteToXML(nameof(YLowerLimit), PropertyHelper.ToStringInvariant(YLowerLimit), anElement);
            XMLHelperFunctions.WriteToXML(nameof(YUpperLimit), PropertyHelper.ToStringInvariant(YUpperLimit), anElement);
            XMLHelperFunctions.WriteToXML(nameof(MovingAverageLapsAfter), PropertyHelper.ToStringInvariant(MovingAverageLapsAfter), anElement);
            XMLHelperFunctions.WriteToXML(nameof(MovingAverageLapsBefore), PropertyHelper.ToStringInvariant(MovingAverageLapsBefore), anElement);
            XMLHelperFunctions.WriteToXML(nameof(MovingAverageVisible), MovingAverageVisible.ToString(), anElement);
            XMLHelperFunctions.WriteToXML(nameof(RASeriesVisible), RASeriesVisible.ToString(), anElement);
            XMLHelperFunctions.WriteToXML(nameof(RemoveInLaps), RemoveInLaps.ToString(), anElement);
            XMLHelperFunctions.WriteToXML(nameof(RemoveOutLaps), RemoveOutLaps.ToString(), anElement);
            XMLHelperFunctions.WriteToXML(nameof(RemoveTLW), RemoveTLW.ToString(), anElement);
            XMLHelperFunctions.WriteToXML(nameof(CalculateAverage), CalculateAverage.ToString(), anElement);
            XMLHelperFunctions.WriteToXML(nameof(ShowPointsOnRASeries), ShowPointsOnRASeries.ToString(), anElement);
            XMLHelperFunctions.WriteToXML(nameof(ShowPointsOnMovingAverageSeries), ShowPointsOnMovingAverageSeries.ToString(), anElement);
        }

        /// <summary>
        /// Walks the direct child elements and sets the option whose name matches. Unknown names
        /// fall through the switch, and options without an element keep their current values, so a
        /// file with fewer elements still loads.
        /// </summary>
        public virtual void LoadFromXML(XmlElement anElement)
        {
            // The foreach casts every child node to XmlElement, so a text or comment node directly
            // under anElement throws InvalidCastException instead of being skipped.
            foreach (XmlElement xmlNode in anElement.ChildNodes)
            {
                // If the same name appears twice, the later element wins, because each match
                // simply reassigns the property.
                switch (xmlNode.Name)
                {
                    case nameof(CarID):
                        CarID = xmlNode.InnerText;
                        break;
                    case "BasicVisible":
                        // bool.Parse accepts True or False in any letter case, with surrounding
                        // spaces, and throws FormatException on anything else. That aborts the
                        // load partway through, with earlier options already applied.
                        BasicGraphSeriesVisible = bool.Parse(xmlNode.InnerText);
                        break;
                    case nameof(BestFitVisible):
                        BestFitVisible = bool.Parse(xmlNode.InnerText);
                        break;
                    case nameof(BreakLineBetweenNullPoints):
                        BreakLineBetweenNullPoints = bool.Parse(xmlNode.InnerText);
                        break;
                    case nameof(ShowBasicGraphSeriesAsScatter):
                        ShowBasicGraphSeriesAsScatter = bool.Parse(xmlNode.InnerText);
                        break;
                    case nameof(ShowPointsOnBasicGraphSeries):
                        ShowPointsOnBasicGraphSeries = bool.Parse(xmlNode.InnerText);
                        break;
                    case nameof(XDataPointFilterEnabled):
                        XDataPointFilterEnabled = bool.Parse(xmlNode.InnerText);
                        break;
                    case nameof(YDataPointFilterEnabled):
                        YDataPointFilterEnabled = bool.Parse(xmlNode.InnerText);
                        break;
                    case nameof(XLowerLimit):
                        // Parsed with the invariant culture, so a decimal point is expected
                        // whatever the machine's culture is; malformed text throws
                        // FormatException.
                        XLowerLimit = double.Parse(xmlNode.InnerText, System.Globalization.CultureInfo.InvariantCulture);
                        break;
                    case nameof(XUpperLimit):
                        XUpperLimit = double.Parse(xmlNode.InnerText, System.Globalization.CultureInfo.InvariantCulture);
                        break;
                    case nameof(YLowerLimit):
                        YLowerLimit = double.Parse(xmlNode.InnerText, System.Globalization.CultureInfo.InvariantCulture);
                        break;
                    case nameof(YUpperLimit):
                        YUpperLimit = double.Parse(xmlNode.InnerText, System.Globalization.CultureInfo.InvariantCulture);
                        break;
                    case nameof(MovingAverageLapsAfter):
                        MovingAverageLapsAfter = int.Parse(xmlNode.InnerText, System.Globalization.CultureInfo.InvariantCulture);
                        break;
                    case nameof(MovingAverageLapsBefore):
                        MovingAverageLapsBefore = int.Parse(xmlNode.InnerText, System.Globalization.CultureInfo.InvariantCulture);
                        break;
                    case nameof(MovingAverageVisible):
                        MovingAverageVisible = bool.Parse(xmlNode.InnerText);
                        break;
                    case nameof(RASeriesVisible):
                        RASeriesVisible = bool.Parse(xmlNode.InnerText);
                        break;
                    case nameof(RemoveInLaps):
                        RemoveInLaps = bool.Parse(xmlNode.InnerText);
                        break;
                    case nameof(RemoveOutLaps):
                        RemoveOutLaps = bool.Parse(xmlNode.InnerText);
                        break;
                    case nameof(RemoveTLW):
                        RemoveTLW = bool.Parse(xmlNode.InnerText);
                        break;
                    case nameof(CalculateAverage):
                        CalculateAverage = bool.Parse(xmlNode.InnerText);
                        break;
                    case nameof(ShowPointsOnRASeries):
                        ShowPointsOnRASeries = bool.Parse(xmlNode.InnerText);
                        break;
                    // Loading goes through the setters, so each option whose value differs from
                    // the current one raises PropertyChanged as it is read.
                    case nameof(ShowPointsOnMovingAverageSeries):
                        ShowPointsOnMovingAverageSeries = bool.Parse(xmlNode.InnerText);
                        break;
                }
            }
        }
    }
}
