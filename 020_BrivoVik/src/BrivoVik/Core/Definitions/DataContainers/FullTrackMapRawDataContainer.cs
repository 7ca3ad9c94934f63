/*
 * Holds a track map as an ordered list of points, each with a distance along the track, X, Y and a
 * sector-line flag, plus a list of sector records. Each record gives a sector's name, index,
 * length, start distance and start and end point indices.
 * TrackMapDefinition.ConvertToFullTrackMapRawDataContainer builds these by flagging the point
 * nearest each sector end. ConvertFromFullTrackMapRawDataContainer turns the flagged points back
 * into sector start distances.
 */
using System.Collections.Generic;

namespace BrivoVik.Core.Definitions.DataContainers
{
    public class FullTrackMapRawDataContainer
    {
        #region Properties

        public List<FullTrackMapSectorInfo> SectorInformation { get; set; }

        private List<FullTrackMapDataPoint> myListOfPoints;

        /// <summary>
        /// Returns the list passed to the constructor, not a copy, so edits made through it change
        /// this container.
        /// </summary>
        public List<FullTrackMapDataPoint> ListOfPoints => myListOfPoints;

        private double myMaxX = double.MinValue;
        public double MaxX => myMaxX;
        private double myMinX = double.MaxValue;
        public double MinX => myMinX;

        private double myMaxY = double.MinValue;
        public double MaxY => myMaxY;
        private double myMinY = double.MaxValue;
        public double MinY => myMinY;

        #endregion

        #region Constructors

        public FullTrackMapRawDataContainer(List<FullTrackMapDataPoint> aList, List<FullTrackMapSectorInfo> aListOfSectorInformation)
        {
            myListOfPoints = aList;
            SectorInformation = aListOfSectorInformation;
        }

        #endregion
    }

    public class FullTrackMapSectorInfo
    {
        private int mySectorIndex;
        private string mySectorName;
        private double mySectorLength;
        private double mySectorStartDistance;
        private int mySectorStartIndex;
        private int mySectorEndIndex;
        private int mySectorDataLength;
        private int myStartIndex;
        private int myEndIndex;

        public int SectorIndex => mySectorIndex;

        public string SectorName => mySectorName;

        public double SectorLength => mySectorLength;

        public double SectorStartDistance => mySectorStartDistance;
        public int SectorStartIndex => mySectorStartIndex;

        public int SectorEndIndex => mySectorEndIndex;

        /// <summary>
        /// The name comes before the index in this parameter list. When built by
        /// ConvertToFullTrackMapRawDataContainer, the two indices point into the container's
        /// ListOfPoints.
        /// </summary>
        public FullTrackMapSectorInfo(string aSectorName, int aSectorIndex, double aSectorLength, double aSectorStartDistance, int aSectorStartIndex, int aSectorEndIndex)
        {
            mySectorIndex = aSectorIndex;
            mySectorName = aSectorName;
            mySectorLength = aSectorLength;
            mySectorStartDistance = aSectorStartDistance;
            mySectorStartIndex = aSectorStartIndex;
            mySectorEndIndex = aSectorEndIndex;
        }
    }

    public class FullTrackMapDataPoint
    {
        private double myDistance;
        private double myX;
        private double myY;
        private bool myIsSectorLine;

        public double Distance => myDistance;

        public double X => myX;

        public double Y => myY;

        public bool IsSectorLine => myIsSectorLine;

        public FullTrackMapDataPoint(double aDistance, double aX, double aY, bool aIsSectorLine)
        {
            this.myDistance = aDistance;
            this.myX = aX;
            myY = aY;
            this.myIsSectorLine = aIsSectorLine;
        }

        /// <summary>
        /// The flag can only be raised, never cleared. ConvertToFullTrackMapRawDataContainer raises
        /// it on the point nearest each sector's end, except for the final sector.
        /// </summary>
        public void SetIsSectorLine()
        {
            myIsSectorLine = true;
        }
    }
}
