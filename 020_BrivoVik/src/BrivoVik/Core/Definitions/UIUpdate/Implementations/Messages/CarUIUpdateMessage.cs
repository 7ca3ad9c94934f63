/*
 * Describes a car for display: category, colour, team, make, tyre maker, report name and line and
 * marker styling, plus a MessageType saying what kind of car change the message reports. Four
 * constructors cover the combinations with or without blacklisted IDs and with or without marker
 * settings; those without marker settings fill in fixed defaults. Clone always uses the fullest
 * overload, and the colour is also exposed as a "#RRGGBB" string serialised under "cch".
 */
using System;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using static BeldeVel.ReportGeneration.Globals;
using System.Drawing;
using Newtonsoft.Json;
using BeldeVel.Core;
using BeldeVel.Core.NETStandard.Enums;

namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
{
    public class CarUIUpdateMessage : BaseUIUpdateMessage
    {
        /// <summary>
        /// StdProperty
        /// </summary>
        [JsonProperty(PropertyName = "cs")]
        public string CategoryString { get; set; }

        /// <summary>
        /// StdProperty
        /// </summary>
        [JsonProperty(PropertyName = "cc")]
	    public Color CarColor { get; set; }

        /// <summary>
        /// StdProperty
        /// </summary>
        [JsonProperty(PropertyName = "tn")]
	    public string TeamName { get; set; }

	    public string CarMake { get; set; }

	    public bool IsCustomCategory { get; set; }
        /// <summary>
        /// StdProperty
        /// </summary>
        [JsonProperty(PropertyName = "cch")]
        public string CarColourHTML => GetHTMLOfColour(CarColor);

	    public string TyreManufacturer { get; set; }
        /// <summary>
        /// LineStyle and LineWidth are set by every constructor; the marker properties below are
        /// given explicitly only by the longer overloads.
        /// </summary>
        public eDashStyle LineStyle { get; set; }
        public eMarkerStyle MarkerStyle { get; set; }
        public int MarkerSize { get; set; }
        public Color MarkerColour { get; set; }
        public int LineWidth { get; set; }

	    public string ReportName { get; set; }

        /// <summary>
        /// Only the first three members have explicit values and the rest count on from there, so
        /// AddCar is 3 and All is 30; inserting or moving a member shifts every later value, which
        /// matters wherever the number is stored or sent.
        /// </summary>
        public enum MessageType
        {
            Add = 0,
            OnlyUpdate = 1,
            OnlyUpdateCarOptions = 2,
            AddCar,
            Create,
            Edit,
            Delete,
            Rename,
            CarAdd,
            Car_Add,
            Category_Change,
            CarReportName_Change,
            AddNew,
            Update,
            Remove,
            CarUpdate,
            UpdateCategoryColour,
            UpdateCarColour,
            CarCreated,
            CarDeleted,
            CarOptionsUpdated,
            CleanStart,
            Configuration,
            Setup,
            Quit,
            Removed,
            ChangeCategory,
            NORMAL,
            UpdateCar,
            NewCar,
            All,
        }

        /// <summary>
        /// StdProperty
        /// </summary>
        [JsonProperty(PropertyName = "cmt")]
        public MessageType CarMessageType { get; set; }

        /// <summary>
        /// Leaves every property at its default, so CarColor is Color.Empty and CarColourHTML reads
        /// "#000000".
        /// </summary>
        public CarUIUpdateMessage()
            : base("")
        {

        }

        /// <summary>
        /// Full form without a blacklist: passes the given source ID as the third base argument and
        /// takes every marker value from the caller.
        /// </summary>
        public CarUIUpdateMessage(string anID, Guid aTargetControlID, string aCategoryString, Color aCarColor, MessageType aMessageType, string aTeamName, string aCarMake, string aTyreManufacturer, bool anIsCustomCategory, Guid aSourceID, string aReportName, eDashStyle aLineStyle, int aLineWidth, eMarkerStyle aMarkerStyle, int aMarkerSize, Color aMarkerColour)
			: base(anID, aTargetControlID, aSourceID)
		{
			CategoryString = aCategoryString;
			CarColor = aCarColor;
			CarMessageType = aMessageType;
			TeamName = aTeamName;
			CarMake = aCarMake;
			TyreManufacturer = aTyreManufacturer;
			IsCustomCategory = anIsCustomCategory;
            ReportName = aReportName;
            LineStyle = aLineStyle;
            LineWidth = aLineWidth;
            MarkerStyle = aMarkerStyle;
            MarkerSize = aMarkerSize;
            MarkerColour = aMarkerColour;
		}

        /// <summary>
        /// Without marker arguments it falls back to MarkerStyle.None, a marker size of 3 and
        /// Color.Empty.
        /// </summary>
        public CarUIUpdateMessage(string anID, Guid aTargetControlID, string aCategoryString, Color aCarColor, MessageType aMessageType, string aTeamName, string aCarMake, string aTyreManufacturer, bool anIsCustomCategory, Guid aSourceID, string aReportName, eDashStyle aLineStyle, int aLineWidth)
            : base(anID, aTargetControlID, aSourceID)
        {
            CategoryString = aCategoryString;
            CarColor = aCarColor;
            CarMessageType = aMessageType;
            TeamName = aTeamName;
            CarMake = aCarMake;
            TyreManufacturer = aTyreManufacturer;
            IsCustomCategory = anIsCustomCategory;
            ReportName = aReportName;
            LineStyle = aLineStyle;
            LineWidth = aLineWidth;
            MarkerStyle = eMarkerStyle.None;
            MarkerSize = 3;
            MarkerColour = Color.Empty;
        }

	    /// <summary>
	    /// Same as the full form but forwards the blacklisted IDs as a fourth base argument.
	    /// </summary>
	    public CarUIUpdateMessage(string anID, Guid aTargetControlID, string aCategoryString, Color aCarColor, MessageType aMessageType, string aTeamName, string aCarMake, string aTyreManufacturer, bool anIsCustomCategory, Guid aSourceID, Guid[] aBlackListedIDs, string aReportName, eDashStyle aLineStyle, int aLineWidth, eMarkerStyle aMarkerStyle, int aMarkerSize, Color aMarkerColour)
			: base(anID, aTargetControlID, aSourceID, aBlackListedIDs)
		{
			CategoryString = aCategoryString;
			CarColor = aCarColor;
			CarMessageType = aMessageType;
			TeamName = aTeamName;
			CarMake = aCarMake;
			TyreManufacturer = aTyreManufacturer;
			IsCustomCategory = anIsCustomCategory;
            ReportName = aReportName;
            LineStyle = aLineStyle;
            LineWidth = aLineWidth;
            MarkerStyle = aMarkerStyle;
            MarkerSize = aMarkerSize;
            MarkerColour = aMarkerColour;
		}

        /// <summary>
        /// Blacklist form without marker arguments; uses the same marker defaults as the short form
        /// above.
        /// </summary>
        public CarUIUpdateMessage(string anID, Guid aTargetControlID, string aCategoryString, Color aCarColor, MessageType aMessageType, string aTeamName, string aCarMake, string aTyreManufacturer, bool anIsCustomCategory, Guid aSourceID, Guid[] aBlackListedIDs, string aReportName, eDashStyle aLineStyle, int aLineWidth)
            : base(anID, aTargetControlID, aSourceID, aBlackListedIDs)
        {
            CategoryString = aCategoryString;
            CarColor = aCarColor;
            CarMessageType = aMessageType;
            TeamName = aTeamName;
            CarMake = aCarMake;
            TyreManufacturer = aTyreManufacturer;
            IsCustomCategory = anIsCustomCategory;
            ReportName = aReportName;
            LineStyle = aLineStyle;
            LineWidth = aLineWidth;
            MarkerStyle = eMarkerStyle.None;
            MarkerSize = 3;
            MarkerColour = Color.Empty;
        }

        /// <summary>
        /// Rebuilds through the blacklist overload with marker values, passing SenderID and
        /// BlackListedIDs back from the base class, so the copy keeps its own marker settings.
        /// </summary>
        public override IUIUpdateMessage Clone()
        {
            return new CarUIUpdateMessage(myItemID, myTargetControlID, CategoryString, CarColor, CarMessageType, TeamName, CarMake, TyreManufacturer, IsCustomCategory, SenderID, BlackListedIDs, ReportName, LineStyle, LineWidth, MarkerStyle, MarkerSize, MarkerColour);
        }

        /// <summary>
        /// Formats each channel as two uppercase hex digits and drops alpha; for example R 10, G
        /// 200, B 255 gives "#0AC8FF". CarColourHTML calls this on every read, so the string always
        /// follows CarColor.
        /// </summary>
        private static string GetHTMLOfColour(Color c)
        {
            string red = c.R.ToString("X2");
            string green = c.G.ToString("X2");
            string blue = c.B.ToString("X2");
            return @"#" + red + green + blue;
        }
    }
}
