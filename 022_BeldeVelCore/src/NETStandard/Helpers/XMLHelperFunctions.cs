using System.Xml;

namespace BeldeVel.Core.NETStandard.Helpers;

/// <summary>
/// Writes values and lists of <see cref="ISaveableToXML"/> objects as child elements.
/// </summary>
public static class XMLHelperFunctions
{
    /// <summary>
    /// Appends a child element named <paramref name="name"/> holding <paramref name="value"/> as its text.
    /// </summary>
    public static XmlElement WriteToXML(string name, string value, XmlElement element)
    {
        var child = element.OwnerDocument.CreateElement(name);
        child.InnerText = value ?? "";
        element.AppendChild(child);
        return child;
    }

    /// <summary>
    /// Saves each item into its own child element named <paramref name="itemName"/>.
    /// </summary>
    public static void SaveISaveableList(this IEnumerable<ISaveableToXML> items, XmlElement element, string itemName)
    {
        foreach (var item in items)
        {
            var child = element.OwnerDocument.CreateElement(itemName);
            element.AppendChild(child);
            item.SaveToXML(child);
        }
    }

    /// <summary>
    /// Clears the list, then adds one item loaded from each child element named <paramref name="itemName"/>.
    /// Items are made by <paramref name="create"/>, or by their parameterless constructor when none is given.
    /// </summary>
    public static void LoadISaveableList<T>(this IList<T> list, XmlElement element, string itemName, Func<T> create = null) where T : ISaveableToXML
    {
        list.Clear();
        foreach (XmlNode node in element.ChildNodes)
        {
            if (node is XmlElement child && child.Name == itemName)
            {
                var item = create != null ? create() : Activator.CreateInstance<T>();
                item.LoadFromXML(child);
                list.Add(item);
            }
        }
    }

    /// <summary>
    /// Appends a child element named <paramref name="name"/>, made by <paramref name="doc"/>, holding <paramref name="value"/> as its text.
    /// </summary>
    public static XmlElement WriteToXML(XmlDocument doc, string name, string value, XmlElement element)
    {
        var child = doc.CreateElement(name);
        child.InnerText = value ?? "";
        element.AppendChild(child);
        return child;
    }

    /// <summary>
    /// Writes <paramref name="value"/> to the file at <paramref name="filePath"/> with the XmlSerializer.
    /// </summary>
    public static void Serialize<T>(T value, string filePath)
    {
        using var stream = File.Create(filePath);
        new System.Xml.Serialization.XmlSerializer(typeof(T)).Serialize(stream, value);
    }

    /// <summary>
    /// Reads a <typeparamref name="T"/> back from a file written by <see cref="Serialize{T}"/>.
    /// </summary>
    public static T Deserialize<T>(string filePath)
    {
        using var stream = File.OpenRead(filePath);
        return (T)new System.Xml.Serialization.XmlSerializer(typeof(T)).Deserialize(stream);
    }
}
