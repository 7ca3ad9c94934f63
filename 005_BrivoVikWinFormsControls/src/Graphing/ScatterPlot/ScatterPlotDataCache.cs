/*
 * Caches per-car lap and stint data for scatter-plot charts, built from UI update messages, and
 * passes those messages on to registered subscribers. Every message enters through
 * ReceiveUIUpdateMessage. A reset message clears all state. Track, car, category, driver-option,
 * driver-override, yellow-flag and reset messages are kept so that a subscriber registering late
 * can be caught up. ApplyDataUpdate turns lap, sector, speed-trap, gap, position, validation, tag,
 * stint and car-status messages into named properties on lap and stint items. All collections are
 * guarded by _syncLock, and subscribers are called on a copy of the list after the lock is
 * released.
 */
using BeldeVel.Core.NETStandard.Extensions;
using BrivoVik.Core;
using BrivoVik.Core.Definitions.Enums;
using BrivoVik.Core.Definitions.UIUpdate.Implementations;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using BrivoVik.Core.Definitions.UIUpdate.Database;
using System;
using System.Collections.Generic;
using System.Linq;
using NLog;
using System.Windows.Forms;

namespace BrivoVik.WinFormsControls.Graphing.ScatterPlot;

public sealed class ScatterPlotDataCache : IUIUpdateControl
{
        private static readonly BeldeVel.Core.NETStandard.Logging.ExtendedLogger _logger = LogManager.LogFactory.GetCurrentClassLogger<BeldeVel.Core.NETStandard.Logging.ExtendedLogger>();

    /// <summary>
    /// Sentinel driver name: AssignDriverIfUnknown treats a lap holding this value, or a message
    /// carrying it, the same as having no driver at all.
    /// </summary>
    private const string UnknownDriverName = "%^&*&^%";

    /// <summary>
    /// Points at the most recently constructed cache, because each constructor call overwrites it.
    /// </summary>
    public static ScatterPlotDataCache Instance { get; private set; }
    /// <summary>
    /// Messages replayed to new subscribers. A reset clears this list and then adds itself, so
    /// after a reset the list starts with that reset message.
    /// </summary>
    private readonly List<IUIUpdateMessage> _nonDataMessages = [];
    private readonly Dictionary<string, List<ScatterPlotLapItem>> _lapsByCar = [];
    private readonly Dictionary<string, List<ScatterPlotStintItem>> _stintsByCar = [];
    /// <summary>
    /// Last overall and class positions per car. ApplyDataUpdate copies them onto laps that arrive
    /// later.
    /// </summary>
    private readonly Dictionary<string, ScatterPlotCarDataState> _carStates = [];
    /// <summary>
    /// Latest status per car. GetLap uses it only to set the in-lap and out-lap flags of a lap that
    /// is being created.
    /// </summary>
    private readonly Dictionary<string, eCarStatus> _carStatuses = [];

    private readonly List<IScatterPlotDataCacheSubscriber> _subscribers = [];
    private readonly object _syncLock = new();
    private readonly Guid _controlId = Guid.NewGuid();

    private sealed class ScatterPlotCarDataState
    {
        /// <summary>
        /// int.MaxValue means no position message has been seen for this car yet. Lap messages then
        /// fall back to the position they carry.
        /// </summary>
        public int LastPosition { get; set; } = int.MaxValue;
        public int LastClassPosition { get; set; } = int.MaxValue;
    }

    public ScatterPlotDataCache()
    {
        Instance = this;
    }

    /// <summary>
    /// Adding the same subscriber twice is ignored. The catch-up is coalesced under the lock but
    /// delivered after the lock is released, as one bulk message with an empty source id. It holds
    /// only the stored non-data messages; lap and stint data are available through GetLapList and
    /// GetStintList.
    /// </summary>
    public void RegisterSubscriber(IScatterPlotDataCacheSubscriber subscriber)
    {
        if (subscriber == null)
        {
            return;
        }

        List<IUIUpdateMessage> catchUp;
        lock (_syncLock)
        {
            if (!_subscribers.Contains(subscriber))
            {
                _subscribers.Add(subscriber);
            }

            catchUp = CoalesceNonDataMessages(_nonDataMessages);
        }

        if (catchUp.Count > 0)
        {
            SendToSubscriber(subscriber, new BulkRefreshDataUIUpdateMessage(Guid.Empty, catchUp, eBulkMessageSource.Undefined));
        }
    }

