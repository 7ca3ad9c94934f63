using System;

namespace BrivoVik.WinFormsControls.Scoreboards
{
    public class ScrollStatus
    {
        private static readonly BeldeVel.Core.NETStandard.Logging.ExtendedLogger logger = NLog.LogManager.LogFactory.GetCurrentClassLogger<BeldeVel.Core.NETStandard.Logging.ExtendedLogger>();

        // Members for keeping track of scrolling position
        #region NewAdvancedScoreboard-Scrolling

        public int HorizontalLocation { get; set; }
        public int VerticalLocation { get; set; }
        public bool IsAtBottom { get; set; }

        #endregion NewAdvancedScoreboard-Scrolling

        /// <summary>
        /// Snapshot of the grid's scroll state, taken before a refresh and applied later with
        /// ResetScrollLocations.
        /// </summary>
        public ScrollStatus(System.Windows.Forms.DataGridView aDGV)
        {
            HorizontalLocation = aDGV.FirstDisplayedScrollingColumnIndex;
            VerticalLocation = aDGV.FirstDisplayedScrollingRowIndex;
            // At bottom when the first shown row is at or past RowCount minus the rows on screen,
            // partly shown ones included. With 50 rows, 20 shown and first shown row 30, the check
            // is 30 <= 30. An empty grid reports a first row of -1, so the check is false.
            IsAtBottom = (aDGV.RowCount - aDGV.DisplayedRowCount(true)) <= aDGV.FirstDisplayedScrollingRowIndex ? true : false;
        }

        /// <summary>
        /// Resets the previously kept scroll positions
        /// </summary>
        public void ResetScrollLocations(System.Windows.Forms.DataGridView aDGV)
        {
            try
            {
                // A snapshot that was at the bottom or is out of range scrolls to the last row
                // instead, so the view keeps following new rows. This includes -1 from an empty
                // grid.
                if (VerticalLocation >= 0 & VerticalLocation < aDGV.RowCount & !IsAtBottom)
                {
                    // Must reset vertical before horizontal because if you dont and you vertical is totally off the screen then a null reference
                    // exception is thrown if you try to set the horizontal location.
                    aDGV.FirstDisplayedScrollingRowIndex = VerticalLocation;
                }
                else if (aDGV.RowCount > 0)
                {
                    // Failures here are dropped without reaching the logger below.
                    try
                    {
                        aDGV.FirstDisplayedScrollingRowIndex = aDGV.RowCount - 1;
                    }
                    catch (Exception)
                    {
                    }
                }

                if (HorizontalLocation >= 0 & HorizontalLocation < aDGV.ColumnCount)
                {
                    aDGV.FirstDisplayedScrollingColumnIndex = HorizontalLocation;
                }
            }
            catch (Exception ex)
            {
                logger.Error(ex, "{3164678C-A7C9-42AD-B3E8-6F2C589DEAA9}", "Error resetting scroll locations in car scoreboard");
            }
        }
    }
}
