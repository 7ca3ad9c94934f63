// Stand-in for the licence library Desaware MachineLicense (Desaware.MachineLicense40.dll), which no package registry serves.
namespace Desaware.MachineLicense40
{
    public enum InstallErrorResults
    {
        Success,
        ProductNotInstalled,
        InvalidProductLicense,
        DemoExpired,
        WebServiceNotAvailable,
    }
}
