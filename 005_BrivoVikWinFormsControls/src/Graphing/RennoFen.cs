/*
 * A WinForms user control wraps an OxyPlot PlotView and PlotModel to show line and scatter series
 * with auto-scaled axes, horizontal reference lines, black or white themes and legend-driven
 * highlighting. Callers add series and annotations, and RefreshChart then runs UpdateAxes, which
 * recomputes the x and y extents from the visible series, reapplies any legend highlight and
 * redraws. RefreshChart runs when it is called directly, when a series raises its update event, or
 * on a timer tick after SetTimerRefreshFlag. A user pan or zoom turns the matching AutoScale flag
 * off and a double click turns both back on; _blockAxisChangedEvents keeps the control's own zooms
 * from counting as user actions. Hovering a legend entry highlights that line series and
 * right-clicking it pins it, with original styles held in a snapshot dictionary until nothing is
 * highlighted.
 */
using BeldeVel.Core.NETStandard.Graphing;
using BeldeVel.Core.NETStandard.Helpers;
using BeldeVel.Core.NETStandard.Logging;
using NLog;
using OxyPlot;
using OxyPlot.Annotations;
using OxyPlot.Axes;
using OxyPlot.Series;
using OxyPlot.WindowsForms;
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;

namespace BrivoVik.WinFormsControls.Graphing
{
    public partial class RennoFen : UserControl
    {
        private static readonly ExtendedLogger logger = LogManager.LogFactory.GetCurrentClassLogger<ExtendedLogger>();

        private LinearAxis _xAxis;
        private LinearAxis _yAxis;
        /// <summary>
        /// Stays null until ActivateSecondaryYAxis is called, so every use of it outside that
        /// method checks for null first.
        /// </summary>
        private LinearAxis _secondaryYAxis;
        /// <summary>
        /// Chooses the x label formatter that SetxAxisFormats installs; the default value selects
        /// whichever enum member is zero.
        /// </summary>
        private eAxisFormat _xAxisFormat;
        private bool _movingWindowForXAxisEnabled;
        private bool _setYAxisMaxAsPercentOfMinIsEnabled;
        private bool _setYAxisMinAsPercentOfMaxIsEnabled;
        private PlotModel _plotModel;
        /// <summary>
        /// The line series whose legend entry is under the mouse, or null; Plot1_MouseMove only
        /// ever stores a LineSeries here.
        /// </summary>
        private Series _hoveredLegendSeries;
        /// <summary>
        /// Kept in a field because the handler is a lambda, and Shutdown needs the same delegate
        /// instance to detach it from MouseLeave.
        /// </summary>
        private EventHandler _plotMouseLeaveHandler;
        /// <summary>
        /// Set only while UpdateAxes is running, so zooms the control makes itself do not switch
        /// auto scaling off or raise AxisChanged as pan or zoom events.
        /// </summary>
        private bool _blockAxisChangedEvents;
        /// <summary>
        /// Set by SetTimerRefreshFlag and cleared by RefreshChart, so several requests between two
        /// timer ticks give a single redraw.
        /// </summary>
        private bool _timerRefreshRequired;

        /// <summary>
        /// When set, GetYExtent returns this function's result for every y axis it is asked about,
        /// skipping the point scan and the percent-of-min or percent-of-max rules; a null result
        /// leaves the axis unchanged.
        /// </summary>
        public Func<Tuple<double, double>> YExtentCalculator { get; set; }
        /// <summary>
        /// When set, only the axes this returns are auto scaled in Y, and _yAxis itself is not
        /// touched unless it is in the list; it is called again on every UpdateAxes.
        /// </summary>
        public Func<List<LinearAxis>> GetCustomYAxes { get; set; }

        public OxyPlot.PlotModel PlotModel => _plotModel;

        public PlotView PlotView => plot1;

        /// <summary>
        /// Raised with the original arguments after a user pan or zoom on any axis, and with a
        /// Reset change type after each UpdateAxes pass, whether or not any extent moved.
        /// </summary>
        public event EventHandler<AxisChangedEventArgs> AxisChanged;

        #region Normal properties

        public string ChartTitle
        {
            get => _plotModel.Title;
            set => _plotModel.Title = value;
        }
        /// <summary>
        /// Refreshes only when the title actually changes, so setting the same text again costs no
        /// redraw.
        /// </summary>
        public string XAxisTitle
        {
            get => _xAxis.Title;
            set
            {
                if (_xAxis.Title != value)
                {
                    _xAxis.Title = value;
                    plot1.Refresh();
                }
            }
        }
        public string YAxisTitle
        {
            get => _yAxis.Title;
            set
            {
                if (_yAxis.Title != value)
                {
                    _yAxis.Title = value;
                    plot1.Refresh();
                }
            }
        }
        /// <summary>
        /// The getter reads only the x axis, while the setter changes both the x and y axes and
        /// then runs a full RefreshChart.
        /// </summary>
        public bool MajorGridVisible
        {
            get => _xAxis.MajorGridlineStyle == LineStyle.Solid;
            set
            {
                if (value)
                {
                    _xAxis.MajorGridlineStyle = LineStyle.Solid;
                    _yAxis.MajorGridlineStyle = LineStyle.Solid;
                }
                else
                {
                    _xAxis.MajorGridlineStyle = LineStyle.None;
                    _yAxis.MajorGridlineStyle = LineStyle.None;
                }
                RefreshChart();
            }
        }
        public bool MinorGridVisible
        {
            get => _xAxis.MinorGridlineStyle == LineStyle.Solid;
            set
            {
                if (value)
                {
                    // Minor gridlines need major ones, so turning minor on also turns major on;
                    // turning minor off leaves major as it is.
                    if (!MajorGridVisible)
                        MajorGridVisible = true;
                    _xAxis.MinorGridlineStyle = LineStyle.Solid;
                    _yAxis.MinorGridlineStyle = LineStyle.Solid;
                }
                else
                {
                    _xAxis.MinorGridlineStyle = LineStyle.None;
                    _yAxis.MinorGridlineStyle = LineStyle.None;
                }
                RefreshChart();
            }
        }

        public LinearAxis XAxis => _xAxis;
        public LinearAxis YAxis => _yAxis;
        public LinearAxis SeconadryYAxis => _secondaryYAxis;

        public bool LinkStepSizeXAndYAxes { get; set; }

        /// <summary>
        /// Both start true; a user pan or zoom on an axis clears its flag, and enabling the moving
        /// window or a percent rule sets the flag again.
        /// </summary>
        public bool AutoScaleXAxis { get; set; } = true;
        public bool AutoScaleYAxis { get; set; } = true;

        #endregion Normal properties

        #region Moving Window X

        /// <summary>
        /// The moving window width is in x axis units; with the default of 10 and data up to x =
        /// 50, the x axis shows about 40 to 50.
        /// </summary>
        private double _movingWindowForXAxis = 10;
        /// <summary>
        /// Percentages used by the two Y limit rules; with 5, a minimum of 80 gives a maximum of
        /// 84.
        /// </summary>
        private double _yAxisMaxPercentDifferenceFromMinimum = 5;
        private double _yAxisMinPercentDifferenceFromMaximum = 5;
        /// <summary>
        /// Maps each line series to the style it had before highlighting started. Entries are added
        /// on the first highlight and restored and removed together once nothing is highlighted, so
        /// the snapshot is never overwritten by faded values.
        /// </summary>
        private readonly Dictionary<LineSeries, LineStyleSnapshot> _originalLineStyles =
            new Dictionary<LineSeries, LineStyleSnapshot>();
        /// <summary>
        /// Line series pinned by right-clicking their legend entries; while any are pinned they win
        /// over the hovered series when choosing what to highlight.
        /// </summary>
        private readonly HashSet<Series> _pinnedLegendSeries = new HashSet<Series>();

