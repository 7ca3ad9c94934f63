/*
 * Reads and rewrites the constants section of a .pi data file, together with the header fields
 * that point around it. GetConstansListFromStream picks a layout through
 * PiFileHelpers.GetReaderProperties, reads the header addresses and walks the 40-byte constant
 * records backward to build a PiConstantsFileInformation. ReconstructFile needs that object, plus
 * the same reader still open on the source, to copy the file into a new one with a rewritten names
 * block, new records and patched header addresses. UpdateFile instead overwrites values in place
 * at the record addresses captured while reading. GetPropertiesFromFile reads the descriptive
 * header fields into a PiFileProperties.
 */
using BeldeVel.DataFileAccess.Core.Interfaces;
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;

namespace BeldeVel.DataFileAccess.Pi
{
    /// <summary>
    /// Every method seeks to an absolute offset before each read or write, so the stream position
    /// left by one call does not affect the next.
    /// </summary>
    internal static class PiConstantsHelpers
    {
        /// <summary>
        /// Each header value is read by seeking to an offset from the layout that
        /// GetReaderProperties chose, then reading a fixed-size integer; because every read seeks
        /// first, the order of reads does not matter. Convert.ToInt32 throws OverflowException if
        /// the stored count is above int.MaxValue.
        /// </summary>
        public static PiConstantsFileInformation GetConstansListFromStream(this BinaryReader binaryReader)
        {
            IPiReaderProperties properties = PiFileHelpers.GetReaderProperties(binaryReader);
	    binaryReader.BaseStream.Seek(properties.ADDRESS_NUMBER_OF_CONSTANTS, SeekOrigin.Begin);	//start address of the constant data blocks
            var numberOfConstants = Convert.ToInt32(binaryReader.ReadUInt32());

	    binaryReader.BaseStream.Seek(properties.ADDRESS_END_OF_CONSTANTS, SeekOrigin.Begin);	// end address of the constant data blocks 
            long constantNames_EndAddress = binaryReader.ReadInt64();

	    binaryReader.BaseStream.Seek(properties.ADDRESS_END_OF_VALUES, SeekOrigin.Begin);       // end address of the constant values
            long constantValues_EndAddress = binaryReader.ReadInt64();
            // Item1 of the result is the start of the first constant record and Item2 holds the
            // constants in file order; both feed the returned object.
            var constantNames = GetConstantItemInfos(binaryReader, constantValues_EndAddress, numberOfConstants);

	    binaryReader.BaseStream.Seek(properties.ADDRESS_TRACK, SeekOrigin.Begin);
            // Only the lengths of the track, driver and car strings are kept; ReadString consumes
            // each text up to its zero terminator.
            int trackNameLength = PiFileHelpers.ReadString(binaryReader).Length;

	    binaryReader.BaseStream.Seek(properties.ADDRESS_DRIVER, SeekOrigin.Begin);
            int driverNameLength = PiFileHelpers.ReadString(binaryReader).Length;

	    binaryReader.BaseStream.Seek(properties.ADDRESS_CAR, SeekOrigin.Begin);
            int carIdLength = PiFileHelpers.ReadString(binaryReader).Length;

	    binaryReader.BaseStream.Seek(properties.ADDRESS_CHANNEL_INFO_1, SeekOrigin.Begin);
            long infoStartAddress1 = binaryReader.ReadInt64();

	    binaryReader.BaseStream.Seek(properties.ADDRESS_CHANNEL_INFO_2, SeekOrigin.Begin);
            long infoStartAddress2 = binaryReader.ReadInt64();

	    binaryReader.BaseStream.Seek(properties.ADDRESS_LAP_MARKERS, SeekOrigin.Begin);
            long lapMarkerStartAddress = binaryReader.ReadInt64();

	    binaryReader.BaseStream.Seek(properties.ADDRESS_EVENT_PROPERTIES, SeekOrigin.Begin);
            long eventPropertiesStartAddress = binaryReader.ReadInt64();

	    binaryReader.BaseStream.Seek(properties.ADDRESS_EVENT_PROPERTIES_VALUES, SeekOrigin.Begin);
            long eventPropertieValuesStartAddress = binaryReader.ReadInt64();

	    binaryReader.BaseStream.Seek(properties.ADDRESS_START_OF_VALUES, SeekOrigin.Begin);
            long valuesStartAddressFromFileAddress = binaryReader.ReadInt64();

	    binaryReader.BaseStream.Seek(properties.ADDRESS_FIRST_LAP, SeekOrigin.Begin);
            int firstLapNumber = binaryReader.ReadInt32();

	    binaryReader.BaseStream.Seek(properties.ADDRESS_LAST_LAP, SeekOrigin.Begin);
            int lastLapNumber = binaryReader.ReadInt32();

	    binaryReader.BaseStream.Seek(properties.ADDRESS_BEST_LAP, SeekOrigin.Begin);
            int startOfDataAdder = binaryReader.ReadInt32();
            // The names region starts at the lowest name pointer among the records, or at the
            // names end address when there are no constants, so an empty list yields an empty
            // names region.
            long valuesStartAddressCalculated = PiConstantsHelpers.GetValuesStartAddressCalculated(constantNames.Item2, constantNames_EndAddress);

            binaryReader.BaseStream.Seek(properties.ADDRESS_UNKNOWN, SeekOrigin.Begin);
            // Four bytes are read here and widened to long.
            long unknown = binaryReader.ReadInt32();

	    // The argument order must match the PiConstantsFileInformation constructor; Item1 (first
	    // record start) and Item2 (the constants) come from the backward walk.
	    return new PiConstantsFileInformation(valuesStartAddressCalculated,
                constantNames_EndAddress,
                constantNames.Item1,
                constantValues_EndAddress,
                constantNames.Item2,
                infoStartAddress1,
                infoStartAddress2,
                lapMarkerStartAddress,
                eventPropertiesStartAddress,
                eventPropertieValuesStartAddress,
                valuesStartAddressFromFileAddress,
                startOfDataAdder,
                firstLapNumber,
                lastLapNumber,
                trackNameLength,
                driverNameLength,
                carIdLength,
                unknown
                );
        }

