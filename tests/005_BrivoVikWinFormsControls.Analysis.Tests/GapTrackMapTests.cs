using System.Drawing;
using BeldeVel.Core.NETStandard.Enums;
using BrivoVik.Core;
using BrivoVik.Core.Definitions.DataContainers;
using BrivoVik.Core.Definitions.Enums;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using BrivoVik.WinFormsControls.TrackMaps.GapTrackMap;
using Xunit;

namespace BrivoVikWinFormsControls.Analysis.Tests;

public class GapTrackMapTests
{
    private static CarUIUpdateMessage Car(string car) =>
        new CarUIUpdateMessage(car, Guid.Empty, "GT", Color.Red, CarUIUpdateMessage.MessageType.Add, "Team " + car, "", "", false, Guid.Empty, "#" + car, eDashStyle.Solid, 1);

    // The map as a worksheet joins it: the reference car's loop-crossing gaps come in, and each
    // paint puts the car ahead at its gap along the track line.
    [Fact]
    public void CarAheadIsPlacedAtItsGapToTheReferenceCar()
    {
        using var map = new GapTrackMapControl { Width = 1000, Height = 400, ReferenceCarID = "7" };
        map.ReceiveUIUpdateMessage(Car("7"));
        map.ReceiveUIUpdateMessage(Car("8"));
        map.ReceiveUIUpdateMessage(new TrackGapUIUpdateMessage("7", Guid.Empty, new List<GapInformationItem> { new GapInformationItem("8", 5, 100) }, false));

        map.PaintControl(new SessionStatusUIUpdateMessage { SessionTime = 100, TrackStatus = eTrackStatus.Green }, false);

        // 20 to 980 px span -20..20 s at 24 px/s, so 5 s ahead lies at 20 + 25 · 24.
        var car = (GapTrackMapCar)map.ListOfCars.Single(c => c.CarID == "8");
        Assert.Equal(620, car.xAhead[0], 3);
    }

    // The catch line follows the car's loop crossings round the lap: sector lines, loops at
    // their average time into the sector and zones after their reference line, wrapping into
    // the next lap.
    [Fact]
    public void CatchLineIsTheLastLinePassedBeforeTheCatch()
    {
        var zones = new List<GapTrackMapZone> { new GapTrackMapZone { ZoneName = "Hairpin", ReferenceLine = "L1", TimeFromReferenceLine = 15 } };
        var car = new GapTrackMapCar("7", Color.Blue, "GT", "", 0, zones);
        // Into sector 1 at 100 s, expected to take 40 s; the loop L1 10 s later.
        car.HandleSectorUIUpdateMessage(new SectorUIUpdateMessage("7", Guid.Empty, Guid.Empty, 1, 40, 0, "S1", "", eTrackStatus.Green, 100, 100, eSectorTypes.Loop, 1, 1, Guid.Empty) { NextSectorIndex = 1, NextSectorAverageGreen = 40 });
        car.HandleLoopUIUpdateMessage(new LoopCrossingUIUpdateMessage("7", Guid.Empty, "L1", 110, 0, 1, 1, eTrackStatus.Green));
        var sectors = new List<ProcessedTrackMapSector>
        {
            new ProcessedTrackMapSector(new TrackMapSector { Index = 0, Name = "S1", StartTimelineName = "SF" }),
            new ProcessedTrackMapSector(new TrackMapSector { Index = 1, Name = "S2", StartTimelineName = "I1" }),
        };

        // Lap of 80 s: SF at 0, I1 at 40, L1 at 50 (where the car is), Hairpin at 65.
        Assert.Equal("L1", car.LineWhereACarWillBeCatched(12, sectors, eTrackStatus.Green, 2));
        Assert.Equal("Hairpin", car.LineWhereACarWillBeCatched(20, sectors, eTrackStatus.Green, 2));
        Assert.Equal("SF", car.LineWhereACarWillBeCatched(35, sectors, eTrackStatus.Green, 2));
        Assert.Equal("", car.LineWhereACarWillBeCatched(double.MaxValue, sectors, eTrackStatus.Green, 2));
    }
}
