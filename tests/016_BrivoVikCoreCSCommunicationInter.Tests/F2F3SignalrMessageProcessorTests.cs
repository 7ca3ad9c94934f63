/*
 * Feeds lines of timestamp, hub, method and JSON, separated by pipes, to the processor and checks
 * the messages it returns. A timing page on page1hub gives raw text plus session, track, driver,
 * sector and lap messages. Other hubs, short lines, bad timestamps and non-string payloads give
 * less or nothing. The clock test reuses one instance across calls, while the other tests each
 * start with a fresh processor.
 */
using System.Collections.ObjectModel;
using BrivoVik.Core.CS.CommunicationInterfaces;
using BrivoVik.Core.Definitions.Enums;
using GalveZa.Core.Definitions.Communication.Messages;
using Xunit;

namespace BrivoVikCoreCSCommunicationInter.Tests;

public class F2F3SignalrMessageProcessorTests
{
    private static F2F3SignalrMessageProcessor NewProcessor() =>
        new F2F3SignalrMessageProcessor(new BaseCommunicationInterfaceOptions(
            new ReadOnlyDictionary<string, string>(new Dictionary<string, string>())));

    private const string TimingPage =
        "[{\"Series\":\"F2\",\"Session\":\"Race\",\"RaceSession\":{\"Lines\":[{" +
        "\"Driver\":{\"RacingNumber\":\"7\",\"BroadcastName\":\"A. DRIVER\",\"Surname\":\"Driver\",\"TLA\":\"DRI\"}," +
        "\"NumberOfLaps\":\"5\",\"RaceTimeAsMilliseconds\":1845000,\"LastLapTime\":{\"ValueAsTime\":92456}," +
        "\"Sectors\":[{\"Id\":1,\"Value\":\"30.5\"},{\"Id\":2,\"Value\":\"31.2\"},{\"Id\":3,\"Value\":\"30.756\"}]}]}}]";

    [Fact]
    public void TimingPageLine_GivesSessionDriverAndLapMessages()
    {
        var messages = NewProcessor().ProcessWebSocketData("", "1700000000|page1hub|timingDataPageUpdate|" + TimingPage);

        Assert.IsType<RawTextMessage>(messages[0]);
        var session = Assert.Single(messages.OfType<SessionInfoMessage>());
        // The session ID joins Series and Session with a space, so "F2" and "Race" give "F2 Race".
        Assert.Equal("F2 Race", session.SessionID);
        Assert.Equal(eSessionType.Race, session.SessionType);
        Assert.Contains(messages.OfType<AdvTrackInformationMessage>(), m => true);
        var driver = Assert.Single(messages.OfType<DriverMessage>());
        Assert.Equal("7", driver.CarID);
        Assert.Equal(3, messages.OfType<AdvSectorTimeLineCrossing>().Count());
        var lap = Assert.Single(messages.OfType<BasicTimeCrossingMessage>());
        Assert.Equal("7", lap.CarID);
        // Milliseconds become seconds: a last lap of 92456 ms gives 92.456 s, and a race time of
        // 1845000 ms gives a session time of 1845.0 s.
        Assert.Equal(92.456, lap.LapTime, 3);
        Assert.Equal(1845.0, lap.SessionTime, 3);
    }

    [Fact]
    public void TimingPageLineWithoutSectors_DoesNotStopTheOtherLines()
    {
        // Inserts a line for car 9, with no sectors and no lap data, ahead of car 7's line.
        var page = TimingPage.Replace("\"Lines\":[{", "\"Lines\":[{\"Driver\":{\"RacingNumber\":\"9\"},\"Sectors\":[]},{");

        var messages = NewProcessor().ProcessWebSocketData("", "1700000000|page1hub|timingDataPageUpdate|" + page);

        // Both drivers are reported in page order, but only car 7 yields a lap crossing.
        Assert.Equal(new[] { "9", "7" }, messages.OfType<DriverMessage>().Select(d => d.CarID).ToArray());
        Assert.Equal("7", Assert.Single(messages.OfType<BasicTimeCrossingMessage>()).CarID);
    }

    [Fact]
    public void TimingPageOnPage5Hub_AndMalformedLines_GiveNoTiming()
    {
        var processor = NewProcessor();

        var page5 = processor.ProcessWebSocketData("", "1700000000|page5hub|timingDataPageUpdate|" + TimingPage);
        Assert.IsType<RawTextMessage>(Assert.Single(page5));

        // A line without its JSON part gives no messages at all, not even raw text; so do a
        // non-numeric timestamp and a payload that is not a string.
        Assert.Empty(processor.ProcessWebSocketData("", "1700000000|page1hub|timingDataPageUpdate"));
        Assert.Empty(processor.ProcessWebSocketData("", "notatime|page1hub|flagsUpdate|[]"));
        Assert.Empty(processor.ProcessWebSocketData("", 42));
    }

    [Fact]
    public void SessionClock_StartsWhenTimeRemainingFirstFalls()
    {
        var processor = NewProcessor();

        var before = processor.ProcessWebSocketData("", "1000|page1hub|sessionTimeUpdate|[{\"TimeRemaining\":\"00:45:00\"}]");
        // No heartbeat is expected from the first TimeRemaining value alone.
        Assert.Empty(before.OfType<HeartbeatMessage>());

        var after = processor.ProcessWebSocketData("", "1002|page1hub|sessionTimeUpdate|[{\"TimeRemaining\":\"00:44:58\"}]");
        var heartbeat = Assert.Single(after.OfType<HeartbeatMessage>());
        // 00:44:58 is 2698 s to go. The session time of 2.0 equals both the drop from 00:45:00 and
        // the gap between the stamps 1000 and 1002. The time of day is the stamp itself.
        Assert.Equal(2698.0, heartbeat.TimeToGo, 3);
        Assert.Equal(2.0, heartbeat.SessionTime, 3);
        Assert.Equal(1002.0, heartbeat.TimeOfDay, 3);
    }

    [Fact]
    public void Flags_MapToTrackStatus()
    {
        var messages = NewProcessor().ProcessWebSocketData("",
            "1000|page1hub|flagsUpdate|[{\"Value\":\"None\"},{\"Value\":\"Chequered\"},{\"Value\":\"\"},{\"Value\":\"Vsc\"}]");

        // Four flag entries yield only three heartbeats, so one of the entries gives no track
        // status.
        Assert.Equal(
            new[] { eTrackStatus.GreenFlagNormalSpeedRacing, eTrackStatus.Chequered, eTrackStatus.YellowFlag },
            messages.OfType<HeartbeatMessage>().Select(h => h.TrackStatus).ToArray());
    }
}
