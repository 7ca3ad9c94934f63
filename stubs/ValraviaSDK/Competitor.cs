// Stand-in for the Valravia X2 vendor SDK (ValraviaSDK.dll), which no package registry serves.
namespace ValraviaSDK.Objects
{
    public class Competitor
    {
        public string Number { get; set; }
        public string CompetitorClass { get; set; }
        public string LastName { get; set; }
        public uint MainTransponder { get; set; }
        public uint BackupTransponder { get; set; }
    }
}
