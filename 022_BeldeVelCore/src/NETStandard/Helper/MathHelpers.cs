namespace BeldeVel.Core.NETStandard.Helper;

/// <summary>
/// Sample-rate arithmetic for channels logged at different frequencies.
/// </summary>
public static class MathHelpers
{
    /// <summary>
    /// Greatest common divisor; GCD(a, 0) is a.
    /// </summary>
    public static int GCD(int a, int b)
    {
        a = Math.Abs(a);
        b = Math.Abs(b);
        while (b != 0)
        {
            var t = a % b;
            a = b;
            b = t;
        }
        return a;
    }

    /// <summary>
    /// Least common multiple, e.g. 10 and 4 give 20. A zero input gives 0.
    /// </summary>
    public static int LCM(int a, int b)
    {
        if (a == 0 || b == 0)
            return 0;
        return Math.Abs(a / GCD(a, b) * b);
    }

    /// <summary>
    /// Brings samples taken at <paramref name="fromFrequency"/> to <paramref name="toFrequency"/>
    /// (a multiple of it) over the same start time, so sample i of every upsampled channel stands at
    /// startTime + i / toFrequency. With <paramref name="holdValue"/> each sample is repeated until
    /// the next one; with <paramref name="interpolate"/> the steps between two samples are filled
    /// linearly instead (a null neighbour is held). A positive <paramref name="duration"/> caps the
    /// output at duration * toFrequency samples.
    /// </summary>
    public static IEnumerable<double?> UpSampleListAligned(IEnumerable<double?> data, int fromFrequency, int toFrequency, double startTime, double duration, bool holdValue, bool interpolate)
    {
        var samples = data.ToList();
        var factor = fromFrequency > 0 && toFrequency >= fromFrequency ? toFrequency / fromFrequency : 1;
        var result = new List<double?>(samples.Count * factor);
        for (var i = 0; i < samples.Count; i++)
        {
            var value = samples[i];
            var next = i + 1 < samples.Count ? samples[i + 1] : null;
            for (var step = 0; step < factor; step++)
            {
                if (step == 0)
                    result.Add(value);
                else if (interpolate && value.HasValue && next.HasValue)
                    result.Add(value + (next - value) * step / factor);
                else
                    result.Add(holdValue ? value : null);
            }
        }
        if (duration > 0)
        {
            var count = (int)Math.Round(duration * toFrequency);
            if (result.Count > count)
                result.RemoveRange(count, result.Count - count);
        }
        return result;
    }

    /// <summary>
    /// Centred moving average over <paramref name="windowSize"/> / 2 items either side: each item
    /// is handed the mean of the values around it, or null where the window runs past either end.
    /// All means are taken before any is handed out, so none feeds into another. Window 4 over
    /// 10, 20, 30, 40, 50 gives null, null, 30, null, null.
    /// </summary>
    public static void Convolution<T>(List<T> items, int windowSize, Func<T, double> getValue, Action<T, double?> setValue)
    {
        var halfWindow = windowSize / 2;
        var values = items.Select(getValue).ToList();
        var results = new double?[items.Count];
        for (var i = halfWindow; i < items.Count - halfWindow; i++)
        {
            results[i] = values.Skip(i - halfWindow).Take(2 * halfWindow + 1).Average();
        }

        for (var i = 0; i < items.Count; i++)
        {
            setValue(items[i], results[i]);
        }
    }
}
