/*
 * Shows a row of gap grids, one per value in a fixed list, placed side by side inside a scrolling
 * panel. Appearance events from a shared view model are passed on to every child grid. Row
 * highlight and delta-mode changes raised by any one child are sent to all children, so the grids
 * stay in step. Layout is redone on resize and, when a child asks for it, on a timer tick about
 * every two seconds; a flag stops layout passes from nesting. UI update messages go to every
 * child, with bulk messages unpacked first, and the highlight state can be saved to and loaded
 * from XML.
 */
using System;

using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;

using System.Windows.Forms;
using DevComponents.DotNetBar.Controls;
using BeldeVel.Core.NETStandard.Helpers;
using BeldeVel.Core.NETStandard.Logging;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;

using System.Xml;
using Clipboard = System.Windows.Forms.Clipboard;
using BrivoVik.WinFormsControls.ElementConfiguration;
using BrivoVik.WinFormsControls.Filtering;
using BrivoVik.WinFormsControls.Scoreboards;
using Math = System.Math;

namespace BrivoVik.WinFormsControls.TowAnalysis
{
    public class TowAnalysisScoreboardGapsControl : UserControl
    {
        #region Private/Protected Variables
        
        /// <summary>
        /// Used only in HandleCopyToClipboard, to log failures while drawing or copying the bitmap.
        /// </summary>
        private static readonly ExtendedLogger _logger = NLog.LogManager.LogFactory.GetCurrentClassLogger<ExtendedLogger>();
        
        private ScoreboardAppearanceViewModel _appearanceViewModel;

        // for drawing
        protected List<TowScoreboardGapItemControl> _listOfControls = new List<TowScoreboardGapItemControl>();

        /// <summary>
        /// Set by the highlight-all handlers and by LoadFromXML; a child added while it is true
        /// starts fully highlighted.
        /// </summary>
        private bool myAreAllRowsHighlighted = false;
        /// <summary>
        /// IDs of rows highlighted one at a time, kept without duplicates by
        /// HandleRowHighlightChanged and written out by SaveToXML.
        /// </summary>
        private List<string> _listOfHighlightedIDs = new List<string>();

        /// <summary>
        /// Set when a child raises ResizeRequired and read by the timer tick; each layout pass
        /// clears it at its start.
        /// </summary>
        private bool _refreshRequired = false;
        /// <summary>
        /// True only while HandleResizeRequired runs; during that time both that handler and the
        /// timer tick return early, so layout passes never nest.
        /// </summary>
        private bool _blockResizeEventHandling = false;
        private System.Windows.Forms.Timer _timer;
        #endregion

        #region Constructor and UI Events

        private System.ComponentModel.IContainer components;

        /// <summary>
        /// Each value becomes one child grid, in this order, so thirteen grids are built.
        /// </summary>
        private List<double> _gapsToDisplay = new() { 0, 0.5, 1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 12 };
        
