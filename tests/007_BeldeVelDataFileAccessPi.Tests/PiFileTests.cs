/*
 * Round-trips a DataFile through PiFileWriter and PiFileReader using a .pds path in the temp
 * folder that is unique to each test instance and is deleted in Dispose. MakeFile builds the base
 * file, and WriteAndRead writes it without opening the result, asserts that the write succeeded
 * and reads it back. Tests change the file before writing, or edit the written file with
 * HHPdsFileCreator before reading it again. Pcode tests add a computed channel to the reader by
 * reflection. Every test closes the reader in a finally block, so a failed assertion still leaves
 * the file closed before Dispose deletes it.
 */
using System.Collections;
using System.Reflection;
using BeldeVel.Core.Units;
using BeldeVel.DataFileAccess.Core;
using BeldeVel.DataFileAccess.Core.Interfaces;
using Xunit;

namespace BeldeVel.DataFileAccess.Pi.Tests;

public class PiFileTests : IDisposable
{
    private readonly string _path = Path.Combine(Path.GetTempPath(), "pitest_" + Guid.NewGuid().ToString("N") + ".pds");

    public void Dispose()
    {
        // The existence check covers tests that fail before anything is written.
        if (File.Exists(_path)) File.Delete(_path);
    }

    // Speed at 10 Hz and Rpm at 5 Hz over 5 s, two laps ending at 2 s and 5 s.
    private static DataFile MakeFile()
    {
        var speed = new ChannelProperties { Name = "Speed", Frequency = 10, Dimension = eDimension.eNumeric, Unit = "", DataType = eChannelDataType.Double };
        var rpm = new ChannelProperties { Name = "Rpm", Frequency = 5, Dimension = eDimension.eNumeric, Unit = "", DataType = eChannelDataType.Double };
        // Each Speed sample equals its index, and each Rpm sample is its index plus 1000.
        // Read-back data can then be compared with Enumerable.Range, and a mix-up between the two
        // channels shows.
        for (var i = 0; i < 50; i++) speed.ChannelData.Add(i);
        for (var i = 0; i < 25; i++) rpm.ChannelData.Add(1000 + i);
        var file = new DataFile
        {
            LapElapsedTimes = new List<double> { 2.0, 5.0 },
            FileTimeLength = 5.0,
            ConstantProperties = new List<IConstantProperties> { new ConstantProperties { Name = "Mass", Value = 700 } },
            FileProperties = new FileProperties { DriverName = "Ann", VenueName = "Track", CarId = "7", OutingTime = new DateTime(2024, 5, 1, 10, 0, 0), StartLapNumber = 1, SessionNumber = 1, OutingNumber = 1 },
        };
        file.ChannelProperties.Add(speed);
        file.ChannelProperties.Add(rpm);
        return file;
    }

    private IDataFile WriteAndRead(DataFile file = null)
    {
        // "file ?? MakeFile()" lets a test pass a modified file while the others get the default
        // one.
        var result = new PiFileWriter(new PiFileWriterOptions { OpenWrittenFile = false }).WriteFile(_path, file ?? MakeFile());
        Assert.True(result.Successful);
        // The reader takes a list of paths; here it holds the single written file.
        return new PiFileReader().ReadDataFile(new List<string> { _path });
    }

    [Fact]
    public void WrittenPdsFile_ReadsBackChannelsLapsAndConstants()
    {
        var read = WriteAndRead();
        try
        {
            Assert.True(read.Success);
            Assert.Equal(new[] { "Speed:10", "Rpm:5" }, read.ChannelProperties.Select(c => c.Name + ":" + c.Frequency));
            // Lap times are compared after rounding to six decimals rather than exactly.
            Assert.Equal(new[] { 2.0, 5.0 }, read.LapElapsedTimes.Select(t => Math.Round(t, 6)));
            Assert.Equal(Enumerable.Range(0, 50).Select(i => (double?)i), read.GetChannelData("Speed"));
            Assert.Equal(Enumerable.Range(1000, 25).Select(i => (double?)i), read.GetChannelData("Rpm"));
            Assert.Equal("Mass=700", string.Join(",", read.ConstantProperties.Select(c => c.Name + "=" + c.Value)));
        }
        finally
        {
            read.Close();
        }
    }

