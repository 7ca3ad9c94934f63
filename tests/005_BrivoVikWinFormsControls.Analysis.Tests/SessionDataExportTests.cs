/*
 * Checks the session export end to end and at its edges. Timing UI messages go through
 * MessageProcessor into a SessionDataRepository. SessionDataBuilder turns the repository's
 * contents into export records, and ExportService writes them as JSON, which the test parses back
 * and checks. The serializer options of ExportJsonSerializerConfig are tested on their own, and a
 * stint with all-zero times shows how missing values come out. Each test builds its own
 * repository, so the tests share no state.
 */
using System.Drawing;
using System.IO;
using System.Text.Json;
using BeldeVel.Core.NETStandard.Enums;
using BrivoVik.Core.Definitions.Enums;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using BrivoVik.WinFormsControls.Export;
using BrivoVik.WinFormsControls.Export.Helpers;
using BrivoVik.WinFormsControls.Export.Services;
using Xunit;

namespace BrivoVikWinFormsControls.Analysis.Tests;

public class SessionDataExportTests
{
    /// <summary>
    /// Builds a lap message for one car and stint. number * time fills two further arguments, so
    /// lap 2 at 93.25 gives 186.5 there. number == 1 fills a flag that is true only for the first
    /// lap; the first test expects that lap exported with IsOutLap false and IsInLap true.
    /// </summary>
    private static LapUIUpdateMessage Lap(string car, Guid stint, int number, double time, string driver) =>
        new LapUIUpdateMessage(car, Guid.Empty, Guid.NewGuid(), stint, number, time, driver, eTrackStatus.Green, number * time,
            eBestType.None, 0, 0, 1, 0, 1, 1, number * time, 1, number, number == 1, false, true, 0, false, false, 0, false);

    // The export as the user control joins it: messages into the processor, the repository into
    // the builder, the result through the export service into a JSON file.
    [Fact]
    public async Task ExportWritesCarsLapsStintsAndBestsOfARecordedSession()
    {
        var repository = new SessionDataRepository();
        var processor = new MessageProcessor(repository, new ExportExceptionLogger());
        var stintId = Guid.NewGuid();
        // The car comes first, then its laps, stint and best. All three of those carry stintId,
        // which the stint assertion below reads back.
        processor.ProcessBulkMessages(new BrivoVik.Core.Definitions.UIUpdate.Interfaces.IUIUpdateMessage[]
        {
            new CarUIUpdateMessage("7", Guid.Empty, "LMP2", Color.Red, CarUIUpdateMessage.MessageType.Add, "Alpha Racing", "", "", false, Guid.Empty, "#7", eDashStyle.Solid, 1),
            Lap("7", stintId, 1, 95.5, "Ann"),
            Lap("7", stintId, 2, 93.25, "Ann"),
            new StintUIUpdateMessage("7", Guid.Empty, stintId, 1, 1, 2, 2, 94.375, 94.375, 0, "Ann", default, 0, 2, 188.75, 188.75, 188.75, 93.0, 93.25),
            new BestLapUIUpdateMessage(Guid.Empty, "7", "LMP2", 93.25, eBestType.Overall, "Ann", 2, 188.75, Guid.NewGuid(), stintId, null),
        });

        // Each builder call maps one part of the repository into export records. The best-lap
        // count and percentage are passed on as the repository holds them.
        var export = new SessionDataExport(repository.GetXBestCount(), repository.GetXPercentPercentage(),
            SessionDataBuilder.BuildCarExports(repository.GetAllCars()),
            SessionDataBuilder.BuildCategoryExports(repository.GetAllCategories()),
            SessionDataBuilder.CreateBestOverallExport(repository.GetBestOverallData()),
            SessionDataBuilder.CreateFlagSegmentExports(repository.GetAllFlagSegments()));
        // The path has no extension and sits in a fresh GUID-named folder that nothing creates
        // beforehand. The success check below therefore also needs the service to create that
        // folder, and the next assert shows that it appends .json.
        var path = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"), "session");
        var result = await new ExportService().ExportToFileAsync(export, path);

        Assert.True(result.Success, result.ErrorMessage);
        Assert.Equal(path + ".json", result.ExportedFilePath);
        using var json = JsonDocument.Parse(File.ReadAllText(result.ExportedFilePath));
        // Only one car was added, so index 0 is car 7. Its best lap is the lower of its two lap
        // times: 93.25 against 95.5.
        var car = json.RootElement.GetProperty("Cars")[0];
        Assert.Equal("7", car.GetProperty("Number").GetString());
        Assert.Equal("Alpha Racing", car.GetProperty("Team").GetString());
        Assert.Equal(93.25, car.GetProperty("BestLapTime").GetDouble());
        var laps = car.GetProperty("Laps");
        Assert.Equal(2, laps.GetArrayLength());
        Assert.Equal(95.5, laps[0].GetProperty("LapTime").GetDouble());
        Assert.True(laps[0].GetProperty("IsOutLap").GetBoolean() == false && laps[0].GetProperty("IsInLap").GetBoolean());
        var stint = car.GetProperty("Stints")[0];
        // The id is written in the Guid's string form, so it compares equal to stintId.ToString().
        Assert.Equal(stintId.ToString(), stint.GetProperty("StintId").GetString());
        Assert.Equal(2, stint.GetProperty("TotalLaps").GetInt32());
        Assert.Equal("Ann", car.GetProperty("Drivers")[0].GetProperty("DriverName").GetString());
        var best = json.RootElement.GetProperty("BestOverall");
        // Best overall points to car 7's second lap, the 93.25 one.
        Assert.Equal("7", best.GetProperty("BestCarId").GetString());
        Assert.Equal(2, best.GetProperty("BestLapNumber").GetInt32());
    }

    // Times that are no real value go out as JSON null, never as NaN or a huge number.
    [Fact]
    public void InvalidTimesAreWrittenAsNull()
    {
        // NaN, double.MaxValue, a null nullable and positive infinity all go through the shared
        // options. Only the plain 1.5 should come back as a number.
        var json = JsonSerializer.Serialize(new { A = double.NaN, B = double.MaxValue, C = (double?)null, D = (double?)double.PositiveInfinity, E = 1.5 }, ExportJsonSerializerConfig.Options);
        using var doc = JsonDocument.Parse(json);
        foreach (var name in new[] { "A", "B", "C", "D" })
            Assert.Equal(JsonValueKind.Null, doc.RootElement.GetProperty(name).ValueKind);
        Assert.Equal(1.5, doc.RootElement.GetProperty("E").GetDouble());
    }

    // A stint message with no best or average gives no value for them rather than zero.
    [Fact]
    public void StintWithoutTimesExportsNullBests()
    {
        var repository = new SessionDataRepository();
        var stintId = Guid.NewGuid();
        new MessageProcessor(repository, new ExportExceptionLogger()).ProcessMessage(
            new StintUIUpdateMessage("9", Guid.Empty, stintId, 1, 1, 0, 0, 0, 0, 0, "Bo", default, 0, 0, 0, 0, 0, 0, 0));
        // No car message came before the stint, so this relies on the processor keeping the stint
        // under car 9 anyway. Single also fails if the stint was stored twice or not at all. Every
        // time field of the message is 0.
        var stint = SessionDataBuilder.BuildStintExports(repository.GetCar("9"), new()).Single();
        Assert.Null(stint.BestLapTime);
        Assert.Null(stint.AverageLapTime);
    }
}