    /// <summary>
    /// Returns a new list, so callers can enumerate it while updates continue. Asking for an
    /// unknown car also registers an empty list for it.
    /// </summary>
    public List<ScatterPlotLapItem> GetLapList(string carId)
    {
        if (string.IsNullOrWhiteSpace(carId))
        {
            return [];
        }

        lock (_syncLock)
        {
            return [.. GetOrCreateLapList(carId)];
        }
    }

    public List<ScatterPlotStintItem> GetStintList(string carId)
    {
        if (string.IsNullOrWhiteSpace(carId))
        {
            return [];
        }

        lock (_syncLock)
        {
            return [.. GetOrCreateStintList(carId)];
        }
    }

    /// <summary>
    /// Does not lock. Callers must already hold _syncLock, as every caller in this class does.
    /// </summary>
    private List<ScatterPlotLapItem> GetOrCreateLapList(string carId)
    {
        if (!_lapsByCar.TryGetValue(carId, out var list))
        {
            list = [];
            _lapsByCar[carId] = list;
        }

        return list;
    }

    private List<ScatterPlotStintItem> GetOrCreateStintList(string carId)
    {
        if (!_stintsByCar.TryGetValue(carId, out var list))
        {
            list = [];
            _stintsByCar[carId] = list;
        }

        return list;
    }

    private ScatterPlotCarDataState GetCarState(string carId)
    {
        lock (_syncLock)
        {
            if (!_carStates.TryGetValue(carId, out var state))
            {
                state = new ScatterPlotCarDataState();
                _carStates[carId] = state;
            }

            return state;
        }
    }

    /// <summary>
    /// Finds a lap by its id, or appends a new one. The lap number is rewritten each time, so a
    /// renumbered lap can break the order, and EnsureLapListSorted is then asked to rescan the
    /// whole list. Must run under _syncLock.
    /// </summary>
    private ScatterPlotLapItem GetLap(string carId, Guid lapId, int lapNumber, Guid stintId)
    {
        var laps = GetOrCreateLapList(carId);
        var lap = laps.FirstOrDefault(x => x.LapId == lapId);
        bool newLapAdded = false;
        if (lap == null)
        {
            lap = new ScatterPlotLapItem(lapId, stintId, lapNumber);
            laps.Add(lap);
            newLapAdded = true;
        }

        lap.LapNumber = lapNumber;
        lap.Properties["Lap Number"] = lapNumber;

        EnsureLapListSorted(laps, newLapAdded);

        // Only a newly created lap takes its flags from the stored car status, for example In_Pit
        // marks it as an in lap. Later lap messages overwrite both flags.
        if (newLapAdded && _carStatuses.TryGetValue(carId, out var carStatus))
        {
            lap.IsInLap = carStatus == eCarStatus.In_Pit || carStatus == eCarStatus.On_Track_In_Lap;
            lap.IsOutLap = carStatus == eCarStatus.Out_Pit || carStatus == eCarStatus.On_Track_Out_Lap;
        }

        return lap;
    }

    /// <summary>
    /// When an item was just appended in order, only the last pair is checked. Otherwise the list
    /// is scanned and sorted once on the first inversion. Example: laps 1, 2, 4 followed by a new
    /// lap 3 fail the last-pair check because 4 &gt; 3, the scan finds the inversion, and the list
    /// is sorted to 1, 2, 3, 4.
    /// </summary>
    private static void EnsureLapListSorted(List<ScatterPlotLapItem> laps, bool newLapAdded)
    {
        if (laps == null || laps.Count < 2)
        {
            return;
        }

        if (newLapAdded)
        {
            int lastIndex = laps.Count - 1;
            if (laps[lastIndex - 1].LapNumber <= laps[lastIndex].LapNumber)
            {
                return;
            }
        }

        for (int i = 1; i < laps.Count; i++)
        {
            if (laps[i - 1].LapNumber > laps[i].LapNumber)
            {
                laps.Sort((x, y) => x.LapNumber.CompareTo(y.LapNumber));
                return;
            }
        }
    }