        public TowAnalysisScoreboardGapsControl(ScoreboardAppearanceViewModel appearanceViewModel)
        {
            // This call is required by the Windows Form Designer.
            this.InitializeComponent();

            Dock = DockStyle.Fill;
            // Lets the panel scroll once the children together are wider or taller than the
            // visible area.
            AutoScroll = true;
            
            // Start listening for events to the appearance view model
            _appearanceViewModel = appearanceViewModel;
            // Each subscription here is removed in CloseControl with an equal delegate.
            _appearanceViewModel.ChangeBlackBackground +=
                new ScoreboardAppearanceViewModel.ChangeBlackBackgroundEventHandler(HandleChangeBlackBackground);
            _appearanceViewModel.ChangeLaptimeInSeconds +=
                new ScoreboardAppearanceViewModel.ChangeLaptimeInSecondsEventHandler(
                    HandleChangeLaptimeInSeconds);
            _appearanceViewModel.HighlightAllRows +=
                new ScoreboardAppearanceViewModel.HighlightAllRowsEventHandler(HandleHighlightAllRows);
            _appearanceViewModel.UnhighlightAllRows +=
                new ScoreboardAppearanceViewModel.UnhighlightAllRowsEventHandler(HandleUnhighlightAllRows);
            _appearanceViewModel.ChangeDGVFont +=
                new ScoreboardAppearanceViewModel.ChangeDGVFontEventHandler(HandleChangeFont);
            _appearanceViewModel.CopyToClipboard +=
                new ScoreboardAppearanceViewModel.CopyToClipboardEventHandler(HandleCopyToClipboard);
            _appearanceViewModel.ScoreboardAppearanceOptionsChanged +=
                new EventHandler(HandleScoreboardAppearanceOptionsChanged);
            Resize += new EventHandler(HandleResizeRequired);

            _timer = new System.Windows.Forms.Timer();
            // Next(0, 200) excludes its upper bound, so the interval is 2000 to 2199 ms.
            _timer.Interval = 2000 + RandomNumberGenerator.GLOBAL_RANDOM_OBJECT.Next(0, 200);
            _timer.Tick += new EventHandler(HandleTimerTick);
            _timer.Start();
            
            foreach (double gap in _gapsToDisplay)
            {
                // Children are built here, so each one takes the panel's height as it is at
                // construction time.
                AddControl(gap);
            }
        }

        private void AddControl(double gap)
        {
            // The position number is one-based: the first child gets 1, the second 2, and so on.
            TowScoreboardGapItemControl newControl = new TowScoreboardGapItemControl(_listOfControls.Count + 1,
                gap, ListSortDirection.Ascending);
            newControl.ResizeRequired += new TowScoreboardGapItemControl.ResizeRequiredEventHandler(
                SetRefreshRequiredFlag);
            newControl.RowHighlightChanged +=
                new ScoreboardDGV<TowScoreboardGapItemDataContainer>.RowHighlightChangedEventHandler(
                    HandleRowHighlightChanged);
            newControl.DeltaModeChanged +=
                new ScoreboardDGV<TowScoreboardGapItemDataContainer>.DeltaModeChangedEventHandler(
                    HandleDeltaModeChanged);
            Controls.Add(newControl);

            // Called before the new child is added to the list, so it sums the widths of all
            // visible existing children; for the first child the index is -1, the loop never runs
            // and x is 0.
            int runningLength = GetRunningLengthOfGridViews(_listOfControls.Count - 1);
            newControl.Location = new Point(runningLength, 0);
            newControl.Height = Height;

            // update the options
            newControl.IsInSeconds = _appearanceViewModel.LaptimeInSeconds;
            newControl.BlackBackground = _appearanceViewModel.BlackBackground;
            newControl.IsInSpeed = _appearanceViewModel.LaptimeInSpeed;


            // Keeps a child created after a highlight-all in the same state as the others.
            if (myAreAllRowsHighlighted)
            {
                newControl.HighlightAllRows();
            }

            // Added last so that the running length above did not include the child itself.
            _listOfControls.Add(newControl);
        }

        /// <summary>
        /// Raised by one child, then applied to every child, including the one that raised it, so
        /// all grids show the same highlight.
        /// </summary>
        private void HandleRowHighlightChanged(string anItemID, bool anIsHighlighted)
        {
            if (anIsHighlighted == true && _listOfHighlightedIDs.Contains(anItemID) == false)
            {
                _listOfHighlightedIDs.Add(anItemID);
            }
            else if (!anIsHighlighted)
            {
                // Removing an ID that is not in the list changes nothing.
                _listOfHighlightedIDs.Remove(anItemID);
            }

            foreach (TowScoreboardGapItemControl control in _listOfControls)
            {
                control.SetRowHighlighted(anItemID, anIsHighlighted);
            }
        }

