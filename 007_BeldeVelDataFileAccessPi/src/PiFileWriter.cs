/*
 * Writes an IDataFile into a binary file whose layout mixes fixed addresses with version-specific
 * addresses taken from the reader properties that PiFileHelpers picks. Header fields are filled by
 * seeking to absolute positions: metadata strings, session dates, session and outing numbers, lap
 * summary and counts. The body is then written in sequence: samples for each sub info, constant
 * names, one fixed-size record per channel, one record per sub info, lap markers, constant values
 * and a trailing copy of the first identifier. The position of each body section is read from the
 * stream as it is written and patched back into header pointer fields, so the sections depend on
 * this order. After the stream closes, the file can be read back with PiFileReader and returned in
 * the result.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using BeldeVel.DataFileAccess.Core.Interfaces;

namespace BeldeVel.DataFileAccess.Pi
{
    /// <summary>
    /// Keeps no per-file state in fields; everything WriteFile builds lives in its locals or on the
    /// data file's own objects.
    /// </summary>
    public class PiFileWriter : IFileWriter
    {
        /// <summary>
        /// Read only after the file has been closed, to decide whether WriteFile also returns a
        /// freshly read copy.
        /// </summary>
        PiFileWriterOptions options;

        /// <summary>
        /// Uses default options, under which the written file is read back.
        /// </summary>
        public PiFileWriter()
        {
            this.options = new PiFileWriterOptions();
        }

        public PiFileWriter(PiFileWriterOptions options)
        {
            this.options = options;
        }

        /// <summary>
        /// Creates or truncates filePath and returns success. No exception is caught here, so a
        /// failure propagates after the using blocks have closed the stream, leaving whatever bytes
        /// were already written.
        /// </summary>
        public FileWriterResult WriteFile(string filePath, IDataFile dataFile)
        {
            // FileMode.Create replaces any existing file, so nothing from an earlier file at this
            // path survives.
            using (FileStream f = new FileStream(filePath, FileMode.Create))
            using (BinaryWriter writer = new BinaryWriter(f))
            {
                // Get importantReaderProperties
                var readerProps = PiFileHelpers.GetReaderPropertiesForWriter(dataFile);

                // Sixteen bytes written at offset 4 and again as the very last bytes of the file.
                var UUID = new byte[] { 0x1A, 0x12, 0x40, 0xF7, 0xC7, 0xFB, 0xBF, 0x48, 0x9C, 0x7A, 0xE7, 0xE2, 0x5B, 0x22, 0x51, 0xD7};
                // Eight bytes placed at ADDRESS_DEFAULT_BYTES.
                var SECONDARY_UUID = new byte[] { 0x4f, 0xf6, 0xc5, 0x35, 0x67, 0xb6, 0xa9, 0xb1 };

                // Version number, always 1
                writer.Write(1);

                // Seek to UUID position, write UUID
                writer.BaseStream.Seek(4, SeekOrigin.Begin);
                // The 4-byte version int already left the stream at offset 4, so the UUID fills
                // bytes 4 to 19 and the next int lands at offset 20.
                writer.Write(UUID);


                // The int at offset 20 depends only on the properties type: 52 for V10 properties,
                // 53 for any other.
                if (readerProps is PiReaderV10Properties)
                {
                    writer.Write(52);
                }
                else
                {
                    writer.Write(53);
                }

                // These seem to indicate number of something in the header files
                var headerOneCountAddresses = new List<uint>()
                {
                    72u,
                    76u,
                    104u,
                    136u,
                    140u,
                    168u,
                    200u,
                    204u,
                    232u,
                    236u,
                    264u,
                    268u,
                    300u,
                    332u,
                    364u
                };

                var headerTwoCountAddresses = new List<uint>()
                {
                    108u,
                    172u
                };

                // Each of these 15 absolute addresses gets a 4-byte 1; unlike the fields below,
                // they are the same for every reader-property version.
                foreach(var add in headerOneCountAddresses)
                {
                    writer.BaseStream.Seek(add, SeekOrigin.Begin);
                    writer.Write((uint)1);
                }

                // Addresses 108 and 172 get a 4-byte 2.
                foreach(var add in headerTwoCountAddresses)
                {
                    writer.BaseStream.Seek(add, SeekOrigin.Begin);
                    writer.Write((uint)2);
                }

                // another secondary UUID
                writer.BaseStream.Seek(readerProps.ADDRESS_DEFAULT_BYTES, SeekOrigin.Begin);
                writer.Write(SECONDARY_UUID);

                writer.BaseStream.Seek(readerProps.ADDRESS_TRACK, SeekOrigin.Begin);
                // Every seek here is absolute, so each string write is independent of the others
                // and of the one before it.
                PiFileHelpers.WriteString(writer, dataFile.FileProperties.VenueName);

                writer.BaseStream.Seek(readerProps.ADDRESS_DRIVER, SeekOrigin.Begin);
                PiFileHelpers.WriteString(writer, dataFile.FileProperties.DriverName);

                writer.BaseStream.Seek(readerProps.ADDRESS_SHORT_COMMENT, SeekOrigin.Begin);
                PiFileHelpers.WriteString(writer, dataFile.FileProperties.ShortComment);

                writer.BaseStream.Seek(readerProps.ADDRESS_LONG_COMMENT, SeekOrigin.Begin);
                PiFileHelpers.WriteString(writer, dataFile.FileProperties.LongComment);

                // Only if FileProperties is PiFileProperties
                if(dataFile.FileProperties is PiFileProperties piFileProperties)
                {
                    // Property types other than PiFileProperties leave the driver-comment field
                    // unwritten.
                    writer.BaseStream.Seek(readerProps.ADDRESS_DRIVER_COMMENT, SeekOrigin.Begin);
                    PiFileHelpers.WriteString(writer, piFileProperties.DriverComment);
                }


                // The date fields come from OutingTime itself, while the time fields below come
                // from the shifted start and end values.
                var year = dataFile.FileProperties.OutingTime.Year;
                var month = dataFile.FileProperties.OutingTime.Month;
                var day = dataFile.FileProperties.OutingTime.Day;

                var sessionStart = dataFile.FileProperties.OutingTime;
                // The start is one hour before OutingTime and the end 5 s after that, so an
                // OutingTime of 14:30:00 stores 13:30:00 and 13:30:05.
                sessionStart = sessionStart.AddHours(-1);
                var sessionEnd = sessionStart.AddSeconds(5);

                // Each date block is seven 2-byte fields plus a 2-byte gap after the month, 16
                // bytes in all, so the day sits at byte 6 and the hour at byte 8.
                writer.BaseStream.Seek(readerProps.ADDRESS_OUTING_DATE, SeekOrigin.Begin);
                writer.Write(Convert.ToInt16(year)); // ROK
                writer.Write(Convert.ToInt16(month)); // MESIAC
                writer.BaseStream.Seek(2, SeekOrigin.Current);
                writer.Write(Convert.ToInt16(day)); // DEN V MESIACI
                writer.Write(Convert.ToInt16(sessionStart.Hour)); // Hodina - Start
                writer.Write(Convert.ToInt16(sessionStart.Minute)); // Minuta - Start
                writer.Write(Convert.ToInt16(sessionStart.Second)); // Sekunda - Start
                writer.Write(Convert.ToInt16(sessionStart.Millisecond)); // Milisekunda - Start


                // Same layout as the first block, filled with the end time instead of the start
                // time.
                writer.BaseStream.Seek(readerProps.ADDRESS_OUTING_DATE_2, SeekOrigin.Begin);
                writer.Write(Convert.ToInt16(year)); // ROK
                writer.Write(Convert.ToInt16(month)); // MESIAC
                writer.BaseStream.Seek(2, SeekOrigin.Current);
                writer.Write(Convert.ToInt16(day)); // DEN V MESIACI
                writer.Write(Convert.ToInt16(sessionEnd.Hour)); // Hodina - Koniec
                writer.Write(Convert.ToInt16(sessionEnd.Minute)); // Minuta - Koniec
                writer.Write(Convert.ToInt16(sessionEnd.Second)); // Sekunda - Koniec
                writer.Write(Convert.ToInt16(sessionEnd.Millisecond)); // Milisekunda - Koniec

                // Session and outing numbers
                writer.BaseStream.Seek(readerProps.ADDRESS_SESSION_NUMBER, SeekOrigin.Begin);
                // BinaryWriter picks the width of these two fields from the types of the
                // properties.
                writer.Write(dataFile.FileProperties.SessionNumber);

                writer.BaseStream.Seek(readerProps.ADDRESS_OUTING_NUMBER, SeekOrigin.Begin);
                writer.Write(dataFile.FileProperties.OutingNumber);

                // Added to each lap marker's zero-based index to form the marker id.
                var lapMarkerOffset = dataFile.FileProperties.LapsOffset;

                // Calculate first, last and best lap
                var laps = PiFileHelpers.GetListOfLapTimesFromFile(dataFile);

                // With no laps the header still gets first and last lap 1, best lap 0 and a best
                // time of 0.
                var firstLap = 1;
                var lastLap = 1;
                var fastestLap = 0d;
                var bestLap = 0;

                if (laps.Count > 0)
                {
                    firstLap = laps.Select(l => l.LapNumber).Min();
                    lastLap = laps.Select(l => l.LapNumber).Max();
                    // Lap times of zero or less are ignored when picking the fastest; bestLap is
                    // the first lap whose time equals it. For laps 1 to 3 timed 95.2, 0 and 92.5
                    // s, the fastest is 92.5 and bestLap is 3.
                    fastestLap = laps.Select(l => l.LapTime).Where(t => t > 0).Min();
                    bestLap = laps.Where(l => l.LapTime == fastestLap).First().LapNumber;
                }

                writer.BaseStream.Seek(readerProps.ADDRESS_NUMBER_OF_LAP_MARKERS, SeekOrigin.Begin);
                var numberOfLaps = laps.Count;
                // The lap count goes to two header addresses as a 4-byte unsigned int.
                writer.Write(Convert.ToUInt32(numberOfLaps));


                writer.BaseStream.Seek(readerProps.ADDRESS_NUMBER_OF_LAP_MARKERS_2, SeekOrigin.Begin);
                writer.Write(Convert.ToUInt32(numberOfLaps));


                writer.BaseStream.Seek(readerProps.ADDRESS_FIRST_LAP, SeekOrigin.Begin);
                // firstLap, lastLap and bestLap are ints, so each takes 4 bytes.
                writer.Write(firstLap);


                writer.BaseStream.Seek(readerProps.ADDRESS_LAST_LAP, SeekOrigin.Begin);
                writer.Write(lastLap);


                writer.BaseStream.Seek(readerProps.ADDRESS_BEST_LAP, SeekOrigin.Begin);
                writer.Write(bestLap);

                writer.BaseStream.Seek(readerProps.ADDRESS_BEST_LAP_TIME, SeekOrigin.Begin);
                // Converts seconds to 100 ns ticks, so 92.5 s becomes 925,000,000. The field is 8
                // bytes wide, as the other tick times of the file are.
                writer.Write(Convert.ToInt64(fastestLap * 10000000));


                writer.BaseStream.Seek(readerProps.ADDRESS_OUTING_TIME, SeekOrigin.Begin);
                writer.Write(dataFile.FileProperties.OutingTime.ToOADate()); // Adds an 8-byte double representing a date


                // Car info
                writer.BaseStream.Seek(readerProps.ADDRESS_CAR, SeekOrigin.Begin);
                PiFileHelpers.WriteString(writer, dataFile.FileProperties.CarId);

                // Channel number related stuff
                {
                    writer.BaseStream.Seek(readerProps.ADDRESS_NUMBER_OF_CHANNELS_1, SeekOrigin.Begin);
                    // The channel count is written twice, and so is the sub info count, which
                    // comes from the helper's list rather than from ChannelProperties.
                    writer.Write(Convert.ToUInt32(dataFile.ChannelProperties.Count()));

                    writer.BaseStream.Seek(readerProps.ADDRESS_NUMBER_OF_CHANNELS_1_2, SeekOrigin.Begin);
                    writer.Write(Convert.ToUInt32(dataFile.ChannelProperties.Count()));

                    // DataStartAddress and Index set on these objects are read back in the record
                    // loop below, so each enumeration of this list must yield the same instances.
                    var allSubInfos = PiFileHelpers.GetSubInfosFromDataFile(dataFile, readerProps);

                    writer.BaseStream.Seek(readerProps.ADDRESS_NUMBER_OF_CHANNELS_2, SeekOrigin.Begin);
                    writer.Write(Convert.ToUInt32(allSubInfos.Count()));

                    writer.BaseStream.Seek(readerProps.ADDRESS_NUMBER_OF_CHANNELS_2_2, SeekOrigin.Begin);
                    writer.Write(Convert.ToUInt32(allSubInfos.Count()));

                    // Sample data starts at this fixed address, and all later body sections follow
                    // it in sequence.
                    writer.BaseStream.Seek(readerProps.ADDRESS_DEFAULT_START_INFO_2, SeekOrigin.Begin);
                    foreach(var info in allSubInfos)
                    {
                        // Units without a mapping are written unscaled with gain 1 and offset 0; a
                        // mapped gain of 3.6 and offset 0 turn a sample of 10 into 36.
                        var unitMapping = UnitData.PiUnitData.FirstOrDefault(m => m.HHUnit == info.OwningChannel.Unit);
                        var unitGain = 1.0;
                        var unitOffset = 0.0;

                        if(unitMapping != null)
                        {
                            unitGain = unitMapping.Gain;
                            unitOffset = unitMapping.Offset;
                        }

                        // Captured before the samples so this sub info's record can point at its
                        // first double; Convert.ToUInt32 throws once the position passes
                        // uint.MaxValue.
                        info.DataStartAddress = Convert.ToUInt32(writer.BaseStream.Position);

                        foreach(var item in info.DataPoints)
                        {
                            // Null samples are written as NaN, so the stored doubles match the
                            // DataPoints count written as the data length.
                            if(item.HasValue)
                            {
                                // Each sample takes 8 bytes, so a sub info occupies eight times
                                // its sample count.
                                writer.Write(item.Value * unitGain + unitOffset);
                            }
                            else
                            {
                                writer.Write(double.NaN);
                            }
                        }
                    }

                    // Write constants
                    Dictionary<int, long> constantPositions = new();

                    // Names follow the sample data directly; each name's start is kept by index so
                    // the constant's value record at the end can point back to it.
                    for(int i = 0; i < dataFile.ConstantProperties.Count; i++)
                    {
                        constantPositions[i] = writer.BaseStream.Position;
                        PiFileHelpers.WriteString(writer, dataFile.ConstantProperties[i].Name);
                        // Every name is followed by a 2-byte gap.
                        writer.BaseStream.Seek(2, SeekOrigin.Current);
                    }

                    // Marks the end of the name list, stored as an 8-byte long in two header
                    // fields.
                    var lastConstantPosition = writer.BaseStream.Position;

                    writer.BaseStream.Seek(readerProps.ADDRESS_END_OF_CONSTANTS, SeekOrigin.Begin);
                    writer.Write(lastConstantPosition);


                    writer.BaseStream.Seek(readerProps.ADDRESS_END_OF_CONSTANTS_2, SeekOrigin.Begin);
                    writer.Write(lastConstantPosition);


                    writer.BaseStream.Seek(readerProps.ADDRESS_NUMBER_OF_CONSTANTS, SeekOrigin.Begin);
                    // The constant count is a 4-byte int, written to two fields.
                    writer.Write(dataFile.ConstantProperties.Count);


                    writer.BaseStream.Seek(readerProps.ADDRESS_NUMBER_OF_CONSTANTS_2, SeekOrigin.Begin);
                    writer.Write(dataFile.ConstantProperties.Count);

                    // 100 spots after the constant name
                    writer.BaseStream.Seek(lastConstantPosition + 100, SeekOrigin.Begin);

                    // This is where channel info starts
                    var channelInfoStartPosition = writer.BaseStream.Position;

                    // The start of channel info, the first address for channels
                    writer.BaseStream.Seek(readerProps.ADDRESS_CHANNEL_INFO_1, SeekOrigin.Begin);
                    // Stored as an 8-byte long.
                    writer.Write(channelInfoStartPosition);

                    // A channel's id is its zero-based position in ChannelProperties.
                    var index = 0;

                    foreach(var channel in dataFile.ChannelProperties)
                    {
                        // Set position to write channel id
                        writer.BaseStream.Seek(channelInfoStartPosition + readerProps.OFFSET_CHANNEL_ID_1,
                            SeekOrigin.Begin);
                        // Every field is sought relative to the record start, so fields can be
                        // written in any order and bytes left unwritten become gaps.
                        writer.Write(Convert.ToUInt32(index));

                        // Now skip past unknown 4 bytes
                        writer.BaseStream.Seek(channelInfoStartPosition + 8, SeekOrigin.Begin);

                        // Now write out channel name
                        PiFileHelpers.WriteString(writer, channel.Name);


                        // Now go to the channel name position
                        writer.BaseStream.Seek(channelInfoStartPosition + readerProps.OFFSET_CHANNEL_NAME,
                            SeekOrigin.Begin);
                        // The name is stored twice in each record, once at offset 8 and once at
                        // OFFSET_CHANNEL_NAME.
                        PiFileHelpers.WriteString(writer, channel.Name);

                        // Look for unit in list of known unit strings
                        if(channel.Dimension != BeldeVel.Core.Units.eDimension.eNumeric)
                        {
                            // Numeric channels and units without a mapping leave both unit fields
                            // unwritten.
                            var unitMapping = UnitData.PiUnitData.FirstOrDefault(m => m.HHUnit == channel.Unit);

                            if(unitMapping != null)
                            {
                                writer.BaseStream.Seek(channelInfoStartPosition + readerProps.OFFSET_CHANNEL_UNIT_TYPE,
                                    SeekOrigin.Begin);
                                writer.Write((ushort)unitMapping.UnitType);

                                writer.BaseStream.Seek(channelInfoStartPosition + readerProps.OFFSET_CHANNEL_UNIT,
                                    SeekOrigin.Begin);
                                writer.Write((ushort)unitMapping.UnitValue);
                            }
                        }

                        // Write data type
                        writer.BaseStream.Seek(channelInfoStartPosition + readerProps.OFFSET_DATA_TYPE, SeekOrigin.Begin);
                        // Every channel gets the same value 7, whatever its unit or dimension.
                        writer.Write(Convert.ToUInt16(7));

                        // Write data type again at offset 72
                        writer.BaseStream.Seek(channelInfoStartPosition + 72, SeekOrigin.Begin);
                        writer.Write(Convert.ToUInt16(7));

                        // Update channelInfoStartPosition so it is the next channel info start
                        channelInfoStartPosition += readerProps.LENGTH_CHANNEL_INFO_1;
                        // Records sit LENGTH_CHANNEL_INFO_1 bytes apart, so with a length of 200
                        // the third channel starts 400 bytes into the block.
                        index++;
                    }

                    // Store position
                    writer.BaseStream.Seek(channelInfoStartPosition, SeekOrigin.Begin);
                    // The second block begins at the end of the last channel slot, that is block
                    // start plus channel count times LENGTH_CHANNEL_INFO_1.
                    var channelInfoStartPosition2 = writer.BaseStream.Position;

                    // Now write start of the second channel info block
                    writer.BaseStream.Seek(readerProps.ADDRESS_CHANNEL_INFO_2, SeekOrigin.Begin);
                    writer.Write(channelInfoStartPosition2);

                    // Group by frequency
                    var freqGroups = allSubInfos.GroupBy(s => s.Frequency);
                    var headerLessIndex = 0;

                    foreach(var freqGroup in freqGroups)
                    {
                        foreach(var subInfo in freqGroup)
                        {
                            subInfo.Index = headerLessIndex;
                            headerLessIndex++;
                        }
                    }

                    foreach(var subInfo in allSubInfos)
                    {
                        writer.BaseStream.Seek(channelInfoStartPosition2, SeekOrigin.Begin);
                        // The index takes the first 4 bytes of each record.
                        writer.Write(Convert.ToUInt32(subInfo.Index));

                        writer.BaseStream.Seek(channelInfoStartPosition2 + readerProps.OFFSET_CHANNEL_ID_2, SeekOrigin.Begin);
                        writer.Write(Convert.ToUInt32(subInfo.ChannelId));

                        writer.BaseStream.Seek(channelInfoStartPosition2 + readerProps.OFFSET_CHANNEL_DATA_LENGTH, SeekOrigin.Begin);
                        // The data length is the full sample count, NaN samples included.
                        writer.Write(Convert.ToUInt32(subInfo.DataPoints.Count()));

                        // Write sample period
                        writer.BaseStream.Seek(channelInfoStartPosition2 + readerProps.OFFSET_CHANNEL_FREQUENCY, SeekOrigin.Begin);
                        // The period is in 100 ns ticks, so 50 Hz gives 200,000, which is 20 ms.
                        writer.Write(Convert.ToUInt32(10000000 / subInfo.Frequency));

                        // Start time
                        writer.BaseStream.Seek(channelInfoStartPosition2 + readerProps.OFFSET_CHANNEL_START_TIME,
                            SeekOrigin.Begin);
                        // The sub info's start offset plus the file's StartTime, in seconds,
                        // converted to ticks; 2 s gives 20,000,000.
                        writer.Write(Convert.ToUInt64((subInfo.DataStartTime + dataFile.StartTime) * 10000000));

                        // End time
                        writer.BaseStream.Seek(channelInfoStartPosition2 + readerProps.OFFSET_CHANNEL_END_TIME,
                            SeekOrigin.Begin);
                        // The end adds sample count divided by frequency: 500 samples at 50 Hz
                        // starting at 2 s end at 12 s, which is 120,000,000 ticks.
                        writer.Write(Convert.ToUInt64(((subInfo.DataStartTime + dataFile.StartTime) + 
                            (subInfo.DataPoints.Count() / (double)subInfo.Frequency)) * 10000000));

                        // Data location
                        writer.BaseStream.Seek(channelInfoStartPosition2 + readerProps.OFFSET_CHANNEL_DATA_LOCATION,
                            SeekOrigin.Begin);
                        // Points at the first double written for this sub info in the sample loop.
                        writer.Write(Convert.ToUInt64(subInfo.DataStartAddress));

                        // Move to the next entry of channel info 2
                        channelInfoStartPosition2 += readerProps.LENGTH_CHANNEL_INFO_2;
                    }


                    // Write down laps
                    if(laps.Count > 0)
                    {
                        // Start laps
                        var lapMarkersAddress = writer.BaseStream.Position;
                        // Markers start wherever the last write left the stream: just past the
                        // last record's data-location field, or just past the
                        // ADDRESS_CHANNEL_INFO_2 pointer when there are no sub infos. This pointer
                        // is a 4-byte uint, unlike the 8-byte pointers above.
                        writer.BaseStream.Seek(readerProps.ADDRESS_LAP_MARKERS, SeekOrigin.Begin);
                        writer.Write(Convert.ToUInt32(lapMarkersAddress));

                        UInt64 mask;
                        for(var i = 0; i < laps.Count; i++)
                        {
                            // Markers sit LENGTH_LAP_MARKER bytes apart, starting at index 0.
                            var currentBaseAddress = lapMarkersAddress + (readerProps.LENGTH_LAP_MARKER * i);

                            writer.BaseStream.Seek(currentBaseAddress, SeekOrigin.Begin);

                            // Lap marker id
                            writer.Write(lapMarkerOffset + Convert.ToUInt64(i));

                            // Lap number
                            writer.BaseStream.Seek(currentBaseAddress + readerProps.OFFSET_LAP_NUMBER, SeekOrigin.Begin);
                            // Lap numbers count up from firstLap rather than being copied from
                            // each lap, so laps numbered 3 and 5 are stored as 3 and 4.
                            writer.Write(Convert.ToUInt32(i + firstLap)); // Lap Start Number


                            // Outing number
                            writer.BaseStream.Seek(currentBaseAddress + readerProps.OFFSET_OUTING_NUMBER, SeekOrigin.Begin);
                            // Every marker gets outing number 1 here, independent of
                            // FileProperties.OutingNumber.
                            writer.Write(Convert.ToUInt32(1));


                            // Time of marker
                            writer.BaseStream.Seek(currentBaseAddress + readerProps.OFFSET_TIME_OF_MARKER, SeekOrigin.Begin);

                            // The marker time is the lap's end, ElapsedTime plus LapTime, in
                            // ticks; 10 s elapsed plus a 92.5 s lap gives 1,025,000,000.
                            mask = Convert.ToUInt64((laps[i].ElapsedTime + laps[i].LapTime) * 10000000);
                            var result = mask % 10;

                            // For some reason these values need a bit of "correction" to read in PitCommander
                            // Mask 1 => -1
                            // Mask 9 => +1
                            if(result == 1) mask -= 1;
                            else if(result == 9) mask += 1;

                            // A last digit of 1 or 9 is moved to the nearest multiple of 10, so
                            // 123,456,789 becomes 123,456,790; any other last digit is kept.
                            writer.Write(mask);
                        }
                    }


                    // Now write start of actual values
                    writer.Seek(0, SeekOrigin.End);
                    // The values section starts at the current end of the file, after any gaps
                    // left by the seeks above, and its address goes to both START_OF_VALUES fields
                    // as 8-byte longs.
                    var currentAddress = writer.BaseStream.Position;
                    writer.BaseStream.Seek(readerProps.ADDRESS_START_OF_VALUES, SeekOrigin.Begin);
                    writer.Write(currentAddress);


                    writer.BaseStream.Seek(readerProps.ADDRESS_START_OF_VALUES_2, SeekOrigin.Begin);
                    writer.Write(currentAddress);

                    var endOfData = currentAddress;
                    writer.BaseStream.Seek(endOfData, SeekOrigin.Begin);
                    for(var i = 0; i < dataFile.ConstantProperties.Count; i++)
                    {
                        // Each constant record is an 8-byte gap, the value, a 16-byte gap, then
                        // the 8-byte position of the constant's name recorded earlier.
                        writer.BaseStream.Seek(8, SeekOrigin.Current);
                        writer.Write(dataFile.ConstantProperties[i].Value);
                        writer.BaseStream.Seek(16, SeekOrigin.Current);
                        writer.Write(constantPositions[i]);
                    }


                    // The leading UUID is repeated as the trailer, and END_OF_VALUES points at it.
                    var finalAddress = writer.BaseStream.Position;
                    writer.Write(UUID);

                    writer.BaseStream.Seek(readerProps.ADDRESS_END_OF_VALUES, SeekOrigin.Begin);
                    writer.Write(finalAddress);


                    writer.BaseStream.Seek(readerProps.ADDRESS_START_OF_VALUES_2, SeekOrigin.Begin);
                    // START_OF_VALUES_2 is written again: V10 properties get the same values start
                    // as before, while other versions get the trailer address instead.
                    if(readerProps is PiReaderV10Properties)
                    {
                        writer.Write(endOfData);
                    }
                    else
                    {
                        writer.Write(finalAddress);
                    }
                }
            }

            // This runs after the using blocks have flushed and closed the file, so the reader
            // sees every byte.
            if(options.OpenWrittenFile)
            {
                var piReader = new PiFileReader();
                var newDataFile = piReader.ReadDataFile(new List<string> { filePath });
                return new FileWriterResult(true, newDataFile);
            }
            else
            {
                // Without read-back, the result carries only the success flag.
                return new FileWriterResult(true);
            }
        }
    }
}
