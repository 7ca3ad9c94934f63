/*
 * Checks that DataFile cuts a channel into laps at the lap elapsed times. 50 samples at 10 Hz fill
 * the 5 s file, and the first lap ends at 2 s, so lap 0 holds 2 × 10 = 20 samples (0 to 19) and
 * lap 1 holds the other 30; index 2 has no lap.
 */
using BeldeVel.DataFileAccess.Core;
using Xunit;

namespace BeldeVel.DataFileAccess.Core.Tests;

public class DataFileTests
{
    private static DataFile MakeFile()
    {
        var channel = new ChannelProperties { Name = "Speed", Frequency = 10 };
        for (var i = 0; i < 50; i++)
        {
            channel.ChannelData.Add(i);
        }

        var file = new DataFile { LapElapsedTimes = new List<double> { 2.0, 5.0 }, FileTimeLength = 5.0 };
        file.ChannelProperties.Add(channel);
        return file;
    }

    [Fact]
    public void LapReadReturnsTheSamplesBetweenTheLapBoundaries()
    {
        var file = MakeFile();

        Assert.Equal(Enumerable.Range(0, 20).Select(x => (double?)x), file.GetChannelData("Speed", 0));
        Assert.Equal(Enumerable.Range(20, 30).Select(x => (double?)x), file.GetChannelData("Speed", 1));
        Assert.True(file.ContainsDataForLap(1));
        Assert.False(file.ContainsDataForLap(2));
    }
}
