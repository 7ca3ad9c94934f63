/*
 * Edits an existing .pds data file in place. The constructor opens the file once to read its
 * constant list, its header information and the reader properties that give the byte addresses of
 * header fields, then closes it. GenerateFile merges new constant values into that list and
 * rebuilds the whole file from a temporary copy. UpdateFileParameter either renames the file or
 * seeks to one fixed address and overwrites that field. Both methods use the header information
 * read in the constructor, and neither of them reads it again.
 */
using System.IO;
using System.Collections.Generic;
using System;
using System.Linq;
using System.Text;

namespace BeldeVel.DataFileAccess.Pi
{
    /// <summary>
    /// Holds one block of channel samples together with the start time and duration it covers.
    /// </summary>
    internal class ChannelDataCacheItem
    {
        private double _startTime;

        private double _duration;

        private IEnumerable<double?> _data;

        public double StartTime
        {
            get
            {
                return _startTime;
            }
            set
            {
                _startTime = value;
            }
        }

        public double Duration
        {
            get
            {
                return _duration;
            }
            set
            {
                _duration = value;
            }
        }

        public IEnumerable<double?> Data
        {
            get
            {
                return _data;
            }
            set
            {
                _data = value;
            }
        }

        public ChannelDataCacheItem(double starTime, double duration, IEnumerable<double?> data)
        {
            StartTime = starTime;
            Duration = duration;
            Data = data;
        }
    }
    public class HHPdsFileCreator
    {
        private string _fileName;

        private PiConstantsFileInformation _constantsFileInfomation;

        private List<PiConstantItem> _constants;

        private IPiReaderProperties _readerProperties;

        /// <summary>
        /// The using declaration closes the file when the constructor ends, so no handle is held
        /// between calls.
        /// </summary>
        public HHPdsFileCreator(string fileName)
        {
            _fileName = fileName;
            using BinaryReader binaryReader = new BinaryReader(new FileStream(_fileName, FileMode.Open));
            _constantsFileInfomation = binaryReader.GetConstansListFromStream();
            _constants = _constantsFileInfomation.Constants;
            _readerProperties = binaryReader.GetReaderProperties();
        }

        /// <summary>
        /// Values in dmConstants replace those of existing constants with the same name; names not
        /// yet present are appended, so the list only grows.
        /// </summary>
        public void GenerateFile(List<PiConstantItem> dmConstants, string shortComment, string longComment)
        {
            foreach (PiConstantItem dmConstant in dmConstants)
            {
                PiConstantItem piConstantItem = _constants.FirstOrDefault((PiConstantItem c) => c.Name == dmConstant.Name);
                if (piConstantItem == null)
                {
                    _constants.Add(new PiConstantItem(dmConstant.Name, dmConstant.Value, 0L, 0L));
                }
                else
                {
                    piConstantItem.Value = dmConstant.Value;
                }
            }
            // The original is moved aside to NAME_Copy.pds in the same folder, with a copy left
            // from an earlier run deleted first because File.Move fails on an existing target, and
            // the file is rebuilt at the original path while the copy is read.
            string directoryName = Path.GetDirectoryName(_fileName);
            string fileNameWithoutExtension = Path.GetFileNameWithoutExtension(_fileName);
            string copyPath = Path.Combine(directoryName, fileNameWithoutExtension + "_Copy.pds");
            if (File.Exists(copyPath))
            {
                File.Delete(copyPath);
            }
            File.Move(_fileName, copyPath);
            using (BinaryReader dataFileReader = new BinaryReader(new FileStream(copyPath, FileMode.Open)))
            {
                PiConstantsHelpers.ReconstructFile(_fileName, _constants, dataFileReader, _constantsFileInfomation, shortComment, longComment);
            }
            // Reached only after ReconstructFile has returned, so the copy is removed once the new
            // file has been written.
            File.Delete(copyPath);
        }

