/*
 * One named loop entry with an optional alias and a Keep flag, persisted as three XML child
 * elements whose names must match between SaveToXML and LoadFromXML.
 */
using System.ComponentModel;
using System.Xml;
using BeldeVel.Core.NETStandard.Helpers;

namespace BrivoVik.WinFormsControls.AdvancedCarStopwatch;

public class LoopTimes : ISaveableToXML
{
	[DisplayName("Name")]
	public string LoopName
	{
		get;
		set;
	}

	[DisplayName("Alias")]
	public string LoopAlias
	{
		get;
		set;
	}

	[DisplayName("Keep")]
	public bool Keep
	{
		get;
		set;
	}

	[Browsable(false)]
	public string DisplayName => string.IsNullOrEmpty(LoopAlias) == false ? LoopAlias : LoopName;

	public LoopTimes(string name, string alias, bool keep)
	{
		LoopName = name;
		LoopAlias = alias;
		Keep = keep;
	}

	public LoopTimes()
	{
	}

	public void LoadFromXML(XmlElement element)
	{
		foreach (XmlNode childNode in element.ChildNodes)
		{
			// Unknown child elements are ignored, and missing ones leave the property unchanged.
			switch (childNode.Name)
			{
			case "LoopName":
				LoopName = childNode.InnerText;
				break;
			case "LoopAlias":
				LoopAlias = childNode.InnerText;
				break;
			case "Keep":
				// bool.Parse throws unless the text is "True" or "False" (case-insensitive), which
				// is what SaveToXML writes.
				Keep = bool.Parse(childNode.InnerText);
				break;
			}
		}
	}

	public void SaveToXML(XmlElement element)
	{
		XMLHelperFunctions.WriteToXML("LoopName", LoopName, element);
		XMLHelperFunctions.WriteToXML("LoopAlias", LoopAlias, element);
		XMLHelperFunctions.WriteToXML("Keep", Keep.ToString(), element);
	}
}
