/*
 * Turns raw loop crossings of each car into sector times and speed-trap speeds, for sectors and
 * traps defined by hand in connection options. Initialize parses these definitions and works out
 * how many times each loop's stored crossing time may be read; GetSectors and GetSpeedTraps report
 * the definitions. For each crossing, ProcessExternalLoopCrossing first computes messages for
 * every sector or trap that ends at that loop, using earlier stored times. It then stores the new
 * time and discards stored times that have been read as often as the definitions allow. Crossing
 * times and read counts are shared per car across all sectors and traps; Reset clears them but
 * keeps the definitions.
 */
using System.Globalization;
using BrivoVik.Core.Definitions.DataContainers;
using GalveZa.Core.Definitions.Communication.Messages;

namespace BrivoVik.Core.CS.CommunicationInterfaces.MessageParsers;

public class BaseDoubleFeedManager
{
    /// <summary>
    /// Each option value is split on semicolons. Two parts make a sector from a start loop to an
    /// end loop, three parts make a speed trap whose third part is its length, and an even count
    /// above three makes a sector of alternating start and end loops. Other counts, or a length
    /// that is not a finite positive number in invariant culture, add nothing. Speed traps get
    /// consecutive indexes from startingIndexForSpeedTraps in the order they are accepted.
    /// </summary>
    public void Initialize(BaseCommunicationInterfaceOptions? options, int startingIndexForSpeedTraps)
    {
        if (options?.AdditionalConnectionInformation == null)
            return;
        foreach (var keyValuePair in options.AdditionalConnectionInformation)
            if (keyValuePair.Value != null)
            {
                var lineSplitted = keyValuePair.Value.Split(';');
                var startTimeLine = new List<string>();
                var endTimeLine = new List<string>();
                switch (lineSplitted.Length)
                {
                    case 2:
                        startTimeLine.Add(lineSplitted[0].Trim());
                        endTimeLine.Add(lineSplitted[1].Trim());
                        _sectors.Add(new ManualSectorDefinition(keyValuePair.Key, startTimeLine, endTimeLine));
                        break;

                    case 3:
                        startTimeLine.Add(lineSplitted[0].Trim());
                        endTimeLine.Add(lineSplitted[1].Trim());
                        if (double.TryParse(lineSplitted[2], NumberStyles.Any, CultureInfo.InvariantCulture, out var speedTrapLength) && double.IsFinite(speedTrapLength) && speedTrapLength > 0)
                        {
                            _speedTraps.Add(new ManualSpeedTrapDefinition(keyValuePair.Key, startTimeLine[0], endTimeLine[0], speedTrapLength, startingIndexForSpeedTraps));
                            startingIndexForSpeedTraps++;
                        }

                        break;

                    default:
                        // Even parts go to the start loops and odd parts to the end loops,
                        // untrimmed, so "A;B;C;D" gives starts A and C and ends B and D, timed as
                        // B minus A plus D minus C.
                        if (lineSplitted.Length > 3 && lineSplitted.Length % 2 == 0)
                        {
                            for (var i = 0; i < lineSplitted.Length; i++)
                                if (i % 2 != 0)
                                    endTimeLine.Add(lineSplitted[i]);
                                else
                                    startTimeLine.Add(lineSplitted[i]);
                            _sectors.Add(new ManualSectorDefinition(keyValuePair.Key, startTimeLine, endTimeLine));
                        }

                        break;
                }

                // Usage counts are rebuilt after each entry so they match the definitions added so
                // far.
                ResetLoopUsageCount();
            }
    }

