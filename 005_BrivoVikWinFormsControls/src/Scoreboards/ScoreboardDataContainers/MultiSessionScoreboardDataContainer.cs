using System.ComponentModel;
using BeldeVel.Core.NETStandard.Helpers;
using BrivoVik.WinFormsControls.ElementConfiguration;
using BrivoVik.WinFormsControls.Filtering;
using BrivoVik.WinFormsControls.Scoreboards;

namespace BrivoVik.WinFormsControls.Scoreboards.ScoreboardDataContainers
{
    /// <summary>
    /// A scoreboard container for multi session
    /// </summary>
    public class MultiSessionScoreboardDataContainer : BaseUICar, IIdentifiableDataContainer, IHighlightRow,
        IFilterableItem, INotifyColumnChanged 
    {
        /// <summary>
        /// The car number
        /// </summary>
        public string CarNumber
        {
            get { return myCarID; }
            set { myCarID = value; }
        }
        
        /// <summary>
        /// The car category
        /// </summary>
        public string Category
        {
            get { return myCategoryID; }
            set { myCategoryID = value; }
        }

        [DisplayName("Best Session")]
        public string BestSession { get; set;}

        /// <summary>
        /// The row ID is the car number alone, so there is one row per car, and renaming the car
        /// changes the ID.
        /// </summary>
        [Browsable(false)]
        public string ItemID
        {
            get { return CarNumber;}
        }
        
        /// <summary>
        /// Ties are broken by category.
        /// </summary>
        [Browsable(false)]
        public string SecondarySortID
        {
            get { return CategoryID; }
        }

        [DisplayName("Best Lap Time")]
        public TimeDataType BestLapTime { get; set; } = new TimeDataType("BestLapTime");

        [DisplayName("Best Lap Time This Session")]
        public TimeDataType BestLapTimeThisSession { get; set; } = new TimeDataType("BestLapTimeThisSession");
        
        /// <summary>
        /// Best lap time per session, keyed by id. It starts with one entry at double.MaxValue, so
        /// it is not empty and any real time compares lower.
        /// </summary>
        [Browsable(false)]		
        public Dictionary<Guid, double> BestLapTimeDictionary { get; set; } = new Dictionary<Guid, double>();

        [Browsable(false)]
        public bool IsBestFromCurrentSession { get; set; } = false;

        [DisplayName("Best Time - Session \\s")]
        public List<TimeDataType> BestLapTimes { get; set; } = new List<TimeDataType>();

        /// <summary>
        /// Creates a new instance.
        /// </summary>
        /// <param name="aCarID">The car ID.</param>
        /// <param name="aColor">The car color.</param>
        /// <param name="aCategory">The car category.</param>
        public MultiSessionScoreboardDataContainer(string aCarID, Color aColor, string aCategory)
            : base(aCarID, aCarID, aColor, aCategory, "")
        {
            // Adding the same key a second time throws ArgumentException, so this entry must not
            // be added again elsewhere.
            BestLapTimeDictionary.Add(Guid.Empty, double.MaxValue);
        }
        
        /// <summary>
        /// Gets the car id.
        /// </summary>
        [Browsable(false)]
        public string CarID
        {
            get { return myCarID; }
        }

        /// <summary>
        /// Gets the category id.
        /// </summary>
        [Browsable(false)]
        public string CategoryID
        {
            get { return myCategoryID; }
        }

        /// <summary>
        /// No row is ever marked as class leader in this view.
        /// </summary>
        [Browsable(false)]
        public bool IsClassLeader
        {
            get { return false; }
        }
        
        [Browsable(false)]
        public bool IsPlatinumDriver => false;

        [Browsable(false)]
        public bool IsGoldDriver => false;

        [Browsable(false)]
        public bool IsSilverDriver => false;

        [Browsable(false)]
        public bool IsBronzeDriver => false;

        [Browsable(false)]
        public bool IsRowHightLighted { get; set; } = false;

        /// <summary>
        /// The setter discards the value; the colour comes only from the base colour.
        /// </summary>
        [Browsable(false)]
        public Color RowColour
        {
            get { return myCarColour; }
            set { }
        }

        /// <summary>
        /// Event used to notify the GUI that a change has ocurred in a specific column.
        /// </summary>
        public event NotifyColumnChangedEventEventHandler? NotifyColumnChangedEvent;

        /// <summary>
        /// Raises the 'notify column changed' event
        /// </summary>
        /// <param name="aName">The name of  the column that has changed.</param>
        public void RaiseNotifyColumnChangedEvent(string aName)
        {
            NotifyColumnChangedEvent?.Invoke(aName);
        }
    }
}
