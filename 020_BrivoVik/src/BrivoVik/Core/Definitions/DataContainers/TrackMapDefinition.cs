/*
 * Defines a track map that Newtonsoft.Json serializes through the members marked JsonProperty. It
 * holds ordered points, main sectors, slow-zone and marshall sectors, corners, spline settings, a
 * version and named extra contours, each contour having its own points, sectors and corners. Clone
 * builds a copy with new lists of cloned elements. Two static methods convert to and from
 * FullTrackMapRawDataContainer: one turns flagged sector-line points into sectors with start
 * distances and lengths, and the other flags the point nearest each sector end.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using Newtonsoft.Json;

namespace BrivoVik.Core.Definitions.DataContainers
{
    /// <summary>
    /// Definition of the track map file. The paths is stored in 'Points'. 'Sectors' define the defining distance from the start
    /// 'Corners' are the important discription.
    /// </summary>
    [JsonObject(MemberSerialization.OptIn)]
    public class TrackMapDefinition
    {
        /// <summary>
        /// GetIndexForDistance finds the nearest point only when these points are in increasing
        /// Distance order.
        /// </summary>
        [JsonProperty]
        public List<TrackMapPoint> Points { get; set; }
        [JsonProperty]
        public List<TrackMapSector> Sectors { get; set; }
        /// <summary>
        /// Optional list of slow-zone sections
        /// </summary>
        [JsonProperty]
        public List<TrackMapSector> SlowZoneSectors { get; set; }
        /// <summary>
        /// Optional list of Marshall-zone sections
        /// </summary>
        [JsonProperty]
        public List<TrackMapSector> MarshallSectors { get; set; }
        [JsonProperty]
        public List<TrackMapCorner> Corners { get; set; }
        [JsonProperty]
        public double SplineTension { get; set; }
        [JsonProperty]
        public int RangeForTangent { get; set; }
        [JsonProperty]
        public Dictionary<string, ContourDefinition> AdditionalContours { get; set; }

        /// <summary>
        /// New definitions start at 1; ConvertFromFullTrackMapRawDataContainer sets 0 on the
        /// definitions it builds.
        /// </summary>
        [JsonProperty]
        public int Version { get; set; } = 1;

        /// <summary>
        /// Lists start empty, so a JSON document that lacks one of them still leaves an empty list
        /// rather than null.
        /// </summary>
        public TrackMapDefinition()
        {
            InitLists();
        }

        public void InitLists()
        {
            Points = new List<TrackMapPoint>();
            Sectors = new List<TrackMapSector>();
            SlowZoneSectors = new List<TrackMapSector>();
            MarshallSectors = new List<TrackMapSector>();
            Corners = new List<TrackMapCorner>();
            AdditionalContours = new Dictionary<string, ContourDefinition>();
        }

        /// <summary>
        /// Points, sectors, corners and contours are cloned into new collections, so list edits on
        /// one definition do not reach the other. Cloned sectors still share ExpectedTime and
        /// AliasNames with the source. The result is returned as object, so callers must cast it.
        /// </summary>
        public object Clone()
        {
            TrackMapDefinition aNewCopy = new TrackMapDefinition();
            aNewCopy.Version = Version;
            aNewCopy.Points = Points.Select(x => x.Clone()).ToList();
            aNewCopy.Sectors = Sectors.Select(x => x.Clone()).ToList();
            aNewCopy.SlowZoneSectors = SlowZoneSectors.Select(x => x.Clone()).ToList();
            aNewCopy.MarshallSectors = MarshallSectors.Select(x => x.Clone()).ToList();
            aNewCopy.Corners = Corners.Select(x => x.Clone()).ToList();
            aNewCopy.SplineTension = SplineTension;
            aNewCopy.RangeForTangent = RangeForTangent;
            foreach (var pair in this.AdditionalContours)
            {
                aNewCopy.AdditionalContours.Add(pair.Key, pair.Value.Clone());
            }
            return aNewCopy;
        }

        public static TrackMapDefinition ConvertFromFullTrackMapRawDataContainer(FullTrackMapRawDataContainer aContainer)
        {
            // S1 always starts at distance 0, so a container with N flagged points gives N + 1
            // sectors.
            List<TrackMapSector> aListSectors = new List<TrackMapSector>();
            aListSectors.Add(new TrackMapSector() { Name = "S1", Index = 0, StartDistance = 0 });
            TrackMapDefinition aDefinition = new TrackMapDefinition();
            aDefinition.InitLists();
            foreach (var aPoint in aContainer.ListOfPoints)
            {
                // Coordinates are divided by 1000, and the same scaled values go into both
                // Longitude/Latitude and X/Y.
                aDefinition.Points.Add(new TrackMapPoint() { Distance = aPoint.Distance, Longitude = (aPoint.X / 1000), Latitude = (aPoint.Y / 1000), X = (aPoint.X / 1000), Y = (aPoint.Y / 1000) });
                if (aPoint.IsSectorLine)
                {
                    // Name and Index are computed before Add. For example, with one sector already
                    // in the list, this adds S2 at Index 1, starting at this point's distance.
                    aListSectors.Add(new TrackMapSector() { Name = "S" + (aListSectors.Count + 1).ToString(), Index = aListSectors.Count, StartDistance = aPoint.Distance });
                }
            }
            // Each sector except the last runs up to the next sector's start. For example, lines
            // at 1000 and 2200 give S1 a length of 1000 and S2 a length of 1200.
            for (int i = 0; i <= aListSectors.Count - 2; i++)
            {
                aListSectors[i].Length = aListSectors[i + 1].StartDistance - aListSectors[i].StartDistance;
            }
            if (aListSectors.Count >= 1)
            {
                // The last sector runs to the last point's distance, so a final point at 3000
                // gives S3 a length of 800. This step reads the last point, so the container needs
                // at least one point.
                aListSectors[aListSectors.Count - 1].Length = aDefinition.Points[aDefinition.Points.Count - 1].Distance - aListSectors[aListSectors.Count - 1].StartDistance;
            }
            foreach (var aSector in aListSectors)
            {
                aDefinition.Sectors.Add(aSector);
            }
            aDefinition.Version = 0;
            return aDefinition;
        }

        public static FullTrackMapRawDataContainer ConvertToFullTrackMapRawDataContainer(TrackMapDefinition aDefinition)
        {
            var aListOfPoints = new List<FullTrackMapDataPoint>();
            var aListOfSectorInfo = new List<FullTrackMapSectorInfo>();
            foreach (var point in aDefinition.Points)
            {
                // X and Y are copied as stored, and every sector-line flag starts false until set
                // below.
                aListOfPoints.Add(new FullTrackMapDataPoint(point.Distance, point.X, point.Y, false));
            }
            for (int i = 0; i <= aDefinition.Sectors.Count - 1; i++)
            {
                // A sector's end distance is its start plus its length, and both ends are mapped
                // to the nearest point index.
                double aSectorEndDistance = aDefinition.Sectors[i].StartDistance + aDefinition.Sectors[i].Length;
                int aStartIndex = GetIndexForDistance(aDefinition.Sectors[i].StartDistance, aListOfPoints);
                int aEndIndex = GetIndexForDistance(aSectorEndDistance, aListOfPoints);
                // The final sector's end is left unflagged, so N sectors flag at most N - 1
                // points, matching the N - 1 lines the reverse conversion adds after its own S1.
                if (i < aDefinition.Sectors.Count - 1)
                {
                    aListOfPoints[aEndIndex].SetIsSectorLine();
                }
                // Names are rebuilt as S1, S2 and so on from the loop index; the sector names
                // stored in the definition are not carried over.
                aListOfSectorInfo.Add(new FullTrackMapSectorInfo("S" + (i + 1).ToString(), i, aDefinition.Sectors[i].Length, aDefinition.Sectors[i].StartDistance, aStartIndex, aEndIndex));
            }
            return new FullTrackMapRawDataContainer(aListOfPoints, aListOfSectorInfo);
        }

        /// <summary>
        /// Scans forward while tracking the smallest distance difference seen so far. An exact
        /// match returns at once, and the first step where the difference grows returns the
        /// previous index. With distances 0, 10, 20 and 30, a target of 14 gives 1 (differences 14,
        /// 4, then 6), and 15 gives 2 because a tie at 5 does not count as growing. A target of 100
        /// never stops early and returns the last index, 3.
        /// </summary>
        private static int GetIndexForDistance(double aDistance, List<FullTrackMapDataPoint> aListOfPoints)
        {
            // A target of 0 returns the first index without checking that point's distance.
            if (aDistance == 0) return 0;
            double aMinDistance = Double.MaxValue;
            for (int i = 0; i <= aListOfPoints.Count - 1; i++)
            {
                double aDeltaDistance = Math.Abs(aDistance - aListOfPoints[i].Distance);
                aMinDistance = Math.Min(aMinDistance, aDeltaDistance);
                if (aDeltaDistance == 0) return i;
                if (aDeltaDistance > aMinDistance) return i - 1;
            }
            return aListOfPoints.Count - 1;
        }
    }

    public class TrackMapPoint
    {
        public double Distance { get; set; }
        public double Longitude { get; set; }
        public double Latitude { get; set; }
        public double Elevation { get; set; }//height above sea level in m
        public double X { get; set; } //Local X-Coordinate in m
        public double Y { get; set; } //Local Y-Coordinate in m

        /// <summary>
        /// Copies all six values, so the copy is independent of the source.
        /// </summary>
        public TrackMapPoint Clone()
        {
            TrackMapPoint aCopy = new TrackMapPoint();
            aCopy.Distance = Distance;
            aCopy.Longitude = Longitude;
            aCopy.Latitude = Latitude;
            aCopy.Elevation = Elevation;
            aCopy.X = X;
            aCopy.Y = Y;
            return aCopy;
        }
    }

    /// <summary>
    /// Describes one stretch of track by its start distance and length, together with label
    /// placement, colour, expected times per car category, and comma-separated timeline names that
    /// the setters split into arrays.
    /// </summary>
    public class TrackMapSector
    {
        private string[] _startTimeLines;
        private string _startTimelineName;

        private string[] _endTimeLines;
        private string _endTimelineName;
    
        public int Index { get; set; }
        public string Name { get; set; }
        
        /// <summary>
        /// Optional alias names for this sector.
        /// </summary>
        public string[] AliasNames { get; set; }
        public double StartDistance { get; set; }
        public double Length { get; set; }
        public double LabelDistance { get; set; }
        public double LabelOrientation { get; set; } //in Degree, 0° is right orientation, 90° is top orientation
        /// <summary>
        /// Setting the name also splits it at each comma without trimming, so "A, B" yields "A" and
        /// " B"; a null name leaves the array null.
        /// </summary>
        public string StartTimelineName {
            get
            {
                return _startTimelineName;
            }
            set
            {
                _startTimelineName = value;
                _startTimeLines = _startTimelineName?.Split(',');
            }
        }
        /// <summary>
        /// Returns the internal array, or null when no start timeline name has been set.
        /// </summary>
        public string[] GetStartTimeLines()
        {
            return _startTimeLines;
        }
        
        public string EndTimelineName
        {
            get
            {
                return _endTimelineName;
            }
            set
            {
                _endTimelineName = value;
                _endTimeLines = _endTimelineName?.Split(',');
            }
        }
        public string[] GetEndTimeLines()
        {
            return _endTimeLines;
        }
         
        public Color Colour { get; set; }
        public Dictionary<string, double> ExpectedTime { get; set; }

        /// <summary>
        /// Seeds the "All" fallback of 20 that GetExpectedSectorTime uses when a category has no
        /// entry of its own.
        /// </summary>
        public TrackMapSector()
        {
            ExpectedTime = new Dictionary<string, double>();
            ExpectedTime.Add("All", 20);
        }

        /// <summary>
        /// Needs an exact match with one split entry, so "B" does not match " B".
        /// </summary>
        public bool SectorHasStartTimeline(string name)
        {
            if (_startTimeLines == null) return false;
            return _startTimeLines.Contains(name);
        }
        
        /// <summary>
        /// Falls back from the exact category to "All" and then to 20. The last step is reached
        /// only when "All" has been removed or ExpectedTime has been replaced by a dictionary
        /// without it.
        /// </summary>
        public double GetExpectedSectorTime(string carCategory)
        {
            if (ExpectedTime.ContainsKey(carCategory)) return ExpectedTime[carCategory];
            if (ExpectedTime.ContainsKey("All")) return ExpectedTime["All"];
            return 20;
        }

        /// <summary>
        /// ExpectedTime and AliasNames are shared with the copy, so edits to either show in both.
        /// Both timeline names are copied, so the copy's timeline lookups match the source.
        /// </summary>
        public TrackMapSector Clone()
        {
            TrackMapSector aCopy = new TrackMapSector();
            aCopy.Index = Index;
            aCopy.Name = Name;
            aCopy.StartDistance = StartDistance;
            aCopy.Length = Length;
            aCopy.LabelDistance = LabelDistance;
            aCopy.LabelOrientation = LabelOrientation;
            aCopy.Colour = Colour;
            aCopy.ExpectedTime = ExpectedTime;
            aCopy.AliasNames = AliasNames;
            aCopy.StartTimelineName = StartTimelineName;
            aCopy.EndTimelineName = EndTimelineName;
            return aCopy;
        }
    }

    /// <summary>
    /// Marks a named corner at one track distance, together with its label position and angle.
    /// </summary>
    public class TrackMapCorner
    {
        public string Name { get; set; }
        public double Distance { get; set; }
        public double LabelDistance { get; set; }
        public double LabelOrientation { get; set; } //in Degree, 0° is right orientation, 90° is top orientation

        public TrackMapCorner Clone()
        {
            TrackMapCorner aCopy = new TrackMapCorner();
            aCopy.Name = Name;
            aCopy.Distance = Distance;
            aCopy.LabelDistance = LabelDistance;
            aCopy.LabelOrientation = LabelOrientation;
            return aCopy;
        }
    }

    /// <summary>
    /// Lists start empty through their initializers, so a JSON contour that lacks a list keeps it
    /// empty. Unlike TrackMapDefinition, a contour has no spline settings, version or nested
    /// contours.
    /// </summary>
    [JsonObject(MemberSerialization.OptIn)]
    public class ContourDefinition
    {
        [JsonProperty]
        public bool IsClosed { get; set; } = true;
        [JsonProperty]
        public List<TrackMapPoint> Points { get; set; } = new List<TrackMapPoint>();
        [JsonProperty]
        public List<TrackMapSector> Sectors { get; set; } = new List<TrackMapSector>();
        [JsonProperty]
        public List<TrackMapSector> SlowZoneSectors { get; set; } = new List<TrackMapSector>();
        [JsonProperty]
        public List<TrackMapSector> MarshallSectors { get; set; } = new List<TrackMapSector>();
        [JsonProperty]
        public List<TrackMapCorner> Corners { get; set; } = new List<TrackMapCorner>();

        /// <summary>
        /// Copies IsClosed and every list, cloning each element of points, sectors, slow-zone,
        /// marshall and corner lists.
        /// </summary>
        public ContourDefinition Clone()
        {
            return new ContourDefinition()
            {
                IsClosed = this.IsClosed,
                Points = this.Points.Select(x => x.Clone()).ToList(),
                Sectors = this.Sectors.Select(x => x.Clone()).ToList(),
                SlowZoneSectors = this.SlowZoneSectors.Select(x => x.Clone()).ToList(),
                MarshallSectors = this.MarshallSectors.Select(x => x.Clone()).ToList(),
                Corners = this.Corners.Select(x => x.Clone()).ToList()
            };
        }
    }
}
