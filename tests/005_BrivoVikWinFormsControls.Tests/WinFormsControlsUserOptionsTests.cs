using System.Configuration;
using System.Drawing;
using Xunit;

namespace BrivoVik.WinFormsControls.Tests;

public class WinFormsControlsUserOptionsTests
{
    [Fact]
    public void SavedSettingsLoadAgainWithTheirValuesAndDefaults()
    {
        WinFormsControlsUserOptions.LoadSettings();
        WinFormsControlsUserOptions.SaveSettings();

        // The next start's settings (internal in the part), read from the saved file.
        var loaded = (ApplicationSettingsBase)Activator.CreateInstance(typeof(WinFormsControlsUserOptions).Assembly.GetType("BrivoVik.WinFormsControls.Properties.Settings"), true);
        Assert.Equal(Color.Purple, loaded["BestTimeOverallColour"]);
        // Settings that SaveSettings leaves alone keep their default values.
        Assert.Equal(Color.Green, loaded["NewTyreColour"]);
    }
}
