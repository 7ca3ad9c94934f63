/*
 * Feeds raw feed lines through LogReader.ProcessFile into the Pi .pds, Pi text and CSV writers and
 * checks the files on disk. The .pds files are read back with PiFileReader. OneLapOfCar5 builds
 * the lines for car 5: three opening lines, a crossing, a run of samples, a second crossing and a
 * closing line; one test appends a second lap. Parser.PostProcessCars is tested alone on
 * hand-built models. Every test writes into its own GUID-named temp folder.
 */
using System.IO;
using BeldeVel.DataFileAccess.Pi;
using BrivoVik.WinFormsControls.IndycarTelemetryReader;
using BrivoVik.WinFormsControls.IndycarTelemetryReader.DataParsing;
using BrivoVik.WinFormsControls.IndycarTelemetryReader.FileWriter;
using Xunit;

namespace BrivoVikWinFormsControls.Analysis.Tests;

public class TelemetryExportTests
{
    /// <summary>
    /// The count is written in uppercase hexadecimal, so 100000 goes out as 186A0 and 500000 as
    /// 7A120.
    /// </summary>
    private static string Crossing(string car, int tenthsOfMs) => $"$L¦0¦0¦0¦{car}¦0¦SF¦0¦{tenthsOfMs:X}¦G";

    /// <summary>
    /// Sample i carries time 00:00:(11 + i), speed 100 + i with speedDecimals appended, and RPM
    /// 9000 + i. So 25 samples run from 11 s at 100 to 35 s at 124. Seconds are not carried into
    /// minutes, so 50 or more samples would write 00:00:60 and beyond.
    /// </summary>
    private static List<string> OneLapOfCar5(int samples, string speedDecimals = "")
    {
        var lines = new List<string> { "$U¦0¦0¦0¦SF*", "$E¦0¦0¦0¦5¦0¦Ann Driver", Crossing("5", 100000) };
        for (var i = 0; i < samples; i++)
            lines.Add($"$P¦5¦0¦0¦0¦0¦00:00:{11 + i}¦L¦{100 + i}{speedDecimals}¦{9000 + i}¦5¦80¦0¦0");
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
        // ProcessFile takes the lines from memory, so the writer is the only part that touches
        // disk.
        new LogReader(eTelemetrySource.L).ProcessFile(OneLapOfCar5(25),
            new PiPdsWriter("", Path.Combine(dir, "out"), "Race", eCsvFileExportTypes.OneFilePerCarPerLap, eTelemetrySource.L, false));

        var file = Assert.Single(Directory.GetFiles(dir, "*.pds", SearchOption.AllDirectories));
        Assert.Contains("Car5 Lap1 Stint1", file);
        Assert.EndsWith("00-00-40##.pds", file);
        var read = new PiFileReader().ReadDataFile(new List<string> { file });
        var speeds = read.GetChannelData("Speed").ToList();
        // Values are rounded to six places before comparing, so small floating-point differences
        // after the round trip do not fail the check.
        Assert.Equal(new double[] { 100, 101, 102 }, speeds.Take(3).Select(s => Math.Round(s.Value, 6)));
        Assert.Equal(9000, read.GetChannelData("RPM").First());
    }

    // A lap with 20 or fewer samples gets no file.
    [Fact]
    public void LapWithTooFewSamplesWritesNoFile()
    {
        var dir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(dir);
        // These are the same lines as the first test but with 20 samples instead of 25. The empty
        // result is checked across every subfolder of the temp folder.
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
        // Two records at 1 s and 2 s of elapsed lap time, both with the 100 passed as speed. At
        // 100 mph = 44.704 m/s each second adds 44.704 m, which gives the 44.704 and 89.408
        // asserted below.
        foreach (var s in new[] { 1, 2 })
            lap.TelemetryRecords.Add(new BrivoVik.WinFormsControls.IndycarTelemetryReader.Models.TelemetryRecord("5", TimeSpan.FromSeconds(s), 100, 9000, 5, 80, 0, 0, "L") { ElapsedLapTime = TimeSpan.FromSeconds(s) });
        // Car 5 has only one numbered lap, so that lap has to be the one marked fastest.
        Parser.PostProcessCars(new Dictionary<string, BrivoVik.WinFormsControls.IndycarTelemetryReader.Models.Car> { ["5"] = car }, eTelemetrySource.L);
        Assert.True(lap.FastestLapForCar);
        Assert.Equal(44.704, lap.TelemetryRecords[0].LapDistance.Value, 3);
        Assert.Equal(89.408, lap.TelemetryRecords[1].LapDistance.Value, 3);
    }

