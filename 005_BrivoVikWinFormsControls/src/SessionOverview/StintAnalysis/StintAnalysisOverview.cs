/*
 * Extends the strategy overview to show and edit each car's stints for analysis. Cars are created
 * as StintAnalysisCar with the current series mode, plotting flags and track length, and a car's
 * refresh request repaints this control. The stint context menu adds three actions: lap-selection
 * editing, combining a stint with the previous visible stint, and splitting a combined stint back
 * apart. Lap and lap-enabled messages are routed to the car whose CarID equals the message's
 * ItemID. GraphUpdateRequired is raised so listeners can redraw their graphs, and stints can be
 * exported as semicolon-separated rows.
 */
using BeldeVel.Core.WinForms.InteractiveShapes;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using BrivoVik.WinFormsControls.SessionOverview.BaseItems;
using BrivoVik.WinFormsControls.SessionOverview.StrategyOverview;
using OxyPlot;
using OxyPlot.Axes;
using OxyPlot.Series;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using BeldeVel.Core.WinForms.Helpers;

namespace BrivoVik.WinFormsControls.SessionOverview.StintAnalysis
{
    public class StintAnalysisOverview : StrategyOverview.StrategyOverview
    {
        /// <summary>
        /// Raised after a combine or split, after a lap or lap-enabled update that allows refresh,
        /// and once when bulk message processing finishes. It carries no data.
        /// </summary>
        public event EventHandler<GraphUpdateRequiredEventArgs>? GraphUpdateRequired;

        /// <summary>
        /// Kept so that cars created later by GetNewCar get the same mode that UpdateCarSeriesMode
        /// applied to existing cars.
        /// </summary>
        private eCarSeriesMode _carSeriesMode;

        /// <summary>
        /// These flags are the defaults passed to new cars and to new combined stints. The matching
        /// Update methods change them.
        /// </summary>
        private bool _showStintGraphsVsStintLapNumber = false;
        private bool _calculateAverageForRaisingAverage = false;

        public bool EnhancedFilteringEnabled = true;

        public StintAnalysisOverview(double aSessionLength, int raceDurationLaps) : base(aSessionLength, raceDurationLaps)
        {
            // After the base class refreshes its filter, this handler runs to force hidden stints
            // invisible again.
            StrategyOverviewFilterRefreshed += EnhancedStrategyOverview_StrategyOverviewFilterRefreshed;
        }

        private ToolStripItem _combineWithPreviousStint;
        private ToolStripItem _splitCombinedStints;

        /// <summary>
        /// Any stint with IsHidden set has been absorbed into a combined stint, so it is made
        /// invisible again after every filter refresh. Only cars in ElementOwners are visited, not
        /// OriginalList.
        /// </summary>
        private void EnhancedStrategyOverview_StrategyOverviewFilterRefreshed(
            object? sender, StrategyOverviewFilterRefreshedEventArgs e)
        {
            foreach (StrategyOverviewCar enhancedCar in ElementOwners)
            {
                // The cast holds because GetNewCar creates only StintAnalysisCar instances.
                foreach (StintAnalysisStint stint in ((StintAnalysisCar)enhancedCar).DrawableElements)
                {
                    if (stint.IsHidden)
                    {
                        stint.Visible = false;
                    }
                }
            }
        }

        protected override StrategyOverviewCar GetNewCar(
            string aCarID, string aCategory,
            Color aColor, bool aShowAlternateStrategy)
        {
            // The track length stays 0 when no track definition is set.
            double trackLength = 0;
            if (_trackDefinition != null)
            {
                trackLength = _trackDefinition.TrackLength;
            }

            var car = new StintAnalysisCar(aCarID,
                aCategory, aColor, RaceVisualiserOptions, aShowAlternateStrategy,
                _carSeriesMode, _showStintGraphsVsStintLapNumber, _calculateAverageForRaisingAverage, trackLength);

            // The handler is removed again in HandleReset.
            car.RefreshRequired += Car_RefreshRequired;

            return car;
        }

