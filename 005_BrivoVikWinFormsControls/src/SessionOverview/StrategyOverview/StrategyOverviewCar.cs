/*
 * Models one car's row in a strategy overview. The car's recorded stints live in DrawableElements,
 * kept sorted by start time, and two further lists hold estimated future stints: one for the
 * primary strategy and one for the alternate strategy. UI update messages (stint, car, category,
 * driver, pit, tyre and estimated time) go to the Handle* methods, which update the stints and the
 * cached driver report names, categorizations and colours. The bool-returning handlers return true
 * when they applied a change. Driver data is looked up when a stint message arrives, and later
 * report-name changes are also pushed into existing stints. The HandleAdditionalDrawing override
 * paints the estimated stints and the race result column, and clicks on stints and double-clicks
 * on the car are re-raised as car-level events.
 */
using System;
using System.Drawing;
using System.Collections.Generic;
using BeldeVel.Core.WinForms.Helpers;
using BrivoVik.WinFormsControls.SessionOverview.BaseItems;
using BrivoVik.WinFormsControls.StringDrawing;
using System.Windows.Forms;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using System.Linq;
using BrivoVik.Core;

namespace BrivoVik.WinFormsControls.SessionOverview.StrategyOverview;

#region Strategy Car

public class StrategyOverviewCar : BaseOverviewElementOwner<Guid, StrategyOverviewOptions, StrategyOverviewStint>
{
    #region others
    public StrategyOverviewCar(string aCarID, string aCategoryID, Color aCarColour, StrategyOverviewOptions anOptions, bool aShowAlternateStrategy, double trackLength) : base(aCarID, aCategoryID, aCarColour, anOptions, trackLength)
    {
        // The field is set directly, not through the setter, because no estimated stints exist yet
        // to re-place; its value decides whether the first primary estimated stints take half or
        // all of the row.
        myShowAlternateStrategy = aShowAlternateStrategy;
    }
    /// <summary>
    /// Exposes the live dictionary keyed by driver ID, filled by
    /// HandleDriverOptionsUIUpdateMessage, so callers see later updates and can change it.
    /// </summary>
    public Dictionary<string, Color> DriverColours { get { return _driverColours; } }

    public StrategyOverviewStint HandleStintMessage(StintUIUpdateMessage aMessage, StrategyOverviewOptions anOptions, bool aLapTimeInSeconds, double aYCoordinate)
    {
        string theReportName = "";
        // Without a report name from a driver options message, the stint shows the raw driver ID.
        if (!myDictionaryOfDriverReportNames.TryGetValue(aMessage.DriverID, out theReportName))
        {
            theReportName = aMessage.DriverID;
        }
        string driverCategorization = "";
        // On a miss TryGetValue sets the out parameter to null, so the stint receives null rather
        // than the empty string.
        _driverCategorizations.TryGetValue(aMessage.DriverID, out driverCategorization);
        StrategyOverviewStint returnValue;
        //Is a stint new or an update ?
        foreach (StrategyOverviewStint theStint in DrawableElements)
        {
            if (theStint.ID == aMessage.StintID)
            {
                theStint.HandleStintUIUpdateMessage(aMessage, anOptions, theReportName, driverCategorization, aYCoordinate);
                // Null tells the caller an existing stint was updated; only a newly created stint
                // is returned.
                return null;
            }
        }
        returnValue = GetNewStintItem(this, aMessage.StintID, aMessage.StintNumber, DrawingColour, aLapTimeInSeconds, Options);
        // Clicks on this stint are re-raised through HandleStintClicked, and HandleReset detaches
        // this handler again.
        returnValue.StintClicked += HandleStintClicked;
        returnValue.HandleStintUIUpdateMessage(aMessage, anOptions, theReportName, driverCategorization, aYCoordinate);
        DrawableElements.Add(returnValue);
        //We need to be sure that the list is ordered
        DrawableElements.Sort(delegate(StrategyOverviewStint x1, StrategyOverviewStint x2)
        {
            return x1.StartTime.CompareTo(x2.StartTime);
        });
        return returnValue;
    }