    // Two laps of one stint go into one .pds file: each channel stands once and holds the
    // samples of both laps.
    [Fact]
    public void OneFilePerStintHoldsEachChannelOnceWithAllLapsOfTheStint()
    {
        var dir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(dir);
        var lines = OneLapOfCar5(25);
        // The second lap's samples run from 00:01:10 to 00:01:34 with speeds 200 to 224, closed by
        // a third crossing at 900000.
        for (var i = 0; i < 25; i++)
            lines.Add($"$P¦5¦0¦0¦0¦0¦00:01:{10 + i}¦L¦{200 + i}¦{9000 + i}¦5¦80¦0¦0");
        lines.Add(Crossing("5", 900000));
        new LogReader(eTelemetrySource.L).ProcessFile(lines,
            new PiPdsWriter("", Path.Combine(dir, "out"), "Race", eCsvFileExportTypes.OneFilePerStint, eTelemetrySource.L, false));

        var file = Assert.Single(Directory.GetFiles(dir, "*.pds", SearchOption.AllDirectories));
        var read = new PiFileReader().ReadDataFile(new List<string> { file });
        var speeds = read.GetChannelData("Speed").Select(s => Math.Round(s.Value, 6)).ToList();
        // Index 24 is the last sample of lap 1 (124) and index 25 the first of lap 2 (200). The
        // channel therefore holds lap 1's samples and then lap 2's in one run.
        Assert.Equal(new double[] { 100, 124, 200 }, new[] { speeds[0], speeds[24], speeds[25] });
    }

    // On a machine whose culture writes decimal commas, the feed's "100.5" is still read as
    // 100.5, and the Pi ASCII and CSV files write it with a point.
    [Fact]
    public void DecimalsKeepTheirPointUnderACommaCulture()
    {
        // The thread's culture is saved here and restored in finally, so later tests on the same
        // thread are not affected.
        var culture = System.Threading.Thread.CurrentThread.CurrentCulture;
        System.Threading.Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("de-DE");
        try
        {
            var dir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            // The same lines go through two fresh LogReaders, one for each writer.
            new LogReader(eTelemetrySource.L).ProcessFile(OneLapOfCar5(25, ".5"), new PiTxtWriter("", Path.Combine(dir, "txt"), "Race"));
            new LogReader(eTelemetrySource.L).ProcessFile(OneLapOfCar5(25, ".5"),
                new CsvWriter(eCsvFileExportTypes.OneFilePerCarPerLap, Path.Combine(dir, "csv"), "Race", eTelemetrySource.L));

            var txt = File.ReadAllLines(Directory.GetFiles(Path.Combine(dir, "txt"), "*Lap1 Stint*.txt", SearchOption.AllDirectories).Single());
            // Rows after the Time and Speed[mph] header pair time and speed with a tab. The first
            // two samples are 11 s at 100.5 and 12 s at 101.5.
            var speedRows = txt.SkipWhile(l => l != "Time\tSpeed[mph]").Skip(1).Take(2).ToList();
            Assert.Equal(new[] { "11\t100.5", "12\t101.5" }, speedRows);
            var csv = File.ReadAllLines(Directory.GetFiles(Path.Combine(dir, "csv"), "*Lap1 Stint*.csv", SearchOption.AllDirectories).Single());
            // csv[1] is the first data row after the header. Counting fields by comma checks that
            // no decimal comma split a value; field 4 holds the speed.
            Assert.Equal(15, csv[1].Split(',').Length);
            Assert.Equal("100.5", csv[1].Split(',')[4]);
        }
        finally
        {
            System.Threading.Thread.CurrentThread.CurrentCulture = culture;
        }
    }
}
