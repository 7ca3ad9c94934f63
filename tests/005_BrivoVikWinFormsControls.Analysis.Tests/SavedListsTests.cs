/*
 * Round-trips saveable items through XML files. Save builds a root element, lets
 * XMLHelperFunctions write each item under the given element name and writes the document to a new
 * temp file. Load reads that file and fills a fresh list from the same root and item names, and
 * the tests compare what comes back with what went in.
 */
using System.IO;
using System.Xml;
using BeldeVel.Core.NETStandard.Helpers;
using BrivoVik.WinFormsControls.AdvancedCarStopwatch;
using BrivoVik.WinFormsControls.TrackMaps.GapTrackMap;
using Xunit;

namespace BrivoVikWinFormsControls.Analysis.Tests;

// The .acl and .gtz files as the edit forms write and read them (their Export and Import
// buttons, without the file dialogs): a root element holding the saveable items.
public class SavedListsTests
{
    private static string Save(IEnumerable<ISaveableToXML> items, string root, string itemName, string extension)
    {
        var path = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + extension);
        using (var writer = XmlWriter.Create(path, new XmlWriterSettings { Indent = true, CloseOutput = true }))
        {
            var doc = new XmlDocument();
            var element = doc.CreateElement(root);
            XMLHelperFunctions.SaveISaveableList(items.ToList(), element, itemName);
            doc.AppendChild(element);
            doc.WriteTo(writer);
        }
        return path;
    }

    private static List<T> Load<T>(string path, string root, string itemName) where T : ISaveableToXML, new()
    {
        var doc = new XmlDocument();
        doc.Load(path);
        var loaded = new List<T>();
        // The root name, used as an XPath, picks out the document element that Save wrote.
        XMLHelperFunctions.LoadISaveableList(loaded, (XmlElement)doc.SelectSingleNode(root), itemName);
        return loaded;
    }

    [Fact]
    public void StopwatchLoopsSavedAsAclLoadBack()
    {
        var path = Save(new[] { new LoopTimes("SCL1", "Turn 1", true), new LoopTimes("SCL2", "", false) }, "AdvancedCarStopwatchLoops", "Loops", ".acl");
        var loops = Load<LoopTimes>(path, "AdvancedCarStopwatchLoops", "Loops");
        // The loop saved with an empty display name comes back showing its first value, SCL2.
        Assert.Equal(new[] { "Turn 1", "SCL2" }, loops.Select(l => l.DisplayName));
        Assert.Equal(new[] { true, false }, loops.Select(l => l.Keep));
    }

    [Fact]
    public void GapTrackMapZonesSavedAsGtzLoadBack()
    {
        var path = Save(new[] { new GapTrackMapZone { ZoneName = "Pit", ReferenceLine = "SF", TimeFromReferenceLine = 12.5 } }, "TrackZones", "TrackZone", ".gtz");
        var zone = Assert.Single(Load<GapTrackMapZone>(path, "TrackZones", "TrackZone"));
        // The fractional 12.5 must come through the text round trip unchanged.
        Assert.Equal(("Pit", "SF", 12.5), (zone.ZoneName, zone.ReferenceLine, zone.TimeFromReferenceLine));
    }
}