    /// <summary>
    /// A virtual factory, so a derived car can create a derived stint type.
    /// </summary>
    protected virtual StrategyOverviewStint GetNewStintItem(StrategyOverviewCar aCar, Guid aStintID, int aStintIndex, Color aCarColour, bool aLapTimeInSeconds, StrategyOverviewOptions anOptions)
    {
        return new StrategyOverviewStint(aCar, aStintID, aStintIndex, aCarColour, aLapTimeInSeconds, anOptions, TrackLength);
    }

    /// <summary>
    /// Session times of the latest pit entry and exit, written by HandlePitMessage and read by
    /// SetCurrentStintLength. Both start at 0.
    /// </summary>
    double myTimeOfLastPitIn;
    double myTimeOfLastPitOut;
    public bool HandleCarMessage(CarUIUpdateMessage aMessage)
    {
        // A message carrying exactly the marker string compared here leaves CategoryID as it is;
        // any other value replaces it.
        if (aMessage.CategoryString != "%^&*&^%")
        {
            this.CategoryID = aMessage.CategoryString;
        }
        // Only a colour change returns true; a category change alone returns false.
        if (this.DrawingColour != aMessage.CarColor)
        {
            UpdateCarDrawingColour(aMessage.CarColor);
            return true;
        }
        return false;
    }

    public bool HandleCategoryMessage(CategoryUIUpdateMessage aMessage)
    {
        // Messages for other categories are ignored.
        if (aMessage.ItemID != CategoryID)
        {
            return false;
        }
        return ApplyCategoryColour(aMessage.CategoryColour);
    }

    public bool ApplyCategoryColour(Color aCategoryColour)
    {
        // Returns true only when the colour really differs, so callers repaint only on an actual
        // change.
        if (CategoryColor == aCategoryColour)
        {
            return false;
        }
        CategoryColor = aCategoryColour;
        return true;
    }

    protected override Color GetBackgroundColor(StrategyOverviewOptions anOptions)
    {
        // The stint colour mode picks between the category colour and the car's own colour.
        if (anOptions.StrategyOverviewStintColourMode == eStrategyOverviewStintColourMode.Category)
        {
            return CategoryColor;
        }
        return DrawingColour;
    }
    #endregion
    #region others

    public virtual void HandleAdditionalItemClick(object sender, MouseEventArgs e)
    { }

    protected virtual void UpdateCarDrawingColour(Color aNewColour)
    {
        //We have changed the car's colour, so update it in the list of elements ...
        this.DrawingColour = aNewColour;
        // Only recorded stints take the new colour; estimated stints are recoloured at each paint
        // in HandleAdditionalDrawing.
        foreach (StrategyOverviewStint theStint in DrawableElements)
        {
            theStint.DrawingColour = DrawingColour;
        }
    }
    #endregion

    #region Race finish
    /// <summary>
    /// Cached texts for the race result column: position, lap count and gap, set in
    /// HandleEstimatedTimeRemainingMessage.
    /// </summary>
    private StringDrawerCache myRaceFinishString1 = new StringDrawerCache();
    private StringDrawerCache myRaceFinishString2 = new StringDrawerCache();
    private StringDrawerCache myRaceFinishString3 = new StringDrawerCache();
    #endregion
    #region others

    public StrategyOverviewStint GetCurrentStint()
    {
        // Because the list is sorted by StartTime, this is the latest-starting stint, or null when
        // there are none.
        return this.DrawableElements.LastOrDefault();
    }

    public void HandleReset()
    {
        // Detaches the handlers attached in HandleStintMessage; the stints themselves stay in
        // DrawableElements.
        foreach (StrategyOverviewStint theStint in DrawableElements)
        {
            theStint.StintClicked -= HandleStintClicked;
        }
    }
    #endregion
    #region others

