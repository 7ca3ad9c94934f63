/*
 * Checks two eItemLevel helpers: GetNextEnum walks Session, Category, Car, Driver, Stint and None,
 * then wraps back to Session, and IsNotNoneEnum tells the levels from None.
 */
using Xunit;
using static BeldeVel.ReportGeneration.Globals;

namespace BeldeVel.ReportGeneration.Tests;

public class GlobalsTests
{
    [Fact]
    public void ItemLevelWalkGoesFromSessionDownToNoneAndRestartsAtSession()
    {
        var walk = new List<eItemLevel>();
        var level = eItemLevel.Session;
        // Six steps visit each of the six values once, so the value left in level after the loop
        // must be Session again.
        for (var i = 0; i < 6; i++)
        {
            walk.Add(level);
            level = GetNextEnum(level);
        }

        Assert.Equal(new[] { eItemLevel.Session, eItemLevel.Category, eItemLevel.Car, eItemLevel.Driver, eItemLevel.Stint, eItemLevel.None }, walk.ToArray());
        Assert.Equal(eItemLevel.Session, level);
    }

    [Fact]
    public void OnlySessionToStintCountAsLevels()
    {
        Assert.True(IsNotNoneEnum(eItemLevel.Session));
        Assert.True(IsNotNoneEnum(eItemLevel.Stint));
        Assert.False(IsNotNoneEnum(eItemLevel.None));
        // An integer cast outside the named members counts as no level, just like None.
        Assert.False(IsNotNoneEnum((eItemLevel)5));
    }
}
