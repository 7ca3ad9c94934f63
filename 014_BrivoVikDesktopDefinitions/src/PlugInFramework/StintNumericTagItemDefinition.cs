/*
 * Pairs a stint numeric tag's Guid identifier with its display name, and both stay writable after
 * construction.
 */
using System;

namespace BrivoVik.Desktop.Definitions.PlugInFramework
{
    public class StintNumericTagItemDefinition
    {
        public Guid ID { get; set; }
        public string DisplayName { get; set; }

        public StintNumericTagItemDefinition(Guid anID, String aDisplayName)
        {
            ID = anID;
            DisplayName = aDisplayName;
        }
    }
}