    /// <summary>
    /// We handle the event when a stint is cicked
    /// </summary>
    /// <param name="sender"></param>
    /// <param name="e"></param>
    public void HandleStintClicked(object sender, MouseEventArgs e)
    {
        if (StintClicked != null)
        {
            // The car becomes the sender and the clicked stint is passed in the args, so sender
            // must be a StrategyOverviewStint or the cast throws.
            StintClicked(this, new StintClickedEventArgs () { MouseEventArgs = e, ClickedStint = (StrategyOverviewStint)sender});
        }
    }          
    #endregion
    #region others

    /// <summary>
    /// Report names keyed by driver ID, written only by HandleDriverOptionsUIUpdateMessage;
    /// GetDriverIDs returns its keys.
    /// </summary>
    Dictionary<string, string> myDictionaryOfDriverReportNames = new Dictionary<string, string>();
    /// <summary>
    /// Written by both driver handlers and read when a stint message arrives.
    /// </summary>
    Dictionary<string, string> _driverCategorizations = new Dictionary<string, string>();

    public void HandleDriverUIUpdateMessage(DriverUIUpdateMessage aMessage)
    {
        // This entry is keyed by DriverName while the other handler and HandleStintMessage use the
        // driver ID, so a stint finds it only when the two values are equal.
        _driverCategorizations[aMessage.DriverName] = aMessage.DriverCategorisation;
    }

    Dictionary<string, Color> _driverColours = new Dictionary<string, Color>();
    public bool HandleDriverOptionsUIUpdateMessage(DriverOptionsUIUpdateMessage aMessage)
    {
        if (!_driverColours.ContainsKey(aMessage.DriverID))
        {
            _driverColours.Add(aMessage.DriverID, aMessage.DriverColour);
        }
        else
        {
            _driverColours[aMessage.DriverID] = aMessage.DriverColour;
        }

        // Existing stints are not updated here; only stint messages arriving later pick up the new
        // categorization.
        _driverCategorizations[aMessage.DriverID] = aMessage.DriverCategorisation; 

        string theOldReportName = "";
        // Returns true only when a report name appears or changes; a colour or categorization
        // change alone returns false.
        if (myDictionaryOfDriverReportNames.TryGetValue(aMessage.DriverID, out theOldReportName))
        {
            if (theOldReportName != aMessage.ReportName)
            {
                // Remove then Add replaces the stored value under the same key.
                myDictionaryOfDriverReportNames.Remove(aMessage.DriverID);
                myDictionaryOfDriverReportNames.Add(aMessage.DriverID, aMessage.ReportName);
                //Please replace the info in the stint as well
                foreach (StrategyOverviewStint theStint in this.DrawableElements)
                {
                    // Existing stints of this driver show the new name without waiting for their
                    // next stint message.
                    if (theStint.DriverID == aMessage.DriverID)
                    {
                        theStint.DriverReportName = aMessage.ReportName;
                    }
                }
                return true;
            }
        }
        else
        {
            myDictionaryOfDriverReportNames.Add(aMessage.DriverID, aMessage.ReportName);
            //Please replace the info in the stint as well
            foreach (StrategyOverviewStint theStint in this.DrawableElements)
            {
                if (theStint.DriverID == aMessage.DriverID)
                {
                    theStint.DriverReportName = aMessage.ReportName;
                }
            }
            return true;
        }
        return false;
    }

