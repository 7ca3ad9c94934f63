/*
 * Holds one car's row on an IndyCar qualifying scoreboard: positions, a warmup lap, four lap
 * times, a total, projected times, gaps to the leader and two per-lap messages. Each time column
 * is a TimeDataType object created once by its property initializer and then updated by callers.
 * The driver, team and message strings raise NotifyColumnChangedEvent when set. Row identity comes
 * from the car ID, extended by AttemptNumber when it is present, so several attempts by one car
 * can appear as separate rows.
 */
using System.ComponentModel;
using BeldeVel.Core.NETStandard.Helpers;
using BrivoVik.WinFormsControls.ElementConfiguration;
using BrivoVik.WinFormsControls.Filtering;

namespace BrivoVik.WinFormsControls.Scoreboards.ScoreboardDataContainers
{
    public class IndyCarQualifyingScoreboardDataContainer : BaseUICar, IIdentifiableDataContainer, IHighlightRow,
        IFilterableItem, INotifyColumnChanged, IItemWithDriverReportName
    {
        private string _driverName;
        private string _teamName;

        private string _messageLap1;

        private string _messageLap2;

        /// <summary>
        /// BestLapTime, AttemptNumber and NumberOfLapsCompleted are hidden from the grid and are
        /// plain data with no change notification.
        /// </summary>
        [Browsable(false)]
        public double BestLapTime { get; set; }

        /// <summary>
        /// Null means the row carries no attempt number; when a value is set, it becomes part of
        /// ItemID.
        /// </summary>
        [Browsable(false)]
        public int? AttemptNumber { get; set; }

        [Browsable(false)]
        public int NumberOfLapsCompleted { get; set;}

        /// <summary>
        /// Position and Position2 take the same positional TimeDataType arguments; Position2 is the
        /// column headed "Position Lap 2".
        /// </summary>
        public TimeDataType Position { get; set; } = new TimeDataType("Position", true, false, false, false, "",
            RefDisplayMode.Value, false, false, false, 1, true);

        [DisplayName("Position Lap 2")]
        public TimeDataType Position2 { get; set; } = new TimeDataType("Position2", true, false, false, false, "",
            RefDisplayMode.Value, false, false, false, 1, true);

        /// <summary>
        /// The projected columns use an explicit list of settings with a "0.000" format. The lap
        /// and total columns below set only IsDeltaAble and IsAllowedSpeed and keep the container's
        /// other defaults.
        /// </summary>
        public TimeDataType ProjectedLapTime { get; set; } = new TimeDataType("ProjectedLapTime",
            new TimeDataTypeInitializationContainer()
            {
                IsInteger = false, IsAllowedMinutes = true, IsTruncated = true, IsDeltaAble = true,
                DoubleFormatString = "0.000", RefDisplayMode = RefDisplayMode.Value, IsCustomZeroValue = false,
                IsBestable = false, IsAllowedSpeed = true
            });

        public TimeDataType QualifyingWarmup { get; set; } = new TimeDataType("QualifyingWarmup",
            new TimeDataTypeInitializationContainer() { IsDeltaAble = true, IsAllowedSpeed = true });

        public TimeDataType Lap1QualifyingTime { get; set; } = new TimeDataType("Lap1QualifyingTime",
            new TimeDataTypeInitializationContainer() { IsDeltaAble = true, IsAllowedSpeed = true });

        public TimeDataType Lap2QualifyingTime { get; set; } = new TimeDataType("Lap2QualifyingTime",
            new TimeDataTypeInitializationContainer() { IsDeltaAble = true, IsAllowedSpeed = true });

        public TimeDataType Lap3QualifyingTime { get; set; } = new TimeDataType("Lap3QualifyingTime",
            new TimeDataTypeInitializationContainer() { IsDeltaAble = true, IsAllowedSpeed = true });

        public TimeDataType Lap4QualifyingTime { get; set; } = new TimeDataType("Lap4QualifyingTime",
            new TimeDataTypeInitializationContainer() { IsDeltaAble = true, IsAllowedSpeed = true });

        public TimeDataType TotalQualifyingTime { get; set; } = new TimeDataType("TotalQualifyingTime",
            new TimeDataTypeInitializationContainer() { IsDeltaAble = true, IsAllowedSpeed = true });

        [DisplayName("Diff to leader")]
        public TimeDataType Lap1DiffToLeader { get; set; } = new TimeDataType("Lap1DiffToLeader",
            new TimeDataTypeInitializationContainer() { IsDeltaAble = true, IsAllowedSpeed = true });

        [DisplayName("Diff to leader  lap 2")]
        public TimeDataType Lap2DiffToLeader { get; set; } = new TimeDataType("Lap2DiffToLeader",
            new TimeDataTypeInitializationContainer() { IsDeltaAble = true, IsAllowedSpeed = true });

        public TimeDataType ProjectedTotalQualifyingTime { get; set; } = new TimeDataType("ProjectedTotalQualifyingTime",
            new TimeDataTypeInitializationContainer()
            {
                IsInteger = false, IsAllowedMinutes = true, IsTruncated = true, IsDeltaAble = true,
                DoubleFormatString = "0.000", RefDisplayMode = RefDisplayMode.Value, IsCustomZeroValue = false,
                IsBestable = false, IsAllowedSpeed = true
            });

        /// <summary>
        /// Only calls the base constructor, because every column already exists from its
        /// initializer; the driver, team and message strings start as null.
        /// </summary>
        public IndyCarQualifyingScoreboardDataContainer(string aCarID, Color aCarColor, string aCategoryID,
            string aCarMake) : base(aCarID, aCarID, aCarColor, aCategoryID, "")
        {
        }

        public string CarNumber
        {
            get { return myCarID; }
            set { myCarID = value; }
        }

        [DisplayName("Driver")]
        public string DriverReportName
        {
            get { return _driverName; }
            // Raises the column event on every assignment, even when the value is unchanged,
            // unlike the message setters below.
            set
            {
                _driverName = value;
                RaiseNotifyColumnChangedEvent("DriverReportName");
            }
        }

        public string TeamName
        {
            get { return _teamName; }
            set
            {
                _teamName = value;
                RaiseNotifyColumnChangedEvent("TeamName");
            }
        }

        [DisplayName("Message Lap 1")]
        public string MessageLap1
        {
            get { return _messageLap1; }
            set
            {
                // An equal value returns early, so assigning the same message again raises no
                // column event.
                if( _messageLap1 == value )
                    return;

                _messageLap1 = value;
                RaiseNotifyColumnChangedEvent("MessageLap1");
            }
        }

        [DisplayName("Message Lap 2")]
        public string MessageLap2
        {
            get { return _messageLap2; }
            set
            {
                if (_messageLap2 == value)
                    return;

                _messageLap2 = value;
                RaiseNotifyColumnChangedEvent("MessageLap2");
            }
        }

        /// <summary>
        /// Car "12" with AttemptNumber 3 gives "123"; with no attempt number the ID is just "12".
        /// </summary>
        [Browsable(false)]
        public string ItemID => AttemptNumber.HasValue ? $"{CarID}{AttemptNumber.Value}": CarID;

        [Browsable(false)]
        public string SecondarySortID
        {
            // Rows that tie on the primary sort are ordered by the car ID.
            get { return CarID.ToString();}
        }

        [Browsable(false)]
        public bool IsRowHightLighted { get; set; } = false;

        /// <summary>
        /// RowColour is a second name for the inherited CarColor, so setting it changes the car
        /// colour itself.
        /// </summary>
        [Browsable(false)]
        public Color RowColour
        {
            get { return CarColor; }
            set { CarColor = value; }
        }

        /// <summary>
        /// This scoreboard marks no driver rating; all four rating flags are fixed to false.
        /// </summary>
        [Browsable(false)]
        public bool IsPlatinumDriver => false;

        [Browsable(false)]
        public bool IsGoldDriver => false;

        [Browsable(false)]
        public bool IsSilverDriver => false;

        [Browsable(false)]
        public bool IsBronzeDriver => false;

        public event NotifyColumnChangedEventEventHandler NotifyColumnChangedEvent;

        /// <summary>
        /// Handlers receive the property name, such as "MessageLap1", which matches the strings
        /// passed by the setters above.
        /// </summary>
        public void RaiseNotifyColumnChangedEvent(string aName)
        {
            NotifyColumnChangedEvent?.Invoke(aName);
        }
    }
}
