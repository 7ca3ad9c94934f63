using BrivoVik.WinFormsControls.ElementConfiguration;
using System.ComponentModel;
using System.Diagnostics.CodeAnalysis;
using System.Drawing;

namespace BrivoVik.WinFormsControls.Scoreboards.ScoreboardDataContainers
{
    /// <summary>
    /// A DataContainer to hold information on an Attack Mode up for an example in an IndyCar session
    /// </summary>
    public class AttackModeScoreboardDataContainer : BaseUICar, IIdentifiableDataContainer, IHighlightRow, Filtering.IFilterableItem, INotifyColumnChanged
    {
        /// <summary>
        /// Constructor to create the AttackModeScoreboardDataContainer()
        /// </summary>
        /// <param name="aCarID"></param>
        /// <param name="aCarColour"></param>
        /// <param name="aCategoryID"></param>
        /// <param name="aTyreManufacturerID"></param>
        public AttackModeScoreboardDataContainer(string aCarID, System.Drawing.Color aCarColour, string aCategoryID, string aTyreManufacturerID)
            : base(aCarID, aCarID, aCarColour, aCategoryID, aTyreManufacturerID)
        { }

        /// <summary>
        /// The car number of the driver, which is their ID
        /// </summary>
        public string CarNumber
        {
            get
            {
                return myCarID;
            }
            // CarNumber has no field of its own; setting it replaces the stored car ID.
            set
            {
                myCarID = value;
            }
        }

        /// <summary>
        /// This is the position of the driver in order from Attack Mode exectued
        /// </summary>
        public TimeDataType Position { get; set; } = new TimeDataType("Position", true, false, false, false, "", RefDisplayMode.Value, false, false, false, 1, true);




        /// <summary>
        /// Starts at 0 and is raised only through the setter.
        /// </summary>
        private int _numberOfAttackModesUsed = 0;

        /// <summary>
        /// How many attack modes have been used in total by this driver.
        /// </summary>
        [DisplayName("# Used")]
        public int NumberOfAttackModesUsed
        {
            get
            {
                return this._numberOfAttackModesUsed;
            }
            set
            {
                // No column event is raised when the value is unchanged.
                if (this._numberOfAttackModesUsed == value) { return; }
                this._numberOfAttackModesUsed = value;
                this.RaiseNotifyColumnChangedEvent("NumberOfAttackModesUsed");
            }
        }

        /// <summary>
        /// Every driver starts with 2 remaining.
        /// </summary>
        private int _numberOfAttackModesRemaining = 2;

        /// <summary>
        /// How many attack modes remain for this driver
        /// </summary>
        [DisplayName("# Rem")]
        public int NumberOfAttackModesRemaining
        {
            get
            {
                return this._numberOfAttackModesRemaining;
            }
            set
            {
                if (this._numberOfAttackModesRemaining == value) { return; }
                // Negative values are stored as 0; for example, setting -1 from 2 stores 0 and
                // raises the column event.
                this._numberOfAttackModesRemaining = value < 0 ? 0 : value;
                this.RaiseNotifyColumnChangedEvent("NumberOfAttackModesRemaining");
            }
        }

        /// <summary>
        /// How much time remains in the current attack mode, can be negative in case of conflict
        /// </summary>
        [DisplayName("Time Rem")]
        public TimeDataType TimeRemainingInCurrentAttackMode { get; set; } = new TimeDataType("TimeRemainingInCurrentAttackMode", new TimeDataTypeInitializationContainer() { IsTruncated = false, AlwaysShowHours = false, IsDeltaAble = false });

        /// <summary>
        /// What was the session time of the start of the currently active attack mode, or null if no attack mode is currently active, or has elapsed
        /// </summary>
        [Browsable(false)]
        public double? StartTimeOfCurrentAttackMode { get; set; }

        [Browsable(false)]
        public string ItemID
        {
            get
            {
                return this.CarID;
            }
        }

        [Browsable(false)]
        public string SecondarySortID
        {
            // The secondary sort key is the text form of the Position column.
            get
            {
                return Position.ToString();
            }
        }

        [Browsable(false)]
        public bool IsRowHightLighted { get; set; }

        [Browsable(false)]
        public Color RowColour
        {
            // RowColour is the car colour, so setting the row colour also changes CarColor.
            get
            {
                return this.CarColor;
            }
            set
            {
                this.CarColor = value;
            }
        }

        [Browsable(false)]
        public bool IsPlatinumDriver
        {
            // This board has no driver grading, so all four rating flags are always false.
            get
            {
                return false;
            }
        }

        [Browsable(false)]
        public bool IsGoldDriver
        {
            get
            {
                return false;
            }
        }

        [Browsable(false)]
        public bool IsSilverDriver
        {
            get
            {
                return false;
            }
        }

        [Browsable(false)]
        public bool IsBronzeDriver { get { return false; } }

        /// <summary>
        /// <see cref="INotifyColumnChanged.NotifyColumnChangedEvent"/>
        /// </summary>
        public event NotifyColumnChangedEventEventHandler NotifyColumnChangedEvent;

        /// <summary>
        /// <see cref="INotifyColumnChanged.RaiseNotifyColumnChangedEvent"/>
        /// </summary>
        /// <param name="aName"></param>
        public void RaiseNotifyColumnChangedEvent(string aName)
        {
            // Does nothing when there are no subscribers.
            NotifyColumnChangedEvent?.Invoke(aName);
        }
    }
}
