/*
 * Drives each HTML report layout of BaseHTMLReportBuilder into a temporary file and reads back the
 * JSON object the page carries. A small subclass exposes the builder's _filePath, so the tests can
 * see which path it last recorded. ReadData cuts the object out of its script line and parses it
 * with Json.NET. Each test deletes its file in finally, so a failing assertion leaves nothing
 * behind in the temp folder.
 */
using BeldeVel.ReportGeneration.HtmlReportingV2;
using Newtonsoft.Json.Linq;
using Xunit;

namespace BeldeVel.ReportGeneration.Tests;

public class HtmlReportBuilderTests
{
    private sealed class Builder : BaseHTMLReportBuilder
    {
        public string FilePath => _filePath;
    }

    /// <summary>
    /// The Ids 7 and 9 differ from the list positions 0 and 1, so the asserts below show which of
    /// the two the builder uses as keys.
    /// </summary>
    private static List<IDisplayItem> TwoItems() => new List<IDisplayItem>
    {
        new DisplayItem { Id = 7, Type = "table", Name = "Lap times", Data = new[] { 91.5, 90.25 } },
        new DisplayItem { Id = 9, Type = "chart", Name = "Gaps", Data = "gap" }
    };

    // The report data is the JSON between "window.HHData = " and the closing ";" on its line.
    private static JObject ReadData(string aFilePath)
    {
        var html = File.ReadAllText(aFilePath);
        const string prefix = "window.HHData = ";
        var start = html.IndexOf(prefix, StringComparison.Ordinal);
        Assert.True(start >= 0, "no report data in the page");
        // The search starts at the prefix and tries a Unix line end first and then a Windows one;
        // if neither is found, end stays -1 and Substring throws.
        var end = html.IndexOf(";\n", start, StringComparison.Ordinal);
        if (end < 0) end = html.IndexOf(";\r\n", start, StringComparison.Ordinal);
        // Example: prefix at 100 (16 characters) and ';' at 130 gives Substring(116, 14), which is
        // the JSON alone.
        return JObject.Parse(html.Substring(start + prefix.Length, end - start - prefix.Length));
    }

    private static string TempFile() => Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".html");

    [Fact]
    public void SideBarReportWritesItsDataAtTheTemplateMarker()
    {
        var path = TempFile();
        var builder = new Builder();
        // The group refers to items by their list positions 0 and 1, the same keys the builder
        // gives the items.
        var groups = new List<IDisplayItemsGroup> { new DisplayItemsGroup { Title = "Race", DisplayItemsById = new List<int> { 0, 1 } } };
        try
        {
            builder.BuildSideBarReport(path, "Race report", "Sessions", TwoItems(), groups);

            var html = File.ReadAllText(path);
            // The template's placeholder comment must be replaced by the data, not left in the
            // page beside it.
            Assert.DoesNotContain("// HH_DATA", html);
            Assert.StartsWith("<!DOCTYPE html>", html);
            Assert.Equal(path, builder.FilePath);

            var data = ReadData(path);
            Assert.Equal("sidebar", (string)data["Report"]["Layout"]);
            Assert.Equal("Race report", (string)data["SideBarLayout"]["Title"]);
            Assert.Equal("Sessions", (string)data["SideBarLayout"]["SideBarTitle"]);
            Assert.Equal("Race", (string)data["SideBarLayout"]["DisplayItemGroups"][0]["Title"]);
            // Items are keyed by list position, not by their Id.
            Assert.Equal(new[] { 0, 1 }, data["DisplayItems"]["Order"].ToObject<int[]>());
            Assert.Equal("Lap times", (string)data["DisplayItems"]["Items"]["0"]["Name"]);
            Assert.Equal(90.25, (double)data["DisplayItems"]["Items"]["0"]["Data"][1]);
            // A sidebar report writes the paged section as JSON null.
            Assert.Equal(JTokenType.Null, data["PagedLayout"].Type);
        }
        finally
        {
            File.Delete(path);
        }
    }

    [Fact]
    public void PagedReportMakesOneLandscapePagePerItemWithDefaultColours()
    {
        var path = TempFile();
        try
        {
            new Builder().BuildPagedReport(path, "Qualifying", TwoItems());

            var data = ReadData(path);
            Assert.Equal("paged", (string)data["Report"]["Layout"]);
            var layout = data["PagedLayout"];
            // There is one page per item, in list order, so page key "1" is the second item, Gaps.
            Assert.Equal(new[] { 0, 1 }, layout["PageOrder"].ToObject<int[]>());
            var page = layout["Pages"]["1"];
            Assert.Equal(1, (int)page["id"]);
            // PageNumber is one more than the page id.
            Assert.Equal(2, (int)page["PageNumber"]);
            Assert.Equal("Gaps", (string)page["HeaderText"]);
            Assert.Equal(new[] { 1 }, page["DisplayItemsById"].ToObject<int[]>());
            Assert.True((bool)page["Landscape"]);
            Assert.Equal("Qualifying", (string)layout["Options"]["Title"]);
            Assert.Equal("#e6e6e6", (string)layout["Options"]["HeaderBgColor"]);
            // TotalPages in the options stays 0 even though the report has two pages.
            Assert.Equal(0, (int)layout["Options"]["TotalPages"]);
        }
        finally
        {
            File.Delete(path);
        }
    }

    [Fact]
    public void PostEventReportPutsItsOneItemUnderKeyZeroAndOverwritesTheFile()
    {
        var path = TempFile();
        try
        {
            // The existing content shows that the build replaces the file instead of appending to
            // it.
            File.WriteAllText(path, "old content");
            var item = new DisplayItem { Id = 4, Type = "summary", Name = "Result", Data = 3 };
            var logos = new Dictionary<string, string> { { "Team A", "a.png" } };

            new Builder().BuildPostEventReport(path, "Post event", item, logos);

            Assert.DoesNotContain("old content", File.ReadAllText(path));
            var data = ReadData(path);
            Assert.Equal("postevent", (string)data["Report"]["Layout"]);
            Assert.Equal("a.png", (string)data["Report"]["LogoMap"]["Team A"]);
            // The single item is stored under key 0, whatever its Id (here 4).
            Assert.Equal(0, (int)data["PostEventReportLayout"]["DisplayItemId"]);
            Assert.Equal("Result", (string)data["DisplayItems"]["Items"]["0"]["Name"]);
        }
        finally
        {
            File.Delete(path);
        }
    }

    [Fact]
    public void FailedWriteLeavesTheLastPathInPlace()
    {
        var good = TempFile();
        var builder = new Builder();
        try
        {
            builder.BuildPagedReport(good, "First", TwoItems());
            // The random directory does not exist, so the write fails with an IOException (a
            // DirectoryNotFoundException).
            var bad = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"), "missing", "report.html");

            Assert.ThrowsAny<IOException>(() => builder.BuildPagedReport(bad, "Second", TwoItems()));
            // The failed build must not replace the path recorded by the build that succeeded.
            Assert.Equal(good, builder.FilePath);
        }
        finally
        {
            File.Delete(good);
        }
    }
}
