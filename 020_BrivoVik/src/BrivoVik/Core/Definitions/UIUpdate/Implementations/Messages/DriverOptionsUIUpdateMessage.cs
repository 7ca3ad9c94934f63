/*
 * Carries one driver's display and driving-time settings for a car: line and marker style,
 * colours, report name, categorisation, driving-time limits and an active flag. Three constructors
 * fill different subsets of these. Clone always goes through the fullest one and then copies
 * InitialDrivingTime, which no constructor sets.
 */
using System;
using static BeldeVel.ReportGeneration.Globals;
using System.Drawing;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using BeldeVel.Core;
using BeldeVel.Core.NETStandard.Enums;

namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
{
    public class DriverOptionsUIUpdateMessage : BaseUIUpdateMessage
    {
        public string DriverID { get; set; }
        public string DriverCategorisation { get; set; }
        public eDashStyle LineType { get; set; }
        public int LineWidth { get; set; }
        public Color DriverColour { get; set; }
        public string ReportName { get; set; }

        /// <summary>
        /// Null means no value was given; these stay null unless a constructor is passed a value.
        /// </summary>
        public double? MaxDrivingTime { get; set; }
        public double? MinDrivingTime { get; set; }
        public double? InitialDrivingTime { get; set; }
        public eMarkerStyle MarkerStyle { get; set; }
        public int MarkerSize { get; set; }
        public Color MarkerColour { get; set; }
        public bool IsActiveDriver { get; set; }
        public DriverOptionsUIUpdateMessage()
            : base("")
        {

        }

        /// <summary>
        /// Takes no sender ID and uses the one-argument base constructor with the car ID; its first
        /// parameter is a string, so it cannot be confused with the Guid-first overloads.
        /// </summary>
        public DriverOptionsUIUpdateMessage(string aCarID, string aDriverID, string aCategorisation, eDashStyle aLineType, int aLineWidth, Color aDriverColour, string aReportName, double? maxDrivingTime, double? minDrivingTime, eMarkerStyle aMarkerStyle, int aMarkerSize, Color aMarkerColour, bool anIsActiveDriver)
            : base(aCarID)
        {
            DriverID = aDriverID;
            DriverCategorisation = aCategorisation;
            LineType = aLineType;
            LineWidth = aLineWidth;
            DriverColour = aDriverColour;
            ReportName = aReportName;
            MaxDrivingTime = maxDrivingTime;
            MinDrivingTime = minDrivingTime;
            MarkerStyle = aMarkerStyle;
            MarkerSize = aMarkerSize;
            MarkerColour = aMarkerColour;
            IsActiveDriver = anIsActiveDriver;
        }

        /// <summary>
        /// Leaves DriverCategorisation null and MarkerStyle, MarkerSize (0) and MarkerColour at
        /// their type defaults; the trailing driving-time and active-driver parameters are
        /// optional.
        /// </summary>
        public DriverOptionsUIUpdateMessage(Guid aSourceID, string aCarID, string aDriverID, eDashStyle aLineType, int aLineWidth, Color aDriverColour, string aReportName, double? maxDrivingTime = null, double? minDrivingTime = null, bool anIsActiveDriver = false)
            : base(aCarID, Guid.Empty, aSourceID)
        {
            DriverID = aDriverID;
            LineType = aLineType;
            LineWidth = aLineWidth;
            DriverColour = aDriverColour;
            ReportName = aReportName;
            MaxDrivingTime = maxDrivingTime;
            MinDrivingTime = minDrivingTime;
            IsActiveDriver = anIsActiveDriver;
        }

        /// <summary>
        /// Passes Guid.Empty as the target and the given source as the sender in the base call.
        /// </summary>
        public DriverOptionsUIUpdateMessage(Guid aSourceID, string aCarID, string aDriverID, string aDriverCategorisation, eDashStyle aLineType, int aLineWidth, Color aDriverColour, string aReportName, double? maxDrivingTime, double? minDrivingTime, eMarkerStyle aMarkerStyle, int aMarkerSize, Color aMarkerColour, bool anIsActiveDriver)
            : base(aCarID, Guid.Empty, aSourceID)
        {
            DriverID = aDriverID;
            DriverCategorisation = aDriverCategorisation;
            LineType = aLineType;
            LineWidth = aLineWidth;
            DriverColour = aDriverColour;
            ReportName = aReportName;
            MaxDrivingTime = maxDrivingTime;
            MinDrivingTime = minDrivingTime;
            MarkerStyle = aMarkerStyle;
            MarkerSize = aMarkerSize;
            MarkerColour = aMarkerColour;
            IsActiveDriver = anIsActiveDriver;
        }

        /// <summary>
        /// Passes SenderID and myItemID back as source and car ID; the object initializer copies
        /// InitialDrivingTime, which would otherwise be lost because no constructor accepts it.
        /// </summary>
        public override IUIUpdateMessage Clone()
        {
            return new DriverOptionsUIUpdateMessage(SenderID, myItemID, DriverID, DriverCategorisation, LineType, LineWidth, DriverColour, ReportName, MaxDrivingTime, MinDrivingTime, MarkerStyle, MarkerSize, MarkerColour, IsActiveDriver)
            {
                InitialDrivingTime = InitialDrivingTime
            };
        }
    }
}