    /// <summary>
    /// Counts, per loop, how many reads of its stored crossing time the definitions can make before
    /// ClearTimes may drop it: every sector start, every sector end but the last, and both loops of
    /// each speed trap. A sector's last end is left out because crossing it uses the live time.
    /// Example: sectors "A;B" and "A;B;C;D" plus trap "B;C;200" give A 2, B 2 and C 2, and D gets
    /// no count.
    /// </summary>
    private void ResetLoopUsageCount()
    {
        _loopUsageCount.Clear();
        foreach (var manualSectorDefinition in _sectors)
        {
            foreach (var timelineId in manualSectorDefinition.StartTimeLine)
                if (_loopUsageCount.ContainsKey(timelineId))
                    _loopUsageCount[timelineId]++;
                else
                    _loopUsageCount[timelineId] = 1;

            foreach (var timelineId in manualSectorDefinition.EndTimeLine.Take(manualSectorDefinition.EndTimeLine.Count - 1))
                if (_loopUsageCount.ContainsKey(timelineId))
                    _loopUsageCount[timelineId]++;
                else
                    _loopUsageCount[timelineId] = 1;
        }

        foreach (var manualSplitDefinition in _speedTraps)
        {
            if (_loopUsageCount.ContainsKey(manualSplitDefinition.StartTimeLine))
                _loopUsageCount[manualSplitDefinition.StartTimeLine]++;
            else
                _loopUsageCount[manualSplitDefinition.StartTimeLine] = 1;

            if (_loopUsageCount.ContainsKey(manualSplitDefinition.EndTimeLine))
                _loopUsageCount[manualSplitDefinition.EndTimeLine]++;
            else
                _loopUsageCount[manualSplitDefinition.EndTimeLine] = 1;
        }
    }

    public List<SectorInfo> GetSectors()
    {
        var result = new List<SectorInfo>();
        foreach (var sector in _sectors)
            result.Add(new SectorInfo(sector.SectorName, sector.SectorName, sector.SectorName, 1, false, false));

        return result;
    }

    public List<SpeedTrapInfo> GetSpeedTraps()
    {
        var result = new List<SpeedTrapInfo>();
        foreach (var speedTrap in _speedTraps)
            result.Add(new SpeedTrapInfo(speedTrap.SpeedTrapName, speedTrap.SpeedTrapIndex));

        return result;
    }

    /// <summary>
    /// Empty car or loop ids yield no messages and store nothing. The order matters: messages are
    /// computed before the new time is stored, so a sector that starts and ends on the same loop
    /// measures from the previous crossing instead of getting zero. Clearing runs last, so spent
    /// times are dropped only after this crossing's reads have been counted.
    /// </summary>
    public BaseTimingMessage[] ProcessExternalLoopCrossing(string carId, string loopName, double sessionStartTimeStamp, double timeOfDayTimeStamp)
    {
        var allDetectedMessages = new List<BaseTimingMessage>();
        if (string.IsNullOrEmpty(carId) || string.IsNullOrEmpty(loopName))
            return Array.Empty<BaseTimingMessage>();
        {
            var customSectorCrossings = HandlePassingMessageForNonTrackSector(carId, loopName, timeOfDayTimeStamp, sessionStartTimeStamp);
            AddTimelineCrossingTime(carId, loopName, timeOfDayTimeStamp);
            ClearTimes(carId);
            if (customSectorCrossings != null)
                allDetectedMessages.AddRange(customSectorCrossings);
        }
        return allDetectedMessages.ToArray();
    }
    
    /// <summary>
    /// The loop is matched with a case-sensitive comparison against each sector's last end loop and
    /// each speed trap's end loop, so one crossing can close several sectors and traps at once.
    /// </summary>
    private List<BaseTimingMessage> HandlePassingMessageForNonTrackSector(string carId, string timelineId, double timeOfCrossing, double sessionStartTimeStamp)
    {
        var result = new List<BaseTimingMessage>();

        foreach (var sectorDefinition in _sectors)
            if (timelineId == sectorDefinition.EndTimeLine.Last())
            {
                var newMessage = HandleNonSectorCrossing(carId, sectorDefinition, timeOfCrossing, sessionStartTimeStamp);
                if (newMessage != null)
                    result.Add(newMessage);
            }

        foreach (var splitDefinition in _speedTraps)
            if (timelineId == splitDefinition.EndTimeLine)
            {
                var newMessage = HandleCustomSpeedTrapCrossing(carId, splitDefinition.StartTimeLine, splitDefinition.SpeedTrapName, timeOfCrossing, sessionStartTimeStamp, splitDefinition.SectorLength);
                if (newMessage != null)
                    result.Add(newMessage);
            }

        return result;
    }

