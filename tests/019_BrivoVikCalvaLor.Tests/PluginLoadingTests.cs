/*
 * Loads the real plugin folder through the plugin framework and checks that CalvaLor loads with
 * one ribbon tab whose bars hold five buttons, each with an image.
 */
using System.IO;
using System.Reflection;
using BeldeVel.Core.NETCore.Helpers;
using BrivoVik.Desktop.Definitions.PlugInFramework;
using Xunit;

namespace BrivoVik.CalvaLor.Tests;

public class PluginLoadingTests
{
    [Fact]
    public void CalvaLorLoadsFromThePluginFolderWithItsRibbonTabAndFiveButtons()
    {
        // The plugin folder comes from a PluginsFolder assembly metadata entry; Single fails the
        // test if that entry is missing or repeated.
        string pluginsFolder = typeof(PluginLoadingTests).Assembly.GetCustomAttributes<AssemblyMetadataAttribute>().Single(a => a.Key == "PluginsFolder").Value;
        Assert.True(File.Exists(Path.Combine(pluginsFolder, "CalvaLor", "PluginInfo.json")));

        var plugins = PluginFrameworkHelpers.LoadPluginsWithCheckForDuplicates<IBrivoVikPlugin>(new[] { pluginsFolder }, Path.GetTempPath(), p => p.PluginID.ToString(), PluginFrameworkHelpers.GetDefaultTargetVersionNumbers("1.0"), true);

        IBrivoVikPlugin plugin = Assert.Single(plugins, p => p.Name == "CalvaLor");
        Assert.True(plugin.LoadSuccessful);
        HHRibbonTab tab = Assert.Single(plugin.GetRibbonTabs());
        Assert.Equal("CalvaLor", tab.TabName);
        var buttons = tab.Bars.SelectMany(b => b.Buttons).ToList();
        // Assert.Equal on the two sequences compares them in order, so the button order across the
        // bars is checked too.
        Assert.Equal(new[] { "Dashboard", "Log", "Car Dashboard", "Sessioni griiip", "Impostazioni" }, buttons.Select(b => b.ButtonText));
        Assert.All(buttons, b => Assert.NotNull(b.ButtonImage));
    }
}