        /// <summary>
        /// value must match the field: a string for FileName, Track, Driver, Car and the three
        /// comments, an int for Session, Outing and FirstLap; any other type fails at the cast.
        /// </summary>
        public void UpdateFileParameter(ePiFileParameterUpdate update, object value)
        {
            if (update == ePiFileParameterUpdate.FileName)
            {
                // The new name is resolved against the current file's folder, and _fileName
                // follows the move so later calls open the renamed file; a name that gives the
                // current path does nothing.
                string newFilePath = Path.Combine(Path.GetDirectoryName(_fileName), (string)value);
                if (!(_fileName == newFilePath))
                {
                    File.Move(_fileName, newFilePath);
                    _fileName = newFilePath;
                }
            }
            else
            {
                // The writer owns this stream and closes it on disposal; each case seeks to an
                // absolute address before it writes, because the reader and the writer share one
                // stream position.
                FileStream stream = new FileStream(_fileName, FileMode.Open);

                using BinaryWriter binaryWriter = new BinaryWriter(stream);
                switch (update)
                {
                    case ePiFileParameterUpdate.Session:
                        binaryWriter.BaseStream.Seek((long)_readerProperties.ADDRESS_SESSION_NUMBER, SeekOrigin.Begin);
                        binaryWriter.Write((int)value);
                        break;
                    case ePiFileParameterUpdate.Outing:
                        binaryWriter.BaseStream.Seek((long)_readerProperties.ADDRESS_OUTING_NUMBER, SeekOrigin.Begin);
                        binaryWriter.Write((int)value);
                        break;
                    case ePiFileParameterUpdate.FirstLap:
                        {
                            // All lap numbers move by the same shift, taken from the first lap
                            // read in the constructor. Example: first 3, last 10, best 7 and a new
                            // first lap of 1 give a shift of 2, so last becomes 8 and best becomes
                            // 5.
                            int lapShift = _constantsFileInfomation.StartLapNumber - (int)value;
                            binaryWriter.BaseStream.Seek((long)_readerProperties.ADDRESS_FIRST_LAP, SeekOrigin.Begin);
                            binaryWriter.Write((int)value);
                            binaryWriter.BaseStream.Seek((long)_readerProperties.ADDRESS_LAST_LAP, SeekOrigin.Begin);
                            binaryWriter.Write(_constantsFileInfomation.EndLapNumber - lapShift);
                            binaryWriter.BaseStream.Seek((long)_readerProperties.ADDRESS_BEST_LAP, SeekOrigin.Begin);
                            binaryWriter.Write(_constantsFileInfomation.BestLapNumber - lapShift);
                            using BinaryReader binaryReader = new BinaryReader(stream, Encoding.UTF8, leaveOpen: true);
                            binaryReader.BaseStream.Seek((long)_readerProperties.ADDRESS_NUMBER_OF_LAP_MARKERS, SeekOrigin.Begin);
                            // The count and the table address are stored as adjacent 64-bit values
                            // and narrowed to 32 bits here.
                            uint lapMarkerCount = (uint)binaryReader.ReadUInt64();
                            uint lapMarkersAddress = (uint)binaryReader.ReadUInt64();
                            for (int i = 0; i < lapMarkerCount; i++)
                            {
                                // Marker i starts at the table address plus i times the marker
                                // length, and its lap-number field sits OFFSET_LAP_NUMBER bytes
                                // into it; it receives the new first lap plus i.
                                binaryWriter.BaseStream.Seek((long)lapMarkersAddress + (long)i * (long)_readerProperties.LENGTH_LAP_MARKER + (long)_readerProperties.OFFSET_LAP_NUMBER, SeekOrigin.Begin);
                                binaryWriter.Write(i + (int)value);
                            }
                            break;
                        }
                    case ePiFileParameterUpdate.Track:
                        {
                            binaryWriter.BaseStream.Seek((long)_readerProperties.ADDRESS_TRACK, SeekOrigin.Begin);
                            string trackName = (string)value;
                            // The length passed is the larger of the new name's length and the
                            // track-name length read from the file, so it never drops below the
                            // stored length.
                            PiConstantsHelpers.WriteString(binaryWriter, trackName, Math.Max(trackName.Length, _constantsFileInfomation.TrackNameLength));
                            break;
                        }
                    case ePiFileParameterUpdate.Driver:
                        {
                            binaryWriter.BaseStream.Seek((long)_readerProperties.ADDRESS_DRIVER, SeekOrigin.Begin);
                            string driverName = (string)value;
                            PiConstantsHelpers.WriteString(binaryWriter, driverName, Math.Max(driverName.Length, _constantsFileInfomation.DriverNameLength));
                            break;
                        }
                    case ePiFileParameterUpdate.Car:
                        {
                            binaryWriter.BaseStream.Seek((long)_readerProperties.ADDRESS_CAR, SeekOrigin.Begin);
                            string carName = (string)value;
                            PiConstantsHelpers.WriteString(binaryWriter, carName, Math.Max(carName.Length, _constantsFileInfomation.CarNameLength));
                            break;
                        }
                    case ePiFileParameterUpdate.DriverComment:
                        binaryWriter.BaseStream.Seek((long)_readerProperties.ADDRESS_DRIVER_COMMENT, SeekOrigin.Begin);
                        // Comment fields use a fixed length from the reader properties, not the
                        // length of the text.
                        PiConstantsHelpers.WriteString(binaryWriter, (string)value, _readerProperties.LENGTH_DRIVER_COMMENT);
                        break;
                    case ePiFileParameterUpdate.ShortComment:
                        binaryWriter.BaseStream.Seek((long)_readerProperties.ADDRESS_SHORT_COMMENT, SeekOrigin.Begin);
                        PiConstantsHelpers.WriteString(binaryWriter, (string)value, _readerProperties.LENGTH_SHORT_COMMENT);
                        break;
                    case ePiFileParameterUpdate.LongComment:
                        binaryWriter.BaseStream.Seek((long)_readerProperties.ADDRESS_LONG_COMMENT, SeekOrigin.Begin);
                        PiConstantsHelpers.WriteString(binaryWriter, (string)value, _readerProperties.LENGTH_LONG_COMMENT);
                        break;
                }
            }
        }
    }
}