        private void Car_RefreshRequired(object? sender, EventArgs e)
        {
            this.Refresh();
        }

        protected override void HandleReset()
        {
            // Unhooks the refresh handler from every car before the base reset runs, so old cars
            // stop repainting this control.
            foreach (StrategyOverviewCar car in ElementOwners.OriginalList)
            {
                ((StintAnalysisCar)car).RefreshRequired -= Car_RefreshRequired;
            }

            base.HandleReset();
        }


        protected override StrategyOverviewOptions GetNewOptionsInstance()
        {
            return new StrategyOverviewOptions();
        }

        /// <summary>
        /// The combine and split items start hidden. They are kept in fields so
        /// ModifyContextMenuForStint can show or hide them for each clicked stint.
        /// </summary>
        protected override void BuildStintContextMenu(ContextMenuStrip aMenu)
        {
            base.BuildStintContextMenu(aMenu);

            ToolStripItem editLapSelectionForStint = new ToolStripDropDownButton();
            editLapSelectionForStint.Text = "Edit Lap Selection";
            editLapSelectionForStint.Click += HandleContextMenuEditLapSelectionForStint;
            aMenu.Items.Add(editLapSelectionForStint);

            _combineWithPreviousStint = new ToolStripDropDownButton();
            _combineWithPreviousStint.Text = "Combine With Previous Stint";
            _combineWithPreviousStint.Visible = false;
            _combineWithPreviousStint.Click += HandleContextMenuCombineWithPreviousStint;
            aMenu.Items.Add(_combineWithPreviousStint);

            _splitCombinedStints = new ToolStripDropDownButton();
            _splitCombinedStints.Text = "Split Combined Stints";
            _splitCombinedStints.Visible = false;
            _splitCombinedStints.Click += HandleContextMenuSplitCombinedStints;
            aMenu.Items.Add(_splitCombinedStints);
        }

        protected override void ModifyContextMenuForStint(ContextMenuStrip menu, StrategyOverviewStint stint)
        {
            var enhancedStint = (StintAnalysisStint)stint;
            // Combining is offered only for stints that start after time 0. A stint with StartTime
            // 0 has no earlier stint to merge with.
            if (enhancedStint.StartTime > 0)
            {
                _combineWithPreviousStint.Visible = true;
            }
            else
            {
                _combineWithPreviousStint.Visible = false;
            }

            // Splitting is offered only for a stint that was built by combining.
            if (enhancedStint.IsCombined)
            {
                _splitCombinedStints.Visible = true;
            }
            else
            {
                _splitCombinedStints.Visible = false;
            }
        }

        private void HandleContextMenuEditLapSelectionForStint(object? sender, EventArgs e)
        {
            // The clicked stint is read from the Tag of the menu that owns the clicked item.
            var menu = (ContextMenuStrip)((ToolStripItem)sender!).Owner!;

            var stint = (StintAnalysisStint)menu.Tag;

            // Two independent copies are taken: this one keeps the pre-edit state for comparison,
            // and the next one is edited by the dialog. Cancelling therefore leaves the stint
            // untouched.
            StintLapContainer originalLaps = stint.GetIndependentStintLapContainer();

            StintLapContainer modifiedLaps = stint.GetIndependentStintLapContainer();

            var editLapSelectionForm = new EditStintLapSelectionForm(
                modifiedLaps, stint.StintTyres, stint.StintIndex + 1, stint.DriverID);

            if (editLapSelectionForm.ShowDialog() == DialogResult.OK)
            {
                // Apply changes made to laps to the stint

                foreach (StintLapV2 modifiedLap in modifiedLaps.StintLaps)
                {
                    // Laps are matched by ID, and an edited lap with no original counterpart is
                    // skipped.
                    StintLapV2? originalLap = originalLaps.StintLaps.FirstOrDefault(x => x.ID == modifiedLap.ID);
                    if (originalLap != null)
                    {
                        // Only laps whose Enabled flag changed produce messages. Each change is
                        // broadcast as a UI update, applied locally, and sent as a database
                        // update.
                        if (originalLap.Enabled != modifiedLap.Enabled)
                        {
                            var updateMessage = new LapEnabledUIUpdateMessage(
                                stint.OwningCar.CarID, Guid.Empty, ControlID, stint.ID,
                                modifiedLap.ID, modifiedLap.Enabled);
                            SendUIUpdateMessage(updateMessage);
                            // The change is applied locally through the same handler used for
                            // incoming messages, with refresh allowed, so GraphUpdateRequired is
                            // raised for each changed lap.
                            HandleLapEnabledUIUpdateMessage(updateMessage, true);

                            var dbMessage = new SetLapEnabledDbMessage(modifiedLap.ID, modifiedLap.Enabled);
                            SendDbMessage(dbMessage);
                        }
                    }
                }

                // Once all lap changes are applied, the stint's series and the car's series are
                // rebuilt and the control is repainted.
                stint.RefreshGraphSeries(true);

                ((StintAnalysisCar)stint.OwningCar).UpdateCarSeries(true);

                this.Refresh();
            }
        }

