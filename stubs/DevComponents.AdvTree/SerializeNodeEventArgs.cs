// Stand-in for DevComponents.AdvTree.SerializeNodeEventArgs (DevComponents AdvTree): lets a handler write its own data of a
// node into the node's custom XML element when the tree is saved, and read it back when the tree is loaded.
using System;
using System.Xml;

namespace DevComponents.AdvTree
{
    public class SerializeNodeEventArgs : EventArgs
    {
        public SerializeNodeEventArgs(Node node, XmlElement itemXmlElement, XmlElement customXmlElement)
        {
            Node = node;
            ItemXmlElement = itemXmlElement;
            CustomXmlElement = customXmlElement;
        }

        public Node Node { get; }
        /// <summary>The element that holds the node.</summary>
        public XmlElement ItemXmlElement { get; }
        /// <summary>The node's element for the handler's own data.</summary>
        public XmlElement CustomXmlElement { get; }
    }
}