    [Fact]
    public void BestLapLongerThan215Seconds_IsWrittenAndReadBack()
    {
        var file = MakeFile();
        // Lap elapsed times are cumulative: lap 1 runs 0–250 s and lap 2 runs 250–510 s, which is
        // 260 s. The best lap is therefore 250 s, above the 215 s of the test name.
        file.LapElapsedTimes = new List<double> { 250.0, 510.0 };
        file.FileTimeLength = 510.0;
        var read = WriteAndRead(file);
        try
        {
            Assert.Equal(250.0, ((PiFileProperties)read.FileProperties).BestLapTime);
        }
        finally
        {
            read.Close();
        }
    }

    [Fact]
    public void NullSample_KeepsItsPlaceAndTheLaterChannel()
    {
        // Sample 3 of Speed becomes null. It must come back as NaN in the same place, with the
        // count still 50 and Rpm after it unchanged.
        var file = MakeFile();
        ((ChannelProperties)file.ChannelProperties[0]).ChannelData[3] = null;
        var read = WriteAndRead(file);
        try
        {
            var speed = read.GetChannelData("Speed").ToList();
            Assert.Equal(50, speed.Count);
            Assert.True(double.IsNaN(speed[3].Value));
            Assert.Equal(Enumerable.Range(4, 46).Select(i => (double?)i), speed.Skip(4));
            Assert.Equal(Enumerable.Range(1000, 25).Select(i => (double?)i), read.GetChannelData("Rpm"));
        }
        finally
        {
            read.Close();
        }
    }

    [Fact]
    public void LongChannel_ReadsBackWholeAcrossItsRecords()
    {
        // A channel record holds at most 4095 samples; at 105 Hz the second record starts at 39 s.
        var file = MakeFile();
        // 4200 samples fill one full record of 4095 and 105 more, so the second record holds
        // exactly one second of data at 105 Hz.
        var longChannel = new ChannelProperties { Name = "Long", Frequency = 105, Dimension = eDimension.eNumeric, Unit = "", DataType = eChannelDataType.Double };
        for (var i = 0; i < 4200; i++) longChannel.ChannelData.Add(i);
        file.ChannelProperties.Add(longChannel);
        var read = WriteAndRead(file);
        try
        {
            Assert.Equal(Enumerable.Range(0, 4200).Select(i => (double?)i), read.GetChannelData("Long"));
        }
        finally
        {
            read.Close();
        }
    }

    [Fact]
    public void ChannelEndingBetweenWholeSeconds_ReadsBackWhole()
    {
        var file = MakeFile();
        // Five more samples give 55 at 10 Hz, which is 5.5 s, so the channel ends half a second
        // past both the last whole second and FileTimeLength.
        for (var i = 50; i < 55; i++) ((ChannelProperties)file.ChannelProperties[0]).ChannelData.Add(i);
        var read = WriteAndRead(file);
        try
        {
            Assert.Equal(Enumerable.Range(0, 55).Select(i => (double?)i), read.GetChannelData("Speed"));
        }
        finally
        {
            read.Close();
        }
    }

    [Fact]
    public void LapRead_ReturnsTheSamplesOfThatLap()
    {
        var read = WriteAndRead();
        try
        {
            // Lap 0 spans 0–2 s, which is 20 samples at 10 Hz (values 0..19). Lap 1 spans 2–5 s,
            // which is 30 samples (values 20..49).
            Assert.Equal(Enumerable.Range(0, 20).Select(i => (double?)i), read.GetChannelData("Speed", 0));
            Assert.Equal(Enumerable.Range(20, 30).Select(i => (double?)i), read.GetChannelData("Speed", 1));
        }
        finally
        {
            read.Close();
        }
    }

    /// <summary>
    /// Reaches the reader's channel dictionary and the Pcode channel type by reflection. It copies
    /// the existing channels into a List of IPiChannel, builds the Pcode channel from its name, an
    /// empty unit, Double format, the formula and that list, and binds each formula node to the
    /// file channel with the node's name. Finally it adds the new channel under its name, so
    /// GetChannelData can find it like any other channel.
    /// </summary>
    private static void AddPcodeChannel(IDataFile read, string channelName, string formula)
    {
        var assembly = typeof(PiFileReader).Assembly;
        var channels = (IDictionary)read.GetType().GetProperty("PiChannelProperties").GetValue(read);
        var channelList = (IList)Activator.CreateInstance(typeof(List<>).MakeGenericType(assembly.GetType("BeldeVel.DataFileAccess.Pi.IPiChannel")));
        foreach (var channel in channels.Values) channelList.Add(channel);
        var pcode = Activator.CreateInstance(assembly.GetType("BeldeVel.DataFileAccess.Pi.Pcode.PiPcodeChannelProperties"),
            channelName, "", eDataFormat.Double, formula, channelList);
        foreach (var node in (IEnumerable)pcode.GetType().GetProperty("AllChannelNodes").GetValue(pcode))
        {
            var name = (string)node.GetType().GetProperty("ChannelName").GetValue(node);
            node.GetType().GetProperty("Channel").SetValue(node, channels[name]);
        }
        channels.Add(channelName, pcode);
    }