        private void HandleContextMenuCombineWithPreviousStint(object? sender, EventArgs e)
        {
            var menu = (ContextMenuStrip)((ToolStripItem)sender!).Owner!;

            var stint = (StintAnalysisStint)menu.Tag;
            var car = (StintAnalysisCar)stint.OwningCar;

            // If no visible stint ends at or before this stint's start, Last() throws before
            // anything is changed. The empty catch then leaves all stints as they were. Example:
            // with visible stints spanning 0–100, 100–200 and 200–300, clicking the third one
            // picks 100–200.
            try
            {
                // Find the previous visible stint and mark both stints involved as hidden
                StintAnalysisStint prevStint = (StintAnalysisStint)car.DrawableElements
                    .Where(s => s.EndTime <= stint.StartTime && s.Visible)
                    .OrderBy(s => s.StartTime)
                    .Last();

                // Both source stints are hidden, disabled and made invisible, and their series are
                // hidden too. IsHidden keeps them hidden across later filter refreshes.
                stint.IsHidden = true;
                stint.IsEnabled = false;
                stint.Visible = false;
                stint.SetSeriesVisibility(false);

                prevStint.IsHidden = true;
                prevStint.IsEnabled = false;
                prevStint.Visible = false;
                prevStint.SetSeriesVisibility(false);

                double trackLength = 0;
                if (_trackDefinition != null)
                {
                    trackLength = _trackDefinition.TrackLength;
                }

                // The new stint gets a fresh Guid, the previous stint's index, and the clicked
                // stint's colour and LapTimeInSeconds.
                var combinedStint = new StintAnalysisStint(car, Guid.NewGuid(),
                    prevStint.StintIndex,
                    stint.DrawingColour,
                    stint.LapTimeInSeconds,
                    RaceVisualiserOptions, _showStintGraphsVsStintLapNumber, _calculateAverageForRaisingAverage, trackLength);

                combinedStint.IsCombined = true;
                combinedStint.StartTime = prevStint.StartTime;
                combinedStint.EndTime = stint.EndTime;

                // Combined stints are flattened: a source that is itself combined gives its
                // originals to the new stint, and each original is repointed to it. CombinedStints
                // therefore holds only original stints, with the clicked stint's entries listed
                // first.
                if (stint.IsCombined)
                {
                    combinedStint.CombinedStints.AddRange(stint.CombinedStints);

                    foreach (var stintToUpdate in stint.CombinedStints)
                    {
                        stintToUpdate.CombinedStint = combinedStint;
                    }
                }
                else
                {
                    stint.CombinedStint = combinedStint;
                    combinedStint.CombinedStints.Add(stint);
                }

                if (prevStint.IsCombined)
                {
                    combinedStint.CombinedStints.AddRange(prevStint.CombinedStints);

                    foreach (var stintToUpdate in prevStint.CombinedStints)
                    {
                        stintToUpdate.CombinedStint = combinedStint;
                    }
                }
                else
                {
                    prevStint.CombinedStint = combinedStint;
                    combinedStint.CombinedStints.Add(prevStint);
                }

                // The previous stint's laps are cloned with their stint lap numbers unchanged. The
                // clicked stint's laps are renumbered to continue the count. Example: after 10
                // copied laps, the next laps become 11, 12 and so on.
                foreach (StintLapV2 stintLap in prevStint.StintLapContainer.StintLaps)
                {
                    combinedStint.StintLapContainer.StintLaps.Add(stintLap.Clone());
                }

                foreach (StintLapV2 stintLap in stint.StintLapContainer.StintLaps)
                {
                    var newStintLap = stintLap.Clone();
                    newStintLap.StintLapNumber = combinedStint.StintLapContainer.StintLaps.Count + 1;
                    combinedStint.StintLapContainer.StintLaps.Add(newStintLap);
                }

                // Lap counts are summed, and the driver is taken from the clicked, later stint.
                combinedStint.NumberOfLaps = stint.NumberOfLaps + prevStint.NumberOfLaps;
                combinedStint.NumberOfGreenLaps = stint.NumberOfGreenLaps + prevStint.NumberOfGreenLaps;
                combinedStint.DriverID = stint.DriverID;
                combinedStint.DriverReportName = stint.DriverReportName;

                // This handler is unhooked again when the stint is split.
                combinedStint.StintClicked += car.HandleStintClicked;

                // An intermediate combined stint is dropped from the car's list because its
                // originals now belong to the new stint. Original stints stay in the list, hidden,
                // so a split can show them again.
                if (stint.IsCombined)
                {
                    car.DrawableElements.Remove(stint);
                }

                if (prevStint.IsCombined)
                {
                    car.DrawableElements.Remove(prevStint);
                }

                car.DrawableElements.Add(combinedStint);
                // The new stint is appended at the end, so the list is re-sorted by StartTime.
                // GetCarCurrentStint and the previous-stint lookup rely on this order.
                car.DrawableElements.Sort((x1, x2) => x1.StartTime.CompareTo(x2.StartTime));
                ListOfInteractiveShapes.Add(combinedStint);

                // Calculations are rebuilt from the cloned laps before the stint and car series
                // are refreshed.
                combinedStint.StintLapContainer.FullRefreshOfCalculations();
                combinedStint.StintLapContainer.RecalculateEnabledLaps();
                combinedStint.RefreshGraphSeries(true);
                car.UpdateCarSeries(true);
            }
            catch { }

            // The repaint and the event happen even if the combine failed.
            this.Refresh();
            GraphUpdateRequired?.Invoke(this, new GraphUpdateRequiredEventArgs());
        }