    public void HandlePitMessage(PitstopUIUpdateMessage aMessage)
    {
        // Both NewStop and PitIn record the pit-in time, but only NewStop carries a pit-out time.
        if (aMessage.MessageType == PitstopUIUpdateMessage.PitStopMessageType.NewStop || aMessage.MessageType == PitstopUIUpdateMessage.PitStopMessageType.PitIn)
        {
            myTimeOfLastPitIn = aMessage.PitInSessionTime;
        }
        if (aMessage.MessageType == PitstopUIUpdateMessage.PitStopMessageType.NewStop)
        {
            myTimeOfLastPitOut = aMessage.PitOutSessionTime;
            //Please update the stint
            foreach (StrategyOverviewStint theStint in this.DrawableElements)
            {
                // The stint index is one below the stop index: for example, stop 3 updates the
                // stint with StintIndex 2.
                if (theStint.StintIndex == aMessage.PitStopIndex - 1)
                {
                    theStint.UpdatePitDuration(aMessage.StopTime);
                    // Only the first matching stint gets the pit duration.
                    break;
                }
            }
        }
        // Pit status is true only for PitIn; NewStop and every other type clear it.
        this.SetCarPitStatus(aMessage.MessageType == PitstopUIUpdateMessage.PitStopMessageType.PitIn);
    }

    /// <summary>
    /// Holds the last value computed by SetCurrentStintLength.
    /// </summary>
    double myCurrentStintLength = 0;
    public void SetCurrentStintLength(double aSessionTime)
    {
        if (myTimeOfLastPitIn != double.MaxValue)
        {
            double aStintLength = 0;
            if (myTimeOfLastPitIn != double.MaxValue)
            {
                // If the pit-in is later than the last exit, the stint is closed and its length is
                // frozen (out 1200, in 2700 gives 1500). Otherwise it is still running (session
                // 3000, out 2800 gives 200).
                if (myTimeOfLastPitIn > myTimeOfLastPitOut)
                {
                    aStintLength = myTimeOfLastPitIn - myTimeOfLastPitOut;
                }
                else
                {
                    aStintLength = aSessionTime - myTimeOfLastPitOut;
                }
            }
            myCurrentStintLength = aStintLength;
        }

    }
    #endregion

    #region others
    /// <summary>
    /// Stays white until a category message or ApplyCategoryColour sets it.
    /// </summary>
    public Color CategoryColor { get; set; } = Color.White;

    /// <summary>
    /// Gates every extra drawing, the race result column included.
    /// </summary>
    public bool DrawFutureStints { get; set; }


    /// <summary>
    /// Estimated stints for the primary and the alternate strategy. They are rebuilt on each
    /// estimated time message, kept out of DrawableElements, and painted only in
    /// HandleAdditionalDrawing.
    /// </summary>
    List<StrategyOverviewStint> myListOfEstimatedStints = new List<StrategyOverviewStint>();
    List<StrategyOverviewStint> myListOfEstimatedStintsStrategy2 = new List<StrategyOverviewStint>();

    public override void UpdatePanelDimensions(StrategyOverviewOptions anOptions, double aYOffset)
    {
        // The estimated stints are not in DrawableElements, so they are laid out here alongside
        // the recorded ones.
        base.UpdatePanelDimensions(anOptions, aYOffset);
        foreach (StrategyOverviewStint theStint in myListOfEstimatedStints)
        {
            theStint.UpdatePanelDimensions(anOptions, aYOffset);
        }
        foreach (StrategyOverviewStint theStint in myListOfEstimatedStintsStrategy2)
        {
            theStint.UpdatePanelDimensions(anOptions, aYOffset);
        }
    }

