/*
 * Keeps a qualifying scoreboard of rows, one per car and attempt, in a sorted binding list that is
 * shown in a grid and filled from UI update messages. ReceiveUIUpdateMessage unpacks bulk messages
 * and sends each message to a handler by its type. Car, category and reset messages also go to a
 * UICarManager, which works over _carManagerList. Qualifying messages only create rows for cars
 * already in that list, so car data has to arrive first. Driver and driver-option messages share
 * _driverReportNameLookup, so report names resolve whichever of the two arrives first.
 */
using DevComponents.DotNetBar.Controls;
using BeldeVel.Core.WinForms.Helpers;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using BrivoVik.WinFormsControls.ElementConfiguration;
using BrivoVik.WinFormsControls.Helpers;
using BrivoVik.WinFormsControls.Scoreboards.ScoreboardDataContainers;
using BrivoVik.WinFormsControls.Scoreboards.ScoreboardDgvs;
using System.Linq;

namespace BrivoVik.WinFormsControls.Scoreboards.ScoreboardControls
{
    public class IndyCarQualifyingScoreboardControl : BaseScoreboardControl<IndyCarQualifyingScoreboardDataContainer>
    {
        /// <summary>
        /// Per-car record built by the car manager's factory in the constructor. DriverId starts
        /// unset and is filled in later by driver messages, and TeamName comes from the car
        /// message.
        /// </summary>
        private class UiCarInfo : BaseUICar
        {
            public string DriverId { get; set; }
            public string TeamName { get; set; }

            public UiCarInfo(
                string aCarID,
                string aReportName,
                System.Drawing.Color aCarColour,
                string aCategoryID,
                string aTyreManufacturerID,
                string teamName) : base(aCarID, aReportName, aCarColour, aCategoryID, aTyreManufacturerID)
            {
                TeamName = teamName;
            }
            public UiCarInfo(
                string aCarID,
                System.Drawing.Color aCarColour,
                string aCategoryID,
                string aTyreManufacturerID,
                string teamName) : base(aCarID, aCarColour, aCategoryID, aTyreManufacturerID)
            {
                TeamName = teamName;
            }
        }

        /// <summary>
        /// Lap count after which HandleSectorUIUpdateMessage stops projecting a total for a row. It
        /// is saved to XML and loaded back from it. The setter raises OnPropertyChanged only when
        /// the value actually changes.
        /// </summary>
        public int NumberOfQualifyingLaps
        {
            get => _numberOfQualifyingLaps;
            set
            {
                if (_numberOfQualifyingLaps == value)
                    return;
                _numberOfQualifyingLaps = value;
                OnPropertyChanged(nameof(NumberOfQualifyingLaps));
            }
        }

        protected override IndyCarQualifyingScoreboardDataContainer GetNewDataContainer()
        {
            return null;
        }

        private int _numberOfQualifyingLaps = 4;
        /// <summary>
        /// Maps a driver id to the report name from driver-option messages. Entries are added or
        /// overwritten and never removed, and the reset branch does not clear this private
        /// dictionary.
        /// </summary>
        private readonly System.Collections.Generic.Dictionary<string, string> _driverReportNameLookup = new System.Collections.Generic.Dictionary<string, string>();
        private UICarManager<UiCarInfo> _uiCarManager;
        /// <summary>
        /// Passed to the UICarManager in the constructor. Code here only searches this list and
        /// sets DriverId on its items, so which cars it holds is up to the manager.
        /// </summary>
        private readonly System.Collections.Generic.List<UiCarInfo> _carManagerList = new System.Collections.Generic.List<UiCarInfo>();
        /// <summary>
        /// Rows for the grid. Every handler searches OriginalList, and a car that makes several
        /// attempts has one row for each attempt.
        /// </summary>
        protected AdvBindingList<IndyCarQualifyingScoreboardDataContainer> _list;