    private BaseTimingMessage? HandleNonSectorCrossing(string carId, ManualSectorDefinition sector, double timeOfCrossing, double sessionStartTimeStamp)
    {
        var sectorTime = 0.0;
        // A session start of double.MaxValue marks it as unknown and is passed through as the
        // elapsed time.
        var elapsedSessionTime = sessionStartTimeStamp != double.MaxValue ? timeOfCrossing - sessionStartTimeStamp : double.MaxValue;

        // Multi-part sectors sum each start-to-end pair, using the live crossing for the last end:
        // starts A=10 and C=20 with end B=15, then D crossed at 32, give 5 + 12 = 17. Any missing
        // time or non-positive pair drops the whole sector.
        if (sector.StartTimeLine.Count > 1)
        {
            var startTimes = new List<double>();
            var endTimes = new List<double>();

            for (var i = 0; i < sector.StartTimeLine.Count; i++)
            {
                // Each read counts toward the loop's usage, even if a later step returns null.
                var startTime = GetLastCrossingTimeOfLine(carId, sector.StartTimeLine[i], true);
                if (double.MaxValue == startTime)
                    return null;
                startTimes.Add(startTime);
            }

            for (var i = 0; i < sector.EndTimeLine.Count; i++)
            {
                var endTime = i == sector.EndTimeLine.Count - 1 ? timeOfCrossing : GetLastCrossingTimeOfLine(carId, sector.EndTimeLine[i], true);
                if (double.MaxValue == endTime)
                    return null;
                endTimes.Add(endTime);
            }

            for (var i = 0; i < sector.EndTimeLine.Count; i++)
            {
                var intermediateTime = endTimes[i] - startTimes[i];
                if (intermediateTime <= 0)
                    return null;
                sectorTime += intermediateTime;
            }
        }
        else
        {
            // Two-part sectors use the start loop's last stored time; a missing one, shown by
            // double.MaxValue, yields no message.
            var startTime = GetLastCrossingTimeOfLine(carId, sector.StartTimeLine[0], true);
            if (double.MaxValue == startTime)
                return null;

            sectorTime = timeOfCrossing - startTime;
        }

        if (sectorTime > 0)
            return new AdvSectorTimeLineCrossing(carId, sector.SectorName, timeOfCrossing, sectorTime, false, elapsedSessionTime, false);
        return null;
    }

    /// <summary>
    /// Speed is the length divided by the time since the start loop was crossed, times 3.6, the
    /// factor that turns metres per second into km/h: 100 over 2 seconds gives 180. Results that
    /// are not finite or not above 10 are dropped.
    /// </summary>
    private BaseTimingMessage? HandleCustomSpeedTrapCrossing(string carId, string sectorStartTimeline, string sectorName, double timeOfCrossing, double sessionStartTimeStamp, double sectorLength)
    {
        var startTime = GetLastCrossingTimeOfLine(carId, sectorStartTimeline, true);
        if (startTime == double.MaxValue)
            return null;
        var loopPassingDiff = timeOfCrossing - startTime;
        if (loopPassingDiff <= 0 || !double.IsFinite(sectorLength) || sectorLength <= 0)
            return null;
        var kmh = sectorLength / loopPassingDiff * 3.6;
        var elapsedSessionTime = sessionStartTimeStamp != double.MaxValue ? timeOfCrossing - sessionStartTimeStamp : double.MaxValue;

        if (double.IsFinite(kmh) && kmh > 10)
            return new SpeedTrapCrossingMessage(carId, sectorName, kmh, -1, -1, elapsedSessionTime, true);
        return null;
    }

    /// <summary>
    /// Stores the newest crossing per car and loop. An existing entry is updated in place and its
    /// usage count is reset, so the new time is read afresh.
    /// </summary>
    private void AddTimelineCrossingTime(string carId, string timelineId, double timeOfCrossing)
    {
        if (string.IsNullOrEmpty(carId) || string.IsNullOrEmpty(timelineId))
            return;
        if (_timelineCrossingDictionary.TryGetValue(carId, out var carCrossings))
        {
            if (carCrossings.TryGetValue(timelineId, out var info))
            {
                info.CrossingTime = timeOfCrossing;
                info.UsageCount = 0;
            }
            else
            {
                carCrossings[timelineId] = new CrossingInfo(timeOfCrossing);
            }
        }
        else
        {
            carCrossings = new CarCrossingHistories { { timelineId, new CrossingInfo(timeOfCrossing) } };
            _timelineCrossingDictionary[carId] = carCrossings;
        }
    }