        public bool MovingWindowForXAxisEnabled
        {
            get => _movingWindowForXAxisEnabled;
            set
            {
                if (value != _movingWindowForXAxisEnabled)
                {
                    _movingWindowForXAxisEnabled = value;
                    if (_movingWindowForXAxisEnabled)
                    {
                        // The window is applied only inside the auto scaling pass, so enabling it
                        // also turns X auto scaling back on.
                        AutoScaleXAxis = true;
                    }
                    RefreshChart();
                }
            }
        }
        public double MovingWindowForXAxis
        {
            get => _movingWindowForXAxis;
            set
            {
                if (value != _movingWindowForXAxis)
                {
                    // The new width only affects the chart while window mode is on, so a redraw is
                    // skipped otherwise.
                    _movingWindowForXAxis = value; if (_movingWindowForXAxisEnabled)
                        RefreshChart();
                }
            }
        }

        #endregion Moving Window X

        #region Fix Y Limits

        /// <summary>
        /// The two Y limit rules exclude each other: enabling one sets the other to false, and the
        /// recursion ends because that setter sees false and does nothing further once its value
        /// already matches.
        /// </summary>
        public bool SetYAxisMaxAsPercentOfMinIsEnabled
        {
            get => _setYAxisMaxAsPercentOfMinIsEnabled;
            set
            {
                if (value != _setYAxisMaxAsPercentOfMinIsEnabled)
                {
                    _setYAxisMaxAsPercentOfMinIsEnabled = value;
                    if (_setYAxisMaxAsPercentOfMinIsEnabled)
                    {
                        AutoScaleYAxis = true;
                        SetYAxisMinAsPercentOfMaxIsEnabled = false;
                    }
                    RefreshChart();
                }
            }
        }
        public bool SetYAxisMinAsPercentOfMaxIsEnabled
        {
            get => _setYAxisMinAsPercentOfMaxIsEnabled;
            set
            {
                if (value != _setYAxisMinAsPercentOfMaxIsEnabled)
                {
                    _setYAxisMinAsPercentOfMaxIsEnabled = value;
                    if (_setYAxisMinAsPercentOfMaxIsEnabled)
                    {
                        AutoScaleYAxis = true;
                        SetYAxisMaxAsPercentOfMinIsEnabled = false;
                    }
                    RefreshChart();
                }
            }
        }
        /// <summary>
        /// A change only triggers a redraw while the matching rule is enabled; otherwise the value
        /// is simply stored for later.
        /// </summary>
        public double YAxisMaxPercentDifferenceFromMinimum
        {
            get => _yAxisMaxPercentDifferenceFromMinimum;
            set
            {
                if (value != _yAxisMaxPercentDifferenceFromMinimum)
                {
                    _yAxisMaxPercentDifferenceFromMinimum = value;
                    // GetYExtent reads this value only when the max-from-min rule is on.
                    if (_setYAxisMaxAsPercentOfMinIsEnabled)
                        RefreshChart();
                }
            }
        }
        public double YAxisMinPercentDifferenceFromMaximum
        {
            get => _yAxisMinPercentDifferenceFromMaximum;
            set
            {
                if (value != _yAxisMinPercentDifferenceFromMaximum)
                {
                    _yAxisMinPercentDifferenceFromMaximum = value;
                    if (_setYAxisMinAsPercentOfMaxIsEnabled)
                        RefreshChart();
                }
            }
        }

        #endregion Fix Y Limits

        #region Constructor

        /// <summary>
        /// Builds the model, legend, axes and mouse bindings; the order matters because the grid
        /// setters read both axes and the axis event handlers are attached last.
        /// </summary>
        public RennoFen()
        {
            InitializeComponent();
            _plotModel = new PlotModel();

            // The ClickableLegend keeps hidden series listed in gray, so a clicked-off series can
            // be clicked back on.
            _plotModel.Legends.Add(new ClickableLegend
            {
                ShowInvisibleSeries = true,
                SeriesInvisibleTextColor = OxyColors.Gray
            });

            plot1.Model = _plotModel;

            plot1.MouseMove += Plot1_MouseMove;
            plot1.MouseDown += Plot1_MouseDown;
            // On leaving the plot the cursor is reset and highlighting falls back to the pinned
            // series, or is cleared when none are pinned, because hover no longer applies.
            _plotMouseLeaveHandler = (s, e) =>
            {
                plot1.Cursor = Cursors.Default;
                ApplyLegendHighlight(_pinnedLegendSeries.Any() ? _pinnedLegendSeries : null);
                _hoveredLegendSeries = null;
            };
            plot1.MouseLeave += _plotMouseLeaveHandler;

            // The Key values are what series must put in their YAxisKey for the y extent scan to
            // count them.
            _xAxis = new OxyPlot.Axes.LinearAxis()
            {
                Position = AxisPosition.Bottom,
                Title = "Stint Lap Number",
                Key = "xAxis",
                AxislineThickness = 4,
                AxislineStyle = LineStyle.Solid,
            };
            _yAxis = new OxyPlot.Axes.LinearAxis()
            {
                Position = AxisPosition.Left,
                Title = "Lap Time",
                Key = "yAxis",
                AxislineThickness = 4,
                AxislineStyle = LineStyle.Solid,
            };

            // These setters use _xAxis and _yAxis, so they can only run after both axes exist;
            // they also call RefreshChart before the axes are added to the model.
            MajorGridVisible = true;
            MinorGridVisible = false;

            _plotModel.Axes.Add(_xAxis);
            _plotModel.Axes.Add(_yAxis);

            // Replaces the PlotView's default controller, so only the gestures bound there work on
            // the plot.
            AddMouseInteractivity(); ;

            // Handlers are attached after setup, so the constructor's own axis changes do not
            // disable auto scaling.
            _xAxis.AxisChanged += _xAxis_AxisChanged;
            _yAxis.AxisChanged += _yAxis_AxisChanged;
        }

        /// <summary>
        /// Adds a right-hand axis keyed "yAxis2"; it shares the y axis handler, so a pan or zoom on
        /// it also turns AutoScaleYAxis off.
        /// </summary>
        public void ActivateSecondaryYAxis(string aTitle)
        {
            _secondaryYAxis = new LinearAxis()
            {
                Position = AxisPosition.Right,
                Title = aTitle,
                Key = "yAxis2",
                AxislineThickness = 4,
                AxislineStyle = LineStyle.Solid,
            };
            _plotModel.Axes.Add(_secondaryYAxis);
            _secondaryYAxis.AxisChanged += _yAxis_AxisChanged;
        }

        #endregion Constructor

        #region Axis Events