        /// <summary>
        /// Mode None clears delta display on every child; any other mode makes every child show all
        /// columns as deltas against anItemID.
        /// </summary>
        private void HandleDeltaModeChanged(string anItemID, TimeDataType.eDeltaValueDisplayMode aDeltaMode)
        {
            foreach (TowScoreboardGapItemControl control in _listOfControls)
            {
                if (aDeltaMode == TimeDataType.eDeltaValueDisplayMode.None)
                {
                    control.ClearAllColumnsDelta();
                }
                else
                {
                    control.SetAllColumnsToDelta(anItemID, aDeltaMode);
                }
            }
        }

        // Handle UI changes
        #region AppearanceViewModel event handlers
        public void HandleChangeBlackBackground(bool aBlackBackground)
        {
            foreach (TowScoreboardGapItemControl control in _listOfControls)
            {
                control.BlackBackground = aBlackBackground;
            }

            // The panel's own colour shows wherever the children do not cover it.
            BackColor = aBlackBackground ? Color.Black : Color.White;
        }

        public void HandleChangeLaptimeInSeconds(bool aLaptimeInSeconds)
        {
            foreach (TowScoreboardGapItemControl control in _listOfControls)
            {
                control.IsInSeconds = aLaptimeInSeconds;
            }
        }

        private void HandleHighlightAllRows()
        {
            myAreAllRowsHighlighted = true;
            foreach (TowScoreboardGapItemControl control in _listOfControls)
            {
                control.HighlightAllRows();
            }
        }

        private void HandleUnhighlightAllRows()
        {
            myAreAllRowsHighlighted = false;
            foreach (TowScoreboardGapItemControl control in _listOfControls)
            {
                control.UnHighlightAllRows();
            }
        }

        private void HandleCopyToClipboard()
        {
            // Copy the control to the clipboard.
            System.Drawing.Bitmap ABmp = new Bitmap(Width, Height);
            try
            {
                // The bitmap is Width by Height, and the client rectangle is drawn into it; if
                // drawing fails, the method logs and returns before touching the clipboard.
                DrawToBitmap(ABmp, ClientRectangle);
            }
            catch (Exception ex)
            {
                _logger.Debug(ex, "{7F376C24-6052-4EFA-B8FF-5DDA1847B0D0}",
                    "Error drawing best sector scoreboard to a bitmap");
                return;
            }

            try
            {
                Clipboard.SetImage(ABmp);
            }
            catch (Exception ex)
            {
                _logger.Debug(ex, "{0D933A3B-211F-4E51-B5B4-B6FF24EFBF39}",
                    "Error copying best sector scoreboard bitmap to the Clipboard");
                return;
            }

            // Reached only when both drawing and the clipboard copy succeed.
            DesktopAlert.Show("The best sector scoreboard has been copied to your clipboard", eDesktopAlertColor.Gray);

        }

        private void HandleChangeFont(System.Drawing.Font aFont)
        {
            foreach (TowScoreboardGapItemControl control in _listOfControls)
            {
                // The font goes to the cell, column-header and row-header styles, then rows and
                // header height are fitted to it.
                control.DefaultCellStyle.Font = aFont;
                control.ColumnHeadersDefaultCellStyle.Font = aFont;
                control.RowHeadersDefaultCellStyle.Font = aFont;

                control.AutoResizeRows();
                control.AutoResizeColumnHeadersHeight();
            }

            // do this so that the controls resize
            HandleResizeRequired(null, null);
        }

        /// <summary>
        /// Only the speed setting is read back from the view model here.
        /// </summary>
        private void HandleScoreboardAppearanceOptionsChanged(object sender, EventArgs e)
        {
            foreach (TowScoreboardGapItemControl control in _listOfControls)
            {
                control.IsInSpeed = _appearanceViewModel.LaptimeInSpeed;
            }
        }

        #endregion

        private void SetRefreshRequiredFlag()
        {
            _refreshRequired = true;
        }

