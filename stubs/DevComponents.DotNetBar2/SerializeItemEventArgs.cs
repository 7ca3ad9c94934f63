// Stand-in for DevComponents.DotNetBar.SerializeItemEventArgs (DevComponents DotNetBar): lets a handler write its own data of an
// item into the item's custom XML element when the manager's Definition is read, and read it back when a Definition is set.
using System;
using System.Xml;

namespace DevComponents.DotNetBar
{
    public class SerializeItemEventArgs : EventArgs
    {
        public SerializeItemEventArgs(BaseItem item, XmlElement customXmlElement)
        {
            Item = item;
            CustomXmlElement = customXmlElement;
        }

        public BaseItem Item { get; }
        /// <summary>The item's element for the handler's own data; null on loading when nothing was stored.</summary>
        public XmlElement CustomXmlElement { get; }
    }
}
