/*
 * Deserialized contents of a plugin folder's PluginInfo.json.
 */
namespace BeldeVel.Core.NETCore.Helpers;

public class PluginInfoModel
{
    public string EntryDll { get; set; }
    public string TargetVersionNumber { get; set; }
}