    private ScatterPlotLapItem GetLapByNumber(string carId, int lapNumber)
    {
        var laps = GetOrCreateLapList(carId);
        return laps.FirstOrDefault(x => x.LapNumber == lapNumber);
    }

    /// <summary>
    /// Same find-or-append-then-keep-sorted pattern as GetLap, keyed by stint number instead of an
    /// id.
    /// </summary>
    private ScatterPlotStintItem GetStint(string carId, int stintNumber)
    {
        var stints = GetOrCreateStintList(carId);
        var stint = stints.FirstOrDefault(x => x.StintNumber == stintNumber);
        bool newStintAdded = false;
        if (stint == null)
        {
            stint = new ScatterPlotStintItem(stintNumber);
            stints.Add(stint);
            newStintAdded = true;
        }

        EnsureStintListSorted(stints, newStintAdded);

        return stint;
    }

    private static void EnsureStintListSorted(List<ScatterPlotStintItem> stints, bool newStintAdded)
    {
        if (stints == null || stints.Count < 2)
        {
            return;
        }

        if (newStintAdded)
        {
            int lastIndex = stints.Count - 1;
            if (stints[lastIndex - 1].StintNumber <= stints[lastIndex].StintNumber)
            {
                return;
            }
        }

        for (int i = 1; i < stints.Count; i++)
        {
            if (stints[i - 1].StintNumber > stints[i].StintNumber)
            {
                stints.Sort((x, y) => x.StintNumber.CompareTo(y.StintNumber));
                return;
            }
        }
    }

    /// <summary>
    /// Rejects both values that IsValid refuses and zero or negative values. Times and speeds are
    /// stored only when this passes.
    /// </summary>
    private static bool IsPositiveAndValid(double value)
    {
        return value.IsValid() && value > 0;
    }

    /// <summary>
    /// Fills in the driver only when the lap has none (empty, whitespace or the sentinel) and the
    /// message has a real name. A driver set earlier is never replaced here.
    /// </summary>
    private static void AssignDriverIfUnknown(ScatterPlotLapItem lap, string driverId)
    {
        bool lapAlreadyHasDriver = !string.IsNullOrWhiteSpace(lap.DriverName)
            && lap.DriverName != UnknownDriverName;
        bool messageHasDriver = !string.IsNullOrWhiteSpace(driverId)
            && driverId != UnknownDriverName;
        if (lapAlreadyHasDriver || !messageHasDriver)
        {
            return;
        }

        lap.DriverName = driverId;
    }