    /// <summary>
    /// double.MaxValue marks an unknown car, an unseen loop or a cleared time. With incrementCount
    /// set, each read is counted for ClearTimes.
    /// </summary>
    private double GetLastCrossingTimeOfLine(string carId, string timelineId, bool incrementCount)
    {
        if (_timelineCrossingDictionary.TryGetValue(carId, out var carCrossings) && carCrossings.TryGetValue(timelineId, out var crossingInfo))
        {
            if (incrementCount)
                crossingInfo.UsageCount++;
            return crossingInfo.CrossingTime;
        }

        return double.MaxValue;
    }

    /// <summary>
    /// Drops a stored time once it has been read at least as often as _loopUsageCount allows. A
    /// loop with no count, such as one used only as a sector's last end, is dropped at once.
    /// Dropped entries keep their key but hold double.MaxValue.
    /// </summary>
    private void ClearTimes(string carId)
    {
        if (!_timelineCrossingDictionary.TryGetValue(carId, out var crossingInfo))
            return;
        foreach (var item in crossingInfo)
            if (_loopUsageCount.TryGetValue(item.Key, out var maxUses))
            {
                if (item.Value.UsageCount >= maxUses)
                {
                    item.Value.CrossingTime = double.MaxValue;
                    item.Value.UsageCount = 0;
                }
            }
            else
            {
                item.Value.CrossingTime = double.MaxValue;
                item.Value.UsageCount = 0;
            }
    }

    /// <summary>
    /// Forgets all crossings of every car but keeps the parsed sectors and speed traps, rebuilding
    /// their usage counts.
    /// </summary>
    public void Reset()
    {
        _timelineCrossingDictionary.Clear();
        ResetLoopUsageCount();
    }

    /// <summary>
    /// A speed trap between two loops, with its length and the index given at parse time.
    /// </summary>
    private class ManualSpeedTrapDefinition
    {
        public ManualSpeedTrapDefinition(string sectorName, string startTimeLine, string endTimeLine, double sectorLength, int speedTrapIndex)
        {
            SpeedTrapName = sectorName;
            StartTimeLine = startTimeLine;
            EndTimeLine = endTimeLine;
            SectorLength = sectorLength;
            SpeedTrapIndex = speedTrapIndex;
        }

        public string StartTimeLine { get; }
        public string EndTimeLine { get; }

        public string SpeedTrapName { get; }

        public double SectorLength { get; }

        public int SpeedTrapIndex { get; }
    }

    /// <summary>
    /// A sector with equally many start and end loops; pair i runs from StartTimeLine[i] to
    /// EndTimeLine[i], and crossing the last end triggers the timing.
    /// </summary>
    private class ManualSectorDefinition
    {
        public ManualSectorDefinition(string sectorName, List<string> startTimeLine, List<string> endTimeLine)
        {
            SectorName = sectorName;
            StartTimeLine = startTimeLine;
            EndTimeLine = endTimeLine;
        }

        public List<string> StartTimeLine { get; }
        public List<string> EndTimeLine { get; }

        public string SectorName { get; }
    }

    private readonly List<ManualSectorDefinition> _sectors = new();
    private readonly List<ManualSpeedTrapDefinition> _speedTraps = new();

    /// <summary>
    /// Holds, per car, the last crossing of each loop. Car ids ignore case, while the inner
    /// per-loop maps use the default comparer.
    /// </summary>
    private readonly Dictionary<string, CarCrossingHistories> _timelineCrossingDictionary = new(StringComparer.OrdinalIgnoreCase);
    /// <summary>
    /// Holds, per loop, the read limit built by ResetLoopUsageCount.
    /// </summary>
    private readonly Dictionary<string, int> _loopUsageCount = new(StringComparer.OrdinalIgnoreCase);

    private class CarCrossingHistories : Dictionary<string, CrossingInfo>
    {
    }

    /// <summary>
    /// Mutable, so stores and clears update entries in place; UsageCount counts reads since the
    /// last store or clear.
    /// </summary>
    private class CrossingInfo(double crossingTime)
    {
        public double CrossingTime { get; set; } = crossingTime;
        public int UsageCount { get; set; } = 0;
    }
}
