/*
 * Decoding helpers for binary file readers, plus a shared lap-to-time-range resolver. The
 * big-endian reads reverse the bytes before calling BitConverter, which assumes a little-endian
 * host. The nibble reads take one half of a byte as a signed or unsigned 4-bit value.
 * DataFileHelpers turns a lap index into a start time and a duration, then hands the read to a
 * supplied time-range function.
 */
namespace BeldeVel.DataFileAccess.Core;

public static class BinaryReaderExtensions
{
    public static ushort ReadUInt16BigEndian(this BinaryReader br)
    {
	var chars = br.ReadBytes(2);
	if (chars.All(b => b == 0x00))
	{
	    return 0;
	}

	// Example: bytes 0x01 0x02 are reversed to 0x02 0x01, which reads little-endian as 0x0102 =
	// 258.
	Array.Reverse(chars);
	return BitConverter.ToUInt16(chars, 0);
    }

    public static uint ReadUInt32BigEndian(this BinaryReader br)
    {
	var chars = br.ReadBytes(4);
	if (chars.All(b => b == 0x00))
	{
	    return 0;
	}

	Array.Reverse(chars);
	return BitConverter.ToUInt32(chars, 0);
    }

    public static int ReadInt32BigEndian(this BinaryReader br)
    {
	var chars = br.ReadBytes(4);
	if (chars.All(b => b == 0x00))
	{
	    return 0;
	}

	Array.Reverse(chars);
	return BitConverter.ToInt32(chars, 0);
    }

    /// <param name="nibblePos">0 = low nibble, 1 = high nibble</param>
    public static byte ReadUInt4(this BinaryReader br,int nibblePos)
    {
	// Example: byte 0xA7 gives 7 for nibblePos 0 and 10 for nibblePos 1.
	return (byte)((br.ReadByte() >> (nibblePos * 4))&0xF);
    }
    
    /// <param name="nibblePos">0 = low nibble, 1 = high nibble</param>
    public static sbyte ReadSInt4(this BinaryReader br,int nibblePos)
    {
	var nibble = (br.ReadByte() >> (nibblePos * 4)) & 0xF;
	// Two's-complement sign extension of the nibble: 0xF becomes -1 and 8 becomes -8, while 0 to 7
	// are unchanged.
	return (sbyte)(nibble >= 8 ? nibble - 16 : nibble);
    }
    
    public static float ReadSingleBigEndian(this BinaryReader br)
    {
	var chars = br.ReadBytes(4);
	if (chars.All(b => b == 0x00))
	{
	    return 0;
	}

	Array.Reverse(chars);
	return BitConverter.ToSingle(chars, 0);
    }
}

public static class DataFileHelpers
{
    public static IEnumerable<double?> GetChannelData(string channelName, int lapIndex,List<double> lapElapsedTimes, Func<string, double, double, IEnumerable<double?>> getChannelDataTimeRange, double fileTimeLength)
    {
	if (lapElapsedTimes == null)
	{
	    throw new InvalidOperationException("No lap times are defined for this data file, so cannot read data based on a lap index");
	}

	// An index equal to the count is allowed; it means the stretch after the last lap end, up to
	// fileTimeLength.
	if (lapIndex > lapElapsedTimes.Count)
	{
	    throw new ArgumentOutOfRangeException($"Asking for data from lap index {lapIndex} but only {lapElapsedTimes.Count} are defined");
	}

	if (lapIndex == 0)
	{
	    //First Lap
	    return getChannelDataTimeRange(channelName, 0.0, lapElapsedTimes.First());
	}

	if (lapIndex == lapElapsedTimes.Count)
	{
	    //End Lap
	    return getChannelDataTimeRange(channelName, lapElapsedTimes.Last(), fileTimeLength - lapElapsedTimes.Last());
	}

	// A middle lap starts at the previous lap's end. Example: ends [60, 125] with index 1 give
	// start 60 and duration 65.
	return getChannelDataTimeRange.Invoke(channelName, lapElapsedTimes[lapIndex - 1],
	    lapElapsedTimes[lapIndex] - lapElapsedTimes[lapIndex - 1]);
    }
        
    
        
    /// <summary>
    /// Used for Rpm/TimeMs - This converts the half floats used by these channels
    /// </summary>
    public static double GetHalfRepresentationNumber(ushort value)
    {
	// Decodes an IEEE 754 half-precision value: 1 sign bit, 5 exponent bits with bias 15, and 10
	// mantissa bits. Example: 0x3C00 has exponent 15 and mantissa 0, giving 1.0.
	ushort sign = 0x8000;
	ushort exponentBits = 0x7C00;
	ushort mantissa = 0x03FF;
	var rSign = (value & sign) >> 15;
	var rExponent = (value & exponentBits) >> 10;
	var rMantissa = (value & mantissa);
	var implicitNumber = 1U;
	// A zero exponent marks a subnormal value: there is no implicit leading 1 and the effective
	// exponent is 1, so 0x0001 gives 2^-14 × 1/1024.
	if (rExponent == 0) {
	    implicitNumber = 0;
	    rExponent = 1;
	}

	return Math.Pow(-1, rSign) * Math.Pow(2, -15 + rExponent) * (implicitNumber + rMantissa / 1024.0);
    }       
}
