using System.IO;
using DevComponents.DotNetBar;
using Xunit;

namespace BrivoVik.CalvaLor.Tests;

public class DashboardRibbonTests
{
    [Fact]
    public void TheDashboardsBarHoldsTheExcelFileAndItsToggleWhichStartsTheExport()
    {
        // No local web service and no session API for the test.
        PluginSettings.Current.LocalServiceEnabled = false;
        PluginSettings.Current.TyreApiUrl = "";
        string path = Path.Combine(Path.GetTempPath(), "CalvaLor_" + Guid.NewGuid().ToString("N") + ".xlsx");
        var control = new ReportWorksheetControl();
        try
        {
            var items = control.GetRibbonBar()[0].Items.Cast<BaseItem>().ToList();
            Assert.Single(items.OfType<ButtonItem>(), b => b.Text == "...");
            // The path typed into the bar's first box, then the toggle clicked as the user does.
            items.OfType<TextBoxItem>().First().TextBox.Text = path;
            ButtonItem toggle = items.OfType<ButtonItem>().Single(b => b.Text == "Excel OFF");
            toggle.PerformClick();
            Assert.Equal("Excel ON", toggle.Text);
            Assert.True(File.Exists(path));
            toggle.PerformClick();
            Assert.Equal("Excel OFF", toggle.Text);
        }
        finally
        {
            control.CloseWorksheet();
            File.Delete(path);
        }
    }
}