        /// <summary>
        /// Walks the constant records backward from the end of the values region. Each record is 40
        /// bytes, with the double value at offset 8 and the name pointer at offset 32, matching
        /// what ReconstructFile writes. Starting 32 bytes before the end lands on the last record's
        /// value; after the value is read the cursor moves 24 bytes forward to the pointer, then 64
        /// back, a net step of 40 to the previous record's value. Example: end 1000 with two
        /// constants reads values at 968 and 928 and returns 920.
        /// </summary>
        private static Tuple<long, List<PiConstantItem>> GetConstantItemInfos(BinaryReader reader,
            long constantValues_EndAddress,
            int numberOfConstants)
        {
            long currentBlockAddress = constantValues_EndAddress - 32;
            List<PiConstantItem> constants = new List<PiConstantItem>();
            for (int i = 0; i < numberOfConstants; i++)
            {
                reader.BaseStream.Seek(currentBlockAddress, SeekOrigin.Begin);
                double value = reader.ReadDouble();
                // The recorded address points at the double itself, which is where UpdateFile
                // later writes a new value.
                long addressOfValueBlockStart = currentBlockAddress;
                currentBlockAddress = reader.BaseStream.Position + 16;
                reader.BaseStream.Seek(currentBlockAddress, SeekOrigin.Begin);
                long nameAddress = reader.ReadInt64();
                reader.BaseStream.Seek(nameAddress, SeekOrigin.Begin);
                string constantName = PiFileHelpers.ReadString(reader);
                constants.Add(new PiConstantItem(constantName, value, addressOfValueBlockStart,
                     nameAddress));
                currentBlockAddress -= 64;
            }

            // Records were collected last to first, so reversing restores file order, the same
            // order ReconstructFile writes them in.
            constants.Reverse();
            // Adding 32 undoes the starting offset: after N steps the cursor sits at end − 32 −
            // 40N, so this returns end − 40N, the first record's start; with no constants it
            // returns the end address unchanged.
            return new Tuple<long, List<PiConstantItem>>(currentBlockAddress + 32, constants);
        }

