/*
 * Turns a stream of UI update messages into session records held by an ISessionDataRepository.
 * ProcessMessage drops null messages and counts each other message by its runtime type name. It
 * then pattern-matches the message to a handler, which looks up or creates the matching car, lap,
 * driver, stint, category or flag-segment record and copies fields onto it. Afterwards it raises
 * StatisticsUpdated with a snapshot of the counts. Best-lap, best-sector and best-speed-trap
 * messages cascade from the level they name down to the lower levels, and XBest messages fill
 * averaged statistics through IBestXStatistics targets. Lap numeric tags that arrive before their
 * lap are buffered by lap ID and applied when that lap's message comes, and all instance state
 * lives in plain dictionaries with no locking.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using BrivoVik.WinFormsControls.Export.Interfaces;

namespace BrivoVik.WinFormsControls.Export.Services
{
    /// <summary>
    /// Processes UI update messages and updates session data repository.
    /// </summary>
    public class MessageProcessor : IMessageProcessor
    {
        /// <summary>
        /// Every handler reads and writes records through this repository, and a reset message
        /// clears it.
        /// </summary>
        private readonly ISessionDataRepository _repository;
        /// <summary>
        /// Receives the ArgumentExceptions caught by SafeExecute, each tagged with the simple type
        /// name of the message being handled.
        /// </summary>
        private readonly IExportExceptionLogger _exceptionLogger;
        /// <summary>
        /// Holds one count per message type name. Counts are incremented before dispatch, so types
        /// no case handles are counted too. Only ResetStatistics clears this; a reset message does
        /// not.
        /// </summary>
        private readonly Dictionary<string, int> _messageCounters;
        /// <summary>
        /// Built once per type from the core tag info list, mapping a tag type ID to the name used
        /// as the key in a lap's NumericTags. ToDictionary throws if two entries share an ID, which
        /// would make type initialization fail.
        /// </summary>
        private static readonly Dictionary<Guid, string> LapNumericTagNames =
            BrivoVik.Core.Globals.LAP_NUMERIC_TAG_INFOS.ToDictionary(tag => tag.ID, tag => tag.Name);
        /// <summary>
        /// Holds tags whose lap is not yet found, as lap ID to (tag type ID to value). An entry
        /// leaves only when a lap message with that LapID is applied, or when a reset message
        /// clears everything.
        /// </summary>
        private readonly Dictionary<Guid, Dictionary<Guid, double>> _pendingLapNumericTags;
        
        /// <summary>
        /// Event raised when message statistics are updated.
        /// </summary>
        public event EventHandler<MessageStatisticsEventArgs> StatisticsUpdated;
        
        /// <summary>
        /// Initializes a new instance of the <see cref="MessageProcessor"/> class.
        /// </summary>
        /// <param name="repository">The session data repository.</param>
        /// <param name="exceptionLogger">The exception logger.</param>
        public MessageProcessor(ISessionDataRepository repository, IExportExceptionLogger exceptionLogger)
        {
            // Both dependencies are required, so a null argument fails construction instead of
            // failing later inside a handler.
            _repository = repository ?? throw new ArgumentNullException(nameof(repository));
            _exceptionLogger = exceptionLogger ?? throw new ArgumentNullException(nameof(exceptionLogger));
            _messageCounters = new Dictionary<string, int>();
            _pendingLapNumericTags = new Dictionary<Guid, Dictionary<Guid, double>>();
        }
        
        /// <summary>
        /// Processes a single UI update message and updates the session data repository.
        /// </summary>
        /// <param name="message">The UI update message to process.</param>
        public void ProcessMessage(IUIUpdateMessage message)
        {
            // Null messages are dropped before counting, so they never appear in the statistics
            // and raise no event.
            if (message == null)
            {
                return;
            }

            // The simple type name, without namespace, is both the statistics key and the context
            // handed to the exception logger.
            string messageType = message.GetType().Name;
            // Counting comes before dispatch, so a message whose handler throws is still counted.
            UpdateMessageCount(messageType);

            // The first matching case wins, so case order only matters if one message class
            // derives from another.
            switch (message)
            {
                // Reset is not wrapped in SafeExecute. Any exception from the repository reset
                // reaches the caller, and no statistics event is raised for this message.
                case ResetUIUpdateMessage reset:
                    HandleResetMessage(reset);
                    break;

                case CarUIUpdateMessage carMsg:
                    // SafeExecute catches only ArgumentException and its subclasses. Any other
                    // exception leaves ProcessMessage before RaiseStatisticsUpdated runs.
                    SafeExecute(() => HandleCarMessage(carMsg), messageType);
                    break;

                case LapUIUpdateMessage lapMsg:
                    SafeExecute(() => HandleLapMessage(lapMsg), messageType);
                    break;

                case SectorUIUpdateMessage sectorMsg:
                    SafeExecute(() => HandleSectorMessage(sectorMsg), messageType);
                    break;

                case SpeedTrapUIUpdateMessage speedTrapMsg:
                    SafeExecute(() => HandleSpeedTrapMessage(speedTrapMsg), messageType);
                    break;

                case StintUIUpdateMessage stintMsg:
                    SafeExecute(() => HandleStintMessage(stintMsg), messageType);
                    break;

                case DriverUIUpdateMessage driverMsg:
                    SafeExecute(() => HandleDriverMessage(driverMsg), messageType);
                    break;

                case CategoryUIUpdateMessage categoryMsg:
                    SafeExecute(() => HandleCategoryMessage(categoryMsg), messageType);
                    break;

                case BestLapUIUpdateMessage bestLapMsg:
                    SafeExecute(() => HandleBestLapMessage(bestLapMsg), messageType);
                    break;

                case YellowFlagSegmentUIUpdateMessage yellowFlagMsg:
                    SafeExecute(() => HandleYellowFlagMessage(yellowFlagMsg), messageType);
                    break;

                case BestSectorUIUpdateMessage bestSectorMsg:
                    SafeExecute(() => HandleBestSectorMessage(bestSectorMsg), messageType);
                    break;

                case BestRollingLapUIUpdateMessage bestRollingLapMsg:
                    SafeExecute(() => HandleBestRollingLapMessage(bestRollingLapMsg), messageType);
                    break;

                case XBestAverageUIUpdateMessage xBestAvgMsg:
                    SafeExecute(() => HandleXBestAverageMessage(xBestAvgMsg), messageType);
                    break;

                case UserOptionsUIUpdateMessage userOptionsMsg:
                    SafeExecute(() => HandleUserOptionsMessage(userOptionsMsg), messageType);
                    break;

                case BestSpeedTrapUIUpdateMessage bestSpeedTrapMsg:
                    SafeExecute(() => HandleBestSpeedTrapMessage(bestSpeedTrapMsg), messageType);
                    break;

                case TrackLimitsWarningUIUpdateMessage trackLimitsMsg:
                    SafeExecute(() => UpdateTrackLimits(trackLimitsMsg), messageType);
                    break;

                case DriverTrackLimitsWarningUIUpdateMessage driverTrackLimitsMsg:
                    SafeExecute(() => UpdateDriverTrackLimits(driverTrackLimitsMsg), messageType);
                    break;

                case LapNumericTagUIUpdateMessage lapNumericTagMsg:
                    SafeExecute(() => HandleLapNumericTagMessage(lapNumericTagMsg), messageType);
                    break;

                // Unknown message types are counted and reported but change no data.
                default:
                    break;
            }

            // Raised once per message, so a bulk call with N non-null messages raises N events.
            RaiseStatisticsUpdated(messageType);
        }
        
        /// <summary>
        /// Processes multiple UI update messages in bulk.
        /// </summary>
        /// <param name="messages">The collection of UI update messages to process.</param>
        public void ProcessBulkMessages(IEnumerable<IUIUpdateMessage> messages)
        {
            // A null sequence is ignored, and null elements inside a sequence are skipped by
            // ProcessMessage.
            if (messages == null)
            {
                return;
            }
            
            // Messages are applied in enumeration order. Order matters because later messages
            // overwrite fields, and buffered lap tags only attach once their lap message has been
            // processed.
            foreach (IUIUpdateMessage message in messages)
            {
                ProcessMessage(message);
            }
        }
        
        /// <summary>
        /// Gets statistics about processed messages.
        /// </summary>
        public IReadOnlyDictionary<string, int> GetMessageStatistics()
        {
            // Returns a copy, so callers and event handlers hold a snapshot that later messages do
            // not change.
            return new Dictionary<string, int>(_messageCounters);
        }
        
        /// <summary>
        /// Resets statistics counters.
        /// </summary>
        public void ResetStatistics()
        {
            // Clears only the counters; repository data and pending lap tags are left as they are.
            _messageCounters.Clear();
            // The event carries an empty snapshot and a null last message type, which handlers
            // have to accept.
            StatisticsUpdated?.Invoke(this, new MessageStatisticsEventArgs(GetMessageStatistics(), null));
        }
        
        /// <summary>
        /// Handles a reset message by resetting the repository.
        /// </summary>
        private void HandleResetMessage(ResetUIUpdateMessage message)
        {
            // Pending tags are dropped before the repository reset, so tags buffered before the
            // reset cannot attach to laps that arrive after it.
            _pendingLapNumericTags.Clear();
            _repository.Reset();
        }
        
        /// <summary>
        /// Handles a car message by updating the car record.
        /// </summary>
        private void HandleCarMessage(CarUIUpdateMessage message)
        {
            // Team is written on every car message, even when the category step below returns
            // early.
            CarData car = _repository.GetOrCreateCar(message.ItemID);
            car.Team = message.TeamName;
            
            // Handle category update
            if (message.CategoryString == "%^&*&^%")
            {
                // Ignore placeholder category
                return;
            }
            
            // Update category if provided
            car.Category = message.CategoryString;
        }
        
        /// <summary>
        /// Handles a lap message by updating or creating the lap record.
        /// </summary>
        private void HandleLapMessage(LapUIUpdateMessage message)
        {
            // The lap is keyed by car ItemID and lap number. A lap created earlier by a sector or
            // speed trap message is reused here and completed.
            LapData lap = _repository.GetOrCreateLap(message.ItemID, message.LapNumber);
            // Called only so that a driver record for this car and name exists; the returned
            // record is not used.
            _repository.GetOrCreateDriver(message.ItemID, message.DriverName);
            
            // Every field is overwritten from the message, so a repeated lap message replaces the
            // earlier values rather than merging with them.
            lap.LapTime = message.Laptime;
            lap.Position = message.Position;
            lap.PositionInClass = message.PositionInClass;
            lap.NumberOfCarsPassedBy = message.NumberOfCarsPassedBy;
            lap.NumberOfCarsPassed = message.NumberOfCarsPassed;
            lap.StintId = message.StintID;
            lap.StintNumber = message.StintNumber;
            lap.StintLapNumber = message.StintLapNumber;
            lap.IsInLap = message.IsInLap;
            lap.IsOutLap = message.IsOutLap;
            lap.TrackStatus = message.TrackStatus;
            lap.ElapsedTime = message.ElapsedTime;
            lap.DriverName = message.DriverName;
            lap.TrackLimits = message.IsTrackLimits;
            lap.DrivingTimeForCurrentDriverAtEndOfLap = message.DrivingTimeforCurrentDriverAtEndOfLap;
            lap.TimeOfDay = message.TimeOfDay;
            lap.IsTimeOfDayLocal = message.IsTimeOfDayLocal;
            lap.LineCrossingOrder = message.LineCrossingOrder;
            // LapID has to be set before pending tags are applied, because
            // HandleLapNumericTagMessage finds this lap by LapID for any tag arriving later.
            lap.LapID = message.LapID;

            // Applies tags that arrived before this lap. An empty LapID skips this step.
            ApplyPendingLapNumericTags(message.LapID, lap);
        }

        /// <summary>
        /// Stores a numeric tag on the lap with the message's LapID, or buffers it in
        /// _pendingLapNumericTags until that lap is processed.
        /// </summary>
        private void HandleLapNumericTagMessage(LapNumericTagUIUpdateMessage message)
        {
            // Tags with an empty lap ID are dropped, since no lap could be matched to them.
            if (message.LapID == Guid.Empty)
            {
                return;
            }

            // GetCar does not create a record, so an unknown car and an unknown lap both lead to
            // buffering.
            CarData car = _repository.GetCar(message.ItemID);
            // Linear search over the car's laps, comparing each LapID.
            LapData lap = car?.Laps.Values.FirstOrDefault(x => x.LapID == message.LapID);

            if (lap == null)
            {
                // Creates the inner map on the first buffered tag for this lap.
                if (!_pendingLapNumericTags.TryGetValue(message.LapID, out Dictionary<Guid, double> pendingTags))
                {
                    pendingTags = new Dictionary<Guid, double>();
                    _pendingLapNumericTags[message.LapID] = pendingTags;
                }

                // A later tag of the same type for the same lap overwrites the buffered value, so
                // only the last one is applied.
                pendingTags[message.TagTypeID] = message.TagValue;
                return;
            }

            // When the lap is found, the tag is written at once and nothing is buffered.
            ApplyLapNumericTag(lap, message.TagTypeID, message.TagValue);
        }

        /// <summary>
        /// Called from HandleLapMessage. For example, if two tags were buffered for lap X, both are
        /// written onto the lap when its message arrives, and the buffer entry for X is removed so
        /// a repeated lap message does not apply them again.
        /// </summary>
        private void ApplyPendingLapNumericTags(Guid lapId, LapData lap)
        {
            if (lapId == Guid.Empty || !_pendingLapNumericTags.TryGetValue(lapId, out Dictionary<Guid, double> pendingTags))
            {
                return;
            }

            foreach (KeyValuePair<Guid, double> pendingTag in pendingTags)
            {
                ApplyLapNumericTag(lap, pendingTag.Key, pendingTag.Value);
            }

            // Removal happens after the loop, so the dictionary is not changed while it is being
            // enumerated.
            _pendingLapNumericTags.Remove(lapId);
        }

        /// <summary>
        /// Static because it uses only the static name map and the lap passed in.
        /// </summary>
        private static void ApplyLapNumericTag(LapData lap, Guid tagTypeId, double tagValue)
        {
            // Tag types missing from the name map are stored under the Guid's default string form,
            // so their values are kept rather than lost.
            if (!LapNumericTagNames.TryGetValue(tagTypeId, out string tagName))
            {
                tagName = tagTypeId.ToString();
            }

            // Indexer assignment overwrites any value already stored under the same name.
            lap.NumericTags[tagName] = tagValue;
        }
        
        /// <summary>
        /// Handles a sector message by updating the lap's sector times.
        /// </summary>
        private void HandleSectorMessage(SectorUIUpdateMessage message)
        {
            // Creates the lap if the sector arrives before its lap message. The sector name is the
            // key, so a repeat overwrites the time.
            LapData lap = _repository.GetOrCreateLap(message.ItemID, message.LapNumber);
            lap.SectorTimes[message.SectorName] = message.SectorTime;
        }
        
        /// <summary>
        /// Handles a speed trap message by updating the lap's speed trap data.
        /// </summary>
        private void HandleSpeedTrapMessage(SpeedTrapUIUpdateMessage message)
        {
            // Creates the lap if needed. The trap name is the key, so a repeated trap overwrites
            // the earlier speed.
            LapData lap = _repository.GetOrCreateLap(message.ItemID, message.LapNumber);
            lap.SpeedTraps[message.TrapName] = message.TrapSpeed;
        }
        
        /// <summary>
        /// Handles a stint message by updating the stint record.
        /// </summary>
        private void HandleStintMessage(StintUIUpdateMessage message)
        {
            // The car is created if needed so the stint can be attached to it below.
            CarData car = _repository.GetOrCreateCar(message.ItemID);
            // The repository finds stints by StintID alone; the record is then linked into this
            // car's Stints.
            StintData stint = _repository.GetOrCreateStint(message.StintID);
            stint.StintNumber = message.StintNumber;
            stint.DriverId = message.DriverID;
            stint.StartTime = message.StartTime;
            stint.EndTime = message.EndTime;
            stint.DrivingTime = message.DrivingTime;
            // Non-positive times are stored as null, meaning no value. For example, a BestLapTime
            // of 0 becomes null and 92.5 stays 92.5. The lap counts below are copied as they are,
            // zero included.
            stint.BestLapTime = message.BestLapTime > 0 ? message.BestLapTime : (double?)null;
            stint.BestTheoreticalLapTime = message.StintTheoreticalBestLapTime > 0 ? message.StintTheoreticalBestLapTime : (double?)null;
            stint.AverageLapTime = message.AverageLaptime > 0 ? message.AverageLaptime : (double?)null;
            stint.TotalLaps = message.TotalNumberOfLaps;
            stint.GreenLaps = message.NumberOfGreenLaps;
            
            // Links the repository's stint record into the car. A repeat for the same StintID
            // assigns the same entry again.
            car.Stints[message.StintID] = stint;
        }
        
        /// <summary>
        /// Handles a driver message by updating the driver record.
        /// </summary>
        private void HandleDriverMessage(DriverUIUpdateMessage message)
        {
            // The driver is keyed by car ItemID and driver name, and both totals are overwritten.
            DriverData driver = _repository.GetOrCreateDriver(message.ItemID, message.DriverName);
            driver.DriveTime = message.CorrectedDrivingTime;
            driver.TotalLaps = message.NumberOfLaps;
        }
        
        /// <summary>
        /// Handles a category message by ensuring the category record exists.
        /// </summary>
        private void HandleCategoryMessage(CategoryUIUpdateMessage message)
        {
            // Only makes sure the category record exists; no other message field is copied.
            _repository.GetOrCreateCategory(message.ItemID);
        }
        
        /// <summary>
        /// Handles a yellow flag message by updating the flag segment record.
        /// </summary>
        private void HandleYellowFlagMessage(YellowFlagSegmentUIUpdateMessage message)
        {
            // The segment is keyed by the message ID, and every field is overwritten on each
            // message.
            FlagSegmentData flagSegment = _repository.GetOrCreateFlagSegment(message.ID);
            flagSegment.StartTime = message.StartTime;
            flagSegment.EndTime = message.EndTime;
            flagSegment.Location = message.Location;
            flagSegment.TrackStatus = message.TrackStatus;
            flagSegment.StartLap = message.StartLapNumber;
            flagSegment.EndLap = message.EndLapNumber;
        }
        
        /// <summary>
        /// Handles a best lap message by updating best lap records at various levels.
        /// </summary>
        private void HandleBestLapMessage(BestLapUIUpdateMessage message)
        {
            // Update overall best first
            if (message.BestType == BrivoVik.Core.Definitions.Enums.eBestType.Overall)
            {
                // Each level also updates every level below it (overall, category, car, driver)
                // with the message's lap time, car and driver. Stint is handled on its own, and
                // any other best type changes nothing.
                UpdateOverallBestLap(message);
                UpdateCategoryBestLap(message);
                UpdateCarBestLap(message);
                UpdateDriverBestLap(message);
            }
            else if (message.BestType == BrivoVik.Core.Definitions.Enums.eBestType.Category)
            {
                UpdateCategoryBestLap(message);
                UpdateCarBestLap(message);
                UpdateDriverBestLap(message);
            }
            else if (message.BestType == BrivoVik.Core.Definitions.Enums.eBestType.Car)
            {
                UpdateCarBestLap(message);
                UpdateDriverBestLap(message);
            }
            else if (message.BestType == BrivoVik.Core.Definitions.Enums.eBestType.Driver)
            {
                UpdateDriverBestLap(message);
            }
            else if (message.BestType == BrivoVik.Core.Definitions.Enums.eBestType.Stint)
            {
                UpdateStintBestLap(message);
            }
        }

        /// <summary>
        /// Handles a best sector message by updating best sector records at various levels.
        /// </summary>
        private void HandleBestSectorMessage(BestSectorUIUpdateMessage message)
        {
            // Uses the same cascade as best lap, writing the sector time to the named level and
            // all lower ones. Stint is handled alone. The theoretical-best step after this chain
            // runs for every best type, including unlisted ones.
            if (message.BestType == BrivoVik.Core.Definitions.Enums.eBestType.Overall)
            {
                UpdateOverallBestSector(message);
                UpdateCategoryBestSector(message);
                UpdateCarBestSector(message);
                UpdateDriverBestSector(message);
            }
            else if (message.BestType == BrivoVik.Core.Definitions.Enums.eBestType.Category)
            {
                UpdateCategoryBestSector(message);
                UpdateCarBestSector(message);
                UpdateDriverBestSector(message);
            }
            else if (message.BestType == BrivoVik.Core.Definitions.Enums.eBestType.Car)
            {
                UpdateCarBestSector(message);
                UpdateDriverBestSector(message);
            }
            else if (message.BestType == BrivoVik.Core.Definitions.Enums.eBestType.Driver)
            {
                UpdateDriverBestSector(message);
            }
            else if (message.BestType == BrivoVik.Core.Definitions.Enums.eBestType.Stint)
            {
                UpdateStintBestSector(message);
            }
            
            // Update theoretical best lap if provided
            UpdateBestTheoreticalLapTimes(message);
        }
        
        /// <summary>
        /// Handles a best rolling lap message by updating rolling best lap records.
        /// </summary>
        private void HandleBestRollingLapMessage(BestRollingLapUIUpdateMessage message)
        {
            // Overall is handled exactly like Category. No overall-level rolling record is
            // written, and the category is reached through the car record. Stint and any other
            // level change nothing.
            if (message.BestLevel == BrivoVik.Core.Definitions.Enums.eBestType.Category ||
                message.BestLevel == BrivoVik.Core.Definitions.Enums.eBestType.Overall)
            {
                UpdateCategoryBestRollingLap(message);
                UpdateCarBestRollingLap(message);
                UpdateDriverBestRollingLap(message);
            }
            else if (message.BestLevel == BrivoVik.Core.Definitions.Enums.eBestType.Car)
            {
                UpdateCarBestRollingLap(message);
                UpdateDriverBestRollingLap(message);
            }
            else if (message.BestLevel == BrivoVik.Core.Definitions.Enums.eBestType.Driver)
            {
                UpdateDriverBestRollingLap(message);
            }
            
            // Stint-level rolling lap not supported
        }
        
        /// <summary>
        /// Updates overall best lap time.
        /// </summary>
        private void UpdateOverallBestLap(BestLapUIUpdateMessage message)
        {
            // All four overall fields are written from the same message, so they always describe
            // one lap.
            var overall = _repository.GetBestOverallData();
            overall.BestLapTime = message.LapTime;
            overall.BestCarId = message.CarID;
            overall.BestDriverId = message.BestDriver;
            overall.BestLapNumber = message.BestLapIn;
        }
        
        /// <summary>
        /// Updates category best lap time.
        /// </summary>
        private void UpdateCategoryBestLap(BestLapUIUpdateMessage message)
        {
            // The category comes from the message's CategoryID, not from the car record.
            CategoryData category = _repository.GetOrCreateCategory(message.CategoryID);
            category.BestLapTime = message.LapTime;
            category.BestLapCarId = message.CarID;
            category.BestLapDriverId = message.BestDriver;
        }
        
        /// <summary>
        /// Updates car best lap time.
        /// </summary>
        private void UpdateCarBestLap(BestLapUIUpdateMessage message)
        {
            // The car is keyed by CarID here, whereas car and lap messages use ItemID.
            CarData car = _repository.GetOrCreateCar(message.CarID);
            car.BestLapTime = message.LapTime;
        }
        
        /// <summary>
        /// Updates driver best lap time.
        /// </summary>
        private void UpdateDriverBestLap(BestLapUIUpdateMessage message)
        {
            // The driver is keyed by CarID and BestDriver, the same pair stored on the overall
            // record.
            DriverData driver = _repository.GetOrCreateDriver(message.CarID, message.BestDriver);
            driver.BestLapTime = message.LapTime;
        }
        
        /// <summary>
        /// Updates stint best lap time.
        /// </summary>
        private void UpdateStintBestLap(BestLapUIUpdateMessage message)
        {
            // The stint is found by StintID only and is not linked to any car here.
            StintData stint = _repository.GetOrCreateStint(message.StintID);
            stint.BestLapTime = message.LapTime;
        }
        
        /// <summary>
        /// Updates overall best sector time.
        /// </summary>
        private void UpdateOverallBestSector(BestSectorUIUpdateMessage message)
        {
            var overall = _repository.GetBestOverallData();
            // The sector name is the key, so there is one entry per sector and a newer best
            // overwrites it.
            overall.BestSectorTimes[message.SectorName] = message.SectorTime;
        }
        
        /// <summary>
        /// Updates category best sector time.
        /// </summary>
        private void UpdateCategoryBestSector(BestSectorUIUpdateMessage message)
        {
            CategoryData category = _repository.GetOrCreateCategory(message.CategoryID);
            category.BestSectorTimes[message.SectorName] = message.SectorTime;
        }
        
        /// <summary>
        /// Updates car best sector time.
        /// </summary>
        private void UpdateCarBestSector(BestSectorUIUpdateMessage message)
        {
            CarData car = _repository.GetOrCreateCar(message.CarID);
            car.BestSectorTimes[message.SectorName] = message.SectorTime;
        }
        
        /// <summary>
        /// Updates driver best sector time.
        /// </summary>
        private void UpdateDriverBestSector(BestSectorUIUpdateMessage message)
        {
            DriverData driver = _repository.GetOrCreateDriver(message.CarID, message.BestDriver);
            driver.BestSectorTimes[message.SectorName] = message.SectorTime;
        }
        
        /// <summary>
        /// Updates stint best sector time.
        /// </summary>
        private void UpdateStintBestSector(BestSectorUIUpdateMessage message)
        {
            StintData stint = _repository.GetOrCreateStint(message.StintID);
            stint.BestSectorTimes[message.SectorName] = message.SectorTime;
        }
        
        /// <summary>
        /// Updates car best rolling lap time.
        /// </summary>
        private void UpdateCarBestRollingLap(BestRollingLapUIUpdateMessage message)
        {
            // Rolling messages identify the car by ItemID and the driver by DriverID.
            CarData car = _repository.GetOrCreateCar(message.ItemID);
            car.BestRollingLapTime = message.BestRollingLapTime;
        }
        
        /// <summary>
        /// Updates driver best rolling lap time.
        /// </summary>
        private void UpdateDriverBestRollingLap(BestRollingLapUIUpdateMessage message)
        {
            DriverData driver = _repository.GetOrCreateDriver(message.ItemID, message.DriverID);
            driver.BestRollingLapTime = message.BestRollingLapTime;
        }
        
        /// <summary>
        /// Updates category best rolling lap time.
        /// </summary>
        private void UpdateCategoryBestRollingLap(BestRollingLapUIUpdateMessage message)
        {
            // We need to get the category from the car record
            CarData car = _repository.GetCar(message.ItemID);
            // Skipped when the car is unknown (GetCar does not create one) or has no category yet,
            // for example before any car message for it, or when its car message carried the
            // ignored category string.
            if (car != null && !string.IsNullOrEmpty(car.Category))
            {
                // The category is looked up by the car's category string.
                CategoryData category = _repository.GetOrCreateCategory(car.Category);
                category.BestRollingLapTime = message.BestRollingLapTime;
            }
        }
        
        /// <summary>
        /// Handles a best speed trap message by updating best speed trap records at various levels.
        /// </summary>
        private void HandleBestSpeedTrapMessage(BestSpeedTrapUIUpdateMessage message)
        {
            // The level comes from BestSectorType. The cascade matches best lap, with Stint
            // handled on its own and other values ignored.
            if (message.BestSectorType == BrivoVik.Core.Definitions.Enums.eBestType.Overall)
            {
                UpdateOverallBestSpeedTrap(message);
                UpdateCategoryBestSpeedTrap(message);
                UpdateCarBestSpeedTrap(message);
                UpdateDriverBestSpeedTrap(message);
            }
            else if (message.BestSectorType == BrivoVik.Core.Definitions.Enums.eBestType.Category)
            {
                UpdateCategoryBestSpeedTrap(message);
                UpdateCarBestSpeedTrap(message);
                UpdateDriverBestSpeedTrap(message);
            }
            else if (message.BestSectorType == BrivoVik.Core.Definitions.Enums.eBestType.Car)
            {
                UpdateCarBestSpeedTrap(message);
                UpdateDriverBestSpeedTrap(message);
            }
            else if (message.BestSectorType == BrivoVik.Core.Definitions.Enums.eBestType.Driver)
            {
                UpdateDriverBestSpeedTrap(message);
            }
            else if (message.BestSectorType == BrivoVik.Core.Definitions.Enums.eBestType.Stint)
            {
                UpdateStintBestSpeedTrap(message);
            }
        }
        
        /// <summary>
        /// Updates overall best speed trap speed.
        /// </summary>
        private void UpdateOverallBestSpeedTrap(BestSpeedTrapUIUpdateMessage message)
        {
            var overall = _repository.GetBestOverallData();
            overall.BestSpeedTraps[message.TrapName] = message.TrapSpeed;
        }
        
        /// <summary>
        /// Updates category best speed trap speed.
        /// </summary>
        private void UpdateCategoryBestSpeedTrap(BestSpeedTrapUIUpdateMessage message)
        {
            CategoryData category = _repository.GetOrCreateCategory(message.CategoryID);
            category.BestSpeedTraps[message.TrapName] = message.TrapSpeed;
        }
        
        /// <summary>
        /// Updates car best speed trap speed.
        /// </summary>
        private void UpdateCarBestSpeedTrap(BestSpeedTrapUIUpdateMessage message)
        {
            CarData car = _repository.GetOrCreateCar(message.CarID);
            car.BestSpeedTraps[message.TrapName] = message.TrapSpeed;
        }
        
        /// <summary>
        /// Updates driver best speed trap speed.
        /// </summary>
        private void UpdateDriverBestSpeedTrap(BestSpeedTrapUIUpdateMessage message)
        {
            // Speed trap bests key the driver by DriverName, while best lap and best sector
            // messages use BestDriver.
            DriverData driver = _repository.GetOrCreateDriver(message.CarID, message.DriverName);
            driver.BestSpeedTraps[message.TrapName] = message.TrapSpeed;
        }
        
        /// <summary>
        /// Updates stint best speed trap speed.
        /// </summary>
        private void UpdateStintBestSpeedTrap(BestSpeedTrapUIUpdateMessage message)
        {
            // The stint is found by StintID alone and keyed by trap name, with no car link made.
            StintData stint = _repository.GetOrCreateStint(message.StintID);
            stint.BestSpeedTraps[message.TrapName] = message.TrapSpeed;
        }

        
        /// <summary>
        /// Updates best theoretical lap times from sector message.
        /// </summary>
        private void UpdateBestTheoreticalLapTimes(BestSectorUIUpdateMessage message)
        {
            // Only process if NewTheoreticalBestLap array is not null and has data
            if (message.NewTheoreticalBestLap == null || message.NewTheoreticalBestLap.Length == 0)
            {
                // A null or empty array means no theoretical best was sent, so nothing is written.
                return;
            }
            
            // Update theoretical best for each level where a new value is provided
            (BrivoVik.Core.Definitions.Enums.eBestType bestType, Action update)[] thBestUpdates = {
                (BrivoVik.Core.Definitions.Enums.eBestType.Car, () => { _repository.GetOrCreateCar(message.CarID).BestTheoreticalLapTime = message.NewTheoreticalBestLap[3]; }),
                (BrivoVik.Core.Definitions.Enums.eBestType.Driver, () => { _repository.GetOrCreateDriver(message.CarID, message.BestDriver).BestTheoreticalLapTime = message.NewTheoreticalBestLap[2]; }),
                (BrivoVik.Core.Definitions.Enums.eBestType.Category, () => { _repository.GetOrCreateCategory(message.CategoryID).BestTheoreticalLapTime = message.NewTheoreticalBestLap[4]; }),
                (BrivoVik.Core.Definitions.Enums.eBestType.Overall, () => { _repository.GetBestOverallData().BestTheoreticalLapTime = message.NewTheoreticalBestLap[5]; })
            };
            
            // An entry runs only if the array is longer than the integer value of its best type
            // and the element at that position is positive. Its action then writes the element at
            // its own fixed index. Entries run in array order: car, driver, category, overall.
            foreach ((BrivoVik.Core.Definitions.Enums.eBestType bestType, Action update) in thBestUpdates)
            {
                if (message.NewTheoreticalBestLap.Length > (int)bestType && message.NewTheoreticalBestLap[(int)bestType] > 0)
                {
                    update();
                }
            }
        }
        
        /// <summary>
        /// Handles a user options message by updating XBest configuration.
        /// </summary>
        private void HandleUserOptionsMessage(UserOptionsUIUpdateMessage message)
        {
            // Stores the X quantities behind the XBest statistics; both values are passed through
            // unchecked.
            _repository.SetXBestConfig(message.BestXQuantity, message.BestXPercentQuantity);
        }
        
        /// <summary>
        /// Handles an XBest average message by updating XBest statistics.
        /// </summary>
        private void HandleXBestAverageMessage(XBestAverageUIUpdateMessage message)
        {
            // Invalid calculations and any message type other than Update are ignored.
            if (!message.IsCalculationValid || message.MessageType != XBestAverageUIUpdateMessage.MessageTypeEnum.Update)
            {
                return; // Only process calculation value messages
            }
            
            if (message.CalculationType != XBestAverageUIUpdateMessage.CalculationTypeEnum.XBest && 
                message.CalculationType != XBestAverageUIUpdateMessage.CalculationTypeEnum.XBestPercent)
            {
                return; // Only process XBest or XBestPercent
            }
            
            // Update based on competitor level
            if (message.ValueType != XBestAverageUIUpdateMessage.ValueTypeEnum.Sector && 
                message.ValueType != XBestAverageUIUpdateMessage.ValueTypeEnum.Lap &&
                message.ValueType != XBestAverageUIUpdateMessage.ValueTypeEnum.SpeedTrap)
            {
                return; // Only process lap, sector, or speed trap values
            }
            
            // Only the Car, Driver and DriverInCarInStint levels write anything; other levels are
            // dropped after passing the checks above.
            switch (message.CompetitorLevel)
            {
                case BrivoVik.Core.Definitions.Enums.eCompetitorLevel.Car:
                    // The earlier value-type guard already ensures this condition is true whenever
                    // this line is reached.
                    if ( message.ValueType == XBestAverageUIUpdateMessage.ValueTypeEnum.Lap || message.ValueType == XBestAverageUIUpdateMessage.ValueTypeEnum.Sector || message.ValueType == XBestAverageUIUpdateMessage.ValueTypeEnum.SpeedTrap )
                        UpdateCarXBestAverage(message);
                    break;
                    
                case BrivoVik.Core.Definitions.Enums.eCompetitorLevel.Driver:
                    if ( message.ValueType == XBestAverageUIUpdateMessage.ValueTypeEnum.Lap || message.ValueType == XBestAverageUIUpdateMessage.ValueTypeEnum.Sector || message.ValueType == XBestAverageUIUpdateMessage.ValueTypeEnum.SpeedTrap )
                        UpdateDriverXBestAverage(message);
                    break;
                    
                case BrivoVik.Core.Definitions.Enums.eCompetitorLevel.DriverInCarInStint:
                    if ( message.ValueType == XBestAverageUIUpdateMessage.ValueTypeEnum.Lap || message.ValueType == XBestAverageUIUpdateMessage.ValueTypeEnum.Sector || message.ValueType == XBestAverageUIUpdateMessage.ValueTypeEnum.SpeedTrap )
                        UpdateStintXBestAverage(message);
                    break;
            }
        }
        
        /// <summary>
        /// Updates car XBest average.
        /// </summary>
        private void UpdateCarXBestAverage(XBestAverageUIUpdateMessage message)
        {
            // The car is keyed by ItemID and created if missing.
            CarData car = _repository.GetOrCreateCar(message.ItemID);
            UpdateXBestStatistics(car, message);
        }
        
        /// <summary>
        /// Updates driver XBest average.
        /// </summary>
        private void UpdateDriverXBestAverage(XBestAverageUIUpdateMessage message)
        {
            // The driver is keyed by ItemID and DriverID and created if missing.
            DriverData driver = _repository.GetOrCreateDriver(message.ItemID, message.DriverID);
            UpdateXBestStatistics(driver, message);
        }
        
        /// <summary>
        /// Updates stint XBest average.
        /// </summary>
        private void UpdateStintXBestAverage(XBestAverageUIUpdateMessage message)
        {
            // The stint is found through the car and the driver
            CarData car = _repository.GetCar(message.ItemID);
            // GetCar does not create a record, so XBest values for unknown cars are dropped.
            if (car == null)
            {
                return;
            }
            
            // Take the latest stint of the driver
            StintData stint = car.Stints.Values
                .Where(s => s.DriverId == message.DriverID)
                .OrderByDescending(s => s.StintNumber)
                .FirstOrDefault();
            
            // The stint chosen is this driver's stint with the highest StintNumber; for example,
            // with stints 1 and 3 for the driver, stint 3 is used. If the car has no stint for
            // this driver, nothing is written.
            if (stint != null)
            {
                UpdateXBestStatistics(stint, message);
            }
        }
        
        /// <summary>
        /// Updates XBest statistics for a target.
        /// </summary>
        private void UpdateXBestStatistics(IBestXStatistics target, XBestAverageUIUpdateMessage message)
        {
            // Routes by value type and then by calculation type. Sector averages are written
            // through the interface, while lap and speed trap values go through the type-specific
            // setters below, with SectorName used as the trap key.
            if (message.ValueType == XBestAverageUIUpdateMessage.ValueTypeEnum.Lap)
            {
                if (message.CalculationType == XBestAverageUIUpdateMessage.CalculationTypeEnum.XBest)
                {
                    SetBestXLapsAverage(target, message.AverageValue);
                }
                else if (message.CalculationType == XBestAverageUIUpdateMessage.CalculationTypeEnum.XBestPercent)
                {
                    SetBestXPercentLapsAverage(target, message.AverageValue);
                }
            }
            else if (message.ValueType == XBestAverageUIUpdateMessage.ValueTypeEnum.Sector)
            {
                if (message.CalculationType == XBestAverageUIUpdateMessage.CalculationTypeEnum.XBest)
                {
                    // The message's SectorName is the dictionary key, so a repeat overwrites the
                    // earlier average.
                    target.BestXSectorTimes[message.SectorName] = message.AverageValue;
                }
                else if (message.CalculationType == XBestAverageUIUpdateMessage.CalculationTypeEnum.XBestPercent)
                {
                    target.BestXPercentSectorTimes[message.SectorName] = message.AverageValue;
                }
            }
            else if (message.ValueType == XBestAverageUIUpdateMessage.ValueTypeEnum.SpeedTrap)
            {
                if (message.CalculationType == XBestAverageUIUpdateMessage.CalculationTypeEnum.XBest)
                {
                    SetBestXSpeedTrapSpeed(target, message.SectorName, message.AverageValue);
                }
                else if (message.CalculationType == XBestAverageUIUpdateMessage.CalculationTypeEnum.XBestPercent)
                {
                    SetBestXPercentSpeedTrapSpeed(target, message.SectorName, message.AverageValue);
                }
            }
        }
        
        /// <summary>
        /// Sets BestXLapsAverage property on a target.
        /// </summary>
        private void SetBestXLapsAverage(IBestXStatistics target, double value)
        {
            // Only CarData, DriverData and StintData are handled; any other IBestXStatistics
            // implementation is left unchanged without an error.
            switch (target)
            {
                case CarData car:
                    car.BestXLapsAverage = value;
                    break;
                case DriverData driver:
                    driver.BestXLapsAverage = value;
                    break;
                case StintData stint:
                    stint.BestXLapsAverage = value;
                    break;
            }
        }
        
        /// <summary>
        /// Sets BestXPercentLapsAverage property on a target.
        /// </summary>
        private void SetBestXPercentLapsAverage(IBestXStatistics target, double value)
        {
            // Same dispatch as SetBestXLapsAverage; targets of any other type are skipped.
            switch (target)
            {
                case CarData car:
                    car.BestXPercentLapsAverage = value;
                    break;
                case DriverData driver:
                    driver.BestXPercentLapsAverage = value;
                    break;
                case StintData stint:
                    stint.BestXPercentLapsAverage = value;
                    break;
            }
        }
        
        /// <summary>
        /// Sets BestXSpeedTrapSpeed property on a target.
        /// </summary>
        private void SetBestXSpeedTrapSpeed(IBestXStatistics target, string trapName, double value)
        {
            // The trap name becomes the key in the target's speed dictionary, and a repeat
            // overwrites the earlier value.
            switch (target)
            {
                case CarData car:
                    car.BestXSpeedTrapSpeeds[trapName] = value;
                    break;
                case DriverData driver:
                    driver.BestXSpeedTrapSpeeds[trapName] = value;
                    break;
                case StintData stint:
                    stint.BestXSpeedTrapSpeeds[trapName] = value;
                    break;
            }
        }
        
        /// <summary>
        /// Sets BestXPercentSpeedTrapSpeed property on a target.
        /// </summary>
        private void SetBestXPercentSpeedTrapSpeed(IBestXStatistics target, string trapName, double value)
        {
            // Same dispatch as SetBestXSpeedTrapSpeed, but writes to the percent-based dictionary.
            switch (target)
            {
                case CarData car:
                    car.BestXPercentSpeedTrapSpeeds[trapName] = value;
                    break;
                case DriverData driver:
                    driver.BestXPercentSpeedTrapSpeeds[trapName] = value;
                    break;
                case StintData stint:
                    stint.BestXPercentSpeedTrapSpeeds[trapName] = value;
                    break;
            }
        }

        /// <summary>
        /// Updates car track limits state.
        /// </summary>
        private void UpdateTrackLimits(TrackLimitsWarningUIUpdateMessage message)
        {
            // The car is created even when neither branch below changes anything.
            CarData car = _repository.GetOrCreateCar(message.ItemID);
            
            // Reset takes priority over the warning type and sets the count to zero.
            if (message.Reset)
            {
                car.TrackLimitsCount = 0;
            }
            else if (message.WarningType == "TLW")
            {
                // The message count is stored as an absolute value, not added, so a repeated
                // message leaves the same count.
                car.TrackLimitsCount = message.CountForWarningType;
            }
        }

        /// <summary>
        /// Updates driver track limits state.
        /// </summary>
        private void UpdateDriverTrackLimits(DriverTrackLimitsWarningUIUpdateMessage message)
        {
            // The driver record is created if missing, keyed by ItemID and DriverID.
            DriverData driver = _repository.GetOrCreateDriver(message.ItemID, message.DriverID);
            
            // Only the TLW warning type changes the count; other types leave it as it is.
            if (message.WarningType == "TLW")
            {
                driver.TrackLimitsCount = message.CountForWarningType;
            }
        }
        
        /// <summary>
        /// Updates the message count for a specific message type.
        /// </summary>
        private void UpdateMessageCount(string messageType)
        {
            // TryGetValue leaves currentCount at 0 for a new type, so the first message of a type
            // stores 1 and the next stores 2.
            _messageCounters.TryGetValue(messageType, out int currentCount);
            _messageCounters[messageType] = currentCount + 1;
        }
        
        /// <summary>
        /// Raises the statistics updated event.
        /// </summary>
        private void RaiseStatisticsUpdated(string lastMessageType)
        {
            // Each event gets a fresh copy of the counters plus the type name of the message just
            // handled.
            StatisticsUpdated?.Invoke(this, new MessageStatisticsEventArgs(GetMessageStatistics(), lastMessageType));
        }
        
        /// <summary>
        /// Executes an action with error handling.
        /// </summary>
        private void SafeExecute(Action action, string messageType)
        {
            // Only ArgumentException and its subclasses are caught and logged; every other
            // exception propagates to ProcessMessage's caller.
            try
            {
                action();
            }
            catch (ArgumentException ex)
            {
                // The context names ProcessMessage, the public entry point, and the message type
                // identifies which handler failed.
                _exceptionLogger.LogException(ex, "MessageProcessor.ProcessMessage", messageType);
            }
        }
    }
}
