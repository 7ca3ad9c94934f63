// Stand-in for the Valravia X2 vendor SDK (ValraviaSDK.dll), which no package registry serves.
namespace ValraviaSDK.Objects
{
    public class Passing
    {
        public uint TransponderID { get; set; }
        public uint LoopID { get; set; }
        public DateTime TimeOfDayAsDateTime { get; set; }
    }
}