        private static long GetValuesStartAddressCalculated(List<PiConstantItem> constants, long constantValues_EndAddress)
        {
            if (constants.Count == 0)
            {
                return constantValues_EndAddress;
            }

            // The lowest name address is where the names region starts (NamesStartAddress).
            return constants.Select(item => item.AddressOfName).Min();
        }


        /// <summary>
        /// Writes each character as a little-endian UTF-16 code unit, then one zero unit, so "Lap"
        /// takes 8 bytes. limitChars caps only the text, so at most limitChars + 1 units are
        /// written, and characters past the limit are dropped without error.
        /// </summary>
        public static void WriteString(BinaryWriter writer, string text, int limitChars = int.MaxValue)
        {
            var tmpCharArray = text.ToCharArray();
            int  numOfChars = Math.Min(limitChars, tmpCharArray.Length);

            //Construct the string out of null terminated chars
            for (int i = 0; i < numOfChars; i++)
            {
                writer.Write(Convert.ToUInt16(tmpCharArray[i]));
            }
            //write terminating char
            writer.Write(Convert.ToUInt16(false));//to clear the last two bytes!!
        }

        /// <summary>
        /// Overwrites each constant's 8-byte double at its recorded AddressOfValue in the existing
        /// file, leaving names, counts and file length unchanged; renamed, added or removed
        /// constants need ReconstructFile instead. A null or empty path returns without doing
        /// anything, and FileMode.Open throws if the file does not exist.
        /// </summary>
        public static void UpdateFile(string fileName, List<PiConstantItem> Constants)
        {
            if (string.IsNullOrEmpty(fileName)) return;
            DateTime start = DateTime.Now;
            using (BinaryWriter writer = new BinaryWriter(new FileStream(fileName, FileMode.Open)))
            {
                foreach (PiConstantItem constant in Constants)
                {

                    writer.BaseStream.Seek(constant.AddressOfValue, SeekOrigin.Begin);
                    writer.Write(constant.Value);
                }
            }
            double time = (DateTime.Now - start).TotalSeconds;
        }