        private void HandleContextMenuSplitCombinedStints(object? sender, EventArgs e)
        {
            var menu = (ContextMenuStrip)((ToolStripItem)sender!).Owner!;

            var stint = (StintAnalysisStint)menu.Tag;

            var car = (StintAnalysisCar)stint.OwningCar;

            // Every original listed in CombinedStints is shown and enabled again, and then the
            // combined stint is removed from both lists. Because the list is flat, a stint built
            // from several combines splits back into all of its originals at once.
            if (stint.IsCombined)
            {
                foreach (StintAnalysisStint originalStint in stint.CombinedStints)
                {
                    originalStint.IsEnabled = true;
                    originalStint.IsHidden = false;
                    originalStint.Visible = true;
                    originalStint.SetSeriesVisibility(true);
                }

                stint.StintClicked -= car.HandleStintClicked;

                car.DrawableElements.Remove(stint);
                ListOfInteractiveShapes.Remove(stint);

                this.Refresh();

                car.UpdateCarSeries(true);

                GraphUpdateRequired?.Invoke(this, new GraphUpdateRequiredEventArgs());
            }
        }

        protected override void ProcessMessage(
            BrivoVik.Core.Definitions.UIUpdate.Interfaces.IUIUpdateMessage anUpdateMessage,
            bool isBulk)
        {
            base.ProcessMessage(anUpdateMessage, isBulk);

            // The base class handles the message first. During bulk processing, lap handlers
            // neither refresh nor raise GraphUpdateRequired, because that event is raised once by
            // BulkRefreshMessageProcessingFinished.
            if (anUpdateMessage is LapUIUpdateMessage)
            {
                HandleLapUIUpdateMessage((LapUIUpdateMessage)anUpdateMessage, !isBulk);
            }
            else if (anUpdateMessage is LapEnabledUIUpdateMessage)
            {
                HandleLapEnabledUIUpdateMessage((LapEnabledUIUpdateMessage)anUpdateMessage, !isBulk);
            }
        }

