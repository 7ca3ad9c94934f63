/*
 * Exercises FilterObject on its own. Car UI messages teach it the cars and classes; then classes
 * and cars are ticked or unticked through its lists, and ShouldCarBeShown answers for each car.
 * The tests also cover a reset message between sessions and a save and load through an XmlElement.
 */
using System.Drawing;
using System.Xml;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using BrivoVik.WinFormsControls.Filtering;
using Xunit;

namespace BrivoVik.WinFormsControls.Tests;

public class FilterObjectTests
{
    // The filter learns the session's cars and classes from the car messages the UI update hub
    // sends every registered control.
    private static FilterObject FilterWithCars(params (string car, string category)[] cars)
    {
        var filter = new FilterObject();
        foreach (var (car, category) in cars)
        {
            filter.ReceiveUIUpdateMessage(CarMessage(car, category));
        }
        return filter;
    }

    /// <summary>
    /// The message type is left at the enum's default value; the tests rely on the filter still
    /// learning the car and its class from such a message.
    /// </summary>
    private static CarUIUpdateMessage CarMessage(string car, string category) =>
        new CarUIUpdateMessage(car, Guid.Empty, category, Color.Red, default, "", "", "", false, Guid.Empty, car, default, 1);

    [Fact]
    public void CarFilterLeavesOutTheCarsOfAnUntickedClass()
    {
        var filter = FilterWithCars(("1", "LMP2"), ("7", "GT3"), ("9", "GT3"));

        filter.ListOfCategories.Remove("GT3");

        Assert.True(filter.ShouldCarBeShown("1"));
        Assert.False(filter.ShouldCarBeShown("7"));
        Assert.False(filter.ShouldCarBeShown("9"));
    }

    [Fact]
    public void ACarTickedByItselfShowsAndAnUntickedClassShowsOnlyItsListedLeader()
    {
        var filter = FilterWithCars(("7", "GT3"), ("9", "GT3"));
        filter.ListOfCategories.Remove("GT3");

        filter.ListOfCars.Add("9");
        filter.ClassesToShowLeader.Add("GT3");

        Assert.True(filter.ShouldCarBeShown("9"));
        Assert.False(filter.ShouldCarBeShown("7"));
        // isClassLeader lets car 7 through because GT3 is in ClassesToShowLeader, although its
        // class is unticked and the car itself is not listed.
        Assert.True(filter.ShouldCarBeShown("7", isClassLeader: true));
    }

    [Fact]
    public void AClassUntickedOnceStaysUntickedWhenItComesBackInTheNextSession()
    {
        var filter = FilterWithCars(("7", "GT3"));
        filter.ListOfCategories.Remove("GT3");

        // A reset, then the same car and class arrive again, as in a new session.
        filter.ReceiveUIUpdateMessage(new ResetUIUpdateMessage());
        filter.ReceiveUIUpdateMessage(CarMessage("7", "GT3"));

        Assert.False(filter.ShouldCarBeShown("7"));
    }

    [Fact]
    public void TheSelectionsSurviveASaveAndLoadThroughTheProjectXml()
    {
        var filter = FilterWithCars(("1", "LMP2"), ("7", "GT3"));
        filter.ListOfCategories.Remove("GT3");
        filter.ListOfCars.Add("7");
        var doc = new XmlDocument();
        // A bare Project element serves as the parent the filter writes into and the new filter
        // reads back from.
        var parent = (XmlElement)doc.AppendChild(doc.CreateElement("Project"));

        filter.SaveToXML(parent);
        var loaded = new FilterObject();
        loaded.LoadFromXML(parent);

        // After loading, only LMP2 is ticked and car 7 is listed on its own.
        Assert.Equal(new[] { "LMP2" }, loaded.ListOfCategories);
        Assert.Equal(new[] { "7" }, loaded.ListOfCars);
    }
}
