using System.IO;
using System.Windows.Forms;
using BrivoVik.Core;
using BrivoVik.Core.Definitions.DataContainers;
using BrivoVik.Core.Definitions.Enums;
using BrivoVik.WinFormsControls.Scoreboards;
using BrivoVik.WinFormsControls.Scoreboards.ScoreboardDataContainers;
using GalveZa.Core.Definitions.Communication.Messages;
using Xunit;
using static BrivoVik.WinFormsControls.Tests.LiveDataDistribution;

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

    private readonly DataDistribution myDataDistribution = LiveDataDistribution.Start();
    private readonly Form myForm = new Form();
    private readonly string myFile = Path.Combine(Path.GetTempPath(), "BrivoVikWinFormsControls.Tests." + Guid.NewGuid().ToString("N") + ".csv");

    public void Dispose()
    {
        myDataDistribution.StopAndClose(myForm);
        File.Delete(myFile);
    }

    private static string[] Fields(string aLine, string aSeparator) =>
        aLine.Split(new[] { aSeparator }, StringSplitOptions.None).Select(x => x.Trim('"')).ToArray();

    private static string[] ShownCars(BestSectorScoreboardControl aGrid) =>
        aGrid.Rows.Cast<DataGridViewRow>().Select(r => ((BestSectorScoreboardDataContainer)r.DataBoundItem).CarID).ToArray();

    [Fact]
    public void TheCsvExportWritesTheRowsTheBoardShows()
    {
        var scoreboard = new ExportingBestSectorScoreboard();
        myDataDistribution.ShowRegistered(myForm, scoreboard);

        // A track without sectors: the board has its lap time, theoretical and rolling lap grids.
        myDataDistribution.Feed(RaceSession(),
            new AdvTrackInformationMessage(new List<SectorInfo>(), new List<SectorInfo>(), new List<SectorInfo>(), new List<SpeedTrapInfo>(), new List<SectorInfo>(), "Oval", 2000.0, 4, ""),
            new ClassInformationMessage("GT3", "GT3"),
            new ClassInformationMessage("GT4", "GT4"),
            Competitor("7", "GT3", "Team A", "Porsche"),
            Competitor("12", "GT4", "Team B", "Aston Martin"),
            Competitor("3", "GT3", "Team C", "BMW"),
            Crossing("7", 100.0, 1, 100.0),
            Crossing("12", 101.0, 1, 101.0),
            Crossing("3", 102.0, 1, 102.0));
        var grids = scoreboard.Controls.OfType<BestSectorScoreboardControl>().ToList;
        myDataDistribution.TickUntil(() => grids().Count == 3 && grids().All(x => x.RowCount == 3));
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