        /// <summary>
        /// Only a user pan or zoom, seen while no UpdateAxes pass is running, disables X auto
        /// scaling and is forwarded through AxisChanged; the label format is reapplied after every
        /// x change, including blocked ones.
        /// </summary>
        private void _xAxis_AxisChanged(object sender, AxisChangedEventArgs e)
        {
            if (!_blockAxisChangedEvents)
            {
                if (e.ChangeType == AxisChangeTypes.Pan || e.ChangeType == AxisChangeTypes.Zoom)
                {
                    AutoScaleXAxis = false;
                    AxisChanged?.Invoke(this, e);
                }
            }

            //update the x axis formats to match if th axis has changed
            SetxAxisFormats();
        }
        /// <summary>
        /// Same rule as the x handler but for Y; it is also attached to the secondary axis, so both
        /// y axes drive the single AutoScaleYAxis flag.
        /// </summary>
        private void _yAxis_AxisChanged(object sender, AxisChangedEventArgs e)
        {
            if (!_blockAxisChangedEvents)
            {
                if (e.ChangeType == AxisChangeTypes.Pan || e.ChangeType == AxisChangeTypes.Zoom)
                {
                    AutoScaleYAxis = false;
                    AxisChanged?.Invoke(this, e);
                }
            }
        }

        #endregion Axis Events

        /// <summary>
        /// Maps gestures: wheel zoom (Ctrl for fine), left click for a legend toggle or rectangle
        /// zoom, left double click to reset, Ctrl plus left drag to pan, and right click for point
        /// tracking.
        /// </summary>
        private void AddMouseInteractivity ()
        {
            // "UnbindAll" so we can use the zoom wheel in the normal way.
            // Must come before "Bind" calls
            var c = new PlotController();
            plot1.Controller = c;
            // UnbindAll clears the default bindings, which is why it must run before any Bind
            // call; called afterwards it would remove the new bindings too.
            c.UnbindAll();

            // Zoom/ unzoom with mouse wheel
            c.BindMouseWheel(PlotCommands.ZoomWheel);
            c.Bind(new OxyMouseWheelGesture(OxyModifierKeys.Control),
                PlotCommands.ZoomWheelFine);

            // Click to toggle legend visibility; drag to zoom
            c.Bind(
                new OxyMouseDownGesture(OxyMouseButton.Left, OxyModifierKeys.None, 1), // single click
                new DelegatePlotCommand<OxyMouseDownEventArgs>(HandleLegendToggleOrZoom));

            // Double Click to reset zoom
            c.Bind(
                new OxyMouseDownGesture(OxyMouseButton.Left, OxyModifierKeys.None, 2), // Double click
                new DelegatePlotCommand<OxyMouseDownEventArgs>(ResetZoomToAuto));

            // Pan with ctrl + mouse drag
            c.Bind(
                new OxyMouseDownGesture(OxyMouseButton.Left, OxyModifierKeys.Control),
                PlotCommands.PanAt);

            // Right Mouse Button measure
            c.Bind(
                new OxyMouseDownGesture(OxyMouseButton.Right, OxyModifierKeys.None, 1),
                PlotCommands.PointsOnlyTrack);
        }

        /// <summary>
        /// Double-click handler: turns both auto scale flags back on, resets the user zoom on both
        /// axes, then lets UpdateAxes fit the data again. The secondary axis is not reset here.
        /// </summary>
        private void ResetZoomToAuto(IPlotView arg1, IController arg2, OxyMouseDownEventArgs arg3)
        {
            AutoScaleXAxis = true;
            AutoScaleYAxis = true;
            _yAxis.Reset();
            _xAxis.Reset();
            UpdateAxes();
            plot1.InvalidatePlot();
            plot1.Refresh();
        }

        /// <summary>
        /// A left click that lands on a legend entry toggles that series and is marked handled, so
        /// no zoom rectangle starts; any other left click begins the normal rectangle zoom.
        /// </summary>
        private void HandleLegendToggleOrZoom(IPlotView view, IController controller, OxyMouseDownEventArgs args)
        {
            foreach (var legend in _plotModel.Legends.OfType<ClickableLegend>())
            {
                if (legend.ToggleFromClick(args.Position, args.ChangedButton))
                {
                    plot1.InvalidatePlot(true);
                    args.Handled = true;
                    return; // Consume the event, don't zoom
                }
            }

            // Otherwise default zoom
            PlotCommands.ZoomRectangle.Execute(view, controller, args);
        }
        /// <summary>
        /// Hover tracking: finds the legend entry under the mouse, shows a hand cursor over line
        /// series entries, and recomputes the highlight only when the hovered series changes, so
        /// small moves cost nothing.
        /// </summary>
        private void Plot1_MouseMove(object sender, MouseEventArgs e)
        {
            Series hitSeries = null;
            var p = new ScreenPoint(e.X, e.Y);

            foreach (var legend in _plotModel.Legends.OfType<ClickableLegend>())
            {
                if (legend.IsPointInLegend(p))
                {
                    var hit = legend.TryHitForHover(p, 0);
                    if (hit?.Item is Series s)
                    {
                        hitSeries = s;
                        break;
                    }
                }
            }

            // Only line series can be highlighted, since ApplyLegendHighlight restyles LineSeries
            // only; other entries count as no hover.
            if (!(hitSeries is LineSeries))
                hitSeries = null;

            plot1.Cursor = hitSeries != null ? Cursors.Hand : Cursors.Default;

            if (!ReferenceEquals(hitSeries, _hoveredLegendSeries))
            {
                _hoveredLegendSeries = hitSeries;
                IEnumerable<Series> seriesToHighlight = null;
                // Pinned series take priority, so hovering shows a single series only while
                // nothing is pinned.
                if (_pinnedLegendSeries.Any())
                {
                    seriesToHighlight = _pinnedLegendSeries;
                }
                else if (hitSeries != null)
                {
                    seriesToHighlight = new[] { hitSeries };
                }
                ApplyLegendHighlight(seriesToHighlight);
            }
        }

        /// <summary>
        /// Right click over the legend pins or unpins the line series currently under the mouse, as
        /// recorded by the last MouseMove. This runs alongside the right-button tracker bound in
        /// the controller.
        /// </summary>
        private void Plot1_MouseDown(object sender, MouseEventArgs e)
        {
            if (e.Button != MouseButtons.Right)
                return;

            var p = new ScreenPoint(e.X, e.Y);
            foreach (var legend in _plotModel.Legends.OfType<ClickableLegend>())
            {
                if (!legend.IsPointInLegend(p))
                    continue;

                // A right click in the legend that is not on a line entry does nothing, and the
                // break stops after the first legend that contains the point.
                if (_hoveredLegendSeries is LineSeries hoveredLine)
                {
                    TogglePinnedLegendSeries(hoveredLine);
                    IEnumerable<Series> seriesToHighlight = null;
                    if (_pinnedLegendSeries.Any())
                    {
                        seriesToHighlight = _pinnedLegendSeries;
                    }
                    else if (_hoveredLegendSeries != null)
                    {
                        // Reached only when the toggle just unpinned the last series, so the
                        // hovered line stays highlighted rather than all styles being restored.
                        seriesToHighlight = new[] { _hoveredLegendSeries };
                    }
                    ApplyLegendHighlight(seriesToHighlight);
                    plot1.InvalidatePlot(false);
                }

                break;
            }
        }

