// Stand-in for the Valravia X2 vendor SDK (ValraviaSDK.dll), which no package registry serves.
namespace ValraviaSDK.Objects
{
    public class SystemSetup
    {
        public string Description { get; set; }
    }
}
