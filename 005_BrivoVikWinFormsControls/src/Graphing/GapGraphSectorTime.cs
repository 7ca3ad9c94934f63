/*
 * Row type for the reference-times grid that also reads and writes itself as XML; DisplayName sets
 * the grid headers and Browsable(false) hides Percentage and Index.
 */
using BeldeVel.Core.NETStandard.Helpers;
using System;
using System.ComponentModel;
using System.Xml;

namespace BrivoVik.WinFormsControls.Graphing;

public class GapGraphSectorTime : ISaveableToXML
{
	/// <summary>
	/// Getting and setting the Sector Name.
	/// </summary>
	[DisplayName("Sector Name")]
	public string SectorNumber { get; set; }

	/// <summary>
	/// Getting and setting Time in the selected sector.
	/// </summary>
	[DisplayName("Time")]
	public double TimesSect { get; set; }

	[Browsable(false)]
	public double Percentage { get; set; }

	[Browsable(false)]
	public int Index { get; set; }


	public GapGraphSectorTime(string aNumber, double aTime)
	{
		SectorNumber = aNumber;
		TimesSect = aTime;
	}

	/// <summary>
	/// Needed by the edit form's new-row factory.
	/// </summary>
	public GapGraphSectorTime()
	{

	}
	public void LoadFromXML(System.Xml.XmlElement element)
	{
		foreach (XmlNode node in element.ChildNodes)
		{
			switch (node.Name)
			{
				case "SectorNumber":
					SectorNumber = node.InnerText;
					break;
				case "Time":
					// Parsed with the invariant culture to match SaveToXML, so a file round-trips
					// between locales; elements absent from the XML leave properties unchanged.
					TimesSect = Double.Parse(node.InnerText, System.Globalization.CultureInfo.InvariantCulture);
					break;
			}
		}
	}

	public void SaveToXML(XmlElement element)
	{
		XMLHelperFunctions.WriteToXML("SectorNumber", SectorNumber, element);
		XMLHelperFunctions.WriteToXML("Time", TimesSect.ToStringInvariant(), element);
	}
}
