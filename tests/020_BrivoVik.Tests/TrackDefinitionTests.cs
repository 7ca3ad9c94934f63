/*
 * Builds small TrackDefinitions by hand and checks how timeline names resolve to on-track, pit and
 * top-speed sectors, what unknown names return, and that cloning a track map and a championship
 * parameters message keeps their contents. MakeTrack fixes the on-track and speed sectors and
 * takes only the pit sectors as input, so the same track can be tested with and without a pit
 * lane.
 */
using System;
using System.Collections.Generic;
using BrivoVik.Core.Definitions.DataContainers;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using Xunit;

namespace BrivoVik.Tests
{
    public class TrackDefinitionTests
    {
        // SF -> S1 -> S2 -> SF on track; pit lane PI -> PO, and the pit exit PO joins the lap
        // before S2.
        private static TrackDefinition MakeTrack(List<SectorInfo> pitSectors)
        {
            // Sector 2 begins at PO, not S1, so S1 ends a sector but starts none.
            var onTrack = new List<SectorInfo>
            {
                new SectorInfo("Sector 1", "SF", "S1", 1000, false, false),
                new SectorInfo("Sector 2", "PO", "S2", 800, false, false),
                new SectorInfo("Sector 3", "S2", "SF", 1200, false, false),
            };
            // The speed sector uses the same PO to S2 timelines as Sector 2, which is how Sector 2
            // finds Trap as its top-speed sector.
            var speed = new List<SectorInfo> { new SectorInfo("Trap", "PO", "S2", 800, false, false) };
            return new TrackDefinition(onTrack, pitSectors, speed, new List<SpeedTrapInfo>(), new List<SectorInfo>(), new List<LoopInfo>(), "Test", 3000, 10, "PSF");
        }

        [Fact]
        public void TimelineCrossingsAreResolvedToSectors()
        {
            var track = MakeTrack(new List<SectorInfo> { new SectorInfo("Pit", "PI", "PO", 300, false, false) });

            Assert.Equal("SF", track.GetStartFinishTimeLine());
            Assert.Equal("PI", track.GetPitInTimeLine());
            Assert.Equal("PO", track.GetPitOutTimeLine());
            Assert.Equal("Sector 1", track.GetOnTrackSectorFromFinalTimeLineCrossing("S1").SectorName);
            // Crossing S2 ends Sector 2, so the next sector is Sector 3, which starts there.
            Assert.Equal("Sector 3", track.GetNextOnTrackSectorFromFinalTimeLineCrossing("S2").SectorName);
            // Pit sectors are found by their end timeline, PO for the pit lane.
            Assert.Equal("Pit", track.GetPitSectorFromFinalTimeLineCrossing("PO").SectorName);
            Assert.Equal("Trap", track.GetTopSpeedSectorFromOnTrackSector("Sector 2").SectorName);
            Assert.Equal("S2", track.GetEndTimeLineFromSectorName("Sector 2"));
            // The expected list matches the start timelines of the three on-track sectors in
            // order, so S1, which starts none, is absent.
            Assert.Equal(new[] { "SF", "PO", "S2" }, track.GetListOfTimingLines());
            // SectorIndex is the zero-based position in the on-track list: the third sector has
            // index 2.
            Assert.Equal(2, track.ListOfOnTrackSectors[2].SectorIndex);
        }

        [Fact]
        public void FirstTimelineAfterPitOutIsTheEndOfTheSectorStartingAtPitExit()
        {
            // With a pit lane, PO starts Sector 2, and the first timeline after it is that
            // sector's end, S2.
            Assert.True(MakeTrack(new List<SectorInfo> { new SectorInfo("Pit", "PI", "PO", 300, false, false) }).IsFirstTimelineAfterPitOut("S2"));
            // Without a pit lane the end of the first on-track sector counts.
            Assert.True(MakeTrack(new List<SectorInfo>()).IsFirstTimelineAfterPitOut("S1"));
        }

        [Fact]
        public void UnknownTimelinesAndNamesFindNothing()
        {
            var track = MakeTrack(new List<SectorInfo>());

            Assert.Null(track.GetOnTrackSectorFromFinalTimeLineCrossing("XX"));
            // The only speed sector ends at S2, so S1 finds none.
            Assert.Null(track.GetSpeedSectorFromEndTimeLine("S1"));
            Assert.Equal("", track.GetEndTimeLineFromSectorName("Nope"));
            // Misses give null for sector lookups but an empty string for timeline names,
            // including the pit-in timeline on a track without pit sectors.
            Assert.Equal("", track.GetPitInTimeLine());
        }

        [Fact]
        public void ClonedTrackMapKeepsSectorTimelinesAndContourLists()
        {
            var map = new TrackMapDefinition();
            map.Sectors.Add(new TrackMapSector { StartTimelineName = "SF", EndTimelineName = "S1" });
            var pitLane = new ContourDefinition();
            pitLane.Corners.Add(new TrackMapCorner());
            pitLane.SlowZoneSectors.Add(new TrackMapSector { StartTimelineName = "PI", EndTimelineName = "PO" });
            map.AdditionalContours.Add("Pit", pitLane);

            var copy = (TrackMapDefinition)map.Clone();

            Assert.Equal(new[] { "S1" }, copy.Sectors[0].GetEndTimeLines());
            Assert.Single(copy.AdditionalContours["Pit"].Corners);
            Assert.Equal(new[] { "PO" }, Assert.Single(copy.AdditionalContours["Pit"].SlowZoneSectors).GetEndTimeLines());
        }

        [Fact]
        public void ClonedChampionshipParametersKeepTheirTargetAndSender()
        {
            var target = Guid.NewGuid();
            var sender = Guid.NewGuid();
            var message = new ChampionshipParametersUIUpdateMessage(target, sender, true, new Dictionary<int, double> { { 1, 25 } });

            var copy = (ChampionshipParametersUIUpdateMessage)message.Clone();

            Assert.Equal(target, copy.TargetControlID);
            Assert.Equal(sender, copy.SenderID);
            Assert.True(copy.CanChangeTyresAndReFuelInParallel);
        }
    }
}