    protected override void HandleAdditionalDrawing(Graphics g, StrategyOverviewOptions anOptions, Size anOverallSize)
    {
        if (this.DrawFutureStints)
        {
            //First the estimated strategy
            foreach (StrategyOverviewStint theStint in myListOfEstimatedStints)
            {
                // The colour follows the background flag, black when BlackBackground is set and
                // white otherwise, and is reapplied before every paint.
                if (anOptions.BlackBackground)
                {
                    theStint.DrawingColour = Color.Black;
                }
                else
                {
                    theStint.DrawingColour = Color.White;
                }
                theStint.PaintDrawableElement(g, anOptions);
            }

            //Then the other one
            if (ShowAlternateStrategy)
            {
                foreach (StrategyOverviewStint theStint in myListOfEstimatedStintsStrategy2)
                {
                    if (anOptions.BlackBackground)
                    {
                        theStint.DrawingColour = Color.Black;
                    }
                    else
                    {
                        theStint.DrawingColour = Color.White;
                    }
                    theStint.PaintDrawableElement(g, anOptions);
                }
            }

            //Or the race results
            if (Options.ShowRaceResults)
            {
                // Three text lines share the row height: with HeightForRow 30 they sit at top,
                // top+10 and top+20, right-aligned in a column WidthForRaceResults wide at the
                // right edge, and the separator is drawn at top+30.
                double aHeight = anOptions.HeightForRow / 3;

                StringWritingFunctions.WriteStringToStint((float)anOptions.WidthForRaceResults, myRaceFinishString1, aHeight, g, anOverallSize.Width - (float)anOptions.WidthForRaceResults, this.TopMostCoordinate, (anOptions.BlackBackground ? Color.White : Color.Black), 10, HorizontalAlignment.Right, FontStyle.Bold);
                StringWritingFunctions.WriteStringToStint((float)anOptions.WidthForRaceResults, myRaceFinishString2, aHeight, g, anOverallSize.Width - (float)anOptions.WidthForRaceResults, (float)(this.TopMostCoordinate + aHeight), (anOptions.BlackBackground ? Color.White : Color.Black), 10, HorizontalAlignment.Right, FontStyle.Bold);
                StringWritingFunctions.WriteStringToStint((float)anOptions.WidthForRaceResults, myRaceFinishString3, aHeight, g, anOverallSize.Width - (float)anOptions.WidthForRaceResults, (float)(this.TopMostCoordinate + (2d * aHeight)), (anOptions.BlackBackground ? Color.White : Color.Black), 10, HorizontalAlignment.Right, FontStyle.Bold);
                using (Pen aPen = new Pen(anOptions.BlackBackground ? Color.White : Color.Black))
                {
                    // The separator spans only the result column, in the same colour as the text.
                    g.DrawLine(aPen, new Point(anOverallSize.Width - (int)Math.Round((double)anOptions.WidthForRaceResults), (int)Math.Round(TopMostCoordinate + 3d * aHeight)), new Point(anOverallSize.Width, (int)Math.Round(TopMostCoordinate + 3d * aHeight)));
                }
            }
        }

    }
    #endregion

    #region others

    public JSONStrategyCarItem GetJSONOverviewCar()
    {
        // Stints whose JSON item comes back null are left out of the exported list.
        JSONStrategyCarItem aStrategyCarItem = new JSONStrategyCarItem(this.CarID, ColorFunctionsWinForms.GetHTMLOfColour(this.DrawingColour));
        foreach (StrategyOverviewStint theStint in this.DrawableElements)
        {
            JSONStintItem aStintItem = theStint.GetJSONOverviewStint();
            if (aStintItem != null)
            {
                aStrategyCarItem.stints.Add(aStintItem);
            }
        }
        return aStrategyCarItem;
    }
    #endregion

