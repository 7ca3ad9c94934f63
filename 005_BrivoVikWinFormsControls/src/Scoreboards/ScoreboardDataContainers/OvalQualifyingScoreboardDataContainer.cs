/*
 * Holds one car's row on an oval qualifying scoreboard: its position, a warmup lap, two qualifying
 * laps, their average and the driver name. Like the other containers here, it builds its time
 * columns as TimeDataType objects in property initializers and passes the car ID to the base
 * twice. Its row identity is the car ID.
 */
using System.ComponentModel;
using BeldeVel.Core.NETStandard.Helpers;
using BrivoVik.WinFormsControls.ElementConfiguration;
using BrivoVik.WinFormsControls.Filtering;

namespace BrivoVik.WinFormsControls.Scoreboards.ScoreboardDataContainers
{
    public class OvalQualifyingScoreboardDataContainer : BaseUICar, IIdentifiableDataContainer, IHighlightRow,
        IFilterableItem, INotifyColumnChanged
    {
        public OvalQualifyingScoreboardDataContainer(string aCarID, Color aCarColor, string aCategoryID,
            string aCarMake) : base(aCarID, aCarID, aCarColor, aCategoryID, "")
        {
        }

        private string _driverName;

        /// <summary>
        /// Uses the same positional TimeDataType arguments as the other Position columns, and its
        /// string form is what SecondarySortID returns.
        /// </summary>
        public TimeDataType Position { get; set; } = new TimeDataType("Position", true, false, false, false, "",
            RefDisplayMode.Value, false, false, false, 1, true);
        public TimeDataType QualifyingWarmup { get; set; } = new TimeDataType("QualifyingWarmup",
            new TimeDataTypeInitializationContainer() { IsDeltaAble = true, IsAllowedSpeed = true});

        public TimeDataType Lap1QualifyingTime { get; set; } = new TimeDataType("Lap1QualifyingTime",
            new TimeDataTypeInitializationContainer() { IsDeltaAble = true, IsAllowedSpeed = true });

        public TimeDataType Lap2QualifyingTime { get; set; } = new TimeDataType("Lap2QualifyingTime",
            new TimeDataTypeInitializationContainer() { IsDeltaAble = true, IsAllowedSpeed = true });

        /// <summary>
        /// AverageQualifyingTime is a stored column like the lap times; nothing here derives it
        /// from the two laps, so it changes only when a caller sets it.
        /// </summary>
        public TimeDataType AverageQualifyingTime { get; set; } = new TimeDataType("AverageQualifyingTime",
            new TimeDataTypeInitializationContainer() { IsDeltaAble = true, IsAllowedSpeed = true });
        public string CarNumber
        {
            get { return myCarID; }
            set { myCarID = value; }
        }

        public string DriverName
        {
            get { return _driverName; }
            // Every assignment raises the DriverName column event, with no check for an unchanged
            // value.
            set
            {
                _driverName = value;
                RaiseNotifyColumnChangedEvent("DriverName");
            }
        }

        [Browsable(false)]
        public string ItemID
        {
            get { return CarID; }
        }

        [Browsable(false)]
        public string SecondarySortID
        {
            get { return Position.ToString();}
        }

        [Browsable(false)]
        public bool IsRowHightLighted { get; set; } = false;

        [Browsable(false)]
        public Color RowColour
        {
            // RowColour reads and writes the inherited CarColor, so changing the row colour
            // changes the car colour too.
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

        public event NotifyColumnChangedEventEventHandler NotifyColumnChangedEvent;

        public void RaiseNotifyColumnChangedEvent(string aName)
        {
            NotifyColumnChangedEvent?.Invoke(aName);
        }
    }
}
