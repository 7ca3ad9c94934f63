/*
 * Broadcasts track options to all items from a source control to a target control. They include
 * the fuel-only cutoff time and its switch, lap-time pit stop detection thresholds, and total and
 * continuous driving time limits. They also include the drive-through time and time loss, in-lap
 * and out-lap ratios, and switches for pit lane position, first lap as best, default map average
 * extrapolation and plugin origin. The source id becomes the sender, and Clone rebuilds the
 * message with that sender and target.
 */
using System;
using System.Collections.Generic;
using BrivoVik.Core.Definitions.DataContainers;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;

namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
{
    public class TrackOptionsUIUpdateMessage : BaseUIUpdateMessage
    {
        public double FuelOnlyCutoffTime { get; set; }
    
        public bool FuelOnlyCutOffEnabled { get; set; }
        
        public List<ManualPitStopDetectionThresholdItem> LapTimePitStopThresholds { get; set; }
        public double MaxTotalDrivingTime { get; set; }
        public double MaxContinuousDrivingTime { get; set; }
        
        public double PitLaneDriveThroughTimeLoss { get; set; }
        
        public double PitLaneDriveThroughTime { get; set; }
        public bool PitlaneNotAtStartFinish { get; set; }
        public bool AllowFirstLapAsBest { get; set; }
        
        public double InLapRatio { get; set; }
        
        public double OutLapRatio { get; set; }

        public bool IsPluginParameter { get; set; }
        public bool UseDefaultMapAverageForExtrapolation { get; set; }

        public TrackOptionsUIUpdateMessage() : base("")
        {
        }
        /// <summary>
        /// Takes fifteen positional arguments with runs of doubles and bools of the same type. The
        /// drive-through time loss comes before the drive-through time, and the extrapolation flag
        /// comes before the plugin flag; Clone matches this order.
        /// </summary>
        public TrackOptionsUIUpdateMessage(Guid aSourceID, Guid aTargetControlID, double aFuelOnlyCutoffTime,bool aFuelOnlyCutoffEnabled,
            List<ManualPitStopDetectionThresholdItem> aListOfLapTimPitStopThresholds, double aMaxTotalDrivingTime, double aMaxContinuousDrivingTime, double aPitLaneDriveThroughTimeLoss, double pitLaneDriveThroughTime,
            bool pitlaneNotAtStartFinish, bool allowFirstLapAsBest, double inLapRatio, double outLapRatio, bool useDefaultMapAverageForExtrapolation, bool isPlugin) : base("All", aTargetControlID, aSourceID)
        {
            this.FuelOnlyCutoffTime = aFuelOnlyCutoffTime;
            FuelOnlyCutOffEnabled = aFuelOnlyCutoffEnabled;
            this.LapTimePitStopThresholds = aListOfLapTimPitStopThresholds;
            this.MaxTotalDrivingTime = aMaxTotalDrivingTime;
            this.MaxContinuousDrivingTime = aMaxContinuousDrivingTime;
            this.PitLaneDriveThroughTimeLoss = aPitLaneDriveThroughTimeLoss;
            this.PitlaneNotAtStartFinish = pitlaneNotAtStartFinish;
            this.AllowFirstLapAsBest = allowFirstLapAsBest;
            this.InLapRatio = inLapRatio;
            this.OutLapRatio = outLapRatio;
            this.IsPluginParameter = isPlugin;
            this.PitLaneDriveThroughTime = pitLaneDriveThroughTime;
            this.UseDefaultMapAverageForExtrapolation = useDefaultMapAverageForExtrapolation;
        }

        /// <summary>
        /// The thresholds list is passed by reference, so the clone and the original share one
        /// list, and a change to it shows through both.
        /// </summary>
        public override IUIUpdateMessage Clone()
        {
            return new TrackOptionsUIUpdateMessage(SenderID, TargetControlID, FuelOnlyCutoffTime, FuelOnlyCutOffEnabled,
                LapTimePitStopThresholds, MaxTotalDrivingTime, MaxContinuousDrivingTime, PitLaneDriveThroughTimeLoss,
                PitLaneDriveThroughTime, PitlaneNotAtStartFinish, AllowFirstLapAsBest, InLapRatio, OutLapRatio, UseDefaultMapAverageForExtrapolation, IsPluginParameter);
        }
    }
}
