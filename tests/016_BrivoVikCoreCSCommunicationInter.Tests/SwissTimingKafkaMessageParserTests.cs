/*
 * Drives the Kafka parser with topic names and JSON payloads and checks both the messages and the
 * active session it keeps. A session list names the event and starts its running session. A reload
 * sent in parts is held until its last part arrives. An event list whose green flag belongs to
 * another session switches the parser to that session. Weather JSON gives a weather message.
 * Payloads that are blank or not JSON give at most the raw text.
 */
using BrivoVik.Core.CS.CommunicationInterfaces.MessageParsers;
using BrivoVik.Core.Definitions.Enums;
using GalveZa.Core.Definitions.Communication.Messages;
using Xunit;

namespace BrivoVikCoreCSCommunicationInter.Tests;

public class SwissTimingKafkaMessageParserTests
{
    private static readonly DateTime MessageTime = new DateTime(2024, 5, 1, 12, 0, 0, DateTimeKind.Utc);

    /// <summary>
    /// The reinit fragment, with its trailing comma, is spliced in before the items, so an empty
    /// string gives a plain one-part list.
    /// </summary>
    private static string SessionList(string reinit) =>
        "{\"meetingId\":\"11111111-1111-1111-1111-111111111111\"," + reinit +
        "\"items\":[{\"id\":\"S-RACE\",\"name\":\"Race 1\",\"state\":\"running\",\"type\":\"race\"," +
        "\"serieName\":\"GT Cup\",\"estimatedStartTime\":\"2024-05-01T12:00:00+02:00\",\"estimatedDuration\":\"00:45:00\"}]}";

    [Fact]
    public void RunningSessionInSessionList_StartsThatSession()
    {
        var parser = new SwissTimingKafkaMessageParser();

        var messages = parser.ProcessKafkaMessage("SessionLists", SessionList(""), MessageTime);

        var raw = Assert.IsType<RawTextMessage>(messages[0]);
        Assert.StartsWith("SessionLists|", raw.MessageString);
        Assert.Equal("GT Cup", Assert.Single(messages.OfType<EventMessage>()).EventName);
        var session = Assert.Single(messages.OfType<SessionInfoMessage>());
        Assert.Equal("S-RACE", session.SessionID);
        Assert.Equal("Race 1", session.SessionDescription);
        Assert.Equal(eSessionType.Race, session.SessionType);
        // The estimated duration of 00:45:00 becomes 2700 s, and the +02:00 in the start time
        // becomes a UTC offset of 2.0 hours.
        Assert.Equal(2700.0, session.SessionLength);
        Assert.Equal(2.0, session.UTCOffset);
        Assert.Equal("S-RACE", parser.ActiveSessionId);
    }

    [Fact]
    public void MultiPartReload_EmitsOnlyWithTheLastPart()
    {
        var parser = new SwissTimingKafkaMessageParser();

        var first = parser.ProcessKafkaMessage("SessionLists", SessionList("\"reinit\":{\"reinitPartNumber\":1,\"reinitPartsCount\":2},"), MessageTime);
        Assert.Empty(first.OfType<SessionInfoMessage>());

        var last = parser.ProcessKafkaMessage("SessionLists",
            "{\"meetingId\":\"11111111-1111-1111-1111-111111111111\",\"reinit\":{\"reinitPartNumber\":2,\"reinitPartsCount\":2},\"items\":[]}", MessageTime);
        // The last part carries no items, yet the race from part 1 is emitted, so the parser keeps
        // earlier parts until the part count is reached.
        Assert.Equal("S-RACE", Assert.Single(last.OfType<SessionInfoMessage>()).SessionID);
    }

    [Fact]
    public void BlankBrokenAndNonJsonPayloads_GiveAtMostTheRawText()
    {
        var parser = new SwissTimingKafkaMessageParser();

        // Whitespace gives nothing at all, while broken JSON and a Weather payload that is not
        // JSON still give the raw text.
        Assert.Empty(parser.ProcessKafkaMessage("SessionLists", "  ", MessageTime));
        Assert.IsType<RawTextMessage>(Assert.Single(parser.ProcessKafkaMessage("SessionLists", "{not json", MessageTime)));
        Assert.IsType<RawTextMessage>(Assert.Single(parser.ProcessKafkaMessage("Weather", "21.5C", MessageTime)));
    }

    [Fact]
    public void GreenFlagLaterInAnEventList_StartsThatSession()
    {
        const string next = "22222222-2222-2222-2222-222222222222";
        var parser = new SwissTimingKafkaMessageParser();
        // Race 1 is running, so it becomes the active session; Race 2 is only scheduled.
        parser.ProcessKafkaMessage("SessionLists",
            "{\"meetingId\":\"11111111-1111-1111-1111-111111111111\",\"items\":[" +
            "{\"id\":\"33333333-3333-3333-3333-333333333333\",\"name\":\"Race 1\",\"state\":\"running\",\"type\":\"race\"}," +
            "{\"id\":\"" + next + "\",\"name\":\"Race 2\",\"state\":\"scheduled\",\"type\":\"race\"}]}", MessageTime);

        var messages = parser.ProcessKafkaMessage("EventLists",
            "{\"sessionId\":\"" + next + "\",\"items\":[" +
            "{\"id\":\"e1\",\"realTime\":\"2024-05-01T14:00:00+02:00\",\"message\":{\"message\":\"Pit lane open\"}}," +
            "{\"id\":\"e2\",\"realTime\":\"2024-05-01T14:05:00+02:00\",\"flag\":{\"type\":\"competitor\",\"flag\":\"green\"}}]}", MessageTime);

        // The event list belongs to Race 2, and its green flag, coming after a plain message
        // entry, makes Race 2 active and emits its session info.
        Assert.Equal(next, parser.ActiveSessionId);
        Assert.Equal(next, Assert.Single(messages.OfType<SessionInfoMessage>()).SessionID);
    }

    [Fact]
    public void WeatherPayload_GivesWeatherMessage()
    {
        var messages = new SwissTimingKafkaMessageParser().ProcessKafkaMessage("weather",
            "{\"timestamp\":\"2024-05-01T12:00:00Z\",\"airTemp\":21.5,\"trackTemp\":30.25}", MessageTime);

        var weather = Assert.Single(messages.OfType<WeatherTSMessage>());
        Assert.Equal(21.5, weather.AirTemperature);
        Assert.Equal(30.25, weather.TrackTemperature);
        // The session time is an instant in Unix seconds. Here the payload timestamp and
        // MessageTime are the same instant, so either one could be its source.
        Assert.Equal(1714564800.0, weather.SessionTime);
    }
}
