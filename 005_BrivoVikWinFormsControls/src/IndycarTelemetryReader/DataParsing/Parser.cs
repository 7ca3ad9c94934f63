/*
 * Turns a stream of timing records into per-car laps for one session. Process sends each record to
 * a handler by its runtime type, and record types it does not match are skipped. Telemetry,
 * line-crossing, completed-lap and entry records all go through GetCar, so each car number gets
 * one Car. The parser's fields carry state between records, so records must arrive in time order.
 * After the loop, PostProcessCars marks fastest laps, numbers laps within stints and integrates
 * speed into lap distance.
 */
using BrivoVik.WinFormsControls.IndycarTelemetryReader.Models;
using static MoreLinq.Extensions.ForEachExtension;

namespace BrivoVik.WinFormsControls.IndycarTelemetryReader.DataParsing
{
    public class Parser
    {

        public TimeSpan SessionStartTimeUtc { get; private set; }
        private readonly List<string> _startFinishLines;
        private readonly Dictionary<string, Car> _cars = [];
        private TimeSpan _lastElapsedTime = new TimeSpan(0);
        private TimeSpan _lastCrossingDelta = new TimeSpan(0);
        private readonly eTelemetrySource _telemetrySource;
        
        /// <summary>
        /// Miles per hour to metres per second, so lap distances come out in metres.
        /// </summary>
        private const double MPH_TO_MPS = 0.44704;

        public Parser(TimeSpan sessionStartTimeUtc, List<string> startFinishLines, eTelemetrySource telemetrySource)
        {
            this.SessionStartTimeUtc = sessionStartTimeUtc;
            _startFinishLines = startFinishLines;
            _telemetrySource = telemetrySource;
        }

        public Dictionary<string, Car> Process(IEnumerable<Record> records)
        {
            foreach (var record in records)
            {
                if (record is TelemetryRecord telemRecord)
                {
                    ProcessTelemetryRecord(telemRecord);
                }
                else if (record is LineRecord lineRecord)
                {
                    ProcessLineRecord(lineRecord);
                }
                else if (record is CompletedLapRecord completedLapRecord)
                {
                    ProcessCompletedLapRecord(completedLapRecord);
                }
                else if (record is EntryRecord entryRecord)
                {
                    ProcessEntryRecord(entryRecord);
                }
            }
            PostProcessCars(_cars, _telemetrySource);
            return _cars;
        }

        /// <summary>
        /// Converts the record's time-of-day into time since session start. For example, with a
        /// start of 23:50, a record at 00:05 becomes 24:05 and then 00:15. Last() throws if the car
        /// holds no lap.
        /// </summary>
        private void ProcessTelemetryRecord(TelemetryRecord telemRecord)
        {
            //Also include the single timed record that is for time-of-day at the start of the session
            if (telemRecord.SessionElapsedTime < SessionStartTimeUtc)
            {
                //Handle midnight crossover in the middle of a session
                telemRecord.SessionElapsedTime = telemRecord.SessionElapsedTime.Add(TimeSpan.FromHours(24));
            }
            telemRecord.SessionElapsedTime -= SessionStartTimeUtc;

            _lastElapsedTime = telemRecord.SessionElapsedTime;

            Car car = GetCar(telemRecord.CarNumber);
            // LapDelta is the last telemetry time seen when the car last crossed the line, so lap
            // time counts from that sample rather than the crossing itself.
            telemRecord.ElapsedLapTime = telemRecord.SessionElapsedTime - car.LapDelta;
            car.Laps.Last().TelemetryRecords.Add(telemRecord);
        }

        private void ProcessEntryRecord(EntryRecord entryRecord)
        {
            GetCar(entryRecord.CarNumber).DriverName = entryRecord.DriverName;
        }

        /// <summary>
        /// Only crossing types listed in the start/finish lines open a new lap. A "PI" crossing
        /// only raises the stint number, so later laps of that car carry the next stint.
        /// </summary>
        private void ProcessLineRecord(LineRecord lineRecord)
        {
            Car car = GetCar(lineRecord.CarNumber);

            if (_startFinishLines.Contains(lineRecord.StartFinishType))
            {
                car.Laps.Last().EndLapTime = lineRecord.ElapsedCrossingTime;
                car.LapDelta = _lastElapsedTime;

                //Start a new lap
                Lap lap = new Lap(lineRecord.ElapsedCrossingTime, car.StintNumber);
                lap.StartLapTime = lineRecord.ElapsedCrossingTime;
                // _lastCrossingDelta is one value for the whole parser, not one per car. It holds
                // the previous crossing of whichever car crossed last.
                lap.EndLapTime = lineRecord.ElapsedCrossingTime - _lastCrossingDelta;
                _lastCrossingDelta = lineRecord.ElapsedCrossingTime;
                car.Laps.Add(lap);
            }
            else if (lineRecord.StartFinishType == "PI")
            {
                car.StintNumber++;
            }
        }

