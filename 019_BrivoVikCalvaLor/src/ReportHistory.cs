using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace BrivoVik.CalvaLor
{
    /// <summary>
    /// In-memory historical store of lap measurements per car for CalvaLor.report.
    ///
    /// Backed by an embedded DataSet with two tables — Laps and Pits — each with a
    /// composite primary key (Car, LapNumber) / (Car, PitNumber), so lookups go through
    /// DataTable.Rows.Find rather than manually-rolled dictionaries. A row is added when
    /// a lap message arrives, updated when energy (AMS) values arrive, and the pit
    /// table adds a row when a pit is recorded. Every access is synchronised on a
    /// single lock.
    /// </summary>
    internal sealed class ReportHistory
    {
        private readonly object _lock = new object();
        private readonly DataSet _dataSet = new DataSet("ReportHistory");
        private readonly DataTable _laps;
        private readonly DataTable _pits;

        private readonly Dictionary<string, int> _currentLap = new Dictionary<string, int>();
        private readonly Dictionary<(string,int), int[]> _tyres = new Dictionary<(string,int), int[]>();
        private readonly Dictionary<(string,int), int?> _tyresNum = new Dictionary<(string, int), int?>();

        public ReportHistory()
        {
            _laps = new DataTable("Laps");
            _laps.Columns.Add("Car", typeof(string));
            _laps.Columns.Add("LapNumber", typeof(int));
            _laps.Columns.Add("Timestamp", typeof(DateTime));
            _laps.Columns.Add("Position", typeof(int));
            _laps.Columns.Add("LivePosition", typeof(int));
            _laps.Columns.Add("StintLap", typeof(int));
            _laps.Columns.Add("IsInLap", typeof(bool));
            _laps.Columns.Add("IsOutLap", typeof(bool));
            _laps.Columns.Add("TrackStatus", typeof(string));
            _laps.Columns.Add("IsNeutralized", typeof(bool));
            _laps.Columns.Add("IsSafetyCar", typeof(bool));
            _laps.Columns.Add("DriverName", typeof(string));
            _laps.Columns.Add("GapSec", typeof(double));
            _laps.Columns.Add("ElapsedSec", typeof(double));
            _laps.Columns.Add("LapTimeSec", typeof(double));
            _laps.Columns.Add("First", typeof(double));
            _laps.Columns.Add("Last", typeof(double));
            _laps.Columns.Add("Min", typeof(double));
            _laps.Columns.Add("Max", typeof(double));
            _laps.Columns.Add("EnergyFetched", typeof(bool));
            // The composite keys are what let Rows.Find look up rows by (Car, LapNumber) and (Car,
            // PitNumber).
            _laps.PrimaryKey = new[] { _laps.Columns["Car"], _laps.Columns["LapNumber"] };

            _pits = new DataTable("Pits");
            _pits.Columns.Add("Car", typeof(string));
            _pits.Columns.Add("PitNumber", typeof(int));
            _pits.Columns.Add("Timestamp", typeof(DateTime));
            _pits.Columns.Add("LapNumber", typeof(int));
            _pits.Columns.Add("OutLapNumber", typeof(int));
            _pits.Columns.Add("PitInSessionSec", typeof(double));
            _pits.Columns.Add("PitOutSessionSec", typeof(double));
            _pits.Columns.Add("StopTimeSec", typeof(double));
            _pits.Columns.Add("First", typeof(double));
            _pits.Columns.Add("Last", typeof(double));
            _pits.Columns.Add("Min", typeof(double));
            _pits.Columns.Add("Max", typeof(double));
            _pits.Columns.Add("LastIn", typeof(double));
            _pits.Columns.Add("LivePosition", typeof(int));
            _pits.Columns.Add("DriverChanged", typeof(bool));
            _pits.PrimaryKey = new[] { _pits.Columns["Car"], _pits.Columns["PitNumber"] };

            _dataSet.Tables.Add(_laps);
            _dataSet.Tables.Add(_pits);
        }

        public void Clear()
        {
            lock (_lock)
            {
                _laps.Rows.Clear();
                _pits.Rows.Clear();
                _currentLap.Clear();
                _tyres.Clear();
                _tyresNum.Clear();
            }
        }

        public void ResetLiveState()
        {
            lock (_lock)
            {
                // Only the current-lap map is cleared. Lap, pit and tyre history is kept.
                _currentLap.Clear();
            }
        }

        /// <summary>
        /// Returns the de-duplicated set of car identifiers that have at least one
        /// recorded lap.
        /// </summary>
        public List<string> GetKnownCars()
        {
            lock (_lock)
            {
                var seen = new HashSet<string>();
                foreach (DataRow r in _laps.Rows)
                    seen.Add((string)r["Car"]);
                // The order of the returned cars follows the HashSet and is not sorted.
                return new List<string>(seen);
            }
        }

        public void SetCurrentLap(string car, int lap)
        {
            lock (_lock) { _currentLap[car] = lap; }
        }

        public int GetCurrentLap(string car)
        {
            // An unknown car reports lap 0.
            lock (_lock) { return _currentLap.TryGetValue(car, out var l) ? l : 0; }
        }

        /// <summary>
        /// Returns true and supplies the fetched first/last/min/max for the lap,
        /// or false if AMS has not yet been fetched for that lap.  Null in any of
        /// the out-params means that value was not stored.
        /// </summary>
        public bool TryGetLapEnergy(string car, int lap, out double? first, out double? last, out double? min, out double? max)
        {
            lock (_lock)
            {
                var r = _laps.Rows.Find(new object[] { car, lap });
                // True is returned even if every energy value was stored as null.
                if (r == null || !(bool)r["EnergyFetched"])
                {
                    first = last = min = max = null;
                    return false;
                }
                first = r["First"] != DBNull.Value ? (double?)(double)r["First"] : null;
                last = r["Last"] != DBNull.Value ? (double?)(double)r["Last"] : null;
                min = r["Min"] != DBNull.Value ? (double?)(double)r["Min"] : null;
                max = r["Max"] != DBNull.Value ? (double?)(double)r["Max"] : null;
                return true;
            }
        }

        // ---- Lap rows -----------------------------------------------------------

        private DataRow LapRow(string car, int lap)
        {
            // Callers must hold _lock. Finding first avoids the ConstraintException that Rows.Add
            // throws on a duplicate (Car, LapNumber).
            var r = _laps.Rows.Find(new object[] { car, lap });
            if (r == null)
            {
                r = _laps.NewRow();
                r["Car"] = car;
                r["LapNumber"] = lap;
                // Set on creation because later reads cast EnergyFetched to bool with no DBNull
                // check.
                r["EnergyFetched"] = false;
                _laps.Rows.Add(r);
            }
            return r;
        }

        /// <summary>
        /// Maps null to DBNull so nullable values can be written to DataRow columns.
        /// </summary>
        private static object Db(double? v) => v.HasValue ? (object)v.Value : DBNull.Value;

        public void UpsertLapMessage(string car, int lap, int position, int stintLap, bool isInLap, bool isOutLap,
            double elapsedSec, double lapTimeSec, string trackStatus, bool isNeutralized, bool isSafetyCar, string driverName, Double? gapSec, int? livePosition)
        {
            lock (_lock)
            {
                var r = LapRow(car, lap);
                // The timestamp uses local time and is refreshed on every update.
                r["Timestamp"] = DateTime.Now;
                // A position of 0 or less keeps the previously stored position.
                if (position > 0) r["Position"] = position;
                // Unlike Position, a null live position or gap clears the stored value.
                r["LivePosition"] = livePosition.HasValue ? (object)livePosition.Value : DBNull.Value;
                r["StintLap"] = stintLap;
                r["IsInLap"] = isInLap;
                r["IsOutLap"] = isOutLap;
                r["TrackStatus"] = trackStatus;
                r["IsNeutralized"] = isNeutralized;
                r["IsSafetyCar"] = isSafetyCar;
                r["DriverName"] = driverName ?? (object)DBNull.Value;
                r["GapSec"] = Db(gapSec);
                r["ElapsedSec"] = elapsedSec;
                r["LapTimeSec"] = lapTimeSec;
            }
        }

        /// <summary>
        /// Returns the laps recorded for a car up to and including upToLap, ordered
        /// by lap number. Each entry exposes the LapNumber, the LapTimeSec (0 when not
        /// known), the elapsed time, the in-lap and out-lap flags, whether the track
        /// status was a full-course yellow (FullCourseYellow or PrepareForFCY) or a
        /// virtual safety car, the safety-car flag, the lap's energy consumption,
        /// the lap's AMS Last value, the driver name (empty when unknown), the gap,
        /// the stint lap, the position and the live position.
        /// </summary>
        public List<(int Lap, double LapTimeSec, double? ElapsedSec, bool IsInLap, bool IsOutLap, bool IsFullCourseYellow, bool IsVirtualSafetyCar, bool IsSafetyCar, double? ConsumptionLast, double? Last, string DriverName, double? GapSec, int? StintLap, int? Position, int? LivePosition)> GetCarLaps(string car, int upToLap)
        {
            var result = new List<(int, double, double?, bool, bool, bool, bool, bool, double?, double?, string, double?, int?, int?, int?)>();
            lock (_lock)
            {
                var rows = new List<DataRow>();
                foreach (DataRow r in _laps.Rows)
                    if ((string)r["Car"] == car && (int)r["LapNumber"] <= upToLap)
                        rows.Add(r);
                rows.Sort((a, b) => ((int)a["LapNumber"]).CompareTo((int)b["LapNumber"]));

                foreach (var r in rows)
                {
                    int lap = (int)r["LapNumber"];
                    // An unknown lap time is reported as 0, not null.
                    double lapTimeSec = r["LapTimeSec"] == DBNull.Value ? 0.0 : (double)r["LapTimeSec"];
                    double? elapsedSec = r["ElapsedSec"] != DBNull.Value ? (double?)(double)r["ElapsedSec"] : null;
                    bool isInLap = r["IsInLap"] != DBNull.Value && (bool)r["IsInLap"];
                    bool isOutLap = r["IsOutLap"] != DBNull.Value && (bool)r["IsOutLap"];
                    bool isSafetyCar = r["IsSafetyCar"] != DBNull.Value && (bool)r["IsSafetyCar"];
                    string ts = r["TrackStatus"] == DBNull.Value ? string.Empty : (string)r["TrackStatus"];
                    // Both "FullCourseYellow" and "PrepareForFCY" count as full-course yellow.
                    bool isFcy = ts == "FullCourseYellow" || ts == "PrepareForFCY";
                    bool isVsc = ts == "VirtualSafetyCar";
                    // Re-enters the lock held by this method. Consumption of an out-lap or lap 1
                    // comes from that lap's own First.
                    double? cons = GetConsumption(car, lap);
                    double? last = r["Last"] != DBNull.Value ? (double?)(double)r["Last"] : null;
                    string driverName = r["DriverName"] == DBNull.Value ? string.Empty : (string)r["DriverName"];
                    double? gapSec = r["GapSec"] != DBNull.Value ? (double?)(double)r["GapSec"] : null;
                    int? stintLap = r["StintLap"] != DBNull.Value ? (int?)(int)r["StintLap"] : null;
                    int? position = r["Position"] != DBNull.Value ? (int?)(int)r["Position"] : null;
                    int? livePosition = r["LivePosition"] != DBNull.Value ? (int?)(int)r["LivePosition"] : null;
                    result.Add((lap, lapTimeSec, elapsedSec, isInLap, isOutLap, isFcy, isVsc, isSafetyCar, cons, last, driverName, gapSec, stintLap, position, livePosition));
                }
            }
            return result;
        }

        /// <summary>
        /// Stores a provisional first energy value for an out-lap whose own lap
        /// message has not been recorded yet. Does nothing once the lap's elapsed
        /// time is known.
        /// </summary>
        public void SetProvisionalOutLapFirst(string car, int lap, double first)
        {
            lock (_lock)
            {
                var r = LapRow(car, lap);
                // Once a lap message has set ElapsedSec, the real First from the energy data is
                // left untouched.
                if (r["ElapsedSec"] != DBNull.Value) return; // lap message already recorded
                // UpsertLapMessage later overwrites IsOutLap with the message's own flag, and
                // UpsertLapEnergy overwrites First.
                r["IsOutLap"] = true;
                r["First"] = first;
            }
        }

        /// <summary>
        /// Returns true and supplies the provisional first value recorded for an
        /// out-lap, or false if the lap's own lap message has already been recorded
        /// or no provisional value exists.
        /// </summary>
        public bool TryGetProvisionalOutLapFirst(string car, int lap, out double first)
        {
            lock (_lock)
            {
                first = 0;
                var r = _laps.Rows.Find(new object[] { car, lap });
                // A value counts as provisional only while ElapsedSec is unset, First is set and
                // IsOutLap is true.
                if (r == null || !IsProvisionalOutLap(r)) return false;
                first = (double)r["First"];
                return true;
            }
        }

        private static bool IsProvisionalOutLap(DataRow row)
        {
            return row["ElapsedSec"] == DBNull.Value && row["First"] != DBNull.Value
                && row["IsOutLap"] != DBNull.Value && (bool)row["IsOutLap"];
        }

        /// <summary>
        /// Applies a car's tyre list.  Every entry supplies the pit number, its
        /// four-element tyre array and its pit-stop number (may be null).  Entries
        /// whose tyre array is not of length 4 are ignored.  Returns true if any
        /// tyre array changed for this car.
        /// </summary>
        public bool SetCarTyres(string car, IEnumerable<(int Pit, int[] Tyres, int? Ps)> pits)
        {
            lock (_lock)
            {
                bool any = false;
                foreach (var p in pits)
                {
                    int pit = p.Pit;
                    int[] tyres = p.Tyres;
                    int? ps = p.Ps;
                    if (tyres == null || tyres.Length != 4) continue; // sanity: must have exactly 4 elements
                    // The stop number is stored even when the tyre array is unchanged. A change to
                    // Ps alone therefore does not make the method return true.
                    _tyresNum[(car, pit)] = ps;
                    if (_tyres.TryGetValue((car, pit), out var existing)
                        && existing.SequenceEqual(tyres))
                        continue;
                    // The store keeps its own copy, so later changes to the caller's array do not
                    // alter recorded sets.
                    _tyres[(car, pit)] = (int[])tyres.Clone();
                    any = true;
                }
                return any;
            }
        }

        /// <summary>Returns a snapshot copy of the (car,pit) → tyre-set mappings,
        /// limited to the given car unless it is null, sorted by car then pit.</summary>
        public List<(string Car, int Pit, int? Ps, int[] Tyres)> GetAllTyres(string car)
        {
            lock (_lock)
            {
                var list = new List<(string Car, int Pit, int? Ps, int[] Tyres)>();
                foreach (var kv in _tyres)
                {
                    if (car != null && kv.Key.Item1 != car) continue;
                    _tyresNum.TryGetValue(kv.Key, out var ps);
                    // Each array is cloned so that callers cannot modify the stored sets.
                    list.Add((kv.Key.Item1, kv.Key.Item2, ps, (int[])kv.Value.Clone()));
                }
                list.Sort((a, b) =>
                {
                    int c = CompareCarNumbers(a.Car, b.Car);
                    return c != 0 ? c : a.Pit.CompareTo(b.Pit);
                });
                return list;
            }
        }

        private static int CompareCarNumbers(string a, string b)
        {
            // Both numeric sorts by value, so "9" comes before "10". Otherwise ordinal order
            // applies, so "10" sorts before "A".
            bool ia = int.TryParse(a, out int va), ib = int.TryParse(b, out int vb);
            if (ia && ib) return va.CompareTo(vb);
            return string.CompareOrdinal(a, b);
        }

        /// <summary>
        /// Returns the per-lap tyre-state display strings for the grid:
        /// the Tyres cell (tyre names left to right, with "Used" before each name
        /// whose set has been kept over more than one stint) and the Times cell
        /// (laps since each tyre was fitted).  The starting set is taken from pit 0;
        /// at each out-lap the set fitted at that pit replaces the changed tyres.
        /// </summary>
        public Dictionary<int, (string Tyres, string Times)> GetLapTyres(string car, int upToLap)
        {
            var result = new Dictionary<int, (string, string)>();
            // GetCarLaps takes the lock on its own, and the pit rows are read under a separate
            // lock afterwards. The two reads are not one atomic view.
            var laps = GetCarLaps(car, upToLap);

            // Map out-lap number -> pit number.
            var outlapToPit = new Dictionary<int, int>();
            lock (_lock)
            {
                foreach (DataRow r in _pits.Rows)
                    if ((string)r["Car"] == car &&
                        r["OutLapNumber"] != DBNull.Value)
                        outlapToPit[(int)r["OutLapNumber"]] = (int)r["PitNumber"];
            }

            var current = GetTyres(car, 0);
            var names = new string[4];
            var times = new int[4];
            var stints = new int[4];
            for (int i = 0; i < 4; i++)
            {
                // With no pit 0 set, all names start null and stay null until an out-lap supplies
                // a named tyre.
                names[i] = current != null ? TyreApiClient.NameOf(current[i]) : null;
                stints[i] = 1;
            }

            var outList = 0; // position within pit list
            foreach (var (lap, lapTimeSec, elapsedSec, isInLap, isOutLap, isFcy, isVsc, isSafetyCar, consumptionLast, last, driverName, gapSec, stintLap, position, livePosition) in laps)
            {
                // At each out-lap, apply the tyre set fitted at that pit.
                if (isOutLap && lap > 1)
                {
                    outList++;
                    // When no pit row names this out-lap, the pit number falls back to a count of
                    // out-laps seen so far. For example, the third out-lap after lap 1 with no
                    // mapped pit reads the set stored under pit 3.
                    int pit = outlapToPit.TryGetValue(lap, out var p) ? p : outList;
                    var tyres = GetTyres(car, pit);
                    for (int i = 0; i < 4; i++)
                    {
                        // A pit with no stored tyre array counts as "NoChange" for all four
                        // positions. Each tyre then gets one more stint and keeps its age, so its
                        // name gains the "Used" prefix.
                        var name = tyres != null ? TyreApiClient.NameOf(tyres[i]) : "NoChange";
                        if (string.Equals(name, "NoChange", StringComparison.OrdinalIgnoreCase))
                        {
                            stints[i]++;
                        }
                        else
                        {
                            names[i] = name;
                            times[i] = 0;
                            stints[i] = 1;
                        }
                    }
                }
                // Every lap adds one to each tyre's age.
                for (int i = 0; i < 4; i++) times[i]++;

                bool any = names.Any(n => !string.IsNullOrEmpty(n));
                var tyresParts = new string[4];
                for (int i = 0; i < 4; i++)
                    tyresParts[i] = string.IsNullOrEmpty(names[i])
                        ? string.Empty
                        : (stints[i] > 1 ? "Used" + names[i] : names[i]);
                // The Tyres cell is null when no name is known at all. The Times cell is always
                // filled, even when no tyre set was ever recorded.
                result[lap] = (any ? string.Join("|", tyresParts) : null,
                    string.Join("|", times));
            }

            return result;
        }

        /// <summary>Returns a copy of the tyre array recorded for a car's pit, or null.</summary>
        public int[] GetTyres(string car, int pit)
        {
            lock (_lock)
            {
                return _tyres.TryGetValue((car, pit), out var tyres) ? (int[])tyres.Clone() : null;
            }
        }

        /// <summary>
        /// Returns the recorded pit rows for a car, ordered by pit number, limited
        /// to pits whose out-lap is at most upToLap + 1.
        /// </summary>
        public List<(int PitNumber, int LapNumber, double? ElapsedSec, double PitInSec, double PitOutSec, double StopSec, double? LastIn, int? StintLap, int? LivePosition, bool? DriverChanged)> GetCarPits(string car, int upToLap)
        {
            var result = new List<(int, int, double?, double, double, double, double?, int?, int?, bool?)>();
            lock (_lock)
            {
                var rows = new List<DataRow>();
                foreach (DataRow r in _pits.Rows)
                    if ((string)r["Car"] == car &&
                        r["OutLapNumber"] != DBNull.Value &&
                        (int)r["OutLapNumber"] <= upToLap + 1)
                        rows.Add(r);
                rows.Sort((a, b) => ((int)a["PitNumber"]).CompareTo((int)b["PitNumber"]));

                foreach (var r in rows)
                {
                    int lapNumber = r["LapNumber"] == DBNull.Value ? 0 : (int)r["LapNumber"];
                    double? elapsedSec = null;
                    int? stintLap = null;
                    // Elapsed time and stint lap are read from the in-lap row (LapNumber), not
                    // from the out-lap row.
                    if (lapNumber > 0)
                    {
                        var lapRow = _laps.Rows.Find(new object[] { car, lapNumber });
                        if (lapRow != null && lapRow["ElapsedSec"] != DBNull.Value)
                            elapsedSec = (double)lapRow["ElapsedSec"];
                        if (lapRow != null && lapRow["StintLap"] != DBNull.Value)
                            stintLap = (int)lapRow["StintLap"];
                    }
                    double? lastIn = r["LastIn"] != DBNull.Value ? (double?)(double)r["LastIn"] : null;
                    int? livePosition = r["LivePosition"] != DBNull.Value ? (int?)(int)r["LivePosition"] : null;
                    bool? driverChanged = r["DriverChanged"] != DBNull.Value ? (bool?)(bool)r["DriverChanged"] : null;
                    // These casts rely on every pit row being written through UpsertPit, which
                    // always sets the three time columns.
                    result.Add(((int)r["PitNumber"], lapNumber, elapsedSec, (double)r["PitInSessionSec"], (double)r["PitOutSessionSec"], (double)r["StopTimeSec"], lastIn, stintLap, livePosition, driverChanged));
                }
            }
            return result;
        }

        /// <summary>
        /// Computes the mean lap time over up to <paramref name="windowSize"/> valid laps,
        /// walking back from upToLap.
        /// Excludes laps where IsInLap, IsOutLap, IsNeutralized or IsSafetyCar is true
        /// or unknown, or where LapTimeSec is unknown or not positive.
        /// Only laps at or below <paramref name="outlierPercent"/> percent of the fastest
        /// valid lap are averaged; the result is null if no lap remains.
        /// </summary>
        public double? GetAverageLapTime(string car, double outlierPercent, int upToLap, int windowSize)
        {
            lock (_lock)
            {
                var validLaps = new List<double>();
                // The window counts laps before the outlier filter. The average can therefore use
                // fewer than windowSize laps.
                for (int lap = upToLap; lap >= 1 && validLaps.Count < windowSize; lap--)
                {
                    var row = _laps.Rows.Find(new object[] { car, lap });
                    if (row == null) continue;
                    if (row["LapTimeSec"] == DBNull.Value) continue;
                    // Here an unknown flag excludes the lap, unlike IsNeutralOrSafetyCar, where
                    // unknown counts as false.
                    if (row["IsInLap"] == DBNull.Value ||
                        row["IsOutLap"] == DBNull.Value ||
                        row["IsNeutralized"] == DBNull.Value ||
                        row["IsSafetyCar"] == DBNull.Value) continue;
                    if ((bool)row["IsInLap"] ||
                        (bool)row["IsOutLap"] ||
                        (bool)row["IsNeutralized"] ||
                        (bool)row["IsSafetyCar"]) continue;
                    var t = (double)row["LapTimeSec"];
                    if (t > 0) validLaps.Add(t);
                }

                if (validLaps.Count == 0) return null;

                // Worked example: with outlierPercent 107 and a fastest valid lap of 90.0, the
                // threshold is 96.3, and slower laps drop out. Any outlierPercent below 100 puts
                // the threshold under the fastest lap, so the result is null.
                double min = validLaps.Min();
                double threshold = min * (outlierPercent / 100.0);
                var tested = validLaps.Where(v => v <= threshold).ToList();
                return tested.Count > 0 ? (double?)tested.Average() : null;
            }
        }

        // ---- Lap energy ----------------------------------------------------------

        public void UpsertLapEnergy(string car, int lap, double? first, double? last, double? min, double? max)
        {
            lock (_lock)
            {
                var r = LapRow(car, lap);
                r["First"] = Db(first);
                r["Last"] = Db(last);
                r["Min"] = Db(min);
                r["Max"] = Db(max);
                r["EnergyFetched"] = true;
            }
        }

        /// <summary>
        /// Returns the consumed energy for a lap: previous lap's Last minus this lap's Last,
        /// unless lap is 1 or an out-lap, in which case this lap's first minus this lap's Last.
        /// Null if either required value is missing.
        /// </summary>
        public double? GetConsumption(string car, int lap)
        {
            lock (_lock)
            {
                var row = _laps.Rows.Find(new object[] { car, lap });
                if (row == null || row["Last"] == DBNull.Value) return null;
                double last = (double)row["Last"];

                bool isOutLap = row["IsOutLap"] != DBNull.Value && (bool)row["IsOutLap"];
                // An out-lap or lap 1 is measured from its own First, never from the previous
                // lap's Last. Otherwise: previous Last 80.0 and this Last 77.5 give 2.5.
                if (isOutLap || lap <= 1)
                {
                    if (row["First"] == DBNull.Value) return null;
                    return (double)row["First"] - last;
                }

                var prev = _laps.Rows.Find(new object[] { car, lap - 1 });
                if (prev == null || prev["Last"] == DBNull.Value) return null;
                return (double)prev["Last"] - last;
            }
        }

        /// <summary>
        /// Averages the consumption values of the last <paramref name="count"/>
        /// laps (from lap 2 on) that are not in-laps or out-laps and not neutralised.
        /// Null if no valid laps are found.
        /// </summary>
        public double? GetAverageConsumption(string car, int upToLap, int count)
        {
            lock (_lock)
            {
                double sum = 0;
                int n = 0;
                // Lap 1 is never averaged because the loop stops at 2. The count limits accepted
                // laps, not laps scanned. IsSafetyCar is not checked, so a safety-car lap is
                // averaged unless it is also neutralised.
                for (int lap = upToLap; lap >= 2 && n < count; lap--)
                {
                    var row = _laps.Rows.Find(new object[] { car, lap });
                    if (row == null) continue;
                    if (row["IsInLap"] == DBNull.Value ||
                        row["IsOutLap"] == DBNull.Value ||
                        row["IsNeutralized"] == DBNull.Value) continue;
                    if ((bool)row["IsInLap"] ||
                        (bool)row["IsOutLap"] ||
                        (bool)row["IsNeutralized"]) continue;
                    // GetConsumption takes the same lock again. This works because Monitor locks
                    // are re-entrant for the owning thread.
                    var c = GetConsumption(car, lap);
                    if (c == null) continue;
                    sum += c.Value;
                    n++;
                }
                return n > 0 ? (double?)(sum / n) : null;
            }
        }

        public double? GetLast(string car, int lap)
        {
            lock (_lock)
            {
                var r = _laps.Rows.Find(new object[] { car, lap });
                return r != null && r["Last"] != DBNull.Value ? (double?)(double)r["Last"] : null;
            }
        }

        /// <summary>
        /// Returns true and supplies the lap timing data for the given car and lap,
        /// or false if no timing information has been recorded for that lap yet.
        /// </summary>
        public bool TryGetLapTiming(string car, int lap, out double elapsedSec, out double lapTimeSec, out bool isInLap, out bool isOutLap)
        {
            lock (_lock)
            {
                elapsedSec = lapTimeSec = 0.0;
                isInLap = isOutLap = false;
                var r = _laps.Rows.Find(new object[] { car, lap });
                // False unless both elapsed time and lap time are recorded. The out values stay at
                // 0 and false in that case.
                if (r == null || r["ElapsedSec"] == DBNull.Value || r["LapTimeSec"] == DBNull.Value)
                    return false;
                elapsedSec = (double)r["ElapsedSec"];
                lapTimeSec = (double)r["LapTimeSec"];
                isInLap = r["IsInLap"] != DBNull.Value && (bool)r["IsInLap"];
                isOutLap = r["IsOutLap"] != DBNull.Value && (bool)r["IsOutLap"];
                return true;
            }
        }

        /// <summary>Returns the session-elapsed time recorded for the given car/lap, or null.</summary>
        public double? GetElapsedForLap(string car, int lap)
        {
            lock (_lock)
            {
                var r = _laps.Rows.Find(new object[] { car, lap });
                return r != null && r["ElapsedSec"] != DBNull.Value ? (double?)(double)r["ElapsedSec"] : null;
            }
        }

        // ---- Pit rows ---------------------------------------------------------

        /// <summary>
        /// Upserts a pit row keyed on (Car,PitNumber).  A new row starts with
        /// DriverChanged unknown; every call overwrites all other values.
        /// </summary>
        public void UpsertPit(string car, int pitNumber, int lapNumber, int outLap,
            double pitInSec, double pitOutSec, double stopSec,
            double? first, double? last, double? min, double? max, double? lastIn, int? livePosition)
        {
            lock (_lock)
            {
                var r = _pits.Rows.Find(new object[] { car, pitNumber });
                if (r == null)
                {
                    r = _pits.NewRow();
                    r["Car"] = car;
                    r["PitNumber"] = pitNumber;
                    // DriverChanged is written only when the row is created. Later upserts
                    // therefore keep any value stamped by SetPitDriverChangedByOutLap.
                    r["DriverChanged"] = DBNull.Value;
                    _pits.Rows.Add(r);
                }
                r["Timestamp"] = DateTime.Now;
                r["LapNumber"] = lapNumber;
                r["OutLapNumber"] = outLap;
                r["PitInSessionSec"] = pitInSec;
                r["PitOutSessionSec"] = pitOutSec;
                r["StopTimeSec"] = stopSec;
                r["First"] = Db(first);
                r["Last"] = Db(last);
                r["Min"] = Db(min);
                r["Max"] = Db(max);
                r["LastIn"] = Db(lastIn);
                r["LivePosition"] = livePosition.HasValue ? (object)livePosition.Value : DBNull.Value;
            }
        }

        /// <summary>
        /// Returns the driver name recorded for the given car on the lap, or null
        /// if it is not known.
        /// </summary>
        public string GetDriverName(string car, int lap)
        {
            lock (_lock)
            {
                var r = _laps.Rows.Find(new object[] { car, lap });
                return r == null || r["DriverName"] == DBNull.Value ? null : (string)r["DriverName"];
            }
        }

        /// <summary>
        /// Stamps the car's pit row with the given out-lap with whether the driver
        /// changed at that pit.
        /// </summary>
        public void SetPitDriverChangedByOutLap(string car, int outLap, bool driverChanged)
        {
            lock (_lock)
            {
                foreach (DataRow r in _pits.Rows)
                {
                    // Only the first pit row with this out-lap is stamped. If none matches,
                    // nothing is changed.
                    if ((string)r["Car"] == car &&
                        r["OutLapNumber"] != DBNull.Value &&
                        (int)r["OutLapNumber"] == outLap)
                    {
                        r["DriverChanged"] = driverChanged;
                        return;
                    }
                }
            }
        }

        /// <summary>Returns first − lastIn for a pit, or null if either is unknown.</summary>
        public double? GetPitRefillDiff(string car, int pitNumber)
        {
            lock (_lock)
            {
                var r = _pits.Rows.Find(new object[] { car, pitNumber });
                if (r == null || r["First"] == DBNull.Value || r["LastIn"] == DBNull.Value) return null;
                // Null unless both First and LastIn are stored.
                return (double)r["First"] - (double)r["LastIn"];
            }
        }

        private static bool IsNeutralOrSafetyCar(DataRow lapRow)
        {
            // An unknown flag counts as false.
            bool neutral = lapRow["IsNeutralized"] != DBNull.Value && (bool)lapRow["IsNeutralized"];
            bool safetyCar = lapRow["IsSafetyCar"] != DBNull.Value && (bool)lapRow["IsSafetyCar"];
            return neutral || safetyCar;
        }

        /// <summary>
        /// Average (in-lap time + out-lap time − stopSec) across every recorded pit
        /// for the car whose out-lap is <c>&lt;= upToLap</c>. Pits where either lap
        /// is flagged as neutralised or safety-car are excluded from the result.
        /// Returns null if no eligible pit samples are available.
        /// </summary>
        public double? GetAveragePitLapsMinusStop(string car, int upToLap)
        {
            lock (_lock)
            {
                var samples = new List<double>();
                foreach (DataRow r in _pits.Rows)
                {
                    if ((string)r["Car"] != car) continue;
                    // A pit is skipped when either of its laps or its time is missing. The result
                    // averages only pits whose out-lap is at or below upToLap.
                    if (r["LapNumber"] == DBNull.Value || r["OutLapNumber"] == DBNull.Value || r["StopTimeSec"] == DBNull.Value) continue;
                    int inLap = (int)r["LapNumber"];
                    int outLap = (int)r["OutLapNumber"];
                    if (outLap > upToLap) continue;
                    var inLapRow = _laps.Rows.Find(new object[] { car, inLap });
                    var outLapRow = _laps.Rows.Find(new object[] { car, outLap });
                    if (inLapRow == null || outLapRow == null) continue;
                    if (inLapRow["LapTimeSec"] == DBNull.Value || outLapRow["LapTimeSec"] == DBNull.Value) continue;
                    if (IsNeutralOrSafetyCar(inLapRow) || IsNeutralOrSafetyCar(outLapRow)) continue;
                    // Worked example: an in-lap of 95.0 plus an out-lap of 110.0, minus a 30.0
                    // stop, gives a sample of 175.0.
                    double sum = (double)inLapRow["LapTimeSec"] + (double)outLapRow["LapTimeSec"];
                    samples.Add(sum - (double)r["StopTimeSec"]);
                }
                return samples.Count > 0 ? (double?)samples.Average() : null;
            }
        }

        /// <summary>Returns the recorded stop duration (stopSec in the pit row) or null.</summary>
        public double? GetPitStopTime(string car, int pitNumber)
        {
            lock (_lock)
            {
                var r = _pits.Rows.Find(new object[] { car, pitNumber });
                return r == null || r["StopTimeSec"] == DBNull.Value ? null : (double?)(double)r["StopTimeSec"];
            }
        }

        // ---- Snapshot -----------------------------------------------------------

        public ReportSnapshot BuildSnapshot(List<string> cars, double missingValue)
        {
            var s = new ReportSnapshot
            {
                Cars = cars,
                LapValues = new Dictionary<string, Dictionary<int, double[]>>()
            };
            lock (_lock)
            {
                foreach (DataRow r in _laps.Rows)
                {
                    // Only laps with energy data appear. A null Last is replaced by missingValue,
                    // so both kinds of lap look alike in the snapshot.
                    if (!(bool)r["EnergyFetched"]) continue;
                    string car = (string)r["Car"];
                    int lap = (int)r["LapNumber"];
                    double val = r["Last"] == DBNull.Value ? missingValue : (double)r["Last"];
                    if (!s.LapValues.TryGetValue(car, out var laps))
                    {
                        laps = new Dictionary<int, double[]>();
                        s.LapValues[car] = laps;
                    }
                    laps[lap] = new[] { val };
                    if (lap > s.MaxLap) s.MaxLap = lap;
                }

                s.PitValues = new Dictionary<string, Dictionary<int, double[]>>();
                // Pit rows are included whether or not energy was fetched. A missing Min or Max
                // becomes missingValue.
                foreach (DataRow r in _pits.Rows)
                {
                    string car = (string)r["Car"];
                    int pit = (int)r["PitNumber"];
                    double min = r["Min"] == DBNull.Value ? missingValue : (double)r["Min"];
                    double max = r["Max"] == DBNull.Value ? missingValue : (double)r["Max"];
                    if (!s.PitValues.TryGetValue(car, out var pits))
                    {
                        pits = new Dictionary<int, double[]>();
                        s.PitValues[car] = pits;
                    }
                    pits[pit] = new[] { min, max };
                    if (pit > s.MaxPit) s.MaxPit = pit;
                }
            }
            return s;
        }
    }
}