        /// <summary>
        /// Builds a new file at fileName from the source bytes in reader: the prefix up to the
        /// names region, a fresh names block, the bytes between the old names end and the old
        /// values start, one 40-byte record per constant, then everything after the old values end.
        /// Header fields are then patched by seeking back into the output already written.
        /// FileMode.Create creates or truncates the target, and the order of the caller's list
        /// fixes both the name order and the record order.
        /// </summary>
        public static void ReconstructFile(string fileName, List<PiConstantItem> constants,
            BinaryReader reader,
            PiConstantsFileInformation fileInfo,
            string shortComment,
            string longComment
            )
        {
            FileStream fsFileStream = new FileStream(fileName, FileMode.Create);
            IPiReaderProperties properties = PiFileHelpers.GetReaderProperties(reader);

            int numberOfConstants = constants.Count();
            using (BinaryWriter writer = new BinaryWriter(fsFileStream))
            {
                //copy contends of the file till the first constant
                long lengthNamesBlock;
                // Bytes before the names region are copied unchanged, and they include every
                // header field that is patched later.
                PiFileHelpers.WriteBytesIntoFile(reader, writer, 0, fileInfo.NamesStartAddress);

                #region constantName part
                List<long> constantNamesAddressList = new List<long>();

                //write the constant names

                foreach (PiConstantItem item in constants)
                {
                    // Each name's absolute start in the new file is kept so the matching record
                    // can point at it.
                    constantNamesAddressList.Add(writer.BaseStream.Position);
                    WriteString(writer, item.Name);
                }
                // This is an absolute offset, the new end of the names block, not a length;
                // comparing it with the old NamesEndAddress gives the shift of everything after
                // it.
                lengthNamesBlock = writer.BaseStream.Position;

                //copy contends of the file till the first data block
                PiFileHelpers.WriteBytesIntoFile(reader, writer, fileInfo.NamesEndAddress,
                    fileInfo.ValuesStartAddress - fileInfo.NamesEndAddress);

                #endregion

                #region constant write

                // firstFormatSectorAddr starts at the current position, so it still marks the
                // region start when the list is empty.
                int writeCount = 0; long firstFormatSectorAddr = writer.BaseStream.Position;
                foreach (PiConstantItem constant in constants)
                {
                    // Record layout: Int64 index, double value, Int32 name length in characters,
                    // 12 skipped bytes, Int64 name address, 40 bytes in all, the layout
                    // GetConstantItemInfos reads back.
                    writer.Write((long)writeCount);
                    if (writeCount == 0)
                    {
                        // The index was just written, so subtracting its 8 bytes gives the first
                        // record's start.
                        firstFormatSectorAddr = writer.BaseStream.Position - 8;
                    }
                    writer.Write(constant.Value);
                    writer.Write(constant.Name.Length);
                    //skip pad bytes
                    writer.Seek(12, SeekOrigin.Current);
                    writer.Write(constantNamesAddressList[writeCount]);
                    writeCount++;
                }
                long dataBlockStart = writer.BaseStream.Position;
                // This is measured from the old ValuesStartAddress, so a names block 10 bytes
                // longer also adds 10 to this value.
                long valueBlockLength = dataBlockStart - fileInfo.ValuesStartAddress;

                //copy rest of the file
                PiFileHelpers.WriteBytesIntoFile(reader, writer, fileInfo.ValuesEndAddress, reader.BaseStream.Length -
                    fileInfo.ValuesEndAddress);

                #endregion

                #region record of required changes
                //numberOfConstants at file start
                writer.BaseStream.Seek(properties.ADDRESS_NUMBER_OF_CONSTANTS, SeekOrigin.Begin);
                // The count is written as a four-byte Int32 at both count locations.
                writer.Write(numberOfConstants);

                //write number of constants again
                writer.BaseStream.Seek(properties.ADDRESS_NUMBER_OF_CONSTANTS_2, SeekOrigin.Begin);
                writer.Write(numberOfConstants);
                // This is the shift of every section after the names block. Example: names ending
                // at 5200 instead of 5000 give +200, which is added to each later start address
                // below.
                long namesBlockLengthDifference = lengthNamesBlock - fileInfo.NamesEndAddress;
                long valueBlockLengthDifference = valueBlockLength - (
                     fileInfo.ValuesEndAddress - fileInfo.ValuesStartAddress);
                #endregion

                #region write comments
                // Comments are written in place over the copied header and capped by the layout's
                // length limits; a null or empty comment leaves the copied text as it was.
                if (!string.IsNullOrEmpty(shortComment))
                {
                    writer.BaseStream.Seek(properties.ADDRESS_SHORT_COMMENT, SeekOrigin.Begin);
                    WriteString(writer, shortComment, properties.LENGTH_SHORT_COMMENT);
                }
                if (!string.IsNullOrEmpty(longComment))
                {
                    writer.BaseStream.Seek(properties.ADDRESS_LONG_COMMENT, SeekOrigin.Begin);
                    WriteString(writer, longComment, properties.LENGTH_LONG_COMMENT);
                }
                #endregion

                #region write changed addresses
                // The address fields below are rewritten only when the names block changed size;
                // otherwise the values copied from the source are kept.
                if (namesBlockLengthDifference != 0)
                {
                    writer.BaseStream.Seek(properties.ADDRESS_CHANNEL_INFO_1, SeekOrigin.Begin);
                    writer.Write(fileInfo.ChannelInfo1Address + namesBlockLengthDifference);

                    writer.BaseStream.Seek(properties.ADDRESS_CHANNEL_INFO_2, SeekOrigin.Begin);
                    writer.Write(fileInfo.ChannelInfo2Address + namesBlockLengthDifference);

                    writer.BaseStream.Seek(properties.ADDRESS_LAP_MARKERS, SeekOrigin.Begin);
                    writer.Write(fileInfo.LapMarkersAddress + namesBlockLengthDifference);

                    //constantNames_EndAddress
                    writer.BaseStream.Seek(properties.ADDRESS_END_OF_CONSTANTS, SeekOrigin.Begin);
                    writer.Write(lengthNamesBlock);
                    writer.BaseStream.Seek(properties.ADDRESS_END_OF_CONSTANTS_2, SeekOrigin.Begin);
                    writer.Write(lengthNamesBlock);

                    //constantValues_EndAddress
                    writer.BaseStream.Seek(properties.ADDRESS_END_OF_VALUES, SeekOrigin.Begin);
                    // The new values end is the position right after the last written record.
                    writer.Write(dataBlockStart);

                    writer.BaseStream.Seek(properties.ADDRESS_EVENT_PROPERTIES, SeekOrigin.Begin);
                    writer.Write(fileInfo.AlarmsAddress + namesBlockLengthDifference);

                    writer.BaseStream.Seek(properties.ADDRESS_EVENT_PROPERTIES_VALUES, SeekOrigin.Begin); // event properties values start address
                    writer.Write(fileInfo.AlarmsValuesAddress + namesBlockLengthDifference);

                    writer.BaseStream.Seek(properties.ADDRESS_START_OF_VALUES, SeekOrigin.Begin);
                    writer.Write(fileInfo.ValuesStartAdressFromFile + namesBlockLengthDifference);

                    // The V10 layout stores the shifted values start again in its second slot,
                    // while the other layout stores the first record's start there.
                    if (properties is PiReaderV10Properties)
                    {
                        writer.BaseStream.Seek(properties.ADDRESS_START_OF_VALUES_2, SeekOrigin.Begin);
                        writer.Write(fileInfo.ValuesStartAdressFromFile + namesBlockLengthDifference);
                    }
                    else
                    {
                        writer.BaseStream.Seek(properties.ADDRESS_START_OF_VALUES_2, SeekOrigin.Begin);
                        writer.Write(firstFormatSectorAddr);
                    }
                    // Only a positive stored value is shifted, and it is shifted by the
                    // value-region difference rather than the names difference.
                    if (fileInfo.UnknownAddress > 0)
                    {
                        writer.BaseStream.Seek(properties.ADDRESS_UNKNOWN, SeekOrigin.Begin);
                        writer.Write(fileInfo.UnknownAddress + valueBlockLengthDifference);
                    }
                }
                #endregion
            }
        }


