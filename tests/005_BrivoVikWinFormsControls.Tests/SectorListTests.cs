using BrivoVik.Core.Definitions.Enums;
using BrivoVik.WinFormsControls.Scoreboards;
using Xunit;

namespace BrivoVik.WinFormsControls.Tests;

/// <summary>
/// A lap's sector list as the lap scoreboards fill it from sector times.
/// </summary>
public class SectorListTests
{
    [Fact]
    public void UnnamedSectorsEachKeepTheirTime()
    {
        var list = new SectorList2("SectorList");

        list.AddSectorTime("", 0, eSectorTypes.standard, 30.0);
        list.AddSectorTime("", 1, eSectorTypes.standard, 31.0);
        list.AddSectorTime("", 2, eSectorTypes.standard, 32.0);

        Assert.Equal(new[] { 30.0, 31.0, 32.0 }, list.OrderBy(x => x.SectorIndex).Select(x => x.Value));
    }
}
