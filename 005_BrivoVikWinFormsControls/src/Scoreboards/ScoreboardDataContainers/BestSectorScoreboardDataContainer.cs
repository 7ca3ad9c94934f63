/*
 * Holds one car's row for a best-sector scoreboard: its car number, category, row colour and a
 * SectorTime cell that is built either as a speed-trap value or as a delta-capable time. The
 * constructor seeds a per-mode table with double.MaxValue for every eBestSectorScoreboardTimeMode
 * value. UpdateSector overwrites one mode's entry and GetBestTime reads it back, so a mode that
 * was never updated reports double.MaxValue. The identity members ItemID and CarID both map onto
 * CarNumber, and the class-leader and driver-rating flags return false.
 */
using BrivoVik.Core.Definitions.Enums;
using BrivoVik.WinFormsControls.Filtering;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics.CodeAnalysis;
using System.Drawing;
using System.Linq;

namespace BrivoVik.WinFormsControls.Scoreboards.ScoreboardDataContainers
{
    /// <summary>
    /// A Data Container for Best Sector Scoreboard
    /// </summary>
    public class BestSectorScoreboardDataContainer : IIdentifiableDataContainer, IFilterableItem, IHighlightRow
    {
        public string CarNumber { get; set; }

        public TimeDataType SectorTime { get; set; }

        private string myCategoryID;
        /// <summary>
        /// Starts at 1; SecondarySortID returns it as text, so a row gives "1" for its secondary
        /// sort key.
        /// </summary>
        private int myPosition = 1; 


        /// <summary>
        /// Best time per display mode. The constructor adds one entry for each enum value, so
        /// indexing by any declared mode in UpdateSector or GetBestTime finds a key.
        /// </summary>
        private Dictionary<eBestSectorScoreboardTimeMode, double> myBestTimesDictionary = new Dictionary<eBestSectorScoreboardTimeMode, double>();

        public BestSectorScoreboardDataContainer(string aCarID, string aCategoryID, Color aCarColour, bool anIsSpeedTrap, bool isAllowedSpeed)
        {
            this.CarNumber = aCarID;
            this.myCategoryID = aCategoryID;
            this.RowColour = aCarColour;
            // A speed-trap row uses the positional TimeDataType constructor with format "0.0" and
            // an inverted heat map. Other rows get a delta-capable time that carries the
            // isAllowedSpeed flag.
            if (anIsSpeedTrap) 
            { 
                this.SectorTime = new TimeDataType("SectorTime", false, false, true, true, "0.0");
                this.SectorTime.InvertHeatMap = true;
            }
            else 
            { 
                this.SectorTime = new TimeDataType("SectorTime", new TimeDataTypeInitializationContainer() { IsDeltaAble = true, IsAllowedSpeed = isAllowedSpeed});
            }

            // double.MaxValue is the starting value for every declared mode, as Enum.GetValues
            // lists them all.
            foreach (eBestSectorScoreboardTimeMode viMode in Enum.GetValues(typeof(eBestSectorScoreboardTimeMode)).Cast<eBestSectorScoreboardTimeMode>())
            {
                this.myBestTimesDictionary.Add(viMode, double.MaxValue);
            }
        }

        /// <summary>
        /// Stores the given time without comparing it to the current one, so whatever is passed
        /// becomes the value GetBestTime returns for that mode.
        /// </summary>
        public void UpdateSector(double time, eBestSectorScoreboardTimeMode mode)
        {
            myBestTimesDictionary[mode] = time;
        }

        /// <summary>
        /// Every mode goes through the default branch, so the result is the stored dictionary value
        /// for currentMode; scoreboardType and sectorName do not change it.
        /// </summary>
        public double GetBestTime(eBestSectorScoreboardTimeMode currentMode, eSectorTypes scoreboardType, string sectorName)
        {
            switch (currentMode)
            { 
                default:
                    return myBestTimesDictionary[currentMode];
            }
        }

        [Browsable(false)]
        public string ItemID
        {
            get
            {
                return CarNumber;
            }
        }

        [Browsable(false)]
        public string SecondarySortID
        {
            get
            {
                return myPosition.ToString();
            }
        }

        [Browsable(false)]
        public string CarID
        {
            get
            {
                return this.CarNumber;  
            }
        }

        [Browsable(false)]
        public string CategoryID
        {
            get
            {
                return myCategoryID;
            }
            set
            {
                myCategoryID = value;
            }
        }

        [Browsable(false)]
        public bool IsClassLeader
        {
            get
            {
                return false;
            }
        }

        [Browsable(false)]
        public bool IsPlatinumDriver { get { return false; } }

        [Browsable(false)]
        public bool IsGoldDriver { get { return false; } }

        [Browsable(false)]
        public bool IsSilverDriver { get { return false; } }

        [Browsable(false)]
        public bool IsBronzeDriver { get { return false; } }

        [Browsable(false)]
        public bool IsRowHightLighted { get; set; }

        [Browsable(false)]
        public Color RowColour { get; set; }
    }
}