        public IndyCarQualifyingScoreboardControl()
        {
            // Rows are ordered by the "Position" property in ascending order.
            _list = new AdvBindingList<IndyCarQualifyingScoreboardDataContainer>(new DefaultScoreboardSorter(System.ComponentModel.ListSortDirection.Ascending), "Position", System.ComponentModel.ListSortDirection.Ascending);
            // White is passed to the manager as its colour argument. The lambda turns each car
            // message's ItemID, ReportName, CarColor, CategoryString, CarMake and TeamName into a
            // UiCarInfo.
            _uiCarManager = new UICarManager<UiCarInfo>(System.Drawing.Color.White, _carManagerList, x => new UiCarInfo(x.ItemID, x.ReportName, x.CarColor, x.CategoryString, x.CarMake, x.TeamName));
            var dgv = new IndyCarQualifyingScoreboardDGV(_list);
            SetListAndDGV(_list, dgv);
            SetAppearanceOptions();
            InitializeFiltering();
        }

        /// <summary>
        /// A bulk message is unpacked and each inner message is handled with anAllowRefresh false.
        /// Any other message is handled with true.
        /// </summary>
        public void ReceiveUIUpdateMessage(IUIUpdateMessage aMessage)
        {
            if (aMessage is BulkRefreshDataUIUpdateMessage)
            {
                foreach (var updateMessage in (aMessage as BulkRefreshDataUIUpdateMessage).ListOfUIUpdateMessages)
                    ReceiveUIUpdateMessage(updateMessage, false);
            }
            else
                ReceiveUIUpdateMessage(aMessage, true);
        }
        public void ReceiveUIUpdateMessage(IUIUpdateMessage aMessage, bool anAllowRefresh)
        {
            if (aMessage is CarUIUpdateMessage)
                HandleCarUIUpdateMessage((CarUIUpdateMessage)aMessage);
            else if (aMessage is TrackUIUpdateMessage)
                HandleTrackUIUpdateMessage((TrackUIUpdateMessage)aMessage);
            else if (aMessage is CategoryUIUpdateMessage)
                HandleCategoryUIUpdateMessage((CategoryUIUpdateMessage)aMessage);
            else if (aMessage is IndyCarQualifyingUIUpdateMessage)
                HandleIndyCarQualifyingUIUpdateMessage((IndyCarQualifyingUIUpdateMessage)aMessage);
            else if (aMessage is ResetUIUpdateMessage)
            {
                // Runs the base reset first and then clears the car manager's state.
                base.HandleResetUIUpdateMessage();
                _uiCarManager.HandleResetUIUpdateMessage();
            }
            else if (aMessage is SectorUIUpdateMessage sector)
                HandleSectorUIUpdateMessage(sector);
            else if (aMessage is CarStatusUIUpdateMessage status)
                HandleCarStatusUIUpdateMessage(status);
            else if (aMessage is BestLapUIUpdateMessage message)
                HandleBestLapUIUpdateMessage(message);
            else if (aMessage is DriverUIUpdateMessage driver)
                HandleDriverUIUpdateMessage(driver);
            else if (aMessage is DriverOptionsUIUpdateMessage driverOptions)
                HandleDriverOptionsUIUpdateMessage(driverOptions);
            else if (aMessage is UserOptionsUIUpdateMessage)
                HandleUserOptionsUIUpdateMessage((UserOptionsUIUpdateMessage)aMessage);
        }

        /// <summary>
        /// Messages whose ReportName equals the fixed marker string are ignored. Otherwise the name
        /// is always stored in the lookup, even when no matching car exists yet, so later driver
        /// messages can use it. Rows change only when the car's current DriverId equals this
        /// message's DriverID.
        /// </summary>
        public void HandleDriverOptionsUIUpdateMessage(DriverOptionsUIUpdateMessage message)
        {
            if (message.ReportName == "%^&*&^%")
                return;

            _driverReportNameLookup[message.DriverID] = message.ReportName;
            var carToUpdate = _carManagerList.FirstOrDefault(x => x.CarID == message.ItemID);
            if (carToUpdate == null || carToUpdate.DriverId != message.DriverID)
                return;

            var driversToUpdate = _list.OriginalList.Where(x => x.CarID == message.ItemID);
            foreach (var driver in driversToUpdate)
                driver.DriverReportName = message.ReportName;
        }