    [Fact]
    public void PcodeMathChannel_CalculatesFromTheChannelsOfTheFile()
    {
        var read = WriteAndRead();
        try
        {
            // The reader builds Pcode channels from formulas found in Pi Toolbox files; here one is
            // built the same way from its formula and joined to the file's channels by name.
            AddPcodeChannel(read, "Doubled", "<Pcode><N ID=\"Sub\"><N ID=\"Mul\"><N ID=\"ChannelValue\" ChannelName=\"Speed\" /><N ID=\"Num\" Value=\"2\" /></N><N ID=\"Num\" Value=\"1\" /></N></Pcode>");

            // The formula is Sub(Mul(Speed, 2), 1). Each Speed sample i becomes 2i − 1; for
            // example, sample 3 gives 5 and sample 0 gives −1.
            Assert.Equal(Enumerable.Range(0, 50).Select(i => (double?)(2 * i - 1)), read.GetChannelData("Doubled"));
        }
        finally
        {
            read.Close();
        }
    }

    [Fact]
    public void PcodeIf_ScalarConditionPickingAChannel_GivesThatChannelToAbs()
    {
        var read = WriteAndRead();
        try
        {
            // The constant condition 1 makes If choose the Speed branch over the constant 0. Abs
            // of the non-negative Speed values 0..49 leaves them as they are.
            AddPcodeChannel(read, "Picked", "<Pcode><N ID=\"Abs\"><N><N ID=\"If\"><N><N ID=\"Num\" Value=\"1\" /><N ID=\"ChannelValue\" ChannelName=\"Speed\" /><N ID=\"Num\" Value=\"0\" /></N></N></N></N></Pcode>");

            Assert.Equal(Enumerable.Range(0, 50).Select(i => (double?)i), read.GetChannelData("Picked"));
        }
        finally
        {
            read.Close();
        }
    }

    [Fact]
    public void HHPdsFileCreator_UpdatesTheDriverInTheFile()
    {
        // The file is written and the reader closed first, so a complete .pds exists before
        // HHPdsFileCreator opens it.
        WriteAndRead().Close();

        // Only the driver field is changed in the file. The re-read checks the new driver and that
        // the Speed samples survived.
        new HHPdsFileCreator(_path).UpdateFileParameter(ePiFileParameterUpdate.Driver, "Bob");

        var read = new PiFileReader().ReadDataFile(new List<string> { _path });
        try
        {
            Assert.Equal("Bob", read.FileProperties.DriverName);
            Assert.Equal(Enumerable.Range(0, 50).Select(i => (double?)i), read.GetChannelData("Speed"));
        }
        finally
        {
            read.Close();
        }
    }

    [Fact]
    public void HHPdsFileCreator_RewritesTheConstantsAndKeepsTheData()
    {
        WriteAndRead().Close();

        // The length before the rewrite is the base for the size check below.
        var length = new FileInfo(_path).Length;

        // Mass changes from 700 to 750 and Fuel is added, so only one new name and value enter the
        // constants.
        new HHPdsFileCreator(_path).GenerateFile(new List<PiConstantItem> { new PiConstantItem("Mass", 750, 0, 0), new PiConstantItem("Fuel", 50, 0, 0) }, "", "");

        // The added constant takes its name (4 chars and a terminator) and one 40-byte value block.
        Assert.Equal(length + 10 + 40, new FileInfo(_path).Length);

        var read = new PiFileReader().ReadDataFile(new List<string> { _path });
        try
        {
            // Constants come back in the order they were given to GenerateFile.
            Assert.Equal("Mass=750,Fuel=50", string.Join(",", read.ConstantProperties.Select(c => c.Name + "=" + c.Value)));
            Assert.Equal(Enumerable.Range(0, 50).Select(i => (double?)i), read.GetChannelData("Speed"));
        }
        finally
        {
            read.Close();
        }
    }
}