    /// <summary>
    /// Holds _syncLock for the whole switch, so the unlocked list helpers are safe to call. Message
    /// types not listed here change no cached data.
    /// </summary>
    private void ApplyDataUpdate(IUIUpdateMessage message)
    {
        lock (_syncLock)
        {
            switch (message)
            {
                case LapUIUpdateMessage lapMsg:
                {
                    // A lap message with an invalid elapsed time or a lap time that is not
                    // positive is dropped before any lap item is created.
                    if (!lapMsg.ElapsedTime.IsValid() || !IsPositiveAndValid(lapMsg.Laptime))
                    {
                        break;
                    }

                    var lap = GetLap(lapMsg.ItemID, lapMsg.LapID, lapMsg.LapNumber, lapMsg.StintID);
                    lap.Properties["Elapsed Time"] = lapMsg.ElapsedTime;
                    lap.Properties["Lap Time"] = lapMsg.Laptime;
                    lap.Properties["Number Of Cars Passed"] = lapMsg.NumberOfCarsPassed;
                    lap.Properties["Number Of Cars Passed By"] = lapMsg.NumberOfCarsPassedBy;
                    lap.IsInLap = lapMsg.IsInLap;
                    lap.IsOutLap = lapMsg.IsOutLap;
                    lap.IsTrackLimits = lapMsg.IsTrackLimits;
                    // Unlike sector and speed-trap messages, a lap message always replaces the
                    // driver name.
                    lap.DriverName = lapMsg.DriverName;
                    var carState = GetCarState(lapMsg.ItemID);
                    // A position remembered from a PositionUIUpdateMessage wins over the one
                    // carried by the lap message. The carried value is used only when it is above
                    // zero.
                    if (carState.LastPosition != int.MaxValue)
                    {
                        lap.Properties["Position"] = carState.LastPosition;
                    }
                    else if (lapMsg.Position > 0)
                    {
                        lap.Properties["Position"] = lapMsg.Position;
                    }

                    if (carState.LastClassPosition != int.MaxValue)
                    {
                        lap.Properties["Class Position"] = carState.LastClassPosition;
                    }
                    else if (lapMsg.PositionInClass > 0)
                    {
                        lap.Properties["Class Position"] = lapMsg.PositionInClass;
                    }

                    break;
                }

                case LapValidationUIUpdateMessage validationMsg:
                {
                    // Matches by lap number, not lap id, and creates nothing. A validation for a
                    // lap not yet cached is lost.
                    var lap = GetLapByNumber(validationMsg.ItemID, validationMsg.LapNumber);
                    if (lap != null)
                    {
                        // Only the Out status sets the track-limits flag. Any other status clears
                        // it.
                        lap.IsTrackLimits = validationMsg.ValidationStatus == LapValidationStatus.Out;
                    }

                    break;
                }

                case LapNumericTagUIUpdateMessage lapTag:
                {
                    var laps = GetLapList(lapTag.ItemID);
                    var lap = laps.FirstOrDefault(x => x.LapId == lapTag.LapID);
                    if (lap == null)
                    {
                        break;
                    }
                    // The tag type id, turned into a string, becomes the property name, so each
                    // tag type is stored as its own chart property.
                    lap.Properties[lapTag.TagTypeID.ToString()] = lapTag.TagValue;
                    break;
                }

                case SectorUIUpdateMessage sectorMsg:
                {
                    // The lap is created before the sector time is checked, so a rejected time
                    // still leaves a lap entry, possibly with its driver filled in.
                    var lap = GetLap(sectorMsg.ItemID, sectorMsg.LapID, sectorMsg.LapNumber, sectorMsg.StintID);
                    AssignDriverIfUnknown(lap, sectorMsg.DriverName);
                    // The property name comes from the sector name, for example sector "S1" gives
                    // "S1 Time".
                    var propertyName = sectorMsg.SectorName + " Time";
                    if (IsPositiveAndValid(sectorMsg.SectorTime))
                    {
                        lap.Properties[propertyName] = sectorMsg.SectorTime;
                    }
                    break;
                }

                case SpeedTrapUIUpdateMessage speedMsg:
                {
                    var lap = GetLap(speedMsg.ItemID, speedMsg.LapID, speedMsg.LapNumber, speedMsg.StintID);
                    AssignDriverIfUnknown(lap, speedMsg.DriverName);
                    // The property name comes from the trap name plus " Top Speed". Zero or
                    // invalid speeds are not stored.
                    var propertyName = speedMsg.TrapName + " Top Speed";
                    if (IsPositiveAndValid(speedMsg.TrapSpeed))
                    {
                        lap.Properties[propertyName] = speedMsg.TrapSpeed;
                    }
                    break;
                }

                case GapUIUpdateMessage gapMsg:
                {
                    // Only Update-type gap messages with a valid gap are stored. Overall gaps and
                    // class gaps go to separate properties.
                    if (gapMsg.GapUpdateType != eGapUpdateType.Update || !gapMsg.Gap.IsValid())
                    {
                        break;
                    }
                    var lap = GetLap(gapMsg.ItemID, gapMsg.LapID, gapMsg.LapNumber, gapMsg.StintID);
                    string propertyName = gapMsg.GapType == GapUIUpdateMessage.PositionType.Overall
                        ? "Gap To Leader"
                        : "Gap To Class Leader";
                    lap.Properties[propertyName] = gapMsg.Gap;
                    break;
                }

                case PositionUIUpdateMessage positionMsg:
                {
                    // A position needs a value above zero and at least one cached lap. It is
                    // written to the last lap in the sorted list, which has the highest lap
                    // number, and is remembered for laps that arrive later.
                    if (positionMsg.Position <= 0)
                    {
                        break;
                    }
                    var laps = GetLapList(positionMsg.ItemID);
                    if (laps.Count == 0)
                    {
                        break;
                    }
                    var latestLap = laps.Last();
                    var carState = GetCarState(positionMsg.ItemID);
                    string propertyName = "Position";
                    if (positionMsg.PosType == PositionUIUpdateMessage.PositionType.Overall)
                    {
                        carState.LastPosition = positionMsg.Position;
                    }
                    else
                    {
                        propertyName = "Class Position";
                        carState.LastClassPosition = positionMsg.Position;
                    }

                    latestLap.Properties[propertyName] = positionMsg.Position;
                    break;
                }
                case CarStatusUIUpdateMessage carStatusMsg:
                {
                    _carStatuses[carStatusMsg.ItemID] = carStatusMsg.CarStatus;
                    break;
                }
                case StintUIUpdateMessage stintMsg:
                {
                    // Message stint numbers are shifted up by one. Example: StintNumber 0 is
                    // stored as stint 1, which also passes the greater-than-zero check below.
                    var stint = GetStint(stintMsg.ItemID, stintMsg.StintNumber + 1);
                    stint.DriverName = stintMsg.DriverID;
                    if (stint.StintNumber > 0)
                    {
                        stint.Properties["Stint Number"] = stint.StintNumber;
                    }
                    if (stintMsg.TotalNumberOfLaps > 0)
                    {
                        stint.Properties["Number Of Laps In Stint"] = stintMsg.TotalNumberOfLaps;
                    }
                    stint.Properties["Laptime Degradation"] = stintMsg.LaptimeDegradation;
                    if (IsPositiveAndValid(stintMsg.SanitizedAverageLaptime))
                    {
                        stint.Properties["Sanitized Average Laptime"] = stintMsg.SanitizedAverageLaptime;
                    }
                    if (IsPositiveAndValid(stintMsg.AverageLaptime))
                    {
                        stint.Properties["Average Laptime"] = stintMsg.AverageLaptime;
                    }

                    // The stint id is stored so that driver overrides can find this stint by id.
                    stint.StintId = stintMsg.StintID;

                    break;
                }
                // Renames the driver on every cached lap of the given stint and on the stint
                // itself. Laps and stints cached later are not changed by this message.
                case DriverOverrideUIUpdateMessage driverOverrideMessage:
                {
                        var laps = GetLapList(driverOverrideMessage.ItemID);
                        foreach (var lap in laps.Where(x => x.StintId == driverOverrideMessage.StintID))
                        {
                                lap.DriverName = driverOverrideMessage.DriverID;
                        }

                        var stint = GetStintList(driverOverrideMessage.ItemID)
                                .FirstOrDefault(x => x.StintId == driverOverrideMessage.StintID);
                        if (stint != null)
                        {
                                stint.DriverName = driverOverrideMessage.DriverID;
                        }

                        break;
                }
            }
        }
    }

