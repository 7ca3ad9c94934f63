namespace BeldeVel.Core.NETStandard.Helpers;

public static class SampleCountHelpers
{
    /// <summary>
    /// Number of samples of a channel logged at frequency (Hz) whose time stamp lies before time (s);
    /// the first sample stands at time zero.
    /// </summary>
    public static int GetSampleCountBeforeTime(int frequency, double time)
    {
        return (int)Math.Ceiling(Math.Round(frequency * time, 9));
    }
}