        protected override void BulkRefreshMessageProcessingFinished()
        {
            base.BulkRefreshMessageProcessingFinished();
            GraphUpdateRequired?.Invoke(this, new GraphUpdateRequiredEventArgs());
        }

        private void HandleLapUIUpdateMessage(LapUIUpdateMessage aMessage, bool aRefreshAllowed)
        {
            // The car is looked up in OriginalList, so cars that are filtered out still receive
            // updates. A message for an unknown car is ignored.
            StrategyOverviewCar? car = ElementOwners.OriginalList.FirstOrDefault(x => x.CarID == aMessage.ItemID);
            if (car == null)
            {
                return;
            }

            ((StintAnalysisCar)car).HandleLapUIUpdateMessage(aMessage, aRefreshAllowed);

            if (aRefreshAllowed)
            {
                GraphUpdateRequired?.Invoke(this, new GraphUpdateRequiredEventArgs());
            }
        }

        /// <summary>
        /// Delegates to every car. It neither repaints the control nor raises GraphUpdateRequired.
        /// </summary>
        public void UpdateAllStintCalculations()
        {
            foreach (StrategyOverviewCar car in ElementOwners.OriginalList)
            {
                ((StintAnalysisCar)car).UpdateAllStintCalculations();
            }
        }

        private void HandleLapEnabledUIUpdateMessage(LapEnabledUIUpdateMessage aMessage, bool aRefreshAllowed)
        {
            StrategyOverviewCar? car = ElementOwners.OriginalList.FirstOrDefault(x => x.CarID == aMessage.ItemID);
            if (car == null)
            {
                return;
            }

            ((StintAnalysisCar)car).HandleLapEnabledUIUpdateMessage(aMessage, aRefreshAllowed);

            if (aRefreshAllowed)
            {
                GraphUpdateRequired?.Invoke(this, new GraphUpdateRequiredEventArgs());
            }
        }

        /// <summary>
        /// Adds four names to the base list. Options can then select these parameters for display,
        /// and ExportStints writes them as columns.
        /// </summary>
        protected override string[] GetPossibleParametersToShowOnStrategyOverview()
        {
            List<string> parameters = base.GetPossibleParametersToShowOnStrategyOverview().ToList();

            parameters.Add("Tyre Degradation");
            parameters.Add("Base Lap Time");
            parameters.Add("Enhanced Average");
            parameters.Add("Pit Stop Lap Number");

            return parameters.ToArray();
        }

        /// <summary>
        /// Stores the mode for cars created later, then applies the mode and the plot-all-points
        /// flag to each existing car and rebuilds its series.
        /// </summary>
        public void UpdateCarSeriesMode(eCarSeriesMode aCarSeriesMode, bool aCarSeriesPlotsAllPoints)
        {
            _carSeriesMode = aCarSeriesMode;
            foreach (StintAnalysisCar car in ElementOwners.OriginalList)
            {
                car.CarSeriesMode = aCarSeriesMode;
                car.CarSeriesPlotsAllPoints = aCarSeriesPlotsAllPoints;
                car.UpdateCarSeries(true);
            }
        }

