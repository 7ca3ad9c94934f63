/*
 * Plain holders for constant entries and for a set of long positions, lap numbers and name
 * lengths. Each constructor copies its arguments into backing fields without any checks. Every
 * value of PiConstantItem and PiConstantsFileInformation stays settable afterwards, while
 * PiConstantProperties is fixed once built. PiConstantsFileInformation holds a list of
 * PiConstantItem objects next to its other fields. Nothing here reads a file or derives one value
 * from another.
 */
using System.Collections.Generic;

namespace BeldeVel.DataFileAccess.Pi;

/// <summary>
/// Mutable entry for one constant: the name, the value and both long positions can all be changed
/// after construction, so every holder of the same instance sees any such edit.
/// </summary>
public class PiConstantItem
{
   private string constname;
   private double constvalue;
   private long valueAddress;
   private long nameAddress;

   /// <summary>
   /// The arguments go through the public setters, so any logic later added to a setter also runs
   /// here; today each setter only stores the value.
   /// </summary>
   public PiConstantItem(string name, double value, long addressOfValue, long addressOfName)
   {
      Name = name;
      Value = value;
      AddressOfValue = addressOfValue;
      AddressOfName = addressOfName;
   }

   public string Name { get => constname; set => constname = value; }
   public double Value { get => constvalue; set => constvalue = value; }
   public long AddressOfValue { get => valueAddress; set => valueAddress = value; }
   public long AddressOfName { get => nameAddress; set => nameAddress = value; }
}

/// <summary>
/// Read-only counterpart exposing just a name and a value through IConstantProperties; unlike
/// PiConstantItem it keeps no positions and cannot change once built.
/// </summary>
internal class PiConstantProperties : BeldeVel.DataFileAccess.Core.Interfaces.IConstantProperties
{
   private readonly string constName;
   private readonly double constValue;

   public PiConstantProperties(string name, double value)
   {
      constName = name;
      constValue = value;
   }

   public string Name => constName;
   public double Value => constValue;
}

public class PiConstantsFileInformation
{
   private long unknownAddress;
   private long namesStartAddress;
   private long namesEndAddress;
   private long valuesStartAddress;
   private long valuesEndAddress;
   private List<PiConstantItem> constants;
   private long channelInfo1Address;
   private long channelInfo2Address;
   private long lapMarkersAddress;
   private long alarmsAddress;
   private long alarmsValuesAddress;
   private long valuesStartAdressFromFile;
   private int bestLapNumber;
   private int startLapNumber;
   private int endLapNumber;

   private int trackNameLength;
   private int driverNameLength;
   private int carNameLength;

   /// <summary>
   /// The eighteen arguments are positional, and many share the type long or int, so swapping two
   /// of them still compiles; callers must match this order exactly, including unknownAddress
   /// coming last even though its field is declared first.
   /// </summary>
   public PiConstantsFileInformation(long namesStartAddress, long namesEndAddress,
      long valuesStartAddress, long valuesEndAddress,
      List<PiConstantItem> constants,
      long channelInfo1Address,
      long channelInfo2Address,
      long lapMarkersAddress,
      long alarmsAddress,
      long alarmsValuesAddress,
      long valuesStartAdressFromFile,
      int bestLapNumber,
      int startLapNumber,
      int endLapNumber,
      int trackNameLength,
      int driverNameLength,
      int carNameLength,
      long unknownAddress)
   {
      NamesStartAddress = namesStartAddress;
      NamesEndAddress = namesEndAddress;
      ValuesStartAddress = valuesStartAddress;
      ValuesEndAddress = valuesEndAddress;
      // The caller's list instance is kept, not a copy, so later changes to that list show up
      // through Constants; a null list is stored as is.
      Constants = constants;
      ChannelInfo1Address = channelInfo1Address;
      ChannelInfo2Address = channelInfo2Address;
      LapMarkersAddress = lapMarkersAddress;
      AlarmsAddress = alarmsAddress;
      AlarmsValuesAddress = alarmsValuesAddress;
      ValuesStartAdressFromFile = valuesStartAdressFromFile;
      BestLapNumber = bestLapNumber;
      StartLapNumber = startLapNumber;
      EndLapNumber = endLapNumber;
      TrackNameLength = trackNameLength;
      DriverNameLength = driverNameLength;
      CarNameLength = carNameLength;
      UnknownAddress = unknownAddress;
   }

   public long UnknownAddress { get => unknownAddress; set => unknownAddress = value; }

   public long NamesStartAddress { get => namesStartAddress; set => namesStartAddress = value; }
   public long NamesEndAddress { get => namesEndAddress; set => namesEndAddress = value; }

   public long ValuesStartAddress { get => valuesStartAddress; set => valuesStartAddress = value; }
   public long ValuesEndAddress { get => valuesEndAddress; set => valuesEndAddress = value; }
   public List<PiConstantItem> Constants { get => constants; set => constants = value; }

   public long ChannelInfo1Address { get => channelInfo1Address; set => channelInfo1Address = value; }
   public long ChannelInfo2Address { get => channelInfo2Address; set => channelInfo2Address = value; }

   public long LapMarkersAddress { get => lapMarkersAddress; set => lapMarkersAddress = value; }
   public long AlarmsAddress { get => alarmsAddress; set => alarmsAddress = value; }
   public long AlarmsValuesAddress { get => alarmsValuesAddress; set => alarmsValuesAddress = value; }
   /// <summary>
   /// Stored separately from ValuesStartAddress; nothing here ties the two together or checks that
   /// they agree.
   /// </summary>
   public long ValuesStartAdressFromFile { get => valuesStartAdressFromFile; set => valuesStartAdressFromFile = value; }

   public int BestLapNumber { get => bestLapNumber; set => bestLapNumber = value; }
   public int StartLapNumber { get => startLapNumber; set => startLapNumber = value; }
   public int EndLapNumber { get => endLapNumber; set => endLapNumber = value; }

   /// <summary>
   /// Stored as given; nothing checks that these lengths are non-negative.
   /// </summary>
   public int TrackNameLength { get => trackNameLength; set => trackNameLength = value; }
   public int DriverNameLength { get => driverNameLength; set => driverNameLength = value; }
   public int CarNameLength { get => carNameLength; set => carNameLength = value; }
}
