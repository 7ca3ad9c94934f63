/*
 * Keeps one lap's GPS points for the speed graph, along with its lap number, time and status.
 * Every added point goes into a full list and, depending on its GPSType text, also into an rgps or
 * gps list. The three lists stay in step only while points are added and cleared through the
 * methods here. Callers pick one list by source mode.
 */
using System;
using System.Collections.Generic;
using BrivoVik.Core.Definitions.Enums;

namespace BrivoVik.WinFormsControls.GpsData
{
    public class GpsSpeedLapModel
    {
        public eTrackStatus TrackStatus { get; set; } = eTrackStatus.None;
        public bool Calculated { get; set; }

        public Guid LapID { get; set; }

        public int LapNumber { get; set; }
        public bool IsInLap { get; set; }
        public bool IsOutLap { get; set; }
        public double LapTime { get; set; }
        public double Offset { get; set; }

        private List<LapGpsDataPoint> _allPoints = [];
        private List<LapGpsDataPoint> _gpsPoints = [];
        private List<LapGpsDataPoint> _rgpsPoints = [];
        /// <summary>
        /// Set only by the constructors: Live when built from a lap number alone, Database when
        /// built from a lap ID, number and time.
        /// </summary>
        public eLapGpsDataSource LapGpsDataSource { get; }

        /// <summary>
        /// This is always the full list, whatever source mode is chosen elsewhere.
        /// </summary>
        public IReadOnlyList<LapGpsDataPoint> GpsPoints => _allPoints;

        public eLapLoadStatus Loaded { get; set; }

        public GpsSpeedLapModel(int lapNumber)
        {
            LapNumber = lapNumber;
            LapGpsDataSource = eLapGpsDataSource.Live;
        }

        public GpsSpeedLapModel(Guid aLapID, int aLapNumber, double aLapTime)
        {
            LapID = aLapID;
            LapNumber = aLapNumber;
            LapTime = aLapTime;
            LapGpsDataSource = eLapGpsDataSource.Database;
        }

        public void AddGpsPoint(LapGpsDataPoint point)
        {
            _allPoints.Add(point);

            // Matching is exact and case-sensitive, so a point whose GPSType is "RGPS" or any
            // other value is kept only in the full list.
            if (point.GPSType == "rgps")
                _rgpsPoints.Add(point);
            else if (point.GPSType == "gps")
                _gpsPoints.Add(point);
        }

        public void AddRangePoints(IEnumerable<LapGpsDataPoint> points)
        {
            foreach (var p in points)
                AddGpsPoint(p);
        }

        public void ClearGpsPoints()
        {
            _allPoints.Clear();
            _rgpsPoints.Clear();
            _gpsPoints.Clear();
        }

        public IEnumerable<LapGpsDataPoint> GetLapGpsDataPointEnumerable(eGpsSpeedSourceMode gpsSpeedSourceMode)
        {
            // Returns the model's own lists rather than copies, so later adds or clears show
            // through. Any mode other than the three listed throws NotImplementedException.
            return gpsSpeedSourceMode switch
            {
                eGpsSpeedSourceMode.All => _allPoints,
                eGpsSpeedSourceMode.Rgps => _rgpsPoints,
                eGpsSpeedSourceMode.Gps => _gpsPoints,
                _ => throw new NotImplementedException(),
            };
        }

        public double LongestCoastDistance { get; set; }
    }
}