        /// <summary>
        /// Pins the series if absent and unpins it if present; the set keeps each series at most
        /// once.
        /// </summary>
        private void TogglePinnedLegendSeries(Series series)
        {
            if (_pinnedLegendSeries.Contains(series))
            {
                _pinnedLegendSeries.Remove(series);
            }
            else
            {
                _pinnedLegendSeries.Add(series);
            }
        }

        /// <summary>
        /// With null or empty input every snapshotted series gets its original style back and the
        /// snapshot is emptied. Otherwise each line series is snapshotted once, then shown bold if
        /// active or faded if not.
        /// </summary>
        private void ApplyLegendHighlight(IEnumerable<Series> activeSeries)
        {
            if (activeSeries == null || !activeSeries.Any())
            {
                foreach (var kvp in _originalLineStyles)
                {
                    kvp.Key.Color = kvp.Value.Color;
                    kvp.Key.StrokeThickness = kvp.Value.Thickness;
                    kvp.Key.MarkerFill = kvp.Value.MarkerFill;
                    kvp.Key.MarkerStroke = kvp.Value.MarkerStroke;
                    kvp.Key.MarkerSize = kvp.Value.MarkerSize;
                }
                // Clearing here means the next highlight takes a fresh snapshot, which picks up
                // any style changes made in between.
                _originalLineStyles.Clear();
                plot1.InvalidatePlot(false);
                return;
            }

            // Semi-transparent gray (alpha 180 of 255) used for every faded series, for both the
            // line and its markers.
            var faintColor = OxyColor.FromAColor(180, OxyColors.Gray);
            var highlightSeriesSet = new HashSet<Series>(activeSeries);

            foreach (var series in _plotModel.Series.OfType<LineSeries>())
            {
                // Only the first highlight after a reset stores a snapshot, so a series already
                // faded or bolded is never recorded as its own original.
                if (!_originalLineStyles.ContainsKey(series))
                {
                    _originalLineStyles[series] = new LineStyleSnapshot
                    {
                        Color = series.Color,
                        Thickness = series.StrokeThickness,
                        MarkerFill = series.MarkerFill,
                        MarkerStroke = series.MarkerStroke,
                        MarkerSize = series.MarkerSize
                    };
                }

                if (highlightSeriesSet.Contains(series))
                {
                    // Restore original look for hovered series
                    var original = _originalLineStyles[series];
                    series.Color = original.Color;
                    // Highlighted lines are at least 4 thick and markers at least size 5; for
                    // example a line of thickness 2 becomes 4, while a line of thickness 6 stays
                    // 6.
                    series.StrokeThickness = Math.Max(4, original.Thickness); // thicker
                    series.MarkerFill = original.MarkerFill;
                    series.MarkerStroke = original.MarkerStroke;
                    series.MarkerSize = Math.Max(5, original.MarkerSize);
                }
                else
                {
                    // Fade other series
                    var original = _originalLineStyles[series];
                    series.Color = faintColor;
                    // Faded lines use half their original thickness but never less than 1;
                    // thickness 2 becomes 1 and thickness 6 becomes 3.
                    series.StrokeThickness = Math.Max(1, original.Thickness * 0.5);
                    series.MarkerFill = faintColor;
                    series.MarkerStroke = faintColor;
                    series.MarkerSize = Math.Max(1, original.MarkerSize * 0.5);
                }
            }
            plot1.InvalidatePlot(false);
        }

        /// <summary>
        /// Affects only legends that are OxyPlot Legend instances; other legend types are skipped.
        /// </summary>
        private void UpdateLegendInvisibleTextColor(OxyColor color)
        {
            foreach (var l in _plotModel.Legends.OfType<OxyPlot.Legends.Legend>())
            {
                l.SeriesInvisibleTextColor = color;
            }
        }

        /// <summary>
        /// Adds a series and redraws. The Tag must end up as an HHSeriesTag because the extent scan
        /// casts it, so a missing tag is filled with a new one; a non-null tag is left unchanged.
        /// </summary>
        public void AddSeries(Series aSeries)
        {
            if (aSeries.Tag == null)
                aSeries.Tag = new HHSeriesTag();

            this._plotModel.Series.Add(aSeries);

            // The update event makes the chart rescale and redraw whenever that series reports new
            // data.
            if (aSeries is HHOxyLineSeries)
            {
                ((HHOxyLineSeries)aSeries).HHOxyLineSeriesUpdated += RennoFen_HHOxyLineSeriesUpdated;
            }

            // The true argument asks OxyPlot to re-read series data, which is needed before the
            // extents are recomputed.
            _plotModel.InvalidatePlot(true);

            RefreshChart();
        }

        /// <summary>
        /// Removing a series that is not in the model is a no-op. Otherwise the event is detached,
        /// the series is dropped from pinned and hover state, and the highlight is recomputed
        /// without it.
        /// </summary>
        public void RemoveSeries(OxyPlot.Series.Series aSeries)
        {
            if (!_plotModel.Series.Contains(aSeries))
                return;

            if (aSeries is HHOxyLineSeries)
            {
                ((HHOxyLineSeries)aSeries).HHOxyLineSeriesUpdated -= RennoFen_HHOxyLineSeriesUpdated;
            }

            _plotModel.Series.Remove(aSeries);

            _pinnedLegendSeries.Remove(aSeries);
            if (ReferenceEquals(_hoveredLegendSeries, aSeries))
                _hoveredLegendSeries = null;
            // With no pins left this restores every snapshotted style and empties the snapshot,
            // including the removed series' entry.
            ApplyLegendHighlight(_pinnedLegendSeries.Any() ? _pinnedLegendSeries : null);

            _plotModel.InvalidatePlot(true);

            RefreshChart();
        }

        /// <summary>
        /// Raised by a line series when its data changes; it triggers an immediate full rescale and
        /// redraw.
        /// </summary>
        private void RennoFen_HHOxyLineSeriesUpdated(object sender, EventArgs e)
        {
            RefreshChart();
        }

        public void AddSeriesRange(IEnumerable<Series> aSeries)
            => AddSeriesRange(aSeries, autoRefresh: true);

        /// <summary>
        /// Same tagging and event wiring as AddSeries for each item, but the model is invalidated
        /// once at the end; pass autoRefresh false to batch several calls before one RefreshChart.
        /// </summary>
        public void AddSeriesRange(IEnumerable<Series> aSeries, bool autoRefresh)
        {
            foreach (var series in aSeries)
            {
                if (series.Tag == null)
                    series.Tag = new HHSeriesTag();

                this._plotModel.Series.Add(series);
                if (series is HHOxyLineSeries lineSeries)
                {
                    lineSeries.HHOxyLineSeriesUpdated += RennoFen_HHOxyLineSeriesUpdated;
                }
            }
            _plotModel.InvalidatePlot(true);
            if (autoRefresh)
                RefreshChart();
        }

        /// <summary>
        /// Adds one annotation and redraws; annotations do not count toward axis extents.
        /// </summary>
        public void AddAnnotation(Annotation anAnnotation)
        {
            _plotModel.Annotations.Add(anAnnotation);
            this._plotModel.InvalidatePlot(true);
            RefreshChart();
        }

        /// <summary>
        /// Adds several annotations with one invalidate and one refresh instead of one per item.
        /// </summary>
        public void AddAnnotations(IEnumerable<Annotation> annotations)
        {
            foreach (var a in annotations)
            {
                _plotModel.Annotations.Add(a);
            }
            this._plotModel.InvalidatePlot(true);
            RefreshChart();
        }