    /// <summary>
    /// The values -1 and MaxValue stand for no estimate, and each turns its result text into the
    /// empty string.
    /// </summary>
    int myEstimatedFinishingPosition = -1;
    double myEstimatedGapToLeader = Double.MaxValue;
    int myEstimatedNumberOfLaps = -1;
    double myEstimatedTotalTime = Double.MaxValue;
    bool myShowAlternateStrategy = true;
    /// <summary>
    /// Keeps the car's estimated finish (position, laps, total time, gap to the leader) for the
    /// race result column and rebuilds the estimated stints of the primary strategy and of the
    /// alternate one (upper and lower half of the row while the alternate one is shown).
    /// </summary>
    public void HandleEstimatedTimeRemainingMessage(EstimatedTimeRemainingUIUpdateMessage aMessage, StrategyOverviewOptions anOptions, bool aLapTimeInSeconds, double aYCoordinate)
    {
        myEstimatedFinishingPosition = aMessage.EstimatedFinishingPosition;
        myEstimatedGapToLeader = aMessage.EstimatedGapToLeader;
        myEstimatedNumberOfLaps = aMessage.EstimatedNumberOfTotalLaps;
        myEstimatedTotalTime = aMessage.EstimatedRaceFinishTime;
        // Position 3 gives "P3", and 0 or less gives "". Laps 0 still gives "0 Laps". The gap is
        // "+" with the formatted time unless it is MaxValue.
        myRaceFinishString1.StringValue = myEstimatedFinishingPosition > 0 ? "P" + myEstimatedFinishingPosition : "";
        myRaceFinishString2.StringValue = myEstimatedNumberOfLaps >= 0 ? myEstimatedNumberOfLaps + " Laps" : "";
        myRaceFinishString3.StringValue = myEstimatedGapToLeader != Double.MaxValue ? "+" + BeldeVel.Core.NETStandard.Helpers.LapTimeStrings.GetTimeString(myEstimatedGapToLeader) : "";

        // A null race keeps the previously built list.
        if (aMessage.CurrentEstimatedRace != null)
        {
            // The primary stints take the upper half (offset 0, height 0.5) while the alternate
            // strategy is shown, and otherwise the full row. The alternate stints always take the
            // lower half.
            BuildStrategyFromEstimatedRace(aMessage.CurrentEstimatedRace, myListOfEstimatedStints, anOptions, aLapTimeInSeconds, aYCoordinate, new BaseOverviewElementVerticalPlacement(0d, myShowAlternateStrategy ? 0.5d : 1d));
        }
        if (aMessage.AlternateEstimatedRace != null)
        {
            BuildStrategyFromEstimatedRace(aMessage.AlternateEstimatedRace, myListOfEstimatedStintsStrategy2, anOptions, aLapTimeInSeconds, aYCoordinate, new BaseOverviewElementVerticalPlacement(0.5d, 0.5d));
        }
    }

    private void BuildStrategyFromEstimatedRace(EstimatedRace er, List<StrategyOverviewStint> stintList, StrategyOverviewOptions anOptions, bool aLapTimeInSeconds, double aYCoordinate, BaseOverviewElementVerticalPlacement upEltType)
    {
        StrategyOverviewStint currentEstimatedStintList = null;
        // The list is cleared first, so a race whose EstimatedStints is null leaves this strategy
        // empty.
        stintList.Clear();
        if (er.EstimatedStints != null)
        {
            foreach (EstimatedStint estimatedStint in er.EstimatedStints)
            {
                // The starting lap number minus one is passed (lap 1 gives 0). The stint starts
                // black, is recoloured at paint time, and is laid out at once with the caller's Y
                // coordinate.
                currentEstimatedStintList = new StrategyOverviewStint(this, Color.Black, estimatedStint.StartTime, estimatedStint.EndTime, estimatedStint.StartingLapNumber - 1, estimatedStint.NumberOfLaps, aLapTimeInSeconds, Options, upEltType, 1d);
                currentEstimatedStintList.UpdatePanelDimensions(anOptions, aYCoordinate);
                stintList.Add(currentEstimatedStintList);
            }
        }
    }

    public void UpdateLapTimeInSeconds(bool anIsLapTimeInSeconds)
    {
        // Only recorded stints are changed; estimated ones keep the value given at construction.
        foreach (StrategyOverviewStint theStint in this.DrawableElements)
        {
            theStint.LapTimeInSeconds = anIsLapTimeInSeconds;
        }
    }

    public override void SetNewResizedWidth(double aWidth)
    {
    }

    #region Show mode for strategies
    public eStragyShowMode StrategyShowMode { get; set; }