        /// <summary>
        /// Stores DriverName as the car's DriverId. It then updates every attempt row of that car,
        /// even when the car is not in the manager list.
        /// </summary>
        private void HandleDriverUIUpdateMessage(DriverUIUpdateMessage message)
        {
            if (message.DriverName == "%^&*&^%")
                return;

            var car = _carManagerList.FirstOrDefault(x => x.CarID == message.ItemID);
            if (car != null)
                car.DriverId = message.DriverName;

            var driversToUpdate = _list.OriginalList.Where(x => x.CarID == message.ItemID);
            foreach (var driver in driversToUpdate)
                UpdateDriverInCar(message.DriverName, driver);
        }

        /// <summary>
        /// Uses the report name from the lookup if one is stored. Otherwise it shows the raw id, so
        /// a driver "D7" with no stored name is shown as "D7".
        /// </summary>
        private void UpdateDriverInCar(string driverId, IndyCarQualifyingScoreboardDataContainer car)
        {
            if (_driverReportNameLookup.ContainsKey(driverId))
                car.DriverReportName = _driverReportNameLookup[driverId];
            else
                car.DriverReportName = driverId;
        }

        /// <summary>
        /// Best types at or below Category in the enum order are skipped. The lap time is copied to
        /// every attempt row of the car.
        /// </summary>
        private void HandleBestLapUIUpdateMessage(BestLapUIUpdateMessage bestLapUIUpdateMessage)
        {
            if (bestLapUIUpdateMessage.BestType <= BrivoVik.Core.Definitions.Enums.eBestType.Category)
                return;

            var cars = _list.OriginalList.Where(x => x.CarID == bestLapUIUpdateMessage.CarID);
            if (cars == null)
                return;

            foreach (var car in cars)
                car.BestLapTime = bestLapUIUpdateMessage.LapTime;
        }

        private void HandleSectorUIUpdateMessage(SectorUIUpdateMessage sectorUIUpdateMessage)
        {
            // Only whole-lap projections are used. Sector-level modes are ignored.
            if (sectorUIUpdateMessage.SectorMode != BrivoVik.Core.Definitions.Enums.eSectorTypes.Lap)
                return;

            var cars = _list.OriginalList.Where(x => x.CarID == sectorUIUpdateMessage.ItemID);
            if (cars == null)
                return;

            // A double.MaxValue projection means there is no projection, so nothing is updated.
            if (sectorUIUpdateMessage.ProjectedLapTime != double.MaxValue)
            {
                foreach (var car in cars)
                {
                    UpdateBestableTimeDataTypeValue_NoDegradeBests(car.ProjectedLapTime, car, "ProjectedLapTime", sectorUIUpdateMessage.ProjectedLapTime, sectorUIUpdateMessage.ProjectedLapBestType);

                    // No total is projected once the car has completed NumberOfQualifyingLaps laps
                    // or has no stored total yet.
                    if (car.NumberOfLapsCompleted != NumberOfQualifyingLaps && car.TotalQualifyingTime.Value != double.MaxValue)
                    {
                        // TotalQualifyingTime holds an average per lap, so this folds the
                        // projected lap into a running mean. For example, an average of 38.0 over
                        // 2 laps with a projected 37.5 gives (76.0 + 37.5) / 3 = 37.833.
                        var projectedTotalQualifyingTime = ((car.TotalQualifyingTime.Value * car.NumberOfLapsCompleted) + sectorUIUpdateMessage.ProjectedLapTime) / (car.NumberOfLapsCompleted + 1);
                        UpdateTimeDataTypeValue(car.ProjectedTotalQualifyingTime, car, "ProjectedTotalQualifyingTime", projectedTotalQualifyingTime);
                    }
                }
            }
        }

