/*
 * Options object a plugin exposes, with one call to save them.
 */
namespace BrivoVik.Desktop.Definitions.PlugInFramework
{
    public interface IOptionsObject
    {
        void SaveOptions();
    }
}
