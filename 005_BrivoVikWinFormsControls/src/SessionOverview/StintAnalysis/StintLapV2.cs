/*
 * Holds one lap of a stint: its ID, elapsed time, overall and in-stint lap numbers, raw and
 * fuel-corrected lap times, track status, in/out-lap flags and two enable flags, all settable
 * after construction. LapTimeStr builds a display label from these values. Clone copies the lap
 * through the private constructor, which also carries the fuel-corrected time and the
 * enhanced-filter flag.
 */
using System;
using BeldeVel.Core.NETStandard.Helpers;
using BrivoVik.Core.Definitions.Enums;
using OxyPlot;

namespace BrivoVik.WinFormsControls.SessionOverview.StintAnalysis
{
    public class StintLapV2
    {
        public Guid ID { get; set; }
        public double ElapsedTime { get; set; }
        public int LapNumber { get; set; }
        public int StintLapNumber { get; set; }
        public double LapTime { get; set; }
        public double FuelCorrectedLapTime { get; set; }
        public eTrackStatus TrackStatus { get; set; }
        public bool InLap { get; set; }
        public bool OutLap { get; set; }
        /// <summary>
        /// The prefix is chosen in priority order: both flags give In/Out, then In, then Out, and
        /// otherwise the stint lap number. For example, StintLapNumber 7 on a normal lap gives "7:
        /// " followed by the formatted lap time.
        /// </summary>
        public string LapTimeStr 
        {
            get
            {
                string lapFlag = "";
                if (InLap && OutLap)
                {
                    lapFlag = "In/Out";
                }
                else if (InLap == true)
                {
                    lapFlag = "In";
                }
                else if (OutLap == true)
                {
                    lapFlag = "Out";
                }
                else
                {
                    lapFlag = StintLapNumber.ToString();
                }

                return lapFlag + ": " + LapTimeStrings.ConvertSecondsToTruncatedStringTimeFormat(LapTime);
            }
        }

        public bool Enabled { get; set; }
        public bool DisabledByEnhanced { get; set; }

        /// <summary>
        /// FuelCorrectedLapTime is not a parameter here, so it stays 0 until set through its
        /// property, and DisabledByEnhanced always starts false.
        /// </summary>
        public StintLapV2(Guid aLapID
                        , double anElapsedTime
                        , int aLapNumber
                        , int aStintLapNumber
                        , double aLapTime
                        , eTrackStatus aTrackStatus
                        , bool anIsInLap
                        , bool anIsOutLap
                        , bool anIsEnabled
                        )
        {
            ID = aLapID;
            ElapsedTime = anElapsedTime;
            LapNumber = aLapNumber;
            StintLapNumber = aStintLapNumber;
            LapTime = aLapTime;
            TrackStatus = aTrackStatus;
            InLap = anIsInLap;
            OutLap = anIsOutLap;
            Enabled = anIsEnabled;
            DisabledByEnhanced = false;
        }

        private StintLapV2(Guid aLapID
, double anElapsedTime
, int aLapNumber
, int aStintLapNumber
, double aLapTime
, double aFuelCorrectedLapTime
, eTrackStatus aTrackStatus
, bool anIsInLap
, bool anIsOutLap
, bool anIsEnabled
, bool aIsDisabledbyEnhance
)
        {
            ID = aLapID;
            ElapsedTime = anElapsedTime;
            LapNumber = aLapNumber;
            StintLapNumber = aStintLapNumber;
            LapTime = aLapTime;
            FuelCorrectedLapTime = aFuelCorrectedLapTime;
            TrackStatus = aTrackStatus;
            InLap = anIsInLap;
            OutLap = anIsOutLap;
            Enabled = anIsEnabled;
            DisabledByEnhanced = aIsDisabledbyEnhance;
        }

        /// <summary>
        /// Every member is a value type (Guid, double, int, enum, bool), so the copy shares nothing
        /// with the original, and changing either leaves the other unaffected.
        /// </summary>
        public StintLapV2 Clone()
        {
            return new StintLapV2(ID, ElapsedTime, LapNumber, StintLapNumber, 
                                  LapTime, FuelCorrectedLapTime, TrackStatus,
                                  InLap, OutLap, Enabled, DisabledByEnhanced);
        }
    }
}