        private void HandleTimerTick(object sender, EventArgs e)
        {
            // While a layout pass runs, the flag stays set, so a later tick retries.
            if (_blockResizeEventHandling)
            {
                return;
            }

            if (_refreshRequired)
            {
                // resize again, could happen when the scrollbar appears
                HandleResizeRequired(null, null);
                _refreshRequired = false;
            }
        }

        /// <summary>
        /// The flag is cleared first, so a resize request raised by a child during this pass sets
        /// it again and the timer runs another pass.
        /// </summary>
        protected void HandleResizeRequired(object sender, EventArgs e)
        {
            _refreshRequired = false;

            if (_blockResizeEventHandling)
            {
                return;
            }

            _blockResizeEventHandling = true;
            // SuspendLayout and ResumeLayout wrap the moves, so layout is done once at the end
            // rather than after each child changes.
            SuspendLayout();
            
            for (int i = 0; i <= _listOfControls.Count - 1; i++)
            {
                // A hidden child keeps its old position, and the running length skips it, so
                // visible children close up the gap.
                _listOfControls[i].Visible = _listOfControls[i].IsVisible;
                if (_listOfControls[i].IsVisible)
                {
                    int runningLength = GetRunningLengthOfGridViews(i - 1);
                    // AutoScrollPosition is zero or negative when scrolled, so adding it turns a
                    // logical position into a client position. For example, with visible widths
                    // 150 and 200 and a 100 px scroll, the third child goes at 350 - 100 = 250.
                    _listOfControls[i].Location = new Point(AutoScrollPosition.X + runningLength, AutoScrollPosition.Y);
                    // While the horizontal scrollbar shows and the panel is taller than 50 px,
                    // children are 20 px shorter, so a 400 px panel gives 380 px children; at 50
                    // px or less they take the full height.
                    if (HorizontalScroll.Visible && Height > 50)
                    {
                        _listOfControls[i].Height = Height - 20;
                    }
                    else
                    {
                        _listOfControls[i].Height = Height;
                    }

                    // Each width is set before the next child is placed, because the next running
                    // length reads this Width.
                    _listOfControls[i].SetWidth();
                }
            }

            ResumeLayout(true);
            _blockResizeEventHandling = false;
        }

        /// <summary>
        /// Sums the widths of visible children from index 0 to aFinalIndex, capped at the last
        /// index; any negative index returns 0.
        /// </summary>
        private int GetRunningLengthOfGridViews(int aFinalIndex)
        {
            int smallestIndex = Math.Min(aFinalIndex, _listOfControls.Count - 1);
            int runningLength = 0;
            for (int i = 0; i <= smallestIndex; i++)
            {
                if (_listOfControls[i].IsVisible)
                {
                    runningLength += _listOfControls[i].Width;
                }
            }

            return runningLength;
        }

        public void ReceiveUIUpdateMessage(IUIUpdateMessage message)
        {
            // Each message inside a bulk message is passed on with anAllowRefresh false; a single
            // message is passed with true.
            if (message is BulkRefreshDataUIUpdateMessage)
            {
                foreach (IUIUpdateMessage anUpdate in ((BulkRefreshDataUIUpdateMessage)message)
                         .ListOfUIUpdateMessages)
                {
                    ReceiveUIUpdateMessage(anUpdate, false);
                }
            }
            else
            {
                ReceiveUIUpdateMessage(message, true);
            }
        }

        public void ReceiveUIUpdateMessage(IUIUpdateMessage message, bool anAllowRefresh)
        {
            // Every message goes to every child in list order; each child decides what to do with
            // it.
            foreach (TowScoreboardGapItemControl control in _listOfControls)
            {
                control.ReceiveUIUpdateMessage(message);
            }
        }