    /// <summary>
    /// Builds the key used to keep only the latest message of each kind. A null key means every
    /// copy is kept, which covers car messages and any type not listed. Overrides are keyed per car
    /// and stint, driver options per car and driver.
    /// </summary>
    private static string GetNonDataCoalesceKey(IUIUpdateMessage message)
    {
        return message switch
        {
            TrackUIUpdateMessage => "TrackUIUpdateMessage",
            CarUIUpdateMessage _ => null,
            CategoryUIUpdateMessage categoryMsg => $"{nameof(CategoryUIUpdateMessage)}:{categoryMsg.ItemID}",
            DriverOptionsUIUpdateMessage driverOptionsMsg => $"{nameof(DriverOptionsUIUpdateMessage)}:{driverOptionsMsg.ItemID}:{driverOptionsMsg.DriverID}",
            DriverOverrideUIUpdateMessage driverOverrideMsg => $"{nameof(DriverOverrideUIUpdateMessage)}:{driverOverrideMsg.ItemID}:{driverOverrideMsg.StintID}",
            YellowFlagSegmentUIUpdateMessage yellowFlagMsg => $"{nameof(YellowFlagSegmentUIUpdateMessage)}:{yellowFlagMsg.ID}",
            ResetUIUpdateMessage => nameof(ResetUIUpdateMessage),
            _ => null
        };
    }