        private void HandleCarStatusUIUpdateMessage(CarStatusUIUpdateMessage carStatusUIUpdateMessage)
        {
            var cars = _list.OriginalList.Where(x => x.CarID == carStatusUIUpdateMessage.ItemID);
            if (cars == null)
                return;

            // On pit entry the projected lap time of every row for this car is set to
            // double.MaxValue with best type None. Other statuses change nothing.
            if (carStatusUIUpdateMessage.CarStatus == BrivoVik.Core.Definitions.Enums.eCarStatus.PitEntry)
            {
                foreach (var car in cars)
                    UpdateBestableTimeDataTypeValue_NoDegradeBests(car.ProjectedLapTime, car, "ProjectedLapTime", double.MaxValue, BrivoVik.Core.Definitions.Enums.eBestType.None);
            }
        }

        private void HandleIndyCarQualifyingUIUpdateMessage(IndyCarQualifyingUIUpdateMessage indyCarQualifyingUIUpdateMessage)
        {
            // A row is identified by car id and attempt number together, so a new attempt by the
            // same car adds a new row.
            var existingCar = _list.OriginalList.FirstOrDefault(x => x.CarID == indyCarQualifyingUIUpdateMessage.ItemID && x.AttemptNumber == indyCarQualifyingUIUpdateMessage.AttemptNumber);
            bool newCar = false;
            if (existingCar == null)
            {
                newCar = true;
                var carManagerItem = _carManagerList.FirstOrDefault(x => x.CarID == indyCarQualifyingUIUpdateMessage.ItemID);
                // Cars that the car manager does not know yet get no row, and the message is
                // dropped.
                if (carManagerItem == null)
                    return;

                // Colour and category are copied from the car manager's entry for this car.
                existingCar = new IndyCarQualifyingScoreboardDataContainer(indyCarQualifyingUIUpdateMessage.ItemID, carManagerItem.CarColor, carManagerItem.CategoryID, null);

                var uiCar = _carManagerList.FirstOrDefault(x => x.CarID == indyCarQualifyingUIUpdateMessage.ItemID);
                if (uiCar != null)
                {
                    // Fills in the driver name if a driver message for this car has already
                    // arrived.
                    if (uiCar.DriverId != null)
                        UpdateDriverInCar(uiCar.DriverId, existingCar);

                    // The fixed marker string in TeamName leaves the row's team name unset.
                    if (uiCar.TeamName != "%^&*&^%")
                        existingCar.TeamName = uiCar.TeamName;
                }

                _list.Add(existingCar);
            }

            // Counts the lap times present in the message. This count is used both for
            // NumberOfLapsCompleted and for the per-lap average below.
            var numberofLaps = 0;
            if (indyCarQualifyingUIUpdateMessage.Lap1QualifyingTime != null) numberofLaps++;
            if (indyCarQualifyingUIUpdateMessage.Lap2QualifyingTime != null) numberofLaps++;
            if (indyCarQualifyingUIUpdateMessage.Lap3QualifyingTime != null) numberofLaps++;
            if (indyCarQualifyingUIUpdateMessage.Lap4QualifyingTime != null) numberofLaps++;

            UpdateTimeDataTypeValue(existingCar.Position, existingCar, "Position", indyCarQualifyingUIUpdateMessage.Position);
            UpdateTimeDataTypeValue(existingCar.Position2, existingCar, "Position2", indyCarQualifyingUIUpdateMessage.Position2);
            // A missing time in the message is stored as double.MaxValue, the value the other
            // handlers treat as empty.
            UpdateTimeDataTypeValue(existingCar.QualifyingWarmup, existingCar, "QualifyingWarmup", indyCarQualifyingUIUpdateMessage.WarmupTime ?? double.MaxValue);
            UpdateTimeDataTypeValue(existingCar.Lap1QualifyingTime, existingCar, "Lap1QualifyingTime", indyCarQualifyingUIUpdateMessage.Lap1QualifyingTime ?? double.MaxValue);
            UpdateTimeDataTypeValue(existingCar.Lap2QualifyingTime, existingCar, "Lap2QualifyingTime", indyCarQualifyingUIUpdateMessage.Lap2QualifyingTime ?? double.MaxValue);
            UpdateTimeDataTypeValue(existingCar.Lap3QualifyingTime, existingCar, "Lap3QualifyingTime", indyCarQualifyingUIUpdateMessage.Lap3QualifyingTime ?? double.MaxValue);
            UpdateTimeDataTypeValue(existingCar.Lap4QualifyingTime, existingCar, "Lap4QualifyingTime", indyCarQualifyingUIUpdateMessage.Lap4QualifyingTime ?? double.MaxValue);
            // Converts the message's total into an average per lap. For example, a total of 152.0
            // over 4 laps is stored as 38.0.
            UpdateTimeDataTypeValue(existingCar.TotalQualifyingTime, existingCar, "TotalQualifyingTime", indyCarQualifyingUIUpdateMessage.TotalQualifyingTime != null ? (double)(indyCarQualifyingUIUpdateMessage.TotalQualifyingTime.Value / numberofLaps) : double.MaxValue);
            UpdateTimeDataTypeValue(existingCar.Lap1DiffToLeader, existingCar, "Lap1DiffToLeader", indyCarQualifyingUIUpdateMessage.Lap1DiffToLeader ?? double.MaxValue);
            UpdateTimeDataTypeValue(existingCar.Lap2DiffToLeader, existingCar, "Lap2DiffToLeader", indyCarQualifyingUIUpdateMessage.Lap2DiffToLeader ?? double.MaxValue);

            existingCar.NumberOfLapsCompleted = numberofLaps;
            existingCar.AttemptNumber = indyCarQualifyingUIUpdateMessage.AttemptNumber;
            existingCar.MessageLap1 = indyCarQualifyingUIUpdateMessage.Lap1QualifyingMessage;
            existingCar.MessageLap2 = indyCarQualifyingUIUpdateMessage.Lap2QualifyingMessage;

            if (newCar && _list.OriginalList.Count == 1)
                ResetBS(); // After inserting the first car, make sure the sorting still works
        }

