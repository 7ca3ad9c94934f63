// Stand-in for the licence library Desaware MachineLicense (Desaware.MachineLicense40.dll), which no package registry serves.
namespace Desaware.MachineLicense40
{
    public enum InstallationModes
    {
        DemoInstall = 0,
        KeyInstall = 1,
    }
}