        /// <summary>
        /// The completed-lap record arrives after the crossing has already appended a fresh lap.
        /// Its lap number therefore belongs to the second-to-last lap. Cars with one lap or none
        /// are left unchanged.
        /// </summary>
        private void ProcessCompletedLapRecord(CompletedLapRecord completedLapRecord)
        {
            Car car = GetCar(completedLapRecord.CarNumber);
            if (car.Laps.Count <= 1)
                return;
            //Bring forward the delayed derived lap count to the actual lap
            //Actual Lap record will appear AFTER crossing the start/finsh line and INT is never recorded
            car.Laps[^2].Number = completedLapRecord.CompletedLap;
        }

        /// <summary>
        /// Creates a Car on the first record for a number, so any record type can introduce a car.
        /// </summary>
        private Car GetCar(string number)
        {
            if (!_cars.ContainsKey(number))
            {
                _cars.Add(number, new Car (number));
            }
            return _cars[number];
        }

        public static void PostProcessCars(Dictionary<string,Car>cars, eTelemetrySource telemetrySource)
        {
            foreach (Car car in cars.Values)
            {
                // Only laps given a number by a completed-lap record take part in fastest-lap
                // marking. Cars with no such lap are skipped entirely, including the stint
                // numbering and distance steps below.
                var orderedLaps = car.Laps.Where(x => x.Number > 0);
                if (orderedLaps.Count() == 0)
                {
                    continue;
                }
                orderedLaps.MinBy(x => x.LapTime).FastestLapForCar = true;
                orderedLaps
                    .GroupBy(x => x.StintNumber)
                    .Select(x => x.MinBy(y => y.LapTime))
                    .ForEach(x => x.FastestLapForStint = true);

                //Calculate lap distance and stint lap number for each lap
                int stintLapNumber = 1;
                int stintNumber = 1;
                // Stint lap numbers restart whenever the stint changes, and every lap is counted,
                // numbered or not. For example, stints 1,1,2,2 give 1,2,1,2.
                foreach (Lap lap in car.Laps)
                {
                    if (lap.StintNumber != stintNumber)
                    {
                        stintNumber = lap.StintNumber;
                        stintLapNumber = 1;
                    }
                    lap.StintLapNumber = stintLapNumber;
                    stintLapNumber++;

                    //Calculate LapDistance for each telemetry record. Use values from Gps where available since they are more accurate
                    var speedPoints = lap.GetUniqueTelemetryRecords(telemetrySource).Where(x => x.Speed > 0);
                    // Records with a null or zero speed are dropped by the filter.
                    if (speedPoints.Count() >= 1)
                    {
                        TelemetryRecord previousTelemetryRecord = speedPoints.First();
                        // The first point assumes constant speed since lap start. For example, 2 s
                        // at 100 mph gives 2 × 44.704 = 89.4 m.
                        previousTelemetryRecord.LapDistance = previousTelemetryRecord.ElapsedLapTime.TotalSeconds * previousTelemetryRecord.Speed * MPH_TO_MPS;
                        foreach (TelemetryRecord telemtryRecord in speedPoints.Skip(1))
                        {
                            // Each later point adds average speed times the time gap. For example,
                            // 100 and 110 mph over 0.5 s adds 105 × 0.44704 × 0.5 ≈ 23.5 m.
                            var distanceInSeconds = (telemtryRecord.ElapsedLapTime - previousTelemetryRecord.ElapsedLapTime).TotalSeconds;
                            //Average speed x time
                            var distance = ((telemtryRecord.Speed.Value + previousTelemetryRecord.Speed.Value) / 2) * MPH_TO_MPS * distanceInSeconds;
                            telemtryRecord.LapDistance = previousTelemetryRecord.LapDistance + distance;
                            previousTelemetryRecord = telemtryRecord;
                        }
                    }
                }
            }
        }
    }
}
