/*
 * Holds one car's row on a championship points scoreboard: its position, car number, category,
 * make and three points columns for before, this race and total. The car ID is passed as both of
 * the first two base arguments, and CarNumber and Category read and write the inherited myCarID
 * and myCategoryID. The constructor builds the three points columns with the integer display flag
 * it receives. ChangeDisplayPointsAsInteger later pushes a new flag into all three columns. No
 * setter here raises the column event, so it fires only when a caller invokes
 * RaiseNotifyColumnChangedEvent.
 */
using System.ComponentModel;
using BrivoVik.WinFormsControls.ElementConfiguration;
using BrivoVik.WinFormsControls.Filtering;

namespace BrivoVik.WinFormsControls.Scoreboards.ScoreboardDataContainers
{
    public class ChampionshipPointsScoreboardDataContainer : BaseUICar, IIdentifiableDataContainer, IHighlightRow,
        IFilterableItem, INotifyColumnChanged
    {
        /// <summary>
        /// Integer display flag last applied to the three points columns; it is set in the
        /// constructor and again by ChangeDisplayPointsAsInteger.
        /// </summary>
        private bool _showPointsAsInteger;

        public TimeDataType Position { get; set; } = new TimeDataType("Position", true, false, false, false, "",
            RefDisplayMode.Value, false, false, false, 1, true);

        public ChampionshipPointsScoreboardDataContainer(string aCarID, Color aCarColor, string aCategoryID,
            string aCarMake, bool pointsAsInteger)
            : base(aCarID, aCarID, aCarColor, aCategoryID, "")
        {
            CarMake = aCarMake;
            _showPointsAsInteger = pointsAsInteger;
            // The three points columns are built with identical settings apart from their names,
            // each taking the integer flag and the "F2" format string.
            PointsBefore = new TimeDataType("PointsBefore", _showPointsAsInteger, false, true, true, "F2");
            PointsThisRace = new TimeDataType("PointsThisRace", _showPointsAsInteger, false, true, true, "F2");
            PointsAfter = new TimeDataType("PointsAfter", _showPointsAsInteger, false, true, true, "F2");
        }

        public int PositionInClass { get; set; }

        public string CarNumber
        {
            get { return myCarID; }
            set { myCarID = value; }
        }

        public string Category
        {
            get { return myCategoryID; }
            set { myCategoryID = value; }
        }

        public string CarMake { get; set; }

        [DisplayName("Before")]
        public TimeDataType PointsBefore { get; set; }

        [DisplayName("This Race")]
        public TimeDataType PointsThisRace { get; set; }

        [DisplayName("Total Points")]
        public TimeDataType PointsAfter { get; set;}

        [Browsable(false)]
        public string ItemID
        {
            get { return CarID; }
        }

        [Browsable(false)]
        public string SecondarySortID
        {
            // Rows that tie on the primary sort are ordered by the string form of Position, not by
            // the car ID.
            get { return Position.ToString();}
        }

        [Browsable(false)]
        public bool IsRowHightLighted { get; set; } = false;

        [Browsable(false)]
        public Color RowColour
        {
            get { return CarColor; }
            set { CarColor = value; }
        }

        [Browsable(false)]
        public bool IsPlatinumDriver => false;

        [Browsable(false)]
        public bool IsGoldDriver => false;

        [Browsable(false)]
        public bool IsSilverDriver => false;

        [Browsable(false)]
        public bool IsBronzeDriver => false;

        public event NotifyColumnChangedEventEventHandler? NotifyColumnChangedEvent;

        public void RaiseNotifyColumnChangedEvent(string aName)
        {
            NotifyColumnChangedEvent?.Invoke(aName);
        }

        /// <summary>
        /// The stored flag is updated first and then applied to each existing points column in
        /// place, so the column objects are kept rather than replaced.
        /// </summary>
        public void ChangeDisplayPointsAsInteger(bool value)
        {
            _showPointsAsInteger = value;
            PointsBefore.SetAsInteger(_showPointsAsInteger);
            PointsThisRace.SetAsInteger(_showPointsAsInteger);
            PointsAfter.SetAsInteger(_showPointsAsInteger);
        }
    }
}
