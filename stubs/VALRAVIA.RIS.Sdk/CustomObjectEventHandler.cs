// Stand-in for the VALRAVIA RIS server SDK (VALRAVIA.RIS.Sdk.dll), which no package registry serves.
namespace VALRAVIA.RIS.Sdk
{
    public delegate void CustomObjectEventHandler(string identifier, Type type, object customObject);
}