        /// <summary>
        /// Marks annotations owned by the reference line methods, so they can be found again and
        /// kept apart from other annotations.
        /// </summary>
        private const string REFERENCE_LINE_TAG = "ReferenceLine";

        /// <summary>
        /// Replaces the whole set: existing reference lines are removed first, so calling it with
        /// an empty list clears them all.
        /// </summary>
        public void SetReferenceLines(IEnumerable<GraphReferenceLine> lines)
        {
            ClearReferenceLines();

            foreach (var refLine in lines)
            {
                // Each GraphReferenceLine becomes a horizontal line at its Value, labelled with
                // its Name and tagged so the other reference line methods can find it.
                var line = new LineAnnotation
                {
                    Type = LineAnnotationType.Horizontal,
                    Y = refLine.Value,
                    Color = OxyPlotHelpers.GetOxyColor(refLine.Color),
                    StrokeThickness = 2,
                    Text = refLine.Name,
                    Tag = REFERENCE_LINE_TAG
                };
                _plotModel.Annotations.Add(line);
            }

            _plotModel.InvalidatePlot(true);
            RefreshChart();
        }

        /// <summary>
        /// Removes only annotations tagged as reference lines; the list is built first because the
        /// Annotations collection cannot change while it is being enumerated.
        /// </summary>
        public void ClearReferenceLines()
        {
            var toRemove = _plotModel.Annotations
                .Where(a => a.Tag as string == REFERENCE_LINE_TAG)
                .ToList();

            foreach (var line in toRemove)
            {
                _plotModel.Annotations.Remove(line);
            }

            _plotModel.InvalidatePlot(true);
            RefreshChart();
        }

        /// <summary>
        /// Rebuilds GraphReferenceLine objects from the tagged line annotations, turning each
        /// OxyColor back into a System.Drawing colour with the same alpha and RGB.
        /// </summary>
        public List<GraphReferenceLine> GetReferenceLines()
        {
            return _plotModel.Annotations
                .OfType<LineAnnotation>()
                .Where(a => a.Tag as string == REFERENCE_LINE_TAG)
                .Select(x => new GraphReferenceLine
                {
                    Name = x.Text,
                    Value = x.Y,
                    Color = System.Drawing.Color.FromArgb(
                        x.Color.A,
                        x.Color.R,
                        x.Color.G,
                        x.Color.B)
                })
                .ToList();
        }

        /// <summary>
        /// Detaches update handlers before clearing the model, then drops all hover and pin state;
        /// with nothing pinned the highlight call restores every snapshotted style and empties the
        /// snapshot. The chart is not invalidated here.
        /// </summary>
        public void ClearSeries()
        {
            foreach (var series in _plotModel.Series)
            {
                if (series is HHOxyLineSeries)
                {
                    ((HHOxyLineSeries)series).HHOxyLineSeriesUpdated -= RennoFen_HHOxyLineSeriesUpdated;
                }
            }

            this._plotModel.Series.Clear();
            _hoveredLegendSeries = null;
            _pinnedLegendSeries.Clear();
            ApplyLegendHighlight(_pinnedLegendSeries.Any() ? _pinnedLegendSeries : null);
        }

        /// <summary>
        /// Removes every annotation except reference lines. There is no invalidate here, so the
        /// change shows on the next redraw.
        /// </summary>
        public void ClearAnnotations()
        {
            var toRemove = _plotModel.Annotations
                .Where(a => a.Tag as string != REFERENCE_LINE_TAG)
                .ToList();

            foreach (var item in toRemove)
            {
                _plotModel.Annotations.Remove(item);
            }
        }

        #region Methodsag

        /// <summary>
        /// Central redraw: clears the timer flag, rescales the axes, reapplies any pinned or
        /// hovered highlight so newly added series are faded or bolded too, then refreshes the
        /// view.
        /// </summary>
        public void RefreshChart()
        {
            _timerRefreshRequired = false;

            UpdateAxes();

            // When a series is hovered but none are pinned, only the hovered one is highlighted;
            // with nothing hovered or pinned, no highlight work is done.
            if (_hoveredLegendSeries != null || _pinnedLegendSeries.Any())
            {
                IEnumerable<Series> seriesToHighlight = null;
                if (_pinnedLegendSeries.Any())
                {
                    seriesToHighlight = _pinnedLegendSeries;
                }
                else
                {
                    seriesToHighlight = new[] { _hoveredLegendSeries };
                }
                ApplyLegendHighlight(seriesToHighlight);
            }

            plot1.Refresh();
        }

        //Determines the extent (in Y) on aForAxis required when attempting to zoom out to the desired resolution
        private Tuple<double, double> ZoomOutExtent(Tuple<double, double> currentExtent, double currentResolution, double desiredResolution)
        {
            var currentSize = currentExtent.Item2 - currentExtent.Item1;
            var currentCenter = currentExtent.Item1 + (currentSize / 2);
            var newSize = currentSize * (1 + (currentResolution / desiredResolution));
            return new Tuple<double, double>(currentCenter - newSize / 2, currentCenter + newSize / 2);
        }

        /// <summary>
        /// Runs the automatic rescale for each axis whose AutoScale flag is set, with axis-change
        /// handling suppressed, then raises AxisChanged with a Reset type.
        /// </summary>
        private void UpdateAxes()
        {
            try
            {
                // Without this flag the Zoom calls below would fire the axis handlers, which treat
                // changes as user actions and would switch auto scaling off.
                _blockAxisChangedEvents = true;

                if (AutoScaleXAxis)
                {
                    if (MovingWindowForXAxisEnabled)
                    {
                        AdjustXExtent(MovingWindowForXAxis);
                    }
                    else
                    {
                        AdjustXExtent();
                    }
                }
                if (AutoScaleYAxis)
                {
                    AdjustYExtent();
                }

                // Listeners get one Reset notification per pass, even when neither axis was auto
                // scaled.
                this.AxisChanged?.Invoke(this, new AxisChangedEventArgs(AxisChangeTypes.Reset, 0, 0));
            }
            catch (Exception)
            {
            }
            finally
            {
                // The finally block clears the flag even when an extent calculation throws, and
                // the empty catch discards that exception, so later user pans are still seen.
                _blockAxisChangedEvents = false;
            }
        }

        /// <summary>
        /// In moving-window mode the y range is fitted only to points inside the current x axis
        /// range, so Y follows the visible window.
        /// </summary>
        private void AdjustYExtent()
        {
            if (GetCustomYAxes != null)
            {
                foreach (var a in GetCustomYAxes())
                {
                    AdjustYExtent(_xAxis, a, _movingWindowForXAxisEnabled);
                }
            }
            else
            {
                AdjustYExtent(_xAxis, _yAxis, _movingWindowForXAxisEnabled);
            }
        }

        /// <summary>
        /// double.MaxValue stands for no window: GetXExtent then keeps the full data range.
        /// </summary>
        private void AdjustXExtent()
        {
            AdjustXExtent(_xAxis, _yAxis, double.MaxValue);
        }

        private void AdjustXExtent(double aWindowSize)
        {
            AdjustXExtent(_xAxis, _yAxis, aWindowSize);
        }

