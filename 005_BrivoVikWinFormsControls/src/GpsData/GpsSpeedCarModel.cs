using System;
using System.Collections.Generic;
using System.Drawing;

namespace BrivoVik.WinFormsControls.GpsData
{
    /// <summary>
    /// One car on the GPS speed trace: its colour, race position and laps per session.
    /// </summary>
    public class GpsSpeedCarModel
    {
        public GpsSpeedCarModel(string anId, Color aColour, string aCategory)
        {
            Id = anId;
            Colour = aColour;
            Category = aCategory;
        }

        public string Id { get; }

        public Color Colour { get; set; }

        public string Category { get; }

        /// <summary>
        /// Own position from position messages; 0 until the first one.
        /// </summary>
        public int CurrentPosition { get; set; }

        public Dictionary<Guid, GpsSpeedCarSessionModel> Sessions { get; } = new Dictionary<Guid, GpsSpeedCarSessionModel>();
    }
}