    /// <summary>
    /// Keeps the last message for each key, at the position of that last occurrence, plus every
    /// unkeyed message, and restores arrival order. Example: Track(0), Car(1), Track(2) becomes
    /// Car(1), Track(2).
    /// </summary>
    private static List<IUIUpdateMessage> CoalesceNonDataMessages(IEnumerable<IUIUpdateMessage> messages)
    {
        var indexedLatest = new Dictionary<string, (int Index, IUIUpdateMessage Message)>();
        var trackedMessages = new List<(int Index, IUIUpdateMessage Message)>();
        int index = 0;

        foreach (var message in messages)
        {
            var key = GetNonDataCoalesceKey(message);
            if (key == null)
            {
                trackedMessages.Add((index++, message));
                continue;
            }

            indexedLatest[key] = (index++, message);
        }

        var ordered = new List<(int Index, IUIUpdateMessage Message)>(indexedLatest.Count + trackedMessages.Count);
        ordered.AddRange(indexedLatest.Values);
        ordered.AddRange(trackedMessages);
        ordered.Sort((a, b) => a.Index.CompareTo(b.Index));

        return [.. ordered.Select(x => x.Message)];
    }

    /// <summary>
    /// Picks the messages that describe the session rather than lap data. These are the ones stored
    /// for replay to late subscribers.
    /// </summary>
    private static bool ShouldIncludeInNonDataMessages(IUIUpdateMessage message)
    {
        return (message is TrackUIUpdateMessage or CarUIUpdateMessage or CategoryUIUpdateMessage ||
                message is DriverOptionsUIUpdateMessage || message is DriverOverrideUIUpdateMessage ||
                message is YellowFlagSegmentUIUpdateMessage || message is ResetUIUpdateMessage);
    }

    private void AddNonDataMessages(IEnumerable<IUIUpdateMessage> messages)
    {
        foreach (var message in messages)
        {
            if (ShouldIncludeInNonDataMessages(message))
            {
                _nonDataMessages.Add(message);
            }
        }
    }

    public void UnregisterSubscriber(IScatterPlotDataCacheSubscriber subscriber)
    {
        if (subscriber == null)
        {
            return;
        }

        lock (_syncLock)
        {
            _subscribers.Remove(subscriber);
        }
    }

    /// <summary>
    /// Returns only the subscribers that also implement IReportJsonChartProvider, copied under the
    /// lock.
    /// </summary>
    public List<IReportJsonChartProvider> GetSubscribersSnapshot()
    {
        lock (_syncLock)
        {
            return [.. _subscribers.OfType<IReportJsonChartProvider>()];
        }
    }

    /// <summary>
    /// Null messages are ignored. A bulk message has each item applied to the cache, and then the
    /// whole bulk is forwarded once to each subscriber instead of item by item.
    /// </summary>
    public void ReceiveUIUpdateMessage(IUIUpdateMessage anUpdateMessage)
    {
        if (anUpdateMessage == null)
        {
            return;
        }

        if (anUpdateMessage is BulkRefreshDataUIUpdateMessage bulk)
        {
            foreach (var item in bulk.ListOfUIUpdateMessages)
            {
                try
                {
                    // Failures are logged per item, so one bad item does not stop the rest of the
                    // bulk from being applied.
                    ProcessUpdateForCache(item);
                }
                catch (Exception ex)
                {
                        _logger.Error(ex,"{5D8E2F0A-9C13-4B67-8E24-A1F7D3B6C450}",
                        "Error applying a bulk update message item of type " + (item?.GetType().Name ?? "null") +
                        " to the scatter plot data cache");
                }
            }

            List<IScatterPlotDataCacheSubscriber> subscribers;
            lock (_syncLock)
            {
                // Copying the list lets subscribers register or unregister during delivery without
                // affecting the loop, and no subscriber code runs while the lock is held.
                subscribers = [.. _subscribers];
            }

            foreach (var sub in subscribers)
            {
                SendToSubscriber(sub, bulk);
            }

            return;
        }

        ReceiveSingleUIUpdateMessage(anUpdateMessage);
    }