        /// <summary>
        /// A null extent, meaning no usable points, leaves the y axis as it was instead of zooming
        /// to an empty range.
        /// </summary>
        private void AdjustYExtent(OxyPlot.Axes.LinearAxis xaxis, OxyPlot.Axes.LinearAxis yaxis, bool aConsiderXLimits)
        {
            if (xaxis != null && yaxis != null)
            {
                var yExtent = GetYExtent(xaxis, yaxis, aConsiderXLimits);
                if (yExtent == null)
                    return;
                AdjustYExtent(yaxis, yExtent);
            }
        }

        /// <summary>
        /// Zoom sets the axis view range directly, so the axis keeps these limits until the next
        /// auto scale or a user action.
        /// </summary>
        private void AdjustYExtent(OxyPlot.Axes.LinearAxis yaxis, Tuple<double, double> yExtent)
        {
            yaxis.Zoom(yExtent.Item1, yExtent.Item2);
        }

        /// <summary>
        /// A flattened x/y point used by the extent scans; IsEnabled marks whether the point is
        /// defined and should count.
        /// </summary>
        private class TempDataPoint
        {
            public double x = 0;
            public double y = 0;
            public bool IsEnabled = false;
        }

        /// <summary>
        /// Holds the style properties ApplyLegendHighlight changes, so they can be put back
        /// exactly.
        /// </summary>
        private sealed class LineStyleSnapshot
        {
            public OxyColor Color { get; set; }
            public double Thickness { get; set; }
            public OxyColor MarkerFill { get; set; }
            public OxyColor MarkerStroke { get; set; }
            public double MarkerSize { get; set; }
        }

        /// <summary>
        /// Computes a y range from the visible series on this axis: raw min and max, optionally one
        /// end replaced by a percent rule, then 0.5% of the span added on each side. Returns null
        /// when there are no points or the span is infinite.
        /// </summary>
        private Tuple<double, double> GetYExtent(OxyPlot.Axes.LinearAxis xaxis, OxyPlot.Axes.LinearAxis yaxis, bool aConsiderXLimits)
        {
            if (YExtentCalculator != null)
                return YExtentCalculator();

            if (xaxis != null && yaxis != null)
            {
                double startXPoint = xaxis.ActualMinimum;
                double endXPoint = xaxis.ActualMaximum;

                // Passes the axis Key so only series whose YAxisKey matches are scanned; with
                // aConsiderXLimits only points whose X lies between the current x axis
                // ActualMinimum and ActualMaximum count.
                var allPoints = GetAllPointsToConsiderForAxisLimits(aConsiderXLimits, startXPoint, endXPoint, yaxis.Key);

                if (allPoints.Count == 0)
                    return null;

                double minAtThisPoint = double.MaxValue; ;
                double maxAtThisPoint = double.MinValue;

                for (int i = 0; i <= allPoints.Count() - 1; i++)
                {
                    minAtThisPoint = Math.Min(minAtThisPoint, allPoints[i].y);
                    maxAtThisPoint = Math.Max(maxAtThisPoint, allPoints[i].y);
                }

                // Max-from-min rule: with min 80 and 5%, max becomes 84 whatever the data maximum
                // was. For a min of 0 or less it multiplies by 0.95, so min -10 gives max -9.5,
                // still above the min.
                if (_setYAxisMaxAsPercentOfMinIsEnabled)
                {
                    if (minAtThisPoint > 0)
                    {
                        maxAtThisPoint = minAtThisPoint * ((100 + _yAxisMaxPercentDifferenceFromMinimum) / 100);
                    }
                    else
                    {
                        maxAtThisPoint = minAtThisPoint * ((100 - _yAxisMaxPercentDifferenceFromMinimum) / 100);
                    }

                }
                else if (_setYAxisMinAsPercentOfMaxIsEnabled)
                {
                    // Min-from-max rule: with max 90 and 5%, min becomes 85.5; for a max of 0 or
                    // less it uses 1.05, so max -10 gives min -10.5.
                    if (maxAtThisPoint > 0)
                    {
                        minAtThisPoint = maxAtThisPoint * ((100 - _yAxisMinPercentDifferenceFromMaximum) / 100);
                    }
                    else
                    {
                        minAtThisPoint = maxAtThisPoint * ((100 + _yAxisMinPercentDifferenceFromMaximum) / 100);
                    }

                }

                var diff = maxAtThisPoint - minAtThisPoint;

                if (double.IsInfinity(diff))
                    return null;

                double plotMargin = 0;
                if (!double.IsInfinity(diff) && !double.IsNaN(diff))
                {
                    // The margin is 0.5% of the span; for min 80 and max 84 it is 0.02, giving
                    // 79.98 to 84.02. When min equals max the margin is zero.
                    plotMargin = diff * 0.005;
                }
                
                return new Tuple<double, double>(minAtThisPoint - plotMargin,
                    maxAtThisPoint + plotMargin);
            }

            return null;
        }

        /// <summary>
        /// Flattens the visible series tagged ConsiderForAutoAxisLimits into one list of defined
        /// points, optionally limited to an x range and to series on one y axis.
        /// </summary>
        private List<TempDataPoint> GetAllPointsToConsiderForAxisLimits(bool considerXLimits, double xIStart, double xIEnd, string yAxisKey)
        {
            var allPoints = new List<TempDataPoint>();

            foreach (var iSeries in _plotModel.Series)
            {
                // A null or empty key skips axis filtering; GetXExtent uses that so x limits cover
                // every series, whichever y axis it is on.
                if (!string.IsNullOrEmpty(yAxisKey))
                {
                    var xySeries = iSeries as XYAxisSeries;

                    if (xySeries != null)
                    {
                        // A series counts for a y axis only if its YAxisKey equals the axis Key
                        // exactly, so a series left without a YAxisKey is ignored for the y extent
                        // but still counts for x.
                        if (xySeries.YAxisKey != yAxisKey)
                            continue;
                    }
                }

                // The cast expects every series Tag to be an HHSeriesTag; AddSeries and
                // AddSeriesRange set one when the Tag is null.
                if (iSeries.IsVisible && ((HHSeriesTag)iSeries.Tag).ConsiderForAutoAxisLimits)
                {
                    if (iSeries is ScatterSeries)
                    {
                        List<ScatterPoint> scatterPoints = null;
                        // The x range is inclusive at both ends.
                        if (considerXLimits)
                        {
                            scatterPoints = ((ScatterSeries)iSeries).Points.FindAll(p => p.X >= xIStart && p.X <= xIEnd);
                        }
                        else
                        {
                            scatterPoints = ((ScatterSeries)iSeries).Points.ToList();
                        }

                        if (scatterPoints != null)
                        {
                            foreach (var p in scatterPoints)
                            {
                                allPoints.Add(new TempDataPoint()
                                {
                                    x = p.X,
                                    y = p.Y,
                                    IsEnabled = true
                                });
                            }
                        }
                    }
                    if (iSeries is LineSeries)
                    {
                        List<DataPoint> points = null;
                        if (considerXLimits)
                        {
                            points = ((LineSeries)iSeries).Points.FindAll(p => p.X >= xIStart && p.X <= xIEnd);
                        }
                        else
                        {
                            points = ((LineSeries)iSeries).Points.ToList();
                        }

                        if (points != null)
                        {
                            // A line series with an empty Points list is read through its
                            // ActualPointsPublic list instead, when it is an HHOxyLineSeries,
                            // using the same x filter.
                            if (!points.Any())
                            {
                                //maybe it's an HHOxyLineSeries so try to get the actual points here
                                if (iSeries is HHOxyLineSeries hhSeries)
                                {
                                    if (considerXLimits)
                                    {
                                        points = hhSeries.ActualPointsPublic.FindAll(p => p.X >= xIStart && p.X <= xIEnd);
                                    }
                                    else
                                    {
                                        points = hhSeries.ActualPointsPublic.ToList();
                                    }
                                }
                            }

                            // Line points keep their defined state, so gaps such as undefined
                            // values are dropped by the final filter; scatter points are always
                            // enabled.
                            foreach (var p in points)
                            {
                                allPoints.Add(new TempDataPoint()
                                {
                                    x = p.X,
                                    y = p.Y,
                                    IsEnabled = p.IsDefined()
                                });
                            }
                        }
                    }
                }
            }

            return allPoints.Where(x => x.IsEnabled).ToList();
        }

