using System.IO;
using System.Threading;
using System.Windows.Forms;
using BrivoVik.Core;
using BrivoVik.Core.Definitions.DataContainers;
using BrivoVik.Core.Definitions.Enums;
using BrivoVik.WinFormsControls.Scoreboards;
using BrivoVik.WinFormsControls.Scoreboards.ScoreboardDataContainers;
using GalveZa.Core.Definitions.Communication.Messages;
using Xunit;

namespace BrivoVik.WinFormsControls.Tests;

/// <summary>
/// The best sector scoreboard's CSV export. The program's best sector scoreboard (003) derives
/// from 005's base and hands the file the user picked to ExportToCSV; this one does the same.
/// </summary>
public class BestSectorScoreboardExportTests : IDisposable
{
    private sealed class ExportingBestSectorScoreboard : BaseBestSectorScoreboard
    {
        public void Export(string aFilePath) => ExportToCSV(aFilePath);
    }

    private readonly DataDistribution myDataDistribution = new DataDistribution(false, new List<CarDataItem>(), new Random(), true, false, 0, new RaceProjectionSettingsContainer(), null, false, false);
    private readonly Form myForm = new Form();
    private readonly string myFile = Path.Combine(Path.GetTempPath(), "BrivoVikWinFormsControls.Tests." + Guid.NewGuid().ToString("N") + ".csv");

    public void Dispose()
    {
        myDataDistribution.StopScoreboardMessageProcessingThread();
        myDataDistribution.StopUIUpdateTimer();
        myForm.Dispose();
        File.Delete(myFile);
    }

    private void TickUntil(Func<bool> aCondition)
    {
        DateTime deadline = DateTime.Now.AddSeconds(20);
        while (!aCondition() && DateTime.Now < deadline)
        {
            myDataDistribution.UpdateUIControls();
            Application.DoEvents();
            Thread.Sleep(50);
        }
    }

    private static string[] Fields(string aLine, string aSeparator) =>
        aLine.Split(new[] { aSeparator }, StringSplitOptions.None).Select(x => x.Trim('"')).ToArray();

    private static string[] ShownCars(BestSectorScoreboardControl aGrid) =>
        aGrid.Rows.Cast<DataGridViewRow>().Select(r => ((BestSectorScoreboardDataContainer)r.DataBoundItem).CarID).ToArray();

    [Fact]
    public void TheCsvExportWritesTheRowsTheBoardShows()
    {
        var scoreboard = new ExportingBestSectorScoreboard();
        myForm.Controls.Add(scoreboard);
        myForm.Show();
        // As the program's InitializeControl: the board's filter object, then the board.
        myDataDistribution.RegisterIUIUpdateControl(scoreboard.FilterObject);
        myDataDistribution.RegisterIUIUpdateControl(scoreboard);

        // A track without sectors: the board has its lap time, theoretical and rolling lap grids.
        myDataDistribution.TandSMessageReceiver.AddMessagesToQueue(new List<BaseTimingMessage>
        {
            new SessionInfoMessage("R1", "Race 1", eSessionType.eRace, new RMonitorProtocol(), DateTime.Now),
            new AdvTrackInformationMessage(new List<SectorInfo>(), new List<SectorInfo>(), new List<SectorInfo>(), new List<SpeedTrapInfo>(), new List<SectorInfo>(), "Oval", 2000.0, 4, ""),
            new ClassInformationMessage("GT3", "GT3"),
            new ClassInformationMessage("GT4", "GT4"),
            new CompetitorMessage("7", "7", 0, 0, "GT3", "Team A", "Porsche"),
            new CompetitorMessage("12", "12", 0, 0, "GT4", "Team B", "Aston Martin"),
            new CompetitorMessage("3", "3", 0, 0, "GT3", "Team C", "BMW"),
            new BasicTimeCrossingMessage("7", 100.0, 1, 100.0, false, true),
            new BasicTimeCrossingMessage("12", 101.0, 1, 101.0, false, true),
            new BasicTimeCrossingMessage("3", 102.0, 1, 102.0, false, true),
        });
        var grids = scoreboard.Controls.OfType<BestSectorScoreboardControl>().ToList;
        TickUntil(() => grids().Count == 3 && grids().All(x => x.RowCount == 3));
        Assert.Equal(3, grids().Count);

        // The user unticks GT4 in the board's filter.
        scoreboard.FilterObject.ListOfCategories.Remove("GT4");
        scoreboard.RefreshFilter();
        string[] shown = ShownCars(grids()[0]);
        scoreboard.Export(myFile);

        string[] lines = File.ReadAllLines(myFile);
        // A header, then one line a shown row: the car number and time of each grid side by side.
        Assert.Equal(3, lines.Length);
        Assert.Equal(6, Fields(lines[0], scoreboard.CSVSeparator).Length);
        string[][] rows = lines.Skip(1).Select(x => Fields(x, scoreboard.CSVSeparator)).ToArray();
        Assert.Equal(shown, rows.Select(x => x[0]));
        Assert.Equal(new[] { "3", "7" }, shown.OrderBy(x => x));
    }

    [Fact]
    public void ABoardWithNoRowsWritesNoFile()
    {
        var scoreboard = new ExportingBestSectorScoreboard();

        scoreboard.Export(myFile);

        Assert.False(File.Exists(myFile));
    }
}
