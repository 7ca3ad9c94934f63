using System.Text;

namespace BeldeVel.Core.NETStandard.Communication;

/// <summary>
/// Collects text arriving in pieces from a stream and hands back the complete messages, those
/// ended by the delimiter given at construction. The delimiter is not part of a message, and the
/// unfinished tail waits for the next call.
/// </summary>
public class StringReceiveBuffer
{
    private readonly string _delimiter;
    private readonly StringBuilder _pending = new StringBuilder();

    public StringReceiveBuffer(string aDelimiter)
    {
        _delimiter = aDelimiter;
    }

    /// <summary>
    /// Adds the data and returns every message completed so far, in arrival order; an empty
    /// array when none is complete yet. A message between two delimiters in a row is "".
    /// </summary>
    public string[] ReceiveData(string aData)
    {
        _pending.Append(aData);
        string buffered = _pending.ToString();

        var messages = new List<string>();
        int start = 0;
        int end;
        while ((end = buffered.IndexOf(_delimiter, start, StringComparison.Ordinal)) >= 0)
        {
            messages.Add(buffered.Substring(start, end - start));
            start = end + _delimiter.Length;
        }

        _pending.Remove(0, start);
        return messages.ToArray();
    }
}