        /// <summary>
        /// The y axis is checked only for null; the extent itself comes from the x values alone.
        /// </summary>
        private void AdjustXExtent(OxyPlot.Axes.LinearAxis xaxis, OxyPlot.Axes.LinearAxis yaxis, double aWindowSize)
        {
            if (xaxis != null && yaxis != null)
            {
                var xExtent = GetXExtent(xaxis, aWindowSize);
                if (xExtent == null)
                    return;

                AdjustXExtent(xaxis, xExtent);
            }
        }

        private void AdjustXExtent(OxyPlot.Axes.LinearAxis xaxis, Tuple<double, double> xExtent)
        {
            xaxis.Zoom(xExtent.Item1, xExtent.Item2);
            SetxAxisFormats();
        }

        /// <summary>
        /// Finds the x range of all considered points, cuts it to the last aWindowSize units when a
        /// window is set, and adds a 0.5% margin; returns null when there are no points.
        /// </summary>
        private Tuple<double, double> GetXExtent(OxyPlot.Axes.LinearAxis xaxis, double aWindowSize)
        {
            if (xaxis != null)
            {
                // No x filter and no axis key, so the x range covers all visible, considered
                // points of every series.
                var allPoints = GetAllPointsToConsiderForAxisLimits(false, 0, 0, null);

                if (allPoints.Count == 0)
                    return null;

                double minAtThisPoint = double.MaxValue; ;
                double maxAtThisPoint = double.MinValue;

                for (int i = 0; i <= allPoints.Count() - 1; i++)
                {
                    minAtThisPoint = Math.Min(minAtThisPoint, allPoints[i].x);
                    maxAtThisPoint = Math.Max(maxAtThisPoint, allPoints[i].x);
                }

                // For data from 0 to 50 and a window of 10, min becomes 40, the span is 10, the
                // margin 0.05, giving 39.95 to 50.05. Data narrower than the window keeps its own
                // minimum.
                if (aWindowSize != double.MaxValue)
                {
                    minAtThisPoint = Math.Max(minAtThisPoint, maxAtThisPoint - aWindowSize);
                }

                var diff = maxAtThisPoint - minAtThisPoint;

                if (double.IsInfinity(diff))
                    return null;

                double plotMargin = 0;
                if (!double.IsInfinity(diff) && !double.IsNaN(diff))
                {
                    plotMargin = diff * 0.005;
                }
                return new Tuple<double, double>(minAtThisPoint - plotMargin, 
                    maxAtThisPoint + plotMargin);
            }
            return null;
        }

        #endregion Methodsag

        #region Themes

        /// <summary>
        /// Sets background, text and border colours and restyles every LinearAxis on the model at
        /// the time of the call; any other theme value only resets the hidden-series legend colour
        /// to gray.
        /// </summary>
        public void UpdateTheme(eRennoFenTheme aOxyPlotTheme)
        {
            switch (aOxyPlotTheme)
            {
                case eRennoFenTheme.White:
                    _plotModel.Background = OxyPlotHelpers.GetOxyColor(Color.White);
                    _plotModel.PlotAreaBorderColor = OxyPlotHelpers.GetOxyColor(Color.Black);
                    _plotModel.TextColor = OxyPlotHelpers.GetOxyColor(Color.Black);
                    UpdateLegendInvisibleTextColor(OxyColors.Gray);
                    foreach (var a in _plotModel.Axes)
                    {
                        if (a is LinearAxis)
                        {
                            SetAxisToWhiteTheme((LinearAxis)a);
                        }
                    }
                    break;

                case eRennoFenTheme.Black:
                    _plotModel.Background = OxyPlotHelpers.GetOxyColor(Color.Black);
                    _plotModel.TextColor = OxyPlotHelpers.GetOxyColor(Color.White);
                    _plotModel.PlotAreaBorderColor = OxyPlotHelpers.GetOxyColor(Color.White);
                    UpdateLegendInvisibleTextColor(OxyColors.LightGray);
                    foreach (var a in _plotModel.Axes)
                    {
                        if (a is LinearAxis)
                        {
                            SetAxisToBlackTheme((LinearAxis)a);
                        }
                    }
                    break;
                default:
                    UpdateLegendInvisibleTextColor(OxyColors.Gray);
                    break;
            }
        }

        /// <summary>
        /// Axis lines, ticks and extra gridlines in solid white; major and minor gridlines in white
        /// at alpha 64 and 32 so the grid stays faint on black.
        /// </summary>
        private void SetAxisToBlackTheme(LinearAxis axis)
        {
            if (axis == null)
                return;

            axis.AxislineColor = OxyPlotHelpers.GetOxyColor(Color.White);
            axis.TicklineColor = OxyPlotHelpers.GetOxyColor(Color.White);
            axis.ExtraGridlineColor = OxyPlotHelpers.GetOxyColor(Color.White);
            axis.MajorGridlineColor = OxyPlotHelpers.GetOxyColor(Color.FromArgb(64, 255, 255, 255));
            axis.MinorGridlineColor = OxyPlotHelpers.GetOxyColor(Color.FromArgb(32, 255, 255, 255));
        }

        /// <summary>
        /// Mirror of the black theme with black lines and the same gridline alpha values, 64 and
        /// 32.
        /// </summary>
        private void SetAxisToWhiteTheme(LinearAxis axis)
        {
            if (axis == null)
                return;

            axis.AxislineColor = OxyPlotHelpers.GetOxyColor(Color.Black);
            axis.TicklineColor = OxyPlotHelpers.GetOxyColor(Color.Black);
            axis.ExtraGridlineColor = OxyPlotHelpers.GetOxyColor(Color.Black);
            axis.MajorGridlineColor = OxyPlotHelpers.GetOxyColor(Color.FromArgb(64, 0, 0, 0));
            axis.MinorGridlineColor = OxyPlotHelpers.GetOxyColor(Color.FromArgb(32, 0, 0, 0));
        }

        #endregion Themes

        #region Axes Formats X

        /// <summary>
        /// Installs the label formatter for the current x format; a null formatter gives OxyPlot's
        /// default numeric labels. Values not in the switch leave the formatter as it was.
        /// </summary>
        void SetxAxisFormats()
        {
            switch (_xAxisFormat)
            {
                case eAxisFormat.Normal:
                    _xAxis.LabelFormatter = null;
                    break;

                // Time format treats each x value as seconds and labels it with the shared lap
                // time formatter.
                case eAxisFormat.Time:
                    _xAxis.LabelFormatter = new Func<double, string>(x =>
                    LapTimeStrings.ConvertSecondsToTruncatedStringTimeFormat(x));
                    break;
            }
        }