    /// <summary>
    /// If true, the alternate strategy will be displayed below the primary strategy (only if future stints should be displayed at all)
    /// </summary>
    public bool ShowAlternateStrategy
    {
        get
        {
            return myShowAlternateStrategy;
        }
        set
        {
            // Stints are re-placed only when the value actually changes.
            if (value != myShowAlternateStrategy)
            {
                myShowAlternateStrategy = value;
                //We need to update the graphical elements
                BaseOverviewElementVerticalPlacement aTypeOfVerticalElement;
                if (myShowAlternateStrategy)
                {
                    aTypeOfVerticalElement = new BaseOverviewElementVerticalPlacement(0d, 0.5d);
                }
                else
                {
                    aTypeOfVerticalElement = new BaseOverviewElementVerticalPlacement(0d, 1d);
                }

                // Only the primary list is re-placed, because the alternate stints always keep the
                // lower half. With an empty list, UpdatePanelDimensions is not called at all.
                foreach (StrategyOverviewStint theStint in myListOfEstimatedStints)
                {
                    theStint.BaseOverviewElementType = aTypeOfVerticalElement;
                    UpdatePanelDimensions(this.Options, -1);
                }

            }
        }
    }

    #endregion

    #region Strategy graphic elements for each car

    public override void HandleDoubleClick(MouseEventArgs e)
    {
        if (HandleCarDoubleClick != null)
        {
            // Raised with the car as sender and empty EventArgs.
            HandleCarDoubleClick(this, new System.EventArgs());
        }
    }

    public event HandleCarDoubleClickEventHandler HandleCarDoubleClick;

    public delegate void HandleCarDoubleClickEventHandler(object sender, System.EventArgs e);

    public event StintClickedEventHandler StintClicked;

    public delegate void StintClickedEventHandler(object sender, StintClickedEventArgs e);
    #endregion