        /// <summary>
        /// Stores the flag for new cars and new combined stints, and passes it to every existing
        /// car.
        /// </summary>
        public void UpdatePlotStintSeriesVsStintLapNumber(bool aShowStintGraphsVsStintLapNumber)
        {
            _showStintGraphsVsStintLapNumber = aShowStintGraphsVsStintLapNumber;
            foreach (StrategyOverviewCar car in ElementOwners.OriginalList)
            {
                ((StintAnalysisCar)car).UpdateShowStintGraphsVsStintLapNumber(aShowStintGraphsVsStintLapNumber);
            }
        }

        /// <summary>
        /// Stores the flag for new cars and new combined stints, and passes it to every existing
        /// car.
        /// </summary>
        public void UpdateCalculateAverageForRaisingAverage(bool aCalculateAverageForRaisingAverage)
        {
            _calculateAverageForRaisingAverage = aCalculateAverageForRaisingAverage;
            foreach (StrategyOverviewCar car in ElementOwners.OriginalList)
            {
                ((StintAnalysisCar)car).UpdateCalculateAverageForRaisingAverage(aCalculateAverageForRaisingAverage);
            }
        }

        /// <summary>
        /// Returns the zero-based position of the car's last stint in DrawableElements, hidden
        /// stints included, together with that stint's lap count. Example: with three stints and a
        /// last stint of 12 laps, the result is (2, 12). It returns null when the car is unknown or
        /// has no stints.
        /// </summary>
        public Tuple<int, int>? GetCarCurrentStint(string CarId)
        {
            var car = ElementOwners.OriginalList.FirstOrDefault(x => x.CarID == CarId);

            var lastStint = car?.DrawableElements?.LastOrDefault();

            if (lastStint == null)
            {
                return null;
            }

            var currentStint = car?.DrawableElements?.LastOrDefault();
            return new Tuple<int, int>(car!.DrawableElements.IndexOf(currentStint!), currentStint!.NumberOfLaps);
        }

        /// <summary>
        /// The header is "Car #;Stint #" followed by one column per entry in ParametersToShow. Each
        /// stint of each car in ElementOwners becomes one semicolon-separated row, hidden stints
        /// included. Values come from each stint's string drawer cache, and the stint number is
        /// StintIndex + 1. A cancelled dialog returns silently, and a write failure shows an error
        /// box.
        /// </summary>
        public void ExportStints()
        {
            string? path = FileHelperFunctionsWinForms.GetSaveFilePath("Comma Separated Value File (*.csv)|*.csv", ".csv", "", true);

            if (string.IsNullOrEmpty(path))
            {
                return;
            }

            var linesToWrite = new List<string>();

            string header = "Car #;Stint #";
            foreach (var parameter in RaceVisualiserOptions.ParametersToShow)
            {
                header += ";" + parameter;
            }

            linesToWrite.Add(header);

            foreach (StrategyOverviewCar carElementOwner in ElementOwners)
            {
                foreach (StrategyOverviewStint stint in carElementOwner.DrawableElements)
                {
                    string row = $"{carElementOwner.CarID ?? ""}";
                    row += $";{stint.StintIndex + 1}";
                    foreach (var parameter in RaceVisualiserOptions.ParametersToShow)
                    {
                        row += ";" + stint.GetStringDrawerCacheForParameter(parameter).StringValue;
                    }

                    linesToWrite.Add(row);
                }
            }

            try
            {
                File.WriteAllLines(path, linesToWrite);
            }
            catch (Exception)
            {
                MessageBox.Show("There was an error exporting the file",
                    "Export failed", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }
    }

    /// <summary>
    /// Carries no data; only the fact that the event was raised matters.
    /// </summary>
    public class GraphUpdateRequiredEventArgs : EventArgs
    {
    }
}
