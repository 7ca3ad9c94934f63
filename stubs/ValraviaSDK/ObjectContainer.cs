// Stand-in for the Valravia X2 vendor SDK (ValraviaSDK.dll), which no package registry serves.
namespace ValraviaSDK.ValraviaSDKLibrary
{
    public class ObjectContainer<T>
    {
        public List<T> All { get; } = new List<T>();
    }
}
