using System.IO;
using BeldeVel.DataFileAccess.Pi;
using BrivoVik.WinFormsControls.IndycarTelemetryReader;
using BrivoVik.WinFormsControls.IndycarTelemetryReader.DataParsing;
using BrivoVik.WinFormsControls.IndycarTelemetryReader.FileWriter;
using Xunit;

namespace BrivoVikWinFormsControls.Analysis.Tests;

public class TelemetryExportTests
{
    private static string Crossing(string car, int tenthsOfMs) => $"$L¦0¦0¦0¦{car}¦0¦SF¦0¦{tenthsOfMs:X}¦G";

    private static List<string> OneLapOfCar5(int samples)
    {
        var lines = new List<string> { "$U¦0¦0¦0¦SF*", "$E¦0¦0¦0¦5¦0¦Ann Driver", Crossing("5", 100000) };
        for (var i = 0; i < samples; i++)
            lines.Add($"$P¦5¦0¦0¦0¦0¦00:00:{11 + i}¦L¦{100 + i}¦{9000 + i}¦5¦80¦0¦0");
        lines.Add(Crossing("5", 500000));
        lines.Add("$C¦0¦0¦0¦0¦5¦0¦1¦0¦61A80" + string.Concat(Enumerable.Repeat("¦0", 10)) + "¦G");
        return lines;
    }

    // The multi-loop export as the exporter control joins it: the session's raw feed lines
    // through the LogReader into the Pi .pds writer, one file per car and lap, read back by 007.
    [Fact]
    public void LogLinesOfALapBecomeAPdsFileThatPiReadsBack()
    {
        var dir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(dir);
        new LogReader(eTelemetrySource.L).ProcessFile(OneLapOfCar5(25),
            new PiPdsWriter("", Path.Combine(dir, "out"), "Race", eCsvFileExportTypes.OneFilePerCarPerLap, eTelemetrySource.L, false));

        var file = Assert.Single(Directory.GetFiles(dir, "*.pds", SearchOption.AllDirectories));
        Assert.Contains("Car5 Lap1 Stint1", file);
        Assert.EndsWith("00-00-40##.pds", file);
        var read = new PiFileReader().ReadDataFile(new List<string> { file });
        var speeds = read.GetChannelData("Speed").ToList();
        Assert.Equal(new double[] { 100, 101, 102 }, speeds.Take(3).Select(s => Math.Round(s.Value, 6)));
        Assert.Equal(9000, read.GetChannelData("RPM").First());
    }

    // A lap with 20 or fewer samples gets no file.
    [Fact]
    public void LapWithTooFewSamplesWritesNoFile()
    {
        var dir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(dir);
        new LogReader(eTelemetrySource.L).ProcessFile(OneLapOfCar5(20),
            new PiPdsWriter("", Path.Combine(dir, "out"), "Race", eCsvFileExportTypes.OneFilePerCarPerLap, eTelemetrySource.L, false));
        Assert.Empty(Directory.GetFiles(dir, "*.pds", SearchOption.AllDirectories));
    }

    // Lap distance is integrated from the speeds (mph to metres) and the fastest numbered lap
    // of the car is marked.
    [Fact]
    public void PostProcessingMarksFastestLapAndIntegratesDistance()
    {
        var car = new BrivoVik.WinFormsControls.IndycarTelemetryReader.Models.Car("5");
        var lap = new BrivoVik.WinFormsControls.IndycarTelemetryReader.Models.Lap(TimeSpan.Zero, 1) { Number = 1, EndLapTime = TimeSpan.FromSeconds(40) };
        car.Laps.Add(lap);
        foreach (var s in new[] { 1, 2 })
            lap.TelemetryRecords.Add(new BrivoVik.WinFormsControls.IndycarTelemetryReader.Models.TelemetryRecord("5", TimeSpan.FromSeconds(s), 100, 9000, 5, 80, 0, 0, "L") { ElapsedLapTime = TimeSpan.FromSeconds(s) });
        Parser.PostProcessCars(new Dictionary<string, BrivoVik.WinFormsControls.IndycarTelemetryReader.Models.Car> { ["5"] = car }, eTelemetrySource.L);
        Assert.True(lap.FastestLapForCar);
        Assert.Equal(44.704, lap.TelemetryRecords[0].LapDistance.Value, 3);
        Assert.Equal(89.408, lap.TelemetryRecords[1].LapDistance.Value, 3);
    }
}
