// Stand-in for PropertyChanged.DoNotNotifyAttribute of PropertyChanged.Fody. 002's CircularTrace.cs
// puts it on its module ([module: DoNotNotify]) to keep the weaver out of that assembly; the one
// version that NuGet serves (4.1.0) takes it on classes, properties and fields only. It is a marker
// and does nothing by itself.
namespace PropertyChanged
{
    [AttributeUsage(AttributeTargets.Module | AttributeTargets.Class | AttributeTargets.Property | AttributeTargets.Field, AllowMultiple = false, Inherited = false)]
    public sealed class DoNotNotifyAttribute : Attribute
    {
    }
}
