/*
 * Carries a category's colour as a UI update message and serialises a "#RRGGBB" form of it under
 * the key "cch".
 */
using System;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using System.Drawing;
using Newtonsoft.Json;
using BeldeVel.Core;

namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
{
    public class CategoryUIUpdateMessage : BaseUIUpdateMessage
    {
        public Color CategoryColour { get; set; }

        /// <summary>
        /// Uses the one-argument base constructor, so only the category ID reaches the base class.
        /// </summary>
        public CategoryUIUpdateMessage(string aCategoryID, Color aCategoryColour)
			: base(aCategoryID)
		{
			CategoryColour = aCategoryColour;
		}

		public CategoryUIUpdateMessage() : base("")
		{
		}

		public CategoryUIUpdateMessage(string aCategoryID, Guid aTargetControlID, Color aCategoryColour)
			: base(aCategoryID, aTargetControlID, Guid.Empty)
		{
			CategoryColour = aCategoryColour;
		}

        /// <summary>
        /// StdProperty
        /// </summary>
        [JsonProperty(PropertyName = "cch")]
        public string CategoryColourHTML => GetHTMLOfColour(CategoryColour);

        /// <summary>
        /// Always uses the three-argument constructor, passing myItemID and myTargetControlID back.
        /// </summary>
        public override IUIUpdateMessage Clone()
        {
            return new CategoryUIUpdateMessage(myItemID, myTargetControlID, CategoryColour);
        }

        /// <summary>
        /// Alpha is dropped, so Color.FromArgb(128, 255, 0, 16) gives "#FF0010".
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