    /// <summary>
    /// Storage path for bulk items: reset handling and non-data storage happen under the lock, then
    /// ApplyDataUpdate takes the lock again. No subscriber is notified here.
    /// </summary>
    private void ProcessUpdateForCache(IUIUpdateMessage anUpdateMessage)
    {
        if (anUpdateMessage == null)
        {
            return;
        }

        lock (_syncLock)
        {
            // The reset clears state before it is added to _nonDataMessages, so a replay to late
            // subscribers starts with that reset.
            if (anUpdateMessage is ResetUIUpdateMessage)
            {
                _lapsByCar.Clear();
                _stintsByCar.Clear();
                _carStates.Clear();
                _carStatuses.Clear();
                _nonDataMessages.Clear();
            }

            if (ShouldIncludeInNonDataMessages(anUpdateMessage))
            {
                _nonDataMessages.Add(anUpdateMessage);
            }
        }

        ApplyDataUpdate(anUpdateMessage);
    }

    /// <summary>
    /// Same reset and storage steps as ProcessUpdateForCache. It also snapshots the subscriber list
    /// in the same locked section, applies the data, and then forwards the message.
    /// </summary>
    private void ReceiveSingleUIUpdateMessage(IUIUpdateMessage anUpdateMessage)
    {
        List<IScatterPlotDataCacheSubscriber> subscribers;
        lock (_syncLock)
        {
            if (anUpdateMessage is ResetUIUpdateMessage)
            {
                _lapsByCar.Clear();
                _stintsByCar.Clear();
                _carStates.Clear();
                _carStatuses.Clear();
                _nonDataMessages.Clear();
            }

            if (ShouldIncludeInNonDataMessages(anUpdateMessage))
            {
                _nonDataMessages.Add(anUpdateMessage);
            }

            subscribers = [.. _subscribers];
        }

        ApplyDataUpdate(anUpdateMessage);

        foreach (var subscriber in subscribers)
        {
            SendToSubscriber(subscriber, anUpdateMessage);
        }
    }

    /// <summary>
    /// Catches and logs each subscriber's exception, so one failing subscriber does not prevent
    /// delivery to the rest.
    /// </summary>
    private static void SendToSubscriber(
        IScatterPlotDataCacheSubscriber subscriber,
        IUIUpdateMessage message)
    {
        try
        {
            subscriber.ReceiveScatterPlotUpdateMessage(message);
        }
        catch (Exception ex)
        {
                _logger.Error(ex,"{B6C0A1D4-7E52-4F0B-9A38-DD46F1C2E981}",
                "Scatter plot subscriber threw while receiving an update message; remaining subscribers still notified");
        }
    }

    public List<IUIUpdateMessage> GetInitializationMessages(Guid aTargetControlID)
    {
        return null;
    }

    public List<IUIUpdateMessage> BroadcastUIUpdateMessages()
    {
        return null;
    }

    public void PaintControl(SessionStatusUIUpdateMessage aSessionUIUpdateMessage, bool aFlashFlag)
    {
    }

    /// <summary>
    /// Requests lap validations, yellow flags, messages and lap numeric tags, all tagged with this
    /// cache's control id. The tag request lists the tag ids from Globals.LAP_NUMERIC_TAG_INFOS.
    /// </summary>
    public DatabaseRequest[] GetDatabaseRequests()
    {
        return
        [
            new DatabaseRequest(
                eDatabaseRequestType.LapValidations,
                [],
                _controlId),
            new DatabaseRequest(
                eDatabaseRequestType.YellowFlags,
                [],
                _controlId),
            new DatabaseRequest(
                eDatabaseRequestType.Messages,
                [],
                _controlId),
            new DatabaseRequest(
                eDatabaseRequestType.LapNumericTags,
                Globals.LAP_NUMERIC_TAG_INFOS.Select(x => x.IDString).ToArray(),
                _controlId)
        ];
    }

    public List<IUIDbMessage> GetDatabaseMessages()
    {
        return null;
    }

    /// <summary>
    /// Declares that updates are delivered on the UI thread and that initialization arrives in
    /// bulk. RequiresPaint is false because PaintControl draws nothing.
    /// </summary>
    public bool RunsInUIThread => true;
    public Guid ControlID => _controlId;
    public bool UseBulkInitialization => true;
    public bool RequiresPaint => false;
    public bool ReinitializationFlag { get; set; }
}
