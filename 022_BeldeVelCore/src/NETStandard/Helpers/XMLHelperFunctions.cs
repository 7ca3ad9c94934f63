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
    /// Saves each item into its own child element named <paramref name="itemName"/>; with
    /// <paramref name="saveType"/> the element also carries the item's type in a "Type" attribute,
    /// so that a list of mixed types can be loaded back by the overload that creates items by type.
    /// </summary>
    public static void SaveISaveableList(this IEnumerable<ISaveableToXML> items, XmlElement element, string itemName, bool saveType)
    {
        foreach (var item in items)
        {
            var child = element.OwnerDocument.CreateElement(itemName);
            element.AppendChild(child);
            if (saveType) { child.SetAttribute("Type", item.GetType().FullName); }
            item.SaveToXML(child);
        }
    }

    /// <summary>
    /// Clears the list, then adds one item loaded from each child element named <paramref name="itemName"/>.
    /// Each item is made by <paramref name="create"/> from the type named in the element's "Type"
    /// attribute (null when there is none or it is unknown); elements for which it returns null are skipped.
    /// </summary>
    public static void LoadISaveableList<T>(this IList<T> list, XmlElement element, string itemName, Func<Type, T> create) where T : ISaveableToXML
    {
        list.Clear();
        foreach (XmlNode node in element.ChildNodes)
        {
            if (node is XmlElement child && child.Name == itemName)
            {
                var typeName = child.GetAttribute("Type");
                var type = typeName.Length == 0 ? null : AppDomain.CurrentDomain.GetAssemblies().Select(a => a.GetType(typeName)).FirstOrDefault(t => t != null);
                var item = create(type);
                if (item == null) { continue; }
                item.LoadFromXML(child);
                list.Add(item);
            }
        }
    }

    /// <summary>
    /// Appends a child element named <paramref name="name"/>, made by <paramref name="doc"/>, holding <paramref name="value"/> as its text.
    /// </summary>
    public static XmlElement WriteToXML(this XmlDocument doc, string name, string value, XmlElement element)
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

    /// <summary>
    /// Appends a child element named <paramref name="name"/> holding one "String" element per
    /// value, in order.
    /// </summary>
    public static XmlElement SaveListOfStrings(IEnumerable<string> values, string name, XmlElement element)
    {
        var listElement = element.OwnerDocument.CreateElement(name);
        element.AppendChild(listElement);
        foreach (var value in values)
        {
            WriteToXML("String", value, listElement);
        }
        return listElement;
    }

    /// <summary>
    /// Adds the text of each child element of <paramref name="element"/> (a list written by
    /// SaveListOfStrings) to <paramref name="list"/>.
    /// </summary>
    public static void LoadListOfStrings(IList<string> list, XmlElement element)
    {
        foreach (XmlNode node in element.ChildNodes)
        {
            if (node is XmlElement child)
            {
                list.Add(child.InnerText);
            }
        }
    }
}