        /// <summary>
        /// Wraps the stream in a BinaryReader that is not disposed, so the stream stays open for
        /// the caller, then fills a new PiFileProperties.
        /// </summary>
        public static PiFileProperties GetPropertiesFromFile(Stream stream)
        {
            BinaryReader reader = new BinaryReader(stream);
            PiFileProperties properties = new PiFileProperties();
            return GetPropertiesFromFile(reader, properties);
        }

        /// <summary>
        /// Reads the descriptive header fields into the given object and returns that same
        /// instance, seeking to each layout offset before reading. Strings are zero-terminated
        /// UTF-16 read by ReadString. The channel-info and lap-marker addresses are read here as
        /// four-byte UInt32 values, whereas GetConstansListFromStream reads eight bytes at those
        /// offsets.
        /// </summary>
        public static PiFileProperties GetPropertiesFromFile(this BinaryReader binaryReader, PiFileProperties properties)
        {
            IPiReaderProperties readerProperties = PiFileHelpers.GetReaderProperties(binaryReader);

            //Venue name
            binaryReader.BaseStream.Seek(readerProperties.ADDRESS_TRACK, SeekOrigin.Begin);
            properties.VenueName = PiFileHelpers.ReadString(binaryReader);

            //driver name
            binaryReader.BaseStream.Seek(readerProperties.ADDRESS_DRIVER, SeekOrigin.Begin);
            properties.DriverName = PiFileHelpers.ReadString(binaryReader);

            //driver comment
            binaryReader.BaseStream.Seek(readerProperties.ADDRESS_DRIVER_COMMENT, SeekOrigin.Begin);
            properties.DriverComment = PiFileHelpers.ReadString(binaryReader);

            //short comments
            binaryReader.BaseStream.Seek(readerProperties.ADDRESS_SHORT_COMMENT, SeekOrigin.Begin);
            properties.ShortComment = PiFileHelpers.ReadString(binaryReader);

            //long comments
            binaryReader.BaseStream.Seek(readerProperties.ADDRESS_LONG_COMMENT, SeekOrigin.Begin);
            properties.LongComment = PiFileHelpers.ReadString(binaryReader);

            //the session number needs checking
            binaryReader.BaseStream.Seek(readerProperties.ADDRESS_SESSION_NUMBER, SeekOrigin.Begin);
            properties.SessionNumber = binaryReader.ReadInt32();

            binaryReader.BaseStream.Seek(readerProperties.ADDRESS_OUTING_NUMBER, SeekOrigin.Begin);
            properties.OutingNumber = binaryReader.ReadInt32();

            binaryReader.BaseStream.Seek(readerProperties.ADDRESS_OUTING_TIME, SeekOrigin.Begin);
            // The double is an OLE Automation date, counted in days with a fractional part;
            // FromOADate throws ArgumentException for values outside its range.
            properties.OutingTime = DateTime.FromOADate(binaryReader.ReadDouble());

            binaryReader.BaseStream.Seek(readerProperties.ADDRESS_CAR, SeekOrigin.Begin);
            properties.CarId = PiFileHelpers.ReadString(binaryReader);


            binaryReader.BaseStream.Seek(readerProperties.ADDRESS_NUMBER_OF_CHANNELS_1, SeekOrigin.Begin);
            properties.NumberOfChannels1 = binaryReader.ReadUInt32();


            binaryReader.BaseStream.Seek(readerProperties.ADDRESS_NUMBER_OF_CHANNELS_2, SeekOrigin.Begin);
            properties.NumberOfChannels2 = binaryReader.ReadUInt32();


            binaryReader.BaseStream.Seek(readerProperties.ADDRESS_NUMBER_OF_LAP_MARKERS, SeekOrigin.Begin);
            properties.NumberOfLapMarkers = binaryReader.ReadUInt32();


            binaryReader.BaseStream.Seek(readerProperties.ADDRESS_CHANNEL_INFO_1, SeekOrigin.Begin);
            properties.ChannelInfoStartAddress1 = binaryReader.ReadUInt32();


            binaryReader.BaseStream.Seek(readerProperties.ADDRESS_CHANNEL_INFO_2, SeekOrigin.Begin);
            properties.ChannelInfoStartAddress2 = binaryReader.ReadUInt32();

            binaryReader.BaseStream.Seek(readerProperties.ADDRESS_LAP_MARKERS, SeekOrigin.Begin);
            properties.LapMarkerStartAddress = binaryReader.ReadUInt32();


            binaryReader.BaseStream.Seek(readerProperties.ADDRESS_FIRST_LAP, SeekOrigin.Begin);
            properties.StartLapNumber = binaryReader.ReadInt32();


            binaryReader.BaseStream.Seek(readerProperties.ADDRESS_LAST_LAP, SeekOrigin.Begin);
            properties.LastLapNumber = binaryReader.ReadInt32();


            binaryReader.BaseStream.Seek(readerProperties.ADDRESS_BEST_LAP, SeekOrigin.Begin);
            properties.BestLapNumber = binaryReader.ReadInt32();


            binaryReader.BaseStream.Seek(readerProperties.ADDRESS_BEST_LAP_TIME, SeekOrigin.Begin);
            // The stored Int64 is divided by 10^7, so 905000000 gives 90.5.
            properties.BestLapTime = ((double)binaryReader.ReadInt64()) / 10000000d;


            return properties;
        }
    }
}
