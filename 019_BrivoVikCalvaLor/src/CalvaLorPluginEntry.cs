/*
 * Registers the plugin with the host through IBrivoVikPlugin. The constructor builds one ribbon
 * tab whose Tools bar holds five buttons, then logs the loaded version. Each worksheet button
 * handler creates a new worksheet control and hands it to the host by raising AddNewWorksheet,
 * passing the sender along as the target workbook. The other buttons open the log or a settings
 * dialog. Most remaining interface members return null or a fixed value, or ignore assignments, so
 * the host gets no importers, parsers or managers from this class.
 */
using BeldeVel.ProjectFramework.Definitions;
using BrivoVik.DAL;
using BrivoVik.Desktop.Definitions;
using BrivoVik.Desktop.Definitions.PlugInFramework;
using BrivoVik.Desktop.Definitions.Worksheet;
using System.Windows.Forms;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using System.Reflection;

namespace BrivoVik.CalvaLor;

// Schede ribbon e pulsanti del plugin; i fogli di lavoro sono in files
// separati per chiarezza.
internal class CalvaLorPluginEntry : IBrivoVikPlugin
{
    /// <summary>
    /// Prefers the informational version attribute, which can carry text beyond four numbers. It
    /// then falls back to the four-part assembly version, and finally to "?" when neither exists,
    /// so the log line never shows an empty version.
    /// </summary>
    internal static string Version
        => typeof(CalvaLorPluginEntry).Assembly
               .GetCustomAttribute<AssemblyInformationalVersionAttribute>()?.InformationalVersion
           ?? typeof(CalvaLorPluginEntry).Assembly.GetName().Version?.ToString(4) ?? "?";

    /// <summary>
    /// Filled once by BuildRibbonTabs in the constructor; GetRibbonTabs hands out this same list
    /// instance.
    /// </summary>
    private List<HHRibbonTab> _ribbonTabs = new List<HHRibbonTab>();
    /// <summary>
    /// Fixed identifier returned by PluginID; it is parsed on each construction but has the same
    /// value in every run.
    /// </summary>
    private Guid _pluginId = Guid.Parse("{C3B54BC1-DA75-46F5-9E6C-BE488801D46D}");

    public CalvaLorPluginEntry()
    {
        // Tabs are built here, before the host can call GetRibbonTabs, which returns the list as
        // it stands.
        BuildRibbonTabs();

        PluginLog.Append("CalvaLor v" + Version + " caricato.");
    }

    public Func<IBrivoVikContext> BrivoVikContextFactory { set { } }

    public string Name
    {
        get { return "CalvaLor"; }
    }

    public Func<string, IProjectObject> OpenProjectObject { set { } }

    public IOptionsObject Options
    {
        get { return null; }
    }

    public Guid PluginID
    {
        get { return _pluginId; }
    }

    public bool LoadSuccessful
    {
        get { return true; }
    }

    public event EventHandler<CreateNewProjectObjectEventArgs> AddNewProjectItem;
    public event EventHandler<NewWorksheetEventArgs> AddNewWorksheet;

    public List<IUIUpdateControl> GetAllBackgroundUIUpdateControls()
    {
        return null;
    }

    public List<Type> GetDataImporters()
    {
        return null;
    }

    public List<MessageParserDefinition> GetMessageParsers()
    {
        return null;
    }

    public IProjectObjectManager GetProjectObjectManager()
    {
        return null;
    }

    public List<HHRibbonTab> GetRibbonTabs()
    {
        return _ribbonTabs;
    }

    public IWorksheetControlManager GetWorksheetControlManager()
    {
        return null;
    }

    /// <summary>
    /// Called by the host on shutdown; it empties PluginDataStore through ClearAll.
    /// </summary>
    public void SoftwareClosing()
    {
        PluginDataStore.ClearAll();
    }

    public List<LapNumericTagItemDefinition> LapNumericTagsDefinitions
        => null;

    /// <summary>
    /// Creates one tab with one Tools bar. Buttons appear in the order they are added, and each
    /// icon is rendered by IconFactory at 48 pixels.
    /// </summary>
    private void BuildRibbonTabs()
    {
        var tab = new HHRibbonTab("CalvaLor");
        _ribbonTabs.Add(tab);

        var toolsBar = new HHRibbonBar("Tools");
        tab.Bars.Add(toolsBar);

        var dashboardButton = new HHRibbonButton("Dashboard", IconFactory.Dashboard(48), HandleAddDashboard);
        toolsBar.Buttons.Add(dashboardButton);

        var logButton = new HHRibbonButton("Log", IconFactory.Log(48), HandleShowLog);
        toolsBar.Buttons.Add(logButton);

        var carDashboardButton = new HHRibbonButton("Car Dashboard", IconFactory.CarDashboard(48), HandleAddCarDashboard);
        toolsBar.Buttons.Add(carDashboardButton);

        var samplesButton = new HHRibbonButton("Sessioni griiip", IconFactory.Samples(48), HandleAddGriiipSessions);
        toolsBar.Buttons.Add(samplesButton);

        var optionsButton = new HHRibbonButton("Impostazioni", IconFactory.Settings(48), HandleOpenSettings);
        toolsBar.Buttons.Add(optionsButton);
    }

    /// <summary>
    /// Settings are applied only when the dialog closes with OK and has a non-null Result;
    /// cancelling leaves the current settings as they are. The using declaration disposes the form
    /// after ShowDialog returns.
    /// </summary>
    private void HandleOpenSettings(object sender)
    {
        using var dialog = new PluginSettingsForm();
        if (dialog.ShowDialog() == DialogResult.OK && dialog.Result != null)
            PluginSettings.Apply(dialog.Result);
    }

    private void HandleAddCarDashboard(object sender)
    {
        var worksheet = new CarDashboardWorksheetControl();
        // The null-conditional invoke does nothing when the host has not subscribed, and the new
        // control then goes nowhere.
        AddNewWorksheet?.Invoke(this, new NewWorksheetEventArgs { NewWorksheet = worksheet, TargetWorkbook = sender });
    }

    private void HandleAddDashboard(object sender)
    {
        var worksheet = new ReportWorksheetControl();
        // Unlike the other worksheet handlers, this one also gives the control the sender as its
        // workbook reference before the event is raised.
        worksheet.SetWorkbookReference(sender);
        AddNewWorksheet?.Invoke(this, new NewWorksheetEventArgs { NewWorksheet = worksheet, TargetWorkbook = sender });
    }

    private void HandleAddGriiipSessions(object sender)
    {
        var worksheet = new GriiipSessionsWorksheetControl();
        AddNewWorksheet?.Invoke(this, new NewWorksheetEventArgs { NewWorksheet = worksheet, TargetWorkbook = sender });
    }

    private void HandleShowLog(object sender)
    {
        PluginLog.Show();
    }
}