    #region Tyres information
    public bool HandleStintTyresUIUpdateMessage(StintTyresUIUpdateMessage aMessage)
    {
        // Collects the tyre IDs of all four corners of every stint before the matching one, in
        // start-time order.
        List<string> aListOfCompleteTyreIDs = new List<string>();

        for (int i = 0; i <= DrawableElements.Count - 1; i++)
        {
            if (DrawableElements[i].ID == aMessage.StintID)
            {
                DrawableElements[i].StintTyres = aMessage.StintTyreSet.Clone();

                // A used tyre whose ID is not on any earlier stint is flagged as used at the start
                // of the session: with an earlier FL "t1", a used FL "t2" is flagged but "t1" is
                // not. The flag is only set here, never cleared.
                if (!DrawableElements[i].StintTyres.FLTyre.IsNew)
                {
                    if (!aListOfCompleteTyreIDs.Contains(DrawableElements[i].StintTyres.FLTyre.TyreID))
                    {
                        DrawableElements[i].StintTyres.FLTyre.UsedAtBeginningOfSession = true;
                    }
                }

                if (!DrawableElements[i].StintTyres.FRTyre.IsNew)
                {
                    if (!aListOfCompleteTyreIDs.Contains(DrawableElements[i].StintTyres.FRTyre.TyreID))
                    {
                        DrawableElements[i].StintTyres.FRTyre.UsedAtBeginningOfSession = true;
                    }
                }


                if (!DrawableElements[i].StintTyres.RLTyre.IsNew)
                {
                    if (!aListOfCompleteTyreIDs.Contains(DrawableElements[i].StintTyres.RLTyre.TyreID))
                    {
                        DrawableElements[i].StintTyres.RLTyre.UsedAtBeginningOfSession = true;
                    }
                }


                if (!DrawableElements[i].StintTyres.RRTyre.IsNew)
                {
                    if (!aListOfCompleteTyreIDs.Contains(DrawableElements[i].StintTyres.RRTyre.TyreID))
                    {
                        DrawableElements[i].StintTyres.RRTyre.UsedAtBeginningOfSession = true;
                    }
                }

                // Refreshed after the flags are set, so the cached text includes them.
                DrawableElements[i].RefreshTyresUsedCacheStringValue();
                // Each corner is marked changed when its tyre ID differs from the previous stint's
                // ID.
                if (i > 0)
                {
                    if (DrawableElements[i].StintTyres.FLTyre.TyreID != DrawableElements[i - 1].StintTyres.FLTyre.TyreID)
                    {
                        DrawableElements[i].FLChanged = true;
                    }
                    else
                    {
                        DrawableElements[i].FLChanged = false;
                    }

                    if ((DrawableElements[i].StintTyres.FRTyre.TyreID != DrawableElements[i - 1].StintTyres.FRTyre.TyreID))
                    {
                        DrawableElements[i].FRChanged = true;
                    }
                    else
                    {
                        DrawableElements[i].FRChanged = false;
                    }

                    if (DrawableElements[i].StintTyres.RLTyre.TyreID != DrawableElements[i - 1].StintTyres.RLTyre.TyreID)
                    {
                        DrawableElements[i].RLChanged = true;
                    }
                    else
                    {
                        DrawableElements[i].RLChanged = false;
                    }

                    if (DrawableElements[i].StintTyres.RRTyre.TyreID != DrawableElements[i - 1].StintTyres.RRTyre.TyreID)
                    {
                        DrawableElements[i].RRChanged = true;
                    }
                    else
                    {
                        DrawableElements[i].RRChanged = false;
                    }
                }
                // The next stint's flags are recomputed too, because this stint's new tyres can
                // decide whether the following stint counts as a change.
                if (i < DrawableElements.Count - 1)
                {
                    if (DrawableElements[i].StintTyres.FLTyre.TyreID != DrawableElements[i + 1].StintTyres.FLTyre.TyreID)
                    {
                        DrawableElements[i + 1].FLChanged = true;
                    }
                    else
                    {
                        DrawableElements[i + 1].FLChanged = false;
                    }

                    if ((DrawableElements[i].StintTyres.FRTyre.TyreID != DrawableElements[i + 1].StintTyres.FRTyre.TyreID))
                    {
                        DrawableElements[i + 1].FRChanged = true;
                    }
                    else
                    {
                        DrawableElements[i + 1].FRChanged = false;
                    }

                    if (DrawableElements[i].StintTyres.RLTyre.TyreID != DrawableElements[i + 1].StintTyres.RLTyre.TyreID)
                    {
                        DrawableElements[i + 1].RLChanged = true;
                    }
                    else
                    {
                        DrawableElements[i + 1].RLChanged = false;
                    }

                    if (DrawableElements[i].StintTyres.RRTyre.TyreID != DrawableElements[i + 1].StintTyres.RRTyre.TyreID)
                    {
                        DrawableElements[i + 1].RRChanged = true;
                    }
                    else
                    {
                        DrawableElements[i + 1].RRChanged = false;
                    }
                }
                // Returns at the first match, so the rest of the list is not scanned.
                return true;
            }
            else
            {
                // StintTyres of every earlier stint is dereferenced here, so it must already be
                // set.
                aListOfCompleteTyreIDs.Add(DrawableElements[i].StintTyres.FLTyre.TyreID);
                aListOfCompleteTyreIDs.Add(DrawableElements[i].StintTyres.FRTyre.TyreID);
                aListOfCompleteTyreIDs.Add(DrawableElements[i].StintTyres.RLTyre.TyreID);
                aListOfCompleteTyreIDs.Add(DrawableElements[i].StintTyres.RRTyre.TyreID);
            }
        }
        // Returns false when no stint has the ID, for example a tyre message that arrives before
        // its stint message.
        return false;
    }

    #endregion

    public List<string> GetDriverIDs()
    {
        // Returns a new list, so changes by the caller leave the dictionary alone; only drivers
        // that received a report name appear.
        return new List<string>(myDictionaryOfDriverReportNames.Keys);
    }
}
#endregion
