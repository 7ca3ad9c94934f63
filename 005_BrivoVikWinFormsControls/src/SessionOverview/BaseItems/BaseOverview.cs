/*
 * Draws a race overview control with one row per element owner along a time or lap x-axis, with
 * yellow-flag and virtual-safety-car records, a red line at the current time or lap, and
 * annotation markers and slanted labels. Incoming UI update messages are dispatched by type to
 * update positions, track status, race length, the leader's lap, driver data and track length. A
 * bulk message applies its contained messages without per-message repaint requests, then filters,
 * sorts and repaints once. Single messages mostly just set flags, which a timer of roughly 3.5
 * seconds checks to apply deferred filter edits, re-sort the rows and repaint. Race length edits
 * made in this control are sent out through BroadcastUIUpdateMessage.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq;
using System.Windows.Forms;
using BeldeVel.Core.NETStandard.Extensions;
using BeldeVel.Core.NETStandard.Helpers;
using BeldeVel.Core.NETStandard.Logging;
using BeldeVel.Core.WinForms.InteractiveShapes;
using BrivoVik.Core.Definitions;
using BrivoVik.Core.Definitions.DataContainers;
using BrivoVik.Core.Definitions.Enums;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using BrivoVik.WinFormsControls.Filtering;
using BrivoVik.WinFormsControls.Scoreboards;
using BrivoVik.WinFormsControls.SessionOverview.StrategyOverview;
using BrivoVik.WinFormsControls.StringDrawing;
using NLog;
using Font=System.Drawing.Font;

namespace BrivoVik.WinFormsControls.SessionOverview.BaseItems;

public class BaseOverview<idType, optionsType, S, T> : BaseRaceVisualiser<optionsType> where optionsType : IBaseOverviewOptions where S : BaseOverviewElement<idType, optionsType> where T : BaseOverviewElementOwner<idType, optionsType, S>
{
    public Guid ControlID => _controlID;
    public event EventHandler<StrategyOverviewFilterRefreshedEventArgs> StrategyOverviewFilterRefreshed;
    public event EventHandler<BroadcastUIUpdateMessageEventArgs> BroadcastUIUpdateMessage;
    /// <summary>
    /// Sent as the sender ID in UserDefinedSessionLengthUIUpdateMessage so receivers can tell which
    /// control issued the change.
    /// </summary>
    Guid _controlID = Guid.NewGuid();

    /// <summary>
    /// Holds every owner; the AdvBindingList keeps the full set in OriginalList while indexing and
    /// enumeration give the filtered, sorted view, which is why layout and visibility loops use
    /// OriginalList and painting uses the view.
    /// </summary>
    AdvBindingList<T> myListOfElementOwners = new();

    public AdvBindingList<T> ElementOwners => myListOfElementOwners;

    /// <summary>
    /// Filled only by yellow-flag and virtual-safety-car segment messages, upserted by record ID,
    /// and emptied on reset.
    /// </summary>
    List<SessionOverviewTrackStatusRecord<optionsType>> myListOfTrackStatusRecords = new();
    public List<SessionOverviewTrackStatusRecord<optionsType>> ListOfTrackStatusRecords => myListOfTrackStatusRecords;

    /// <summary>
    /// Replaced wholesale by UpdateListOfAnnotations, so it only ever holds the most recent set of
    /// annotation strings.
    /// </summary>
    List<SessionOverviewAnnotation> myListOfStrategyAnnotations = new();

    #region Annotation relted flags
    bool myShowAnnotationMarkers = true;
    bool myShowAnnotationLabels;
    int myAnnotationTxtHeight = 15;
    /// <summary>
    /// The angle in degrees must match the PI / 3 used for the cached tangent and sine below;
    /// changing one without the others makes the rotated label text disagree with the slanted lead
    /// line and band.
    /// </summary>
    double myAnnotationLabelAngleDeg = 60;
    double myAnnotationLabelTan = Math.Tan(Math.PI / 3);
    double myAnnotationLabelSin = Math.Sin(Math.PI / 3);
    #endregion

    #region private flags

    /// <summary>
    /// Set by data handlers and cleared at the start of each paint; the timer tick repaints only
    /// while it is still set.
    /// </summary>
    bool myIsRefreshRequired;
    bool myFilterEnabled = true;
    /// <summary>
    /// Set when a filter edit is deferred; the next timer tick applies the filter and clears it.
    /// </summary>
    bool myIsRefreshFilterRequired;
    bool myIsUpdateRequired;

    /// <summary>
    /// Session time of the last automatic horizontal rescale in time mode, used to throttle
    /// rescaling to once per 10 seconds; reset to 0 on a reset message.
    /// </summary>
    double myLastRefreshElapsedTime;
    #endregion

    FilterObject myFilterObject = new();

    eRaceLengthMode _userRequestedRaceLengthMode;
    eRaceEndMode _mostRecentRaceEndMode;
    protected TrackDefinition _trackDefinition;

    public BaseOverview(double aRaceDuration, int raceDurationLaps) : this(aRaceDuration, raceDurationLaps, default) { }

    public BaseOverview(double aRaceDuration, int raceDurationLaps, optionsType anOptions) : base(aRaceDuration, raceDurationLaps, anOptions)
    {
        // Must run first: it creates the components container that the refresh timer is registered
        // with below.
        InitializeComponent();

        SetStyle(ControlStyles.OptimizedDoubleBuffer, true);
        SetStyle(ControlStyles.AllPaintingInWmPaint, true);

        myFilterObject.FilterChanged += RefreshFilter;
        // Later position changes do not re-sort immediately; each timer tick calls RefreshSort to
        // reapply this sort.
        ElementOwners.ApplySort("Position"); // initial sort

        // The timer is part of components, so disposing the control stops and releases it.
        myRefreshTimer = new(components);
        // The base of 3500 ms is shifted by a random offset from GetRandomNumber(-300, 300), and
        // the same formula is reapplied after every tick.
        myRefreshTimer.Interval = 3500 + RandomNumberGenerator.GetRandomNumber(-300, 300);
        myRefreshTimer.Tick += HandleRefreshTimer;
        myRefreshTimer.Start();
    }

    public override void Close()
    {
        base.Close();
        // Detaches from the filter object so filter edits made after closing no longer reach this
        // control.
        myFilterObject.FilterChanged -= RefreshFilter;
    }

    /// <summary>
    /// Each string is parsed into a SessionOverviewAnnotation, and the control repaints at once
    /// rather than waiting for the timer.
    /// </summary>
    public void UpdateListOfAnnotations(List<string> aList)
    {
        myListOfStrategyAnnotations.Clear();
        foreach (string singleAnnotationString in aList)
        {
            SessionOverviewAnnotation annotation = new SessionOverviewAnnotation(singleAnnotationString);
            myListOfStrategyAnnotations.Add(annotation);
        }
        Refresh();
    }

    public bool ShowAnnotationMarkers
    {
        get => myShowAnnotationMarkers;
        set
        {
            if (myShowAnnotationMarkers != value)
            {
                myShowAnnotationMarkers = value;
                Refresh();
            }
            // Property change is raised even when the value is unchanged; only a real change
            // triggers a repaint.
            OnPropertyChanged(nameof(ShowAnnotationMarkers));
        }
    }

    public bool ShowAnnotationLabels
    {
        get => myShowAnnotationLabels;
        set
        {
            if (myShowAnnotationLabels != value)
            {
                myShowAnnotationLabels = value;
                // Showing labels reserves a 50 pixel strip at the top for the slanted label
                // geometry in DrowAnnotation; hiding them gives the strip back by setting it to 0.
                if (myShowAnnotationLabels)
                    TopControlHeight = 50;
                else
                    TopControlHeight = 0;
                Refresh();
            }
            OnPropertyChanged(nameof(ShowAnnotationLabels));
        }
    }

    /// <summary>
    /// Requests a repaint on the next timer tick instead of repainting immediately, so many changes
    /// within one interval cost a single repaint.
    /// </summary>
    protected void SetRefreshFlag()
    {
        myIsRefreshRequired = true;
    }

    void HandleRefreshTimer(object sender, EventArgs e)
    {
        // The timer is stopped while the tick runs and restarted at the end with a new interval,
        // so a slow refresh never overlaps the next tick.
        myRefreshTimer.Stop();


        // This applies filter edits that RefreshFilter(object, ...) deferred. It does not repaint
        // by itself; it sets the refresh flag below, which repaints after the sort.
        if (myIsRefreshFilterRequired)
        {
            RefreshFilter(false);
            myIsRefreshFilterRequired = false;
            myIsRefreshRequired = true;
        }

        // Re-sorting runs on every tick, even without a repaint, so the row order follows position
        // changes that arrived since the last tick.
        ElementOwners.RefreshSort();

        if (myIsRefreshRequired)
        {
            if (myIsRefreshRequired)
                Refresh();
            else if (myIsUpdateRequired)
                base.Update();

            // The request flag is cleared after repainting; OnPaint also clears it, so a paint
            // triggered elsewhere cancels a pending timer refresh.
            myIsRefreshRequired = false;
            myIsUpdateRequired = true;
        }

        myRefreshTimer.Interval = 3500 + RandomNumberGenerator.GetRandomNumber(-300, 300);
        myRefreshTimer.Start();
    }

    public override void Refresh()
    {
        // Row, track-status and annotation geometry is recomputed before every repaint, so layout
        // always follows the current row order and options.
        UpdateAllPanelDimensions();
        base.Refresh();
    }

    protected override void HandleHorizontalResolutionChanged(optionsType anOptions)
    {
        base.HandleHorizontalResolutionChanged(anOptions);
        // Both resolution handlers only relayout here; the caller or the base class decides when
        // to repaint.
        if (ElementOwners == null)
            return;
        UpdateAllPanelDimensions();
    }

    protected override void HandleVerticalResolutionChanged(optionsType anOptions)
    {
        base.HandleVerticalResolutionChanged(anOptions);
        if (ElementOwners == null)
            return;

        UpdateAllPanelDimensions();
    }

    /// <summary>
    /// Rows are stacked by their index in the filtered, sorted view. Example: index 2 with
    /// HeightForRow 20, spacing 5 and HeaderHeight 30 gives 2 * 25 + 30 = 80.
    /// </summary>
    protected int GetYCoordinateOfElementOwner(T anElementOwner)
    {
        return myListOfElementOwners.IndexOf(anElementOwner) * (RaceVisualiserOptions.HeightForRow + RaceVisualiserOptions.SpacingBetweenElementOwners) + HeaderHeight;
    }

    /// <summary>
    /// Walks OriginalList so hidden owners also get dimensions, which keeps them correct when a
    /// filter change shows them again.
    /// </summary>
    protected void UpdateAllPanelDimensions()
    {
        foreach (T elementOwner in ElementOwners.OriginalList)
        {
            elementOwner.UpdatePanelDimensions(RaceVisualiserOptions, GetYCoordinateOfElementOwner(elementOwner));
        }

        foreach (SessionOverviewTrackStatusRecord<optionsType> trackStatus in myListOfTrackStatusRecords)
        {
            trackStatus.UpdatePanelDimensions();
        }

        foreach (SessionOverviewAnnotation anAnnotation in myListOfStrategyAnnotations)
        {
            anAnnotation.Update();
        }
    }

    protected override void OnPaint(PaintEventArgs e)
    {
        try
        {
            // Clearing the flags here means a repaint caused by anything else satisfies a pending
            // timer request.
            myIsRefreshRequired = false;
            myIsUpdateRequired = false;

            int leftOffset = 0;
            // When hosted in a scrollable parent, the horizontal scroll value moves the row-header
            // column so it stays at the visible left edge while the chart area scrolls under it.
            if (Parent != null && !IgnoreScrollOffset && typeof(ScrollableControl).IsAssignableFrom(Parent.GetType()))
            {
                leftOffset = ((ScrollableControl) Parent).HorizontalScroll.Value;
            }

            // Height is derived from the filtered row count, so hidden owners take no space.
            int lengthNeededForHeight = ElementOwners.Count * (RaceVisualiserOptions.HeightForRow + RaceVisualiserOptions.SpacingBetweenElementOwners);

            PrepareToDraw(lengthNeededForHeight);

            Graphics g = e.Graphics;
            DrawScale(g);
            DrawFinishLine(g);

            // Draw track records first

            foreach (SessionOverviewTrackStatusRecord<optionsType> record in myListOfTrackStatusRecords)
            {
                record.DrawOffsetted(e.Graphics, TopControlHeight);
            }

            // The children

            for (int i = 0; i <= ElementOwners.Count - 1; i++)
            {
                ElementOwners[i].PaintChildren(e.Graphics, leftOffset, RaceVisualiserOptions, Size);
            }

            // Draw a vertical line for the current laps completed

            double? currentLineLocation = null;


            // The red line sits at the current session time in time mode or at the leader's lap
            // count in distance mode; an invalid or zero value draws no line, as does a lap count
            // of int.MaxValue.
            switch (RaceVisualiserOptions.XAxisMode)
            {
                case eXAxisMode.Time:
                    if (myCurrentSessionTime.IsValid() && myCurrentSessionTime > 0)
                    {
                        currentLineLocation = myCurrentSessionTime;
                    }

                    break;
                case eXAxisMode.Distance:
                    if (myCurrentLapNumber != int.MaxValue && myCurrentLapNumber > 0)
                    {
                        currentLineLocation = myCurrentLapNumber;
                    }

                    break;
                default:
                    // The exception is caught and logged below, so an unsupported axis mode stops
                    // painting at this point without crashing the control.
                    throw new NotImplementedException($"BaseOverview does not have an implemention for eXAxisMode {RaceVisualiserOptions.XAxisMode}");
            }



            if (currentLineLocation.HasValue)
            {
                // Converts an axis value to pixels by dividing by the scaling and adding the
                // header width. Example: 3600 seconds with XAxisScaling 10 and ElementsXOffset 200
                // gives 360 + 200 = 560.
                double xCoordLine = (currentLineLocation.Value) * (1.0 / RaceVisualiserOptions.XAxisScaling) + RaceVisualiserOptions.ElementsXOffset;
                using (Pen pen = new(Color.Red, 4))
                {
                    g.DrawLine(pen, new((int) xCoordLine, 0), new((int) xCoordLine, Height));
                }
            }


            // Draw the strategy annotations

            foreach (SessionOverviewAnnotation anAnnotation in myListOfStrategyAnnotations)
            {
                DrowAnnotation(anAnnotation, g);
            }

            // Draw the rectangle to hide the root elements

            var options = RaceVisualiserOptions;

            using (SolidBrush solidBrush = new(options.BlackBackground ? Color.Black : Color.White))
            {
                // Covers anything drawn into the header column, such as bars that start before the
                // visible area, before the row headers are painted over it.
                g.FillRectangle(solidBrush, new(leftOffset, 0, RaceVisualiserOptions.ElementsXOffset, Height));
            }

            // And the root elements

            for (int i = 0; i <= ElementOwners.Count - 1; i++)
            {
                ElementOwners[i].PaintDrawableElementOwner(e.Graphics, leftOffset, RaceVisualiserOptions);
            }

            DrawRowHeaderBorder(g, leftOffset);
        }
        catch (Exception anException)
        {
            // Any paint failure is logged and swallowed, leaving whatever was already drawn for
            // this frame.
            logger.Error(anException, "{D88D3183-DF03-4EEC-8EFA-3DB60F5453BB}", "Error painting the strategy overview.");
        }
    }

    protected void DrowAnnotation(SessionOverviewAnnotation pAnnotation, Graphics g)
    {
        // Graphics state is saved so the antialiasing and the rotate/translate used for slanted
        // labels do not leak into later drawing.
        var oldState = g.Save();
        Pen pen = new Pen(ColorTranslator.FromHtml(pAnnotation.ColorCode), 2);
        Font font = new Font("Arial", 10);
        SolidBrush brush = new SolidBrush(ColorTranslator.FromHtml(pAnnotation.ColorCode));

        // Markers
        if (myShowAnnotationMarkers)
        {
            // An annotation with an end after its start is a span and gets a filled band below the
            // header; otherwise it is a point and gets a vertical line from below the label strip
            // to the bottom.
            if (pAnnotation.EndTime > pAnnotation.StartTime)
            {
                g.FillRectangle(brush,
                                    Convert.ToSingle((pAnnotation.StartTime) * (1.0 / RaceVisualiserOptions.XAxisScaling) + RaceVisualiserOptions.ElementsXOffset), HeaderHeight,
                                    Convert.ToSingle((pAnnotation.EndTime - pAnnotation.StartTime) * (1.0 / RaceVisualiserOptions.XAxisScaling)), Height - HeaderHeight);
            }
            else
                g.DrawLine(pen,
                                    Convert.ToSingle((pAnnotation.StartTime) * (1.0 / RaceVisualiserOptions.XAxisScaling) + RaceVisualiserOptions.ElementsXOffset), TopControlHeight,
                                    Convert.ToSingle((pAnnotation.StartTime) * (1.0 / RaceVisualiserOptions.XAxisScaling) + RaceVisualiserOptions.ElementsXOffset), Height);
        }

        // Labels
        if (myShowAnnotationLabels)
        {
            g.SmoothingMode = SmoothingMode.AntiAlias;

            // With the default 60 degree angle and a 50 pixel label strip, the lead line moves 50
            // / 1.732 ≈ 28.9 pixels right, its slanted length d is 50 / 0.866 ≈ 57.7, and
            // baseOffset is 15 / 1.732 ≈ 8.7.
            double xOffset = TopControlHeight / myAnnotationLabelTan;
            double d = TopControlHeight / myAnnotationLabelSin;
            double baseOffset = myAnnotationTxtHeight / myAnnotationLabelTan;
            float translate = Convert.ToSingle((pAnnotation.StartTime) * (1.0 / RaceVisualiserOptions.XAxisScaling) + RaceVisualiserOptions.ElementsXOffset);


            if (pAnnotation.EndTime > pAnnotation.StartTime)
            {
                // First draw the rectangle
                PointF p1 = new(Convert.ToSingle(((pAnnotation.StartTime) * (1.0 / RaceVisualiserOptions.XAxisScaling)) + RaceVisualiserOptions.ElementsXOffset), Convert.ToSingle(TopControlHeight));
                // The four points form a parallelogram leaning right at the label angle: bottom
                // corners at the start and end x on the strip's lower edge, top corners shifted
                // right by xOffset at y 0.
                PointF p2 = new(Convert.ToSingle(((pAnnotation.StartTime) * (1.0 / RaceVisualiserOptions.XAxisScaling)) + RaceVisualiserOptions.ElementsXOffset + xOffset), 0);
                PointF p3 = new(Convert.ToSingle(((pAnnotation.EndTime) * (1.0 / RaceVisualiserOptions.XAxisScaling)) + RaceVisualiserOptions.ElementsXOffset + xOffset), 0);
                PointF p4 = new(Convert.ToSingle(((pAnnotation.EndTime) * (1.0 / RaceVisualiserOptions.XAxisScaling)) + RaceVisualiserOptions.ElementsXOffset), Convert.ToSingle(TopControlHeight));
                PointF[] points =
                {
                    p1,
                    p2,
                    p3,
                    p4
                };
                g.FillPolygon(brush, points);

                // The label is centred across the top edge of the band, from p2 to p3.
                StringWritingFunctions.WriteStringToStint(p4.X - p2.X, pAnnotation.LabelString(), TopControlHeight, g, p2.X, p2.Y, BlackBackground ? Color.White : Color.Black,
                                                          10, HorizontalAlignment.Center, FontStyle.Bold);
            }
            else
            {
                g.DrawLine(pen,
                                    Convert.ToSingle((pAnnotation.StartTime) * (1.0 / RaceVisualiserOptions.XAxisScaling) + RaceVisualiserOptions.ElementsXOffset), TopControlHeight,
                                    Convert.ToSingle((pAnnotation.StartTime) * (1.0 / RaceVisualiserOptions.XAxisScaling) + RaceVisualiserOptions.ElementsXOffset + xOffset), 0);

                // For point annotations the origin moves to the foot of the lead line and the axes
                // turn by -60 degrees, so the text lies along the slanted line.
                g.TranslateTransform(translate, TopControlHeight);
                g.RotateTransform(Convert.ToSingle(-myAnnotationLabelAngleDeg));

                // The text box length is d minus baseOffset, about 57.7 - 8.7 = 49 pixels with the
                // defaults, which keeps the box's upper corner, sitting 15 pixels above the
                // slanted line, inside the strip.
                StringWritingFunctions.WriteStringToStint(Convert.ToSingle(d - baseOffset), pAnnotation.LabelString(), myAnnotationTxtHeight, g, 0, -myAnnotationTxtHeight,
                                                          BlackBackground ? Color.White : Color.Black, 10, HorizontalAlignment.Center, FontStyle.Bold);


                // The transform is reset right away so later drawing in this call does not inherit
                // the rotation.
                g.ResetTransform();
            }
        }

        g.Restore(oldState);
    }

    /// <summary>
    /// Layout is suspended while a bulk message runs; its contained messages are processed with
    /// isBulk true, so position changes request no repaint, and filtering, sorting and one repaint
    /// follow at the end.
    /// </summary>
    public virtual void ReceiveUIUpdateMessage(IUIUpdateMessage anUpdateMessage)
    {
        if (anUpdateMessage is BulkRefreshDataUIUpdateMessage bulkMessage)
        {
            SuspendLayout();
            foreach (IUIUpdateMessage message in bulkMessage.ListOfUIUpdateMessages)
            {
                ProcessMessage(message, true);
            }

            // The filter is reapplied without a repaint because Refresh runs at the end anyway.
            RefreshFilter(false);
            ElementOwners.RefreshSort();
            // Hook for derived classes, run after filter and sort but before layout resumes and
            // the final repaint.
            BulkRefreshMessageProcessingFinished();

            ResumeLayout();
            Refresh();
        }
        else
            ProcessMessage(anUpdateMessage, false);
    }

    protected virtual void ProcessMessage(IUIUpdateMessage anUpdateMessage, bool isBulk)
    {
        if (anUpdateMessage is PositionUIUpdateMessage positionMessage)
        {
            // The second argument allows repaint requests only for single messages.
            HandlePositionUIUpdateMessage(positionMessage, !isBulk);
        }
        else if (anUpdateMessage is ResetUIUpdateMessage)
        {
            // The derived-class hook runs before the shared lists are cleared, so overrides still
            // see the old rows and records.
            HandleReset();

            ElementOwners.ResetList();
            ListOfInteractiveShapes.Clear();
            myListOfTrackStatusRecords.Clear();
            myLastRefreshElapsedTime = 0;
            myIsRefreshRequired = true;
        }
        else if (anUpdateMessage is YellowFlagSegmentUIUpdateMessage yellowFlagSegmentMessage)
        {
            HandleYellowFlagSegmentUIUpdateMessage(yellowFlagSegmentMessage);
        }
        else if (anUpdateMessage is UserDefinedSessionLengthUIUpdateMessage userDefinedsessionLength)
        {
            // Hours are converted to seconds. Example: a 6 hour session gives 21600 seconds.
            SetRaceDuration(userDefinedsessionLength.SessionLengthHours * 3600, userDefinedsessionLength.SessionExtraTimeSeconds, userDefinedsessionLength.SessionLengthLaps, false);
        }
        else if (anUpdateMessage is LapUIUpdateMessage lapMessage)
        {
            HandleLapUIUpdateMessage(lapMessage);
        }
        else if (anUpdateMessage is DriverUIUpdateMessage driverMessage)
        {
            HandleDriverUIUpdateMessage(driverMessage);
        }
        else if (anUpdateMessage is FullFieldEstimatedTimeRemainingUIUpdateMessage fullEstimatedTimeRemainingMessage)
        {
            HandleFullFieldEstimatedTimeRemainingUIUpdateMessage(fullEstimatedTimeRemainingMessage);
        }
        else if (anUpdateMessage is EstimatedTimeRemainingUIUpdateMessage estimatedTimeRemainingMessage)
        {
            HandleEstimatedTimeRemainingUIUpdateMessage(estimatedTimeRemainingMessage);
        }
        else if (anUpdateMessage is TrackUIUpdateMessage trackMessage)
        {
            // Stored in a protected field so derived classes can read it.
            _trackDefinition = trackMessage.TrackDefinition;
            // Only owners present now get the length, hidden ones too. Owners added later do not
            // receive it from this message.
            foreach (T elementOwner in ElementOwners.OriginalList)
            {
                elementOwner.TrackLength = _trackDefinition.TrackLength;
            }
        }
    }

    /// <summary>
    /// Forwards each per-car estimate to the single-message handler, which ignores all but position
    /// 1.
    /// </summary>
    void HandleFullFieldEstimatedTimeRemainingUIUpdateMessage(FullFieldEstimatedTimeRemainingUIUpdateMessage message)
    {
        foreach (EstimatedTimeRemainingUIUpdateMessage carEstimatedTimingRemainingMessage in message.CarEstimatedTimingRemainingMessages)
        {
            HandleEstimatedTimeRemainingUIUpdateMessage(carEstimatedTimingRemainingMessage);
        }
    }
    void HandleEstimatedTimeRemainingUIUpdateMessage(EstimatedTimeRemainingUIUpdateMessage message)
    {
        // Messages without a current estimated race are ignored, including any from position 1.
        if (message.CurrentEstimatedRace == null)
            return;
        // We only require this information from position 1 (class or grouo if no class)
        if (message.EstimatedFinishingPosition == 1)
        {
            _userRequestedRaceLengthMode = message.UserRequestedRaceLengthMode;
            // In extend mode the extra-time input is shown and the lap-count inputs are hidden; in
            // any other mode it is the reverse.
            itemContainer12.Visible = _userRequestedRaceLengthMode != eRaceLengthMode.Extend;
            labelItem5.Visible = _userRequestedRaceLengthMode != eRaceLengthMode.Extend;
            tb_RaceDurationLaps.Visible = _userRequestedRaceLengthMode != eRaceLengthMode.Extend;

            itemContainerExtraTime.Visible = _userRequestedRaceLengthMode == eRaceLengthMode.Extend;
            tb_ExtraTime.Visible = _userRequestedRaceLengthMode == eRaceLengthMode.Extend;
            labelItemExtraTime.Visible = _userRequestedRaceLengthMode == eRaceLengthMode.Extend;

            _mostRecentRaceEndMode = message.CurrentEstimatedRace.RaceEndMode;
            // Recording the end mode first lets the auto axis logic pick time or distance from it
            // right away.
            UpdateAutoXAxisMode();
        }
    }

    void UpdateAutoXAxisMode()
    {
        // Only lap-based and time-based end modes switch the axis; any other end mode leaves
        // DistanceMode unchanged.
        if (AutoXAxisMode)
        {
            if (_mostRecentRaceEndMode == eRaceEndMode.LapBased)
            {
                DistanceMode = true;
            }
            else if (_mostRecentRaceEndMode == eRaceEndMode.TimeBased)
            {
                DistanceMode = false;
            }
        }
    }
    /// <summary>
    /// Reapplies the last known race end mode whenever the base class updates auto axis mode, so
    /// enabling auto mode takes effect at once.
    /// </summary>
    protected override void AfterUpdateAutoXAxisMode()
    {
        base.AfterUpdateAutoXAxisMode();
        UpdateAutoXAxisMode();
    }

    void HandleLapUIUpdateMessage(LapUIUpdateMessage lapMessage)
    {
        // Only the leader cares
        if (lapMessage.Position == 1)
        {
            // Only the leader's lap number drives the current-lap value, which feeds the red line
            // and distance-mode rescaling.
            UpdateCurrentLapsCompleted(lapMessage.LapNumber);
        }
    }
    /// <summary>
    /// Only owners of type StrategyOverviewCar get driver data; other owner types with a matching
    /// ID are skipped.
    /// </summary>
    void HandleDriverUIUpdateMessage(DriverUIUpdateMessage driverMessage)
    {
        foreach (T elementOwner in ElementOwners.OriginalList)
        {
            if (elementOwner.ItemID == driverMessage.ItemID)
            {
                if (elementOwner is StrategyOverviewCar strategyOverviewCar)
                {
                    strategyOverviewCar.HandleDriverUIUpdateMessage(driverMessage);
                }
            }
        }
    }

    /// <summary>
    /// Called on a reset message before the shared lists are cleared; empty by default.
    /// </summary>
    protected virtual void HandleReset()
    {
    }

    protected virtual void BulkRefreshMessageProcessingFinished()
    {
    }

    protected override void UpdateCurrentSessionTime(double aCurrentSessionTime)
    {
        base.UpdateCurrentSessionTime(aCurrentSessionTime);

        if (RaceVisualiserOptions.XAxisMode == eXAxisMode.Time && AutoHorizontalScale)
        {
            if (RaceAutoScaleMode == eAutoScaleMode.ElapsedTime || RaceAutoScaleMode == eAutoScaleMode.Window)
            {
                // Throttles rescaling to once per 10 session seconds. Example: last rescale at
                // 100, an update at 105 is skipped and one at 111 rescales and stores 111.
                if (myLastRefreshElapsedTime + 10 < aCurrentSessionTime)
                {
                    // Inside this branch the argument is always true, because the enclosing check
                    // already limits the mode to ElapsedTime or Window.
                    RefreshHorizontalScale(RaceAutoScaleMode == eAutoScaleMode.ElapsedTime || RaceAutoScaleMode == eAutoScaleMode.Window);
                    myIsRefreshRequired = true;
                    myLastRefreshElapsedTime = aCurrentSessionTime;
                }
            }
        }
    }

    /// <summary>
    /// Unlike time mode there is no throttle: each leader lap rescales in distance mode, which at
    /// most once per lap.
    /// </summary>
    protected override void UpdateCurrentLapsCompleted(int numberOfLapsCompleted)
    {
        base.UpdateCurrentLapsCompleted(numberOfLapsCompleted);

        if (RaceVisualiserOptions.XAxisMode == eXAxisMode.Distance && AutoHorizontalScale)
        {
            if (RaceAutoScaleMode == eAutoScaleMode.ElapsedTime || RaceAutoScaleMode == eAutoScaleMode.Window)
            {
                RefreshHorizontalScale(RaceAutoScaleMode == eAutoScaleMode.ElapsedTime || RaceAutoScaleMode == eAutoScaleMode.Window);
                myIsRefreshRequired = true;
            }
        }
    }

    public void PaintControl(SessionStatusUIUpdateMessage aSessionUIUpdateMessage, bool aFlashFlag)
    {
        // The session time is forwarded only when it changes, so repeated status messages do not
        // rerun the rescale logic.
        if (myCurrentSessionTime != aSessionUIUpdateMessage.SessionTime)
        {
            UpdateCurrentSessionTime(aSessionUIUpdateMessage.SessionTime);
        }
    }

    void HandlePositionUIUpdateMessage(PositionUIUpdateMessage aMessage)
    {
        HandlePositionUIUpdateMessage(aMessage, true);
    }

    /// <summary>
    /// Category messages only set the class-leader flag from whether the position is 1. Overall
    /// messages update Position only when it differs, requesting a repaint if allowed; the new
    /// order appears after the next RefreshSort.
    /// </summary>
    void HandlePositionUIUpdateMessage(PositionUIUpdateMessage aMessage, bool anAllowRefresh)
    {
        foreach (T elementOwner in ElementOwners.OriginalList)
        {
            if (elementOwner.ItemID == aMessage.ItemID)
            {
                if (aMessage.PosType == PositionUIUpdateMessage.PositionType.Category)
                {
                    elementOwner.IsClassLeader = aMessage.Position == 1;
                    break;
                }
                else
                {
                    if (elementOwner.Position != aMessage.Position)
                    {
                        elementOwner.Position = aMessage.Position;
                        if (anAllowRefresh)
                            SetRefreshFlag();
                        break;
                    }
                }
            }
        }
    }

    void HandleYellowFlagSegmentUIUpdateMessage(YellowFlagSegmentUIUpdateMessage aMessage)
    {
        // Only yellow or virtual-safety-car statuses create or update records; green and other
        // statuses are ignored.
        if (TrackStatusHelpers.IsTrackStatusYellow(aMessage.TrackStatus) || aMessage.TrackStatus == eTrackStatus.VirtualSafetyCar)
        {
            // First check if a record with this ID already exists.
            foreach (SessionOverviewTrackStatusRecord<optionsType> trackStatus in myListOfTrackStatusRecords)
            {
                // A message with a known ID updates the record's times and laps but keeps its
                // original track status.
                if (trackStatus.ID == aMessage.ID)
                {
                    // Update the status
                    trackStatus.StartTime = aMessage.StartTime;
                    trackStatus.EndTime = aMessage.EndTime;
                    trackStatus.StartLap = aMessage.StartLapNumber;
                    trackStatus.EndLap = aMessage.EndLapNumber;
                    return;
                }
            }

            // otherwise create a new record
            SessionOverviewTrackStatusRecord<optionsType> record = new SessionOverviewTrackStatusRecord<optionsType>(aMessage.ID, aMessage.TrackStatus, aMessage.StartTime, aMessage.EndTime,
                aMessage.StartLapNumber, aMessage.EndLapNumber, RaceVisualiserOptions);
            myListOfTrackStatusRecords.Add(record);
            // New records also become interactive shapes; both lists are cleared together on
            // reset.
            ListOfInteractiveShapes.Add(record);
        }
    }


    public bool FilterEnabled
    {
        get => myFilterEnabled;
        // The setter only stores and notifies; the new value takes effect on the next
        // RefreshFilter call.
        set
        {
            if (myFilterEnabled == value)
                return;
            myFilterEnabled = value;
            OnPropertyChanged(nameof(FilterEnabled));
        }
    }

    public FilterObject FilterObject => myFilterObject;

    public void RefreshFilter(object sender, FilterChangedEventArgs e)
    {
        // Only update now if this was an update that was triggered outside of the filter field (class, region or cars)
        // Otherwise, we update the text first, but the list is updated with a bit of delay

        if (e.FilterObjectUpdateSource == eFilterObjectUpdateSource.DoNotRefilter || e.FilterObjectUpdateSource == eFilterObjectUpdateSource.GlobalFilter)
        {
            // The pending flag is cleared because this pass already covers any earlier deferred
            // edit.
            myIsRefreshFilterRequired = false;
            RefreshFilter(true);
        }
        else
        {
            SetRefreshFilterFlag();
        }
    }

    public void SetRefreshFilterFlag()
    {
        myIsRefreshFilterRequired = true;
    }

    /// <summary>
    /// With filtering disabled every owner is shown via ApplyNoFilter and visibility flags are not
    /// touched, nor is the event raised or the control repainted.
    /// </summary>
    public void RefreshFilter(bool refresh)
    {
        if (myFilterObject == null || !FilterEnabled)
        {
            ElementOwners.ApplyNoFilter();
            return;
        }

        // Filtering combines car membership, category membership and the class-leader options
        // inside the binding list; the filtered view it yields drives visibility below.
        ElementOwners.ApplyDoubleFilter(x => myFilterObject.ListOfCars.Contains(x.CarID), x => myFilterObject.ListOfCategories.Contains(x.CategoryID), myFilterObject.ShowClassLeaders,
            myFilterObject.ClassesToShowLeader);

        // Every owner and element is hidden first and then only those in the filtered view are
        // shown again, so owners dropped by the filter end up hidden.
        foreach (T elementOwner in ElementOwners.OriginalList)
        {
            elementOwner.Visible = false;

            foreach (S element in elementOwner.DrawableElements)
            {
                element.Visible = false;
            }
        }

        foreach (T elementOwner in ElementOwners)
        {
            elementOwner.Visible = true;

            foreach (S elementOwnerDrawableElement in elementOwner.DrawableElements)
            {
                elementOwnerDrawableElement.Visible = true;
            }
        }

        if (StrategyOverviewFilterRefreshed != null)
        {
            StrategyOverviewFilterRefreshed(this, new StrategyOverviewFilterRefreshedEventArgs());
        }

        // Callers that repaint later, such as the timer tick or bulk processing, pass false to
        // avoid a double repaint.
        if (refresh)
        {
            Refresh();
        }
    }

    protected override void OnRaceDurationChanged()
    {
        // Seconds are converted back to hours, so this message reverses the conversion done when
        // one is received; this control's ID is sent as the source.
        SendUIUpdateMessage(new UserDefinedSessionLengthUIUpdateMessage(Guid.Empty, _controlID, RaceDurationSeconds / 3600.0, ExtraTimeSeconds, RaceDurationLaps));
    }

    protected void SendUIUpdateMessage(IUIUpdateMessage aMessage)
    {
        // Nothing is sent when no handler is attached.
        BroadcastUIUpdateMessage?.Invoke(this, new BroadcastUIUpdateMessageEventArgs(aMessage));
    }

    protected override void Dispose(bool disposing)
    {
        if (disposing && components != null)
        {
            // Disposing the container also stops and releases the refresh timer registered with it
            // in the constructor.
            components.Dispose();
        }

        base.Dispose(disposing);
    }

    #region Component Designer generated code

    private void InitializeComponent()
    {
        this.components = new System.ComponentModel.Container();
        this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
    }

    #endregion

    /// <summary>
    /// Shared by all instances; used to log paint failures.
    /// </summary>
    private static readonly ExtendedLogger logger = LogManager.LogFactory.GetCurrentClassLogger<ExtendedLogger>();

    #region AutoRefresh components
    /// <summary>
    /// Created in the constructor and restarted by each tick with a new interval; see
    /// HandleRefreshTimer.
    /// </summary>
    System.Windows.Forms.Timer myRefreshTimer;

    System.ComponentModel.IContainer components;
    #endregion
}
