namespace BeldeVel.DataFileAccess.Pi;

internal partial class PiChannelEnumerator
{
   /// <summary>
   /// The rest of DataPointLocation: its two positions, either null while unknown.
   /// </summary>
   private partial struct DataPointLocation
   {
      public int? GetSubInfoIndex() => subInfoIndex;

      public int? GetGlobalDataPointIndex() => globalDataPointIndex;
   }
}