        public void CloseControl()
        {
            // A new delegate with the same target and method compares equal to the one added, so
            // -= removes the original subscription.
            _appearanceViewModel.ChangeBlackBackground -=
                new ScoreboardAppearanceViewModel.ChangeBlackBackgroundEventHandler(HandleChangeBlackBackground);
            _appearanceViewModel.ChangeLaptimeInSeconds -=
                new ScoreboardAppearanceViewModel.ChangeLaptimeInSecondsEventHandler(
                    HandleChangeLaptimeInSeconds);
            _appearanceViewModel.HighlightAllRows -=
                new ScoreboardAppearanceViewModel.HighlightAllRowsEventHandler(HandleHighlightAllRows);
            _appearanceViewModel.UnhighlightAllRows -=
                new ScoreboardAppearanceViewModel.UnhighlightAllRowsEventHandler(HandleUnhighlightAllRows);
            _appearanceViewModel.ChangeDGVFont -=
                new ScoreboardAppearanceViewModel.ChangeDGVFontEventHandler(HandleChangeFont);
            _appearanceViewModel.CopyToClipboard -=
                new ScoreboardAppearanceViewModel.CopyToClipboardEventHandler(HandleCopyToClipboard);
            _appearanceViewModel.ScoreboardAppearanceOptionsChanged -=
                new EventHandler(HandleScoreboardAppearanceOptionsChanged);

            // The timer is stopped, unhooked and disposed, so no more ticks reach HandleTimerTick.
            _timer.Stop();
            _timer.Tick -= new EventHandler(HandleTimerTick);
            _timer.Dispose();
        }

        #endregion

        #region Save and load

        public virtual void SaveToXML(XmlElement parentXMLElement)
        {
            // Writes the flag through the helper, then a ListOfHighlightedCars element with one
            // HighlightedCar child per ID, in list order.
            XMLHelperFunctions.WriteToXML("AreAllRowsHighlighted", myAreAllRowsHighlighted.ToString(),
                parentXMLElement);

            XmlElement highlightedCarsElement = parentXMLElement.OwnerDocument.CreateElement("ListOfHighlightedCars");
            foreach (string carID in _listOfHighlightedIDs)
            {
                XmlElement carElement = parentXMLElement.OwnerDocument.CreateElement("HighlightedCar");
                carElement.InnerText = carID;
                highlightedCarsElement.AppendChild(carElement);
            }

            parentXMLElement.AppendChild(highlightedCarsElement);
        }

        public virtual void LoadFromXML(XmlElement parentXMLElement)
        {
            // Set the settings back to default to avoid any lingering values
            _appearanceViewModel.PushOptions();

            // Element names other than the two handled below are ignored.
            foreach (XmlElement xmlElement in parentXMLElement.ChildNodes)
            {
                switch (xmlElement.Name)
                {
                    case "AreAllRowsHighlighted":
                        // bool.Parse accepts True or False in any case and throws FormatException
                        // for any other text.
                        myAreAllRowsHighlighted = (bool.Parse(xmlElement.InnerText));
                        break;
                    case "ListOfHighlightedCars":
                        foreach (XmlElement carElement in xmlElement.ChildNodes)
                        {
                            if (carElement.Name == "HighlightedCar" && carElement.InnerText != null &&
                                carElement.InnerText.Length > 0)
                            {
                                // IDs are added to any IDs already in the list; empty elements are
                                // skipped.
                                _listOfHighlightedIDs.Add(carElement.InnerText);
                            }
                        }

                        break;
                }
            }

            // Handle UI changes
            if (myAreAllRowsHighlighted)
            {
                // Applies the restored highlight-all to the children; a false value leaves the
                // children as they were.
                HandleHighlightAllRows();
            }
        }

        #endregion

        protected override void Dispose(bool disposing)
        {
            // Disposes only the designer container; the timer is released in CloseControl.
            if (disposing && (components != null))
            {
                components.Dispose();
            }

            base.Dispose(disposing);
        }
        
        /// <summary>
        /// Creates the designer container and sets font-based auto scaling.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
        }
    }
}