        private void HandleCategoryUIUpdateMessage(CategoryUIUpdateMessage aMessage)
        {
            _uiCarManager.HandleCategoryUIUpdateMessage(aMessage);
        }

        /// <summary>
        /// The car manager is updated first, then the colour and team of every attempt row for this
        /// car. The fixed marker team name leaves a row's team unchanged.
        /// </summary>
        private void HandleCarUIUpdateMessage(CarUIUpdateMessage aMessage)
        {
            _uiCarManager.HandleCarUIUpdateMessage(aMessage);
            var cars = _list.OriginalList.Where(x => x.CarID == aMessage.ItemID);
            foreach (var car in cars)
            {
                car.CarColor = aMessage.CarColor;
                if (aMessage.TeamName != "%^&*&^%")
                    car.TeamName = aMessage.TeamName;
            }
        }

        public override void SaveToXML(System.Xml.XmlElement parentXMLElement)
        {
            base.SaveToXML(parentXMLElement);
            // Writes NumberOfQualifyingLaps as a child element named after the property, next to
            // whatever the base class writes.
            BeldeVel.Core.NETStandard.Helpers.XMLHelperFunctions.WriteToXML(parentXMLElement.OwnerDocument, nameof(NumberOfQualifyingLaps), NumberOfQualifyingLaps.ToString(), parentXMLElement);
        }

        public override void LoadFromXML(System.Xml.XmlElement parentXMLElement)
        {
            base.LoadFromXML(parentXMLElement);
            // Scans only the direct children of parentXMLElement. An element whose text does not
            // parse as an int leaves the current value, which is 4 by default, unchanged.
            foreach (System.Xml.XmlElement element in parentXMLElement.ChildNodes)
            {
                if (element.Name == nameof(NumberOfQualifyingLaps) && int.TryParse(element.InnerText, out var comparisonMode))
                    NumberOfQualifyingLaps = comparisonMode;
            }
        }
    }
}
