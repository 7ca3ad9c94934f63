/*
 * Describes an organizational node by display name, image and string id, all fixed at
 * construction.
 */
using System;
using System.Drawing;

namespace BrivoVik.Desktop.Definitions.PlugInFramework
{
    public class OrganizationalNodeDescriptor
    {
        public string Name { get; }
        public Image NodeImage { get; }
        public String Id { get; }

        public OrganizationalNodeDescriptor(String aName, Image aNodeImage, String anId)
        {
            Name = aName;
            NodeImage = aNodeImage;
            Id = anId;
        }
    }
}
