namespace BrivoVik.Desktop.Definitions.PlugInFramework
{
    /// <summary>
    /// Separate from IBrivoVikPlugin; it only exposes a licence identifier string.
    /// </summary>
    public interface ILicensedPlugin
    {
        string PluginLicenseId { get; }
    }
}