        /// <summary>
        /// Stores the format and applies it at once; it is reapplied after every x axis change and
        /// auto scale.
        /// </summary>
        public void UpdateXAxisFormat(eAxisFormat anAxisFormat)
        {
            _xAxisFormat = anAxisFormat;
            SetxAxisFormats();
        }

        #endregion Axes Formats X

        /// <summary>
        /// The visible line and scatter series as one line chart of the HTML report, with the
        /// chart's titles and the axes' current limits.
        /// </summary>
        public BrivoVik.Core.JSONBaseD3Item[] GetJSONChartItem()
        {
            // Each visible series becomes one JSON series; series other than line or scatter are
            // skipped.
            var jsonSeries = new List<BrivoVik.Core.IJSONChartSeries<BrivoVik.Core.AbstractJSONChartDataPoint>>();
            foreach (var series in _plotModel.Series.Where(x => x.IsVisible))
            {
                IEnumerable<DataPoint> points;
                OxyColor colour;
                BeldeVel.ReportGeneration.Globals.eChartType chartType;
                if (series is LineSeries lineSeries)
                {
                    // Line series export their Points list and their ActualColor, which is the
                    // colour in effect when this runs.
                    points = lineSeries.Points;
                    colour = lineSeries.ActualColor;
                    chartType = BeldeVel.ReportGeneration.Globals.eChartType.Line;
                }
                else if (series is ScatterSeries scatterSeries)
                {
                    // Scatter points are reduced to X and Y, and their colour is the marker fill
                    // actually used.
                    points = scatterSeries.Points.Select(p => new DataPoint(p.X, p.Y));
                    colour = scatterSeries.ActualMarkerFillColor;
                    chartType = BeldeVel.ReportGeneration.Globals.eChartType.Scatter;
                }
                else
                {
                    continue;
                }

                // Every point is exported as a numeric x/y pair with a solid dash style; a null
                // title becomes an empty string.
                var jsonPoints = points.Select(p => (BrivoVik.Core.AbstractJSONChartDataPoint)new BrivoVik.Core.JSONChartDataPoint_Numeric(p.X, p.Y)).ToList();
                jsonSeries.Add(new BrivoVik.Core.JSONLineChartSeries(series.Title ?? string.Empty, Color.FromArgb(colour.A, colour.R, colour.G, colour.B),
                    BeldeVel.Core.NETStandard.Enums.eDashStyle.Solid, jsonPoints, chartType));
            }

            // The axis limits exported are the current actual x and y ranges, so a user zoom is
            // carried into the report.
            var chart = new BrivoVik.Core.JSONLineChartItem(jsonSeries, ChartTitle, XAxisTitle, YAxisTitle, 200, 0.6,
                new[] { _xAxis.ActualMinimum, _xAxis.ActualMaximum }, new[] { _yAxis.ActualMinimum, _yAxis.ActualMaximum });
            return new BrivoVik.Core.JSONBaseD3Item[] { chart };
        }

        public void CopyAsImageToClipboard()
        {
            // Renders the plot at its current client size into a bitmap and puts it on the
            // clipboard.
            var bmp = new Bitmap(plot1.ClientSize.Width, plot1.ClientSize.Height);
            plot1.DrawToBitmap(bmp, plot1.ClientRectangle);
            Clipboard.SetImage(bmp);
        }

        #region Refresh related

        /// <summary>
        /// Creates the WinForms timer on first use, or restarts the existing one with the new
        /// interval in milliseconds. Each tick redraws only if SetTimerRefreshFlag was called since
        /// the last refresh.
        /// </summary>
        public void ActivateRefreshTimer(int anInterval)
        {
            if (_refreshTimer != null)
            {
                _refreshTimer.Stop();
                _refreshTimer.Interval = anInterval;
                _refreshTimer.Start();
            }
            else
            {
                _refreshTimer = new System.Windows.Forms.Timer();
                _refreshTimer.Interval = anInterval;
                _refreshTimer.Tick += _refreshTimer_Tick;
                _refreshTimer.Start();
            }
        }

        /// <summary>
        /// Stops and disposes the timer and detaches the mouse and axis handlers that the
        /// constructor and ActivateSecondaryYAxis attached.
        /// </summary>
        public void Shutdown()
        {
            if (_refreshTimer != null)
            {
                _refreshTimer.Stop();
                _refreshTimer.Tick -= _refreshTimer_Tick;
                _refreshTimer.Dispose();
                _refreshTimer = null;
            }

            plot1.MouseMove -= Plot1_MouseMove;
            plot1.MouseDown -= Plot1_MouseDown;

            if (_plotMouseLeaveHandler != null)
            {
                plot1.MouseLeave -= _plotMouseLeaveHandler;
                _plotMouseLeaveHandler = null;
            }

            _xAxis.AxisChanged -= _xAxis_AxisChanged;
            _yAxis.AxisChanged -= _yAxis_AxisChanged;

            if (_secondaryYAxis != null)
            {
                _secondaryYAxis.AxisChanged -= _yAxis_AxisChanged;
            }
        }

        System.Windows.Forms.Timer _refreshTimer = null;

        /// <summary>
        /// Lets callers report changes cheaply, for example from frequent data updates, and leave
        /// the redraw to the next timer tick.
        /// </summary>
        public void SetTimerRefreshFlag()
        {
            _timerRefreshRequired = true;
        }

        /// <summary>
        /// Runs on the UI thread; RefreshChart clears the flag, so an idle chart is not redrawn on
        /// every tick.
        /// </summary>
        private void _refreshTimer_Tick(object sender, EventArgs e)
        {
            if (_timerRefreshRequired)
            {
                RefreshChart();
            }
        }

        #endregion Refresh related

        #region Designer

        private IContainer components = null;
        private PlotView plot1;

        /// <summary>
        /// Designer disposal: releases the components container when disposing, then defers to the
        /// base control.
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
        /// Designer layout; the plot is docked to fill the control, so its Location and Size values
        /// are overridden at run time.
        /// </summary>
        private void InitializeComponent()
        {
            this.plot1 = new OxyPlot.WindowsForms.PlotView();
            this.SuspendLayout();
            // 
            // plot1
            // 
            this.plot1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.plot1.Location = new System.Drawing.Point(342, 3);
            this.plot1.Name = "plot1";
            this.plot1.PanCursor = System.Windows.Forms.Cursors.Hand;
            this.plot1.Size = new System.Drawing.Size(526, 244);
            this.plot1.TabIndex = 0;
            this.plot1.Text = "plot1";
            this.plot1.ZoomHorizontalCursor = System.Windows.Forms.Cursors.SizeWE;
            this.plot1.ZoomRectangleCursor = System.Windows.Forms.Cursors.SizeNWSE;
            this.plot1.ZoomVerticalCursor = System.Windows.Forms.Cursors.SizeNS;
            // 
            // RennoFen
            // 
            this.Controls.Add(this.plot1);
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Name = "RennoFen";
            this.Size = new System.Drawing.Size(793, 422);
            this.ResumeLayout(false);
        }

        #endregion Designer
    }
}
