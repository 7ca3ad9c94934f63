/*
 * Parses one binary Pi stream into a PiDataFile. It reads header properties, then a first channel
 * table that gives each channel's id, name, unit and data format. A second table gives data
 * segments (sub infos), which are attached to matching channels by numeric id and set the file's
 * start time, end time and data address range. Next it reads lap marker times as elapsed seconds
 * and a backwards-linked list of named constants. Finally it scans for ASCII-marked program blocks
 * and turns them into pcode channels linked to other channels by name. Every step moves one shared
 * BinaryReader with absolute or relative seeks, so later steps depend on where earlier ones leave
 * the stream.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using BeldeVel.Core;
using BeldeVel.Core.NETStandard.Logging;
using BeldeVel.DataFileAccess.Core.Interfaces;
using BeldeVel.DataFileAccess.Pi.Pcode;
using NLog;

namespace BeldeVel.DataFileAccess.Pi
{
  /// <summary>
  /// Pi file reader class.
  /// reads a single pi file path passed in the constructor
  /// </summary>
  /// <seealso cref="BeldeVel.DataFileAccess.Core.Interfaces.IFileReader" />
  public class PiFileReader : IFileReader
  {
    private static ExtendedLogger Log = NLog.LogManager.LogFactory.GetCurrentClassLogger<ExtendedLogger>();

    // ReSharper disable once InconsistentNaming
    private static byte[] byteArray1505 = new byte[] {255, 255, 255, 255};

    /// <summary>
    /// Reads the data file.
    /// </summary>
    /// <param name="filePaths">List of file paths. Expects a single path.</param>
    /// <returns></returns>
    public IDataFile ReadDataFile(List<string> filePaths)
    {
      // Converts the paths into stream infos and defers to the stream overload, so both entry
      // points share one parsing path.
      return ReadDataFile(FileReaderHelpers.GetDataFileStreamInfosFromPaths(filePaths));
    }

    /// <inheritdoc />
    public IDataFile ReadDataFile(IEnumerable<DataFileStreamInfo> streams)
    {
      // SingleOrDefault gives null for an empty sequence, handled below, but throws
      // InvalidOperationException when more than one stream is passed.
      var stream = streams.SingleOrDefault();

      if (stream == null)
      {
        return new PiDataFile("Could not successfully read any streams.");
      }

      // The reader wraps the caller's stream, is handed to the PiDataFile constructor, and is not
      // disposed here.
      var binaryReader = new BinaryReader(stream.Stream);

      // The returned object supplies the ADDRESS_, OFFSET_ and LENGTH_ values that every absolute
      // seek below is built from.
      var readerProperties = binaryReader.GetReaderProperties();
      var piDataFile = new PiDataFile(binaryReader);
      var piFileProperties = piDataFile.PiFileProperties;

      // Get Constants prior to messing with the Time/Channel first info
      binaryReader.GetPropertiesFromFile(piFileProperties);

      // Time/Channel first info.  Each Channel/Time set alternates, so the data is not linear.

      // Get start of data
      binaryReader.BaseStream.Seek(readerProperties.ADDRESS_START_TIME, SeekOrigin.Begin);
      // The int64 stored at ADDRESS_START_TIME plus OFFSET_START_TIME gives an absolute address in
      // the stream.
      var epochStartTime = binaryReader.ReadInt64() + readerProperties.OFFSET_START_TIME;
      binaryReader.BaseStream.Seek(epochStartTime, SeekOrigin.Begin);

      // The counts come from GetPropertiesFromFile, so this check must follow that call.
      if (piFileProperties.NumberOfChannels1 == 0 && piFileProperties.NumberOfChannels2 == 0)
      {
        return new PiDataFile("No channels configured in file");
      }

      // Get the data for pre-set data channels
      var rawMultipliers = new List<ushort>();
      // ReSharper disable once InconsistentNaming
      for (var channelNumber = 0; channelNumber < piFileProperties.NumberOfChannels1; channelNumber++)
      {
        // Records are LENGTH_CHANNEL_INFO_1 bytes apart, e.g. table start 1000, length 300,
        // channel 2 gives 1600; each field is read by seeking to record start plus its fixed
        // offset.
        var channelInfoStartAddress = piFileProperties.ChannelInfoStartAddress1 + (readerProperties.LENGTH_CHANNEL_INFO_1 * channelNumber);

        binaryReader.BaseStream.Seek(channelInfoStartAddress + readerProperties.OFFSET_CHANNEL_ID_1, SeekOrigin.Begin);
        var id = binaryReader.ReadUInt32();

        binaryReader.BaseStream.Seek(channelInfoStartAddress + readerProperties.OFFSET_CHANNEL_NAME, SeekOrigin.Begin);
        var name = PiFileHelpers.ReadString(binaryReader);

        binaryReader.BaseStream.Seek(channelInfoStartAddress + readerProperties.OFFSET_CHANNEL_UNIT_TYPE, SeekOrigin.Begin);
        var unitType = Convert.ToInt32(binaryReader.ReadUInt16());

        binaryReader.BaseStream.Seek(channelInfoStartAddress + readerProperties.OFFSET_CHANNEL_UNIT, SeekOrigin.Begin);
        var unit = Convert.ToInt32(binaryReader.ReadUInt16());

        // Unit type and unit are both read as 16-bit values and combined into one mapping.
        var unitMapping = PiUnitMapper.GetUnitMapping(unitType, unit);

        // Only the data type, the value at offset 256 and the property creation are guarded; a
        // failure here logs and skips the channel, while failures in the reads above propagate out
        // of the method.
        try
        {
          binaryReader.BaseStream.Seek(channelInfoStartAddress + readerProperties.OFFSET_DATA_TYPE, SeekOrigin.Begin);
          var dataType = (eDataFormat)Convert.ToInt32(binaryReader.ReadUInt16());

          binaryReader.BaseStream.Seek(channelInfoStartAddress + 256, SeekOrigin.Begin);
          rawMultipliers.Add(binaryReader.ReadUInt16());

          var pcp = new PiChannelProperties(Convert.ToInt32(id), name, dataType, unitMapping);

          binaryReader.BaseStream.Seek(channelInfoStartAddress + readerProperties.OFFSET_CHANNEL_UNIT_TYPE, SeekOrigin.Begin);

          // Names are the dictionary key, so when two channels share a name the first one read is
          // kept and later ones are only logged.
          if (piDataFile.PiChannelProperties.ContainsKey(pcp.Name))
          {
            Log.DebugExt("Error Id: duplicate-channel-name", $"Already contains key {pcp.Name}, Not sure what to do about it...");
          }
          else
          {
            piDataFile.PiChannelProperties.Add(pcp.Name, pcp);
          }
        }
        catch (Exception ex)
        {
          Log.Debug(ex, $"Error Id: 90a696a0-8073-4707-b2bf-93db8b57ea0a", "Could not read in the channel info to channels");
        }
      }

      // get the subdivision data
      var minTime = double.MaxValue;
      // Both bounds start at the extremes so the first matched segment sets them; if no segment
      // matches a channel, StartTime and EndTime receive these extremes.
      var maxTime = double.MinValue;

      // The minimum covers every second-table record, matched or not, while the maximum below only
      // counts records whose id matches a channel.
      var minDataLocationAddress = uint.MaxValue;
      var maxDataLocationAddress = long.MinValue;

      var pcodeChannelIds = new List<uint>();

      for (var i = 0; i < piFileProperties.NumberOfChannels2; i++)
      {
        // The first four bytes of each LENGTH_CHANNEL_INFO_2 record are collected as the pcode id.
        var channelInfoStartAddress = piFileProperties.ChannelInfoStartAddress2 + (readerProperties.LENGTH_CHANNEL_INFO_2 * i);

        binaryReader.BaseStream.Seek(channelInfoStartAddress, SeekOrigin.Begin);
        var idPcode = binaryReader.ReadUInt32();

        binaryReader.BaseStream.Seek(channelInfoStartAddress + readerProperties.OFFSET_CHANNEL_ID_2, SeekOrigin.Begin);
        var id = binaryReader.ReadUInt32();

        pcodeChannelIds.Add(idPcode);

        binaryReader.BaseStream.Seek(channelInfoStartAddress + readerProperties.OFFSET_CHANNEL_DATA_LENGTH, SeekOrigin.Begin);
        var sampleCount = binaryReader.ReadUInt32();

        binaryReader.BaseStream.Seek(channelInfoStartAddress + readerProperties.OFFSET_CHANNEL_FREQUENCY, SeekOrigin.Begin);
        var frequency = binaryReader.ReadUInt32();

        // Zero is left as zero to avoid dividing by it; otherwise integer division applies, e.g.
        // 2,500,000 gives 4 and 3,000,000 gives 3.
        if (frequency != 0)
        {
          frequency = 10000000 / frequency;
        }

        binaryReader.BaseStream.Seek(channelInfoStartAddress + readerProperties.OFFSET_CHANNEL_START_TIME, SeekOrigin.Begin);
        // Divided by 10,000,000.0 when the sub info is built, e.g. 123,450,000,000 becomes
        // 12,345.0.
        var startTime = binaryReader.ReadUInt64();

        binaryReader.BaseStream.Seek(channelInfoStartAddress + readerProperties.OFFSET_CHANNEL_DATA_LOCATION, SeekOrigin.Begin);
        var dataLocation = binaryReader.ReadUInt32();

        if (dataLocation < minDataLocationAddress)
        {
          minDataLocationAddress = dataLocation;
        }
        
        // Convert.ToInt32 throws OverflowException for an id above int.MaxValue, and nothing here
        // catches it.
        var pcsi = new PiChannelSubInfo(Convert.ToInt32(id), Convert.ToInt32(frequency), dataLocation, sampleCount, startTime / 10000000.0);

        // Segments are matched to channels by numeric id against ChannelNumber, not by name.
        var pcp = piDataFile.PiChannelProperties.Values.OfType<PiChannelProperties>().FirstOrDefault(p => p.ChannelNumber == id);

        if (pcp != null)
        {
          // A segment ends at its start plus samples times bytes per point, e.g. 5000 + 100 × 4 =
          // 5400.
          if (dataLocation + (sampleCount * pcp.LengthOfDataPoint) > maxDataLocationAddress)
          {
            maxDataLocationAddress = dataLocation + (sampleCount * pcp.LengthOfDataPoint);
          }

          pcp.SubInfos.Add(pcsi);

          if (pcsi.DataStartTime < minTime)
          {
            minTime = pcsi.DataStartTime;
          }

          if (pcsi.DataEndTime > maxTime)
          {
            maxTime = pcsi.DataEndTime;
          }
        }
      }

      piFileProperties.MinDataLocationAddress = minDataLocationAddress;
      piFileProperties.MaxDataLocationAddress = maxDataLocationAddress;

      // Records the position left by the last field read, which is just past the data location of
      // the last record when the table has any.
      piFileProperties.ChannelInfoEndAddress2 = binaryReader.BaseStream.Position;

      piDataFile.StartTime = minTime;
      piDataFile.EndTime = maxTime;

      // remove channels from PiChannelProperties w/o subInfos
      var channelsWithoutSubInfos = piDataFile.PiChannelProperties.Keys.ToList();

      foreach (var channelWithoutSubInfo in channelsWithoutSubInfos)
      {
        if (((PiChannelProperties)piDataFile.PiChannelProperties[channelWithoutSubInfo]).SubInfos.Count == 0)
        {
          piDataFile.PiChannelProperties.Remove(channelWithoutSubInfo);
        }
      }

      // Set frequency with the elapsed time.
      var elapsed = maxTime - minTime;

      // Only channels with at least one segment remain here.
      foreach (PiChannelProperties channelProperty in piDataFile.PiChannelProperties.Values)
      {
        // SetFrequency must run before Frequency is read; SampleCount truncates, e.g. 12.5 s
        // elapsed at 4 per second gives 50.
        channelProperty.SetFrequency();
        channelProperty.SampleCount = (int)(elapsed * channelProperty.Frequency);
      }

      // Reached when only the second table had channels; a file with no first-table channels
      // returns a message-only file even though the segments were read above.
      if (piFileProperties.NumberOfChannels1 == 0)
      {
        return new PiDataFile("No channels configured in file");
      }

      // Get Lap Info 
      piDataFile.LapElapsedTimes = new List<double>();

      // The first eight bytes of the marker area go to LapsOffset; each marker below is read
      // through its own absolute seek.
      binaryReader.BaseStream.Seek(piDataFile.PiFileProperties.LapMarkerStartAddress, SeekOrigin.Begin);
      piDataFile.PiFileProperties.LapsOffset = binaryReader.ReadUInt64();

      if (piDataFile.PiFileProperties.NumberOfLapMarkers > 0)
      {
        for (var lapNumber = 0; lapNumber <= piDataFile.PiFileProperties.NumberOfLapMarkers - 1; lapNumber++)
        {
          // Marker records are LENGTH_LAP_MARKER bytes apart; the arithmetic is done in ulong and
          // cast back to long for Seek.
          var startAddress = piDataFile.PiFileProperties.LapMarkerStartAddress + (ulong)readerProperties.LENGTH_LAP_MARKER * (ulong)lapNumber;
          binaryReader.BaseStream.Seek((long)(startAddress + (ulong)readerProperties.OFFSET_TIME_OF_MARKER), SeekOrigin.Begin);

          // Times are scaled to seconds and made relative to the file start, e.g. 12,400,000,000
          // with StartTime 1200 gives 40.
          var markerTime = (binaryReader.ReadUInt64() / 10000000.0) - piDataFile.StartTime;
          piDataFile.LapElapsedTimes.Add(markerTime);
        }
      }

      // This is the position after the last marker time read, or after LapsOffset when there are
      // no markers.
      piDataFile.PiFileProperties.LapMarkerEndAddress = binaryReader.BaseStream.Position;

      var lapInfos = new List<double>();
      // make laps out of the lap times
      for (var i = 1; i < piDataFile.LapElapsedTimes.Count(); i++)
      {
        // Consecutive differences, e.g. elapsed times 40, 95, 152 give 55 and 57.
        lapInfos.Add(piDataFile.LapElapsedTimes[i] - piDataFile.LapElapsedTimes[i - 1]);
      }

      // If that lap info doesn't contain anything, add it in
      // This should help with the "elapsed time" channel if there isn't any lap info in the file
      if (!piDataFile.LapElapsedTimes.Any(i => Math.Abs(i - (piDataFile.EndTime - piDataFile.StartTime)) < 1e-6))
      {
        // Appends the total duration unless an entry already lies within 1e-6 s of it, e.g. start
        // 1200, end 1350 and times [40, 95] gain 150.
        piDataFile.LapElapsedTimes.Add(piDataFile.EndTime - piDataFile.StartTime);
      }

      binaryReader.BaseStream.Seek(readerProperties.ADDRESS_NUMBER_OF_CONSTANTS, SeekOrigin.Begin);
      // Convert.ToInt32 throws OverflowException for a stored count above int.MaxValue.
      var numberOfConstantProperties = Convert.ToInt32(binaryReader.ReadUInt32());

      binaryReader.BaseStream.Seek(readerProperties.ADDRESS_END_OF_VALUES, SeekOrigin.Begin);

      // The stored int64 minus 32 is the address of the first constant value read.
      var constantEntriesValueAddress = binaryReader.ReadInt64() - 32;

      var constantProperties = new List<IConstantProperties>();

      // get the constants - they are in reverse order - initial value at end....
      for (var i = 0; i < numberOfConstantProperties; i++)
      {
        // Each entry is a double, then 16 bytes later an int64 pointer to its name; e.g. value at
        // 10,000, pointer at 10,024, next value at 10,024 − 64 = 9,960, so values lie 40 bytes
        // apart going down.
        binaryReader.BaseStream.Seek(constantEntriesValueAddress, SeekOrigin.Begin);
        var constant = binaryReader.ReadDouble();

        constantEntriesValueAddress = binaryReader.BaseStream.Position + 16;

        binaryReader.BaseStream.Seek(constantEntriesValueAddress, SeekOrigin.Begin);
        var messageStartAddress = binaryReader.ReadInt64();
        binaryReader.BaseStream.Seek(messageStartAddress, SeekOrigin.Begin);

        var name = PiFileHelpers.ReadString(binaryReader);

        constantProperties.Add(new PiConstantProperties(name, constant));

        constantEntriesValueAddress -= 64;
      }

      // The walk ran from high addresses to low, so reversing restores ascending address order.
      constantProperties.Reverse();
      piDataFile.ConstantProperties.AddRange(constantProperties);

      // Bounds the marker search to bytes before the lowest segment start; Min throws
      // InvalidOperationException when no channel remains.
      var minP150Address = piDataFile.PiChannelProperties.Values.OfType<PiChannelProperties>().Min(i => i.SubInfos.Min(s => s.DataStartAddress));

      var stringToSearch = "FakeSend\\Sample.";

      var byteArray = Encoding.ASCII.GetBytes(stringToSearch);
      // Searches from offset 0 up to that bound; with no marker, the file is returned without
      // pcode channels.
      var search1 = BinarySearch(binaryReader, byteArray, 0, minP150Address);

      if (search1 == -1)
      {
        return piDataFile;
      }

      binaryReader.BaseStream.Seek(search1, SeekOrigin.Begin);

      var patternFound = false;

      // sometimes the 1505 address isn't matched correctly
      // this needs to work generically for 1502 pcode messages
      var byteArray1505 = new byte[] {255, 255, 255, 255};
      int pCodeStructureType = 1;
      // The first probe is at the marker itself, then each failed probe moves one byte earlier:
      // search1 − 1, search1 − 2, and so on.
      var offset = 1;

      while (!patternFound)
      {
        // match to the actual definition

        // discovery types
        // 1502: null null 01 05
        // 1503: null null 01 05, with a "cn_VAR (R)" somewhere in the string between "*DataDisplay*" and the null null bytes
        // 1504: 00 06
        // 1505: 01 00 || 00 00
        // 1506: null null

        // match the 1505
        if (!PatternMatch(binaryReader.ReadBytes(4), byteArray1505))
        {
          binaryReader.BaseStream.Seek((search1 - offset), SeekOrigin.Begin);
          offset++;
          continue;
        }

        // The two bytes after the four 0xFF bytes pick the layout; the first rule that matches
        // wins, e.g. 01 05 gives 1, 00 06 gives 2, 01 00 followed by 00 02 gives 3, and 07 05
        // gives 4.
        var types = binaryReader.ReadBytes(2);

        // types 1502 && 1503
        if ((types[0] == 0x01 && types[1] == 0x5) || (types[0] == 0x00 && types[1] == 0x05))
        {
          patternFound = true;
          pCodeStructureType = 1;
          // Stepping back leaves the stream just past the 0xFF bytes, where the first program
          // block search starts.
          binaryReader.BaseStream.Seek(-2, SeekOrigin.Current);
          continue;
        }

        // type 1504
        if (types[0] == 0x00 || types[0] == 0x01)
        {
          if (types[1] == 0x06)
          {
            patternFound = true;
            pCodeStructureType = 2;
            binaryReader.BaseStream.Seek(-2, SeekOrigin.Current);
            continue;
          }
        }

        if (types[0] == 0x1 && types[1] == 0x00)
        {
          var type2 = binaryReader.ReadBytes(2);
          if ((type2[0] == 0x00 && type2[1] == 0x02) || (type2[0] == 0x00 && type2[1] == 0x00))
          {
            patternFound = true;
            pCodeStructureType = 3;
            // Steps back over both byte pairs read for this layout.
            binaryReader.BaseStream.Seek(-4, SeekOrigin.Current);
            continue;
          }
          else
          {
            binaryReader.BaseStream.Seek((search1 - offset), SeekOrigin.Begin);
            offset++;
            continue;
          }
        }

        if (types[1] == 0x05)
        {
          patternFound = true;
          pCodeStructureType = 4;
          binaryReader.BaseStream.Seek(-2, SeekOrigin.Current);
          continue;
        }

        {
          binaryReader.BaseStream.Seek((search1 - offset), SeekOrigin.Begin);
          offset++;
          continue;
        }
      }

      var pcodeDatas = new List<PiPcodeChannelProperties>();

      // Each call adds one block and moves past it; the first false ends the loop, so blocks after
      // one that fails are not read.
      while (GetPcodeFilePath(binaryReader, pcodeDatas, pCodeStructureType, piDataFile.PiChannelProperties.Values.ToList()))
      {
      }

      pcodeDatas.RemoveAll(p => p == null);

      foreach (var pcodeData in pcodeDatas)
      {
        // Nodes link to a regular channel by name first, then to a pcode channel, so one pcode
        // channel can refer to another; unmatched nodes are left unchanged.
        foreach (var channelNode in pcodeData.AllChannelNodes)
        {
          // set channel nodes to higher level channel info objects
          var channel = piDataFile.PiChannelProperties.Values.FirstOrDefault(i => i.Name == channelNode.ChannelName);

          if (channel == null)
          {
            channel = pcodeDatas.FirstOrDefault(i => i.Name == channelNode.ChannelName);
          }

          if (channel != null)
          {
            channelNode.Channel = channel;
          }
        }
      }

      // Pcode channels without a RootNode are dropped before they are merged.
      pcodeDatas.RemoveAll(p => p.RootNode == null);

      foreach (var pcodeData in pcodeDatas)
      {
        // Regular channels win over pcode channels with the same name.
        if (piDataFile.PiChannelProperties.ContainsKey(pcodeData.Name))
        {
          Log.DebugExt("Error Id: duplicate-pcode-channel-name", $"Already contains key {pcodeData.Name}, Not sure what to do about it...");
        }
        else
        {
          piDataFile.PiChannelProperties.Add(pcodeData.Name, pcodeData);
        }
      }

      return piDataFile;
    }

    /// <summary>
    /// Parses one program block from the current position. It finds the next "DataDisplay" text and
    /// the following "\Program Manager\" text, walks back to a run of four 0xFF bytes and checks
    /// the type bytes against the chosen layout. It then reads the length-prefixed channel and
    /// function names and adds a pcode channel built from the text between the two markers,
    /// returning true only after an add.
    /// </summary>
    private bool GetPcodeFilePath(BinaryReader binaryReader, List<PiPcodeChannelProperties> pcodeDatas, int pCodeStructureType, List<IPiChannel> allChannels)
    {
      var endtag = @"DataDisplay";
      // Starting one byte back lets a marker beginning exactly at the current position be found.
      var searchProgramStart = BinarySearch(binaryReader, Encoding.ASCII.GetBytes(endtag), binaryReader.BaseStream.Position - 1);

      if (searchProgramStart == -1)
      {
        return false;
      }

      endtag = "\\Program Manager\\";
      var byteArray = Encoding.ASCII.GetBytes(endtag);

      // If the end text is missing, −1 + 17 gives 16, the read length below turns negative,
      // ReadBytes throws ArgumentOutOfRangeException and the method returns false.
      var searchProgramEnd = BinarySearch(binaryReader, byteArray, binaryReader.BaseStream.Position) + endtag.Length;

      // seek to search program start
      binaryReader.BaseStream.Seek(searchProgramStart, SeekOrigin.Begin);
      // This returns the offset of the first byte of the nearest 0xFF run before the block start.
      var seekOffset = SearchPatternBackwards(binaryReader, byteArray1505);

      if (seekOffset == -1)
      {
        return false;
      }

      // Layouts 2 to 4 skip that run and use the next one before it.
      if (pCodeStructureType > 1)
      {
        seekOffset = SearchPatternBackwards(binaryReader, byteArray1505);
        if (seekOffset == -1)
        {
          return false;
        }
      }

      // Four bytes past the start of the run are the two type bytes; a mismatch for the layout
      // returns false, which also stops the caller's loop.
      binaryReader.BaseStream.Seek(seekOffset + 4, SeekOrigin.Begin);
      var pCodeType = binaryReader.ReadBytes(2);

      switch (pCodeStructureType)
      {
        case 1:
          if (pCodeType[1] != 0x05)
          {
            return false;
          }

          break;
        case 2:
          if (!PatternMatch(pCodeType, new byte[] {0, 6}) && !PatternMatch(pCodeType, new byte[] {1, 6}))
          {
            return false;
          }

          break;
        case 3:
        case 4:
          if (!PatternMatch(pCodeType, new byte[] {0, 0}) && !PatternMatch(pCodeType, new byte[] {1, 0}) && !PatternMatch(pCodeType, new byte[] {1, 1}))
          {
            return false;
          }

          break;
        default:
          // ReadDataFile passes only 1 to 4, so this throws only for other values.
          throw new NotImplementedException($"somehow got a pCodeType {pCodeStructureType}");
      }

      var channelName = string.Empty;
      var functionName = string.Empty;
      byte nameEndByte;

      // For layouts 1 and 2 the offsets are fixed: skip 3, a length byte and the channel name, one
      // byte kept as the data format, 7 more bytes, then a length byte and the function name.
      if (pCodeStructureType < 3)
      {
        // skip 3 bytes
        binaryReader.BaseStream.Seek(3, SeekOrigin.Current);
        var lengthOfName1 = binaryReader.ReadByte();
        var nameBytes1 = binaryReader.ReadBytes(lengthOfName1);
        channelName = Encoding.ASCII.GetString(nameBytes1);
        nameEndByte = binaryReader.ReadByte();

        binaryReader.BaseStream.Seek(3, SeekOrigin.Current);

        binaryReader.ReadByte();
        binaryReader.BaseStream.Seek(2, SeekOrigin.Current);

        binaryReader.BaseStream.Seek(1, SeekOrigin.Current);
        var functionNameLength = binaryReader.ReadByte();
        var functionNameBytes = binaryReader.ReadBytes(functionNameLength);
        functionName = Encoding.ASCII.GetString(functionNameBytes);
      }
      else
      {
        // For layouts 3 and 4 the name is found after a byte of value 8; if the two bytes after
        // the first 8 are not both zero, the next 8 after them is used without rechecking.
        var seekByte8 = BinarySearch(binaryReader, new byte[] {8}, binaryReader.BaseStream.Position);
        binaryReader.BaseStream.Seek(seekByte8 + 1, SeekOrigin.Begin);
        if (!PatternMatch(binaryReader.ReadBytes(2), new byte[2]))
        {
          seekByte8 = BinarySearch(binaryReader, new byte[] {8}, binaryReader.BaseStream.Position);
        }

        binaryReader.BaseStream.Seek(seekByte8 + 4, SeekOrigin.Begin);
        var lengthOfName1 = binaryReader.ReadByte();
        var nameBytes1 = binaryReader.ReadBytes(lengthOfName1);
        channelName = Encoding.ASCII.GetString(nameBytes1);

        // The byte after the channel name is passed on as the data format.
        nameEndByte = binaryReader.ReadByte();

        binaryReader.BaseStream.Seek(3, SeekOrigin.Current);
        binaryReader.ReadByte();
        binaryReader.BaseStream.Seek(2, SeekOrigin.Current);
        //function name

        binaryReader.BaseStream.Seek(1, SeekOrigin.Current);
        var functionNameLength = binaryReader.ReadByte();
        var functionNameBytes = binaryReader.ReadBytes(functionNameLength);
        functionName = Encoding.ASCII.GetString(functionNameBytes);
      }

      // Rewinds so the stored text runs from "DataDisplay" through the end text, e.g. 2000 to 2450
      // gives 450 bytes.
      binaryReader.BaseStream.Seek(searchProgramStart, SeekOrigin.Begin);

      byte[] messageBytes;
      string inputN92Position;

      try
      {
        messageBytes = binaryReader.ReadBytes((int)(searchProgramEnd - searchProgramStart));
        inputN92Position = Encoding.ASCII.GetString(messageBytes);

        pcodeDatas.Add(new PiPcodeChannelProperties(channelName, functionName, (eDataFormat)nameEndByte, inputN92Position, allChannels));
        // Moving 6 bytes past the block makes the next call search beyond it.
        binaryReader.BaseStream.Seek(6, SeekOrigin.Current);
        return true;
      }
      catch (ArgumentOutOfRangeException)
      {
        return false;
      }
    }

    /// <summary>
    /// Gets the value from the attribute of an enum.
    /// </summary>
    /// <typeparam name="T"></typeparam>
    /// <param name="enumString">The enum string.</param>
    /// <param name="enumType">Type of the enum.</param>
    /// <returns></returns>
    public T GetAttributeOfEnumName<T>(string enumString, Type enumType)
      where T : Attribute
    {
      // Indexing the result throws IndexOutOfRangeException when no member has that name;
      // otherwise the first attribute of type T, or null, is returned.
      var memInfo = enumType.GetMember(enumString);

      var attributes = memInfo[0].GetCustomAttributes(typeof(T), false);

      return attributes.Length > 0 ? (T)attributes[0] : null;
    }

    /// <summary>
    /// True only when both arrays have the same length and every byte is equal; two empty arrays
    /// match.
    /// </summary>
    private static bool PatternMatch(byte[] src, byte[] pattern)
    {
      if (src.Length != pattern.Length)
      {
        return false;
      }

      for (var i = 0; i <= src.Length - 1; i++)
      {
        if (src[i] != pattern[i])
        {
          return false;
        }
      }

      return true;
    }

    /// <summary>
    /// Searches from start to the end of the stream.
    /// </summary>
    private static long BinarySearch(BinaryReader reader, byte[] pattern, long start)
    {
      return BinarySearch(reader, pattern, start, reader.BaseStream.Length);
    }

    /// <summary>
    /// Scans backwards from the current position and returns the offset of the first byte of the
    /// nearest match ending before it, leaving the stream there; e.g. four 0xFF at 96 to 99,
    /// starting from 110, returns 96. Reaching offset 0 returns −1, and the byte at 0 is never
    /// compared.
    /// </summary>
    public static long SearchPatternBackwards(BinaryReader binaryReader, byte[] pattern)
    {
      var patternIndex = pattern.Length - 1;

      while (true)
      {
        binaryReader.BaseStream.Seek(-1, SeekOrigin.Current);

        if (binaryReader.BaseStream.Position == 0)
        {
          return -1;
        }

        if (binaryReader.ReadByte() != pattern[patternIndex])
        {
          binaryReader.BaseStream.Seek(-1, SeekOrigin.Current);
        }
        else
        {
          //match one char of pattern with one char of text
          if (pattern.Length == 1)
          {
            // finish search - we found the pattern...
            return binaryReader.BaseStream.Position;
          }

          bool match = true;
          for (int indexPattern = pattern.Length - 2; indexPattern >= 0; indexPattern--)
          {
            // Stepping back two undoes the previous ReadByte and moves to the byte before it.
            binaryReader.BaseStream.Seek(-2, SeekOrigin.Current); // one added as we already read one byte...
            if (binaryReader.ReadByte() != pattern[indexPattern])
            {
              binaryReader.BaseStream.Seek(-1, SeekOrigin.Current);
              match = false;
              break;
            }
          }

          if (match)
          {
            // finish search - we found the pattern...
            break;
          }
        }
      }

      // we're at the difference
      // or in the middle of the pattern
      // go back 1
      binaryReader.BaseStream.Seek(-1, SeekOrigin.Current);
      return binaryReader.BaseStream.Position;
    }

    // Faster, more complicated approach to find strings:
    // Boyer Moore Search benefits: can skip forward through a large byte array quickly.
    private static long BinarySearch(BinaryReader reader, byte[] pattern, long start, long end)
    {
      if (reader == null)
      {
        throw new ArgumentNullException(nameof(reader));
      }

      if (pattern == null)
      {
        throw new ArgumentNullException(nameof(pattern));
      }

      var position = start;
      var searchEnd = end;

      var patternLength = pattern.Length;

      // Note that the length check compares against end, not against end − start.
      if (searchEnd == 0 || patternLength == 0 || patternLength > searchEnd)
      {
        return -1;
      }

      // The shift for a byte is its distance from its last occurrence before the final pattern
      // position to the pattern end; for "DataDisplay", 'a' shifts 1, 'D' 6, and 'y' or any absent
      // byte 11.
      var skipTable = new long[256];

      for (long index = 0; index <= 255; index++)
      {
        skipTable[index] = patternLength;
      }

      var lastIndex = patternLength - 1;

      for (long index = 0; index <= lastIndex - 1; index++)
      {
        skipTable[pattern[index]] = lastIndex - index;
      }

      // Each window is compared from its last byte backwards, one seek per byte; on a mismatch it
      // moves by the shift of the window's last byte.
      while (position <= searchEnd - patternLength)
      {
        var compareIndex = lastIndex;

        reader.BaseStream.Seek(position + compareIndex, SeekOrigin.Begin);

        while (reader.ReadByte() == pattern[compareIndex])
        {
          if (compareIndex == 0)
          {
            return position;
          }

          compareIndex--;
          reader.BaseStream.Seek(position + compareIndex, SeekOrigin.Begin);
        }

        reader.BaseStream.Seek(position + lastIndex, SeekOrigin.Begin);
        position += skipTable[reader.ReadByte()];
      }

      return -1;
    }

    /// <inheritdoc />
    public IDataFile ReadDataFile(List<LapDataFileInfo> lapDataFileInfos)
    {
      // This overload always throws.
      throw new NotSupportedException("Reading from lap data file infos is not supported.");
    }

    /// <inheritdoc />
    public eFileReaderMode GetFileReaderMode(int numberOfStreams)
    {
      // Always reports single-file mode, whatever the stream count.
      return eFileReaderMode.SingleFile;
    }
  }
}
