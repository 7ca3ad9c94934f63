using System.Xml;

namespace BeldeVel.Core.NETStandard.Helpers;

/// <summary>
/// An object that writes its settings as child elements of an XML element and reads them back.
/// </summary>
public interface ISaveableToXML
{
    void SaveToXML(XmlElement element);

    void LoadFromXML(XmlElement element);
}
