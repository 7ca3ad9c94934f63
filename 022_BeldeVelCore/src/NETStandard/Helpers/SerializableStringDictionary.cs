using System.Xml;
using System.Xml.Schema;
using System.Xml.Serialization;

namespace BeldeVel.Core.NETStandard.Helpers
{
    /// <summary>
    /// A string-to-string dictionary that XmlSerializer can write and read, so that it can be kept
    /// as a user setting (e.g. the custom car make/team and tyre specification colours, name to
    /// HTML colour). Written as &lt;item key="..."&gt;value&lt;/item&gt; elements.
    /// </summary>
    public class SerializableStringDictionary : Dictionary<string, string>, IXmlSerializable
    {
        public XmlSchema GetSchema() => null;

        public void ReadXml(XmlReader reader)
        {
            bool isEmpty = reader.IsEmptyElement;
            reader.ReadStartElement();
            if (isEmpty)
            {
                return;
            }
            while (reader.NodeType != XmlNodeType.EndElement && !reader.EOF)
            {
                if (reader.NodeType == XmlNodeType.Element && reader.Name == "item")
                {
                    string key = reader.GetAttribute("key");
                    string value = reader.ReadElementContentAsString();
                    this[key] = value;
                }
                else
                {
                    reader.Skip();
                }
            }
            reader.ReadEndElement();
        }

        public void WriteXml(XmlWriter writer)
        {
            foreach (var pair in this)
            {
                writer.WriteStartElement("item");
                writer.WriteAttributeString("key", pair.Key);
                writer.WriteString(pair.Value);
                writer.WriteEndElement();
            }
        }
    }
}
