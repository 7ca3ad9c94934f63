/*
 * Hosts a set of strategy planner scenarios as one tabbed worksheet, with each
 * StrategyPlannerControl kept both in _raceScenarios and in its own tab. Options built from the
 * shared StrategyToolsParameters are handed to every scenario. When those options raise
 * ParametersChanged, the race duration in hours is recomputed and pushed to each scenario.
 * Incoming UI update messages are forwarded to all scenarios, and driver option messages are also
 * stored so that a scenario added later receives the same history. Scenarios are saved to and
 * loaded from XML, and duplicating one makes an XML round trip through memory.
 */
using DevComponents.DotNetBar;
using BeldeVel.Core.NETStandard.Helpers;
using BeldeVel.Core.NETStandard.Logging;
using BeldeVel.ProjectFramework.Definitions;
using BeldeVel.StrategySimulation.Strategy;
using BrivoVik.Core.Definitions.UIUpdate.Implementations;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using BrivoVik.Desktop.Definitions.PlugInFramework;
using BrivoVik.Desktop.Definitions.Worksheet;
using BrivoVik.StrategySimulation.Parameters;
using BrivoVik.WinFormsControls.Workbook;
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using System.Xml;

namespace BrivoVik.StrategySimulation.Planner
{
    public partial class StrategyPlannerWorksheetControl : UserControl, IWorksheetControlInternal, IUIUpdateControl
    {
        protected static readonly ExtendedLogger _logger = NLog.LogManager.LogFactory.GetCurrentClassLogger<ExtendedLogger>();

        /// <summary>
        /// Saving writes scenarios in this list's order. Tabs can be dragged into a different
        /// order, so the saved order follows creation and load, not what the user sees.
        /// </summary>
        private List<StrategyPlannerControl> _raceScenarios = new();

        /// <summary>
        /// Empty by default, so the one-argument constructor offers only ribbonBar1.
        /// </summary>
        private DevComponents.DotNetBar.RibbonBar[] _extraRibbonBars = new DevComponents.DotNetBar.RibbonBar[0];

        /// <summary>
        /// Race length in hours, handed to every new scenario. It falls back to 6 when no "ALL" car
        /// parameters exist.
        /// </summary>
        private double _raceduration = 6;

        /// <summary>
        /// Scenarios read these options, while the editor form works on _strategyParameters
        /// directly.
        /// </summary>
        private IStrategyPlannerOptions _params;

        private StrategyToolsParameters _strategyParameters;

        #region IWorksheetControlInternal

        public event RequestCloseWorksheetEventHandler? RequestCloseWorksheet;

        public event WorksheetNameChangedEventHandler? WorksheetNameChanged;

        public string WorksheetName
        {
            get { return this.Name; }
            set
            {
                // Assigning the current name does nothing, so WorksheetNameChanged fires only on a
                // real change.
                if (this.Name == value)
                    return;

                this.Name = value;
                this.WorksheetNameChanged?.Invoke(this, value);
            }
        }

        public bool DuplicateAllowed
        {
            get { return true; }
        }

        public bool RenameAllowed
        {
            get { return true; }
        }

        public bool CanBeSavedInLayout
        {
            get { return true; }
        }

        public bool IsAddedToProject
        {
            get { return false; }
            // Reads always return false, whatever is assigned.
            set { /*Do Nothing*/}
        }

        public event AddNewWorksheetEventHandler AddNewWorksheet;

        #endregion IWorksheetControlInternal

        #region IUIUpdateControl

        // IUIUpdateControl Members:
        private List<IUIUpdateMessage> _messagesToBroadcast = new List<IUIUpdateMessage>();

        /// <summary>
        /// Created once per instance, so each worksheet has its own ID.
        /// </summary>
        private Guid _controlID = Guid.NewGuid();

        public Guid ControlID
        {
            get { return this._controlID; }
        }

        public Icon WorksheetIcon
        {
            get { return null; }
        }

        public Control WorksheetControl
        {
            get { return this; }
        }

        public bool RunsInUIThread
        {
            get { return true; }
        }

        public bool UseBulkInitialization
        {
            get { return true; }
        }

        public bool RequiresPaint
        {
            get { return false; }
        }

        public bool ReinitializationFlag { get; set; }

        #endregion IUIUpdateControl

        /// <summary>
        /// Order matters here. InitializeComponent must create tab_Scenarios before its close
        /// handler is attached. UpdateRaceDuration must run before any scenario is built, so that
        /// _raceduration already holds a value. The ParametersChanged subscription is removed again
        /// in CloseWorksheet and Dispose.
        /// </summary>
        public StrategyPlannerWorksheetControl(StrategyToolsParameters parameters)
        {
            this.InitializeComponent();
            _strategyParameters = parameters;
            _params = new StrategyPlannerOptions(parameters);
            _params.ParametersChanged += this._params_ParametersChanged;
            this.UpdateRaceDuration();
            this.tab_Scenarios.TabItemClose += this.Tab_Scenarios_TabItemClose;
            this.Name = "Strategy Planner";
            this.Dock = System.Windows.Forms.DockStyle.Fill;
        }

        private void _params_ParametersChanged(object? sender, EventArgs e)
        {
            // The duration is refreshed first, so every scenario receives the new value.
            this.UpdateRaceDuration();
            foreach (StrategyPlannerControl aControl in this._raceScenarios)
            {
                aControl.UpdateSessionLength(_raceduration);
            }
        }

        /// <summary>
        /// The chained constructor performs the full setup first and only then swaps in the extra
        /// ribbon bars.
        /// </summary>
        public StrategyPlannerWorksheetControl(StrategyToolsParameters parameters, DevComponents.DotNetBar.RibbonBar[] extraRibbonBars) : this(parameters)
        {
            _extraRibbonBars = extraRibbonBars;
        }

        private void Tab_Scenarios_TabItemClose(object sender, DevComponents.DotNetBar.TabStripActionEventArgs e)
        {
            // Remove control from List
            TabItem aTab = e.Tab;
            // The scenario is removed from both the tab strip and the list, so it is no longer
            // saved or sent messages. The cast expects every attached control to be a
            // StrategyPlannerControl.
            if (aTab == null) return;
            tab_Scenarios.Tabs.Remove(aTab);
            _raceScenarios.Remove((StrategyPlannerControl)aTab.AttachedControl);
            tab_Scenarios.Refresh();
        }

        private void UpdateRaceDuration()
        {
            // Only the first car parameter set named "ALL" is used. Its RaceDuration is divided by
            // 3600; for example, 21600 gives 6.
            var param = _params.CarParameters.Where(x => x.Name == "ALL").FirstOrDefault();
            if (param != null)
                this._raceduration = param.RaceParameters.RaceDuration / 3600;
            else
                this._raceduration = 6;
        }

        #region Savable

        /// <summary>
        /// Writes one RaceScenarios element and lets the helper add a RaceScenario child for each
        /// entry in _raceScenarios.
        /// </summary>
        public void SaveToXML(XmlElement parentXMLElement)
        {
            // Custom Options
            XmlElement xmlListOfSessions = parentXMLElement.OwnerDocument.CreateElement("RaceScenarios");
            parentXMLElement.AppendChild(xmlListOfSessions);

            XMLHelperFunctions.SaveISaveableList(this._raceScenarios, xmlListOfSessions, "RaceScenario");
        }

        public void LoadFromXML(XmlElement item)
        {
            foreach (XmlNode aChildNode in item.ChildNodes)
            {
                if (aChildNode.Name == "RaceScenarios")
                {
                    // The factory gives each loaded scenario the current options and race duration
                    // before the helper fills it from XML.
                    XMLHelperFunctions.LoadISaveableList(this._raceScenarios, (XmlElement)aChildNode, "RaceScenario", () =>
                    {
                        return new StrategyPlannerControl(_params, _raceduration);
                    });
                }
            }

            // Add controls to the tabs
            this.tab_Scenarios.Tabs.Clear();
            foreach (StrategyPlannerControl raceControl in _raceScenarios)
            {
                this.AddControlToTab(raceControl);
            }
            tab_Scenarios.Refresh();
        }

        #endregion Savable

        #region Save For Clipboard only

        private void AddControlToTab(StrategyPlannerControl aControl)
        {
            TabItem item = new TabItem();
            item.AttachedControl = aControl;
            // The tab text is copied once here; the Rename menu item updates the tab and the
            // scenario together to keep them equal.
            item.Text = aControl.StrategyName;
            aControl.Dock = DockStyle.Fill;

            item.MouseDown += this.ScenarioTab_MouseDown;
            this.tab_Scenarios.Tabs.Add(item);
        }

        private void ScenarioTab_MouseDown(object sender, MouseEventArgs e)
        {
            // Only a right click opens the menu. A new menu is built on each click, and its Tag
            // carries the tab so the click handler can find the scenario.
            if (e.Button == MouseButtons.Right)
            {
                TabItem item = (TabItem)sender;
                ContextMenuStrip menu = new ContextMenuStrip() { Tag = item };
                menu.ItemClicked += ScenarioTab_ContextMenu_ItemClicked;
                menu.Items.Add("Rename");
                menu.Items.Add("Duplicate");
                menu.Show(item.Parent, e.Location);
            }
        }

        private void ScenarioTab_ContextMenu_ItemClicked(object? sender, ToolStripItemClickedEventArgs e)
        {
            ContextMenuStrip menuSender = (ContextMenuStrip)sender;
            TabItem item = (TabItem)menuSender.Tag;
            StrategyPlannerControl plannerControl = (StrategyPlannerControl)item.AttachedControl;
            switch (e.ClickedItem.Text)
            {
                case "Rename":
                    string newTabName = Microsoft.VisualBasic.Interaction.InputBox("Please enter a new name for the item", "BrivoVik", item.Text);
                    // InputBox returns an empty string on Cancel, so cancelling and entering
                    // nothing both keep the old name.
                    if (string.IsNullOrEmpty(newTabName))
                        break;
                    item.Text = newTabName;
                    plannerControl.StrategyName = newTabName;
                    break;

                case "Duplicate":
                    XmlWriterSettings settings = new XmlWriterSettings();
                    settings.Indent = true;
                    settings.CloseOutput = true; // MemoryStream will be closed after this operation
                    MemoryStream aMemStream = new MemoryStream();

                    XmlElement parElement;

                    using (XmlWriter writer = XmlWriter.Create(aMemStream, settings))
                    {
                        // The scenario is saved under a temporary StrategyToolsConfig root. That
                        // root is later looked up by the same name to feed the new control.
                        XmlDocument aDoc = new XmlDocument();
                        parElement = aDoc.CreateElement("StrategyToolsConfig");
                        plannerControl.SaveToXML(parElement);
                        aDoc.AppendChild(parElement);
                        aDoc.WriteTo(writer);
                        writer.Flush();

                        // The stream is rewound so Load reads the XML just written instead of
                        // starting at its end.
                        aMemStream.Position = 0;
                        XmlDocument xDoc = new XmlDocument();
                        xDoc.Load(aMemStream);
                        parElement = (XmlElement)xDoc.SelectSingleNode("StrategyToolsConfig");

                        // The copy is built with the current options and duration, then filled
                        // from the saved XML. It is added to both the list and the tabs, like a
                        // new scenario.
                        StrategyPlannerControl control = new StrategyPlannerControl(_params, _raceduration);
                        control.LoadFromXML(parElement);
                        control.StrategyName = plannerControl.StrategyName + " (Copy)";
                        _raceScenarios.Add(control);
                        AddControlToTab(control);
                        tab_Scenarios.Refresh();
                    }
                    break;

                default:
                    break;
            }
        }

        #endregion Save For Clipboard only
        #region IWorksheetControlInternal

        public DevComponents.DotNetBar.RibbonBar[] GetRibbonBar()
        {
            // The worksheet's own bar always comes first, followed by any extra bars in the order
            // they were given.
            List<DevComponents.DotNetBar.RibbonBar> barsReturn = new List<DevComponents.DotNetBar.RibbonBar>() { this.ribbonBar1 };
            barsReturn.AddRange(_extraRibbonBars);
            return barsReturn.ToArray();
        }

        /// <summary>
        /// Worksheet is closed
        /// </summary>
        /// <returns></returns>
        public bool CloseWorksheet()
        {
            // Stops listening for parameter changes and disposes each scenario still in the list.
            // It returns true, so closing is never refused.
            _params.ParametersChanged -= this._params_ParametersChanged;
            foreach (StrategyPlannerControl aControl in this._raceScenarios)
            {
                aControl.Dispose();
            }

            return true;
        }

        public HHRibbonBar[] GetRibbonBars()
        {
            // No bars of this type are offered; callers receive null.
            return null;
        }

        public IProjectObject GetWorksheetProjectControl()
        {
            return null;
        }

        #endregion IWorksheetControlInternal

        #region IUIUpdateControl

        /// <summary>
        /// Keeps every driver option message received, in arrival order, so btn_AddScenario_Click
        /// can replay them to a scenario created later.
        /// </summary>
        private List<DriverOptionsUIUpdateMessage> _lastDriversMessages = new List<DriverOptionsUIUpdateMessage>();

        // IUIUpdateControl Members:
        public void ReceiveUIUpdateMessage(IUIUpdateMessage anUpdateMessage)
        {
            // Every scenario sees each message before it is recorded. Scenarios that already exist
            // therefore get each message exactly once through this path.
            foreach (StrategyPlannerControl aControl in this._raceScenarios)
            {
                aControl.ReceiveUIUpdateMessage(anUpdateMessage);
            }
            switch (anUpdateMessage)
            {
                case DriverOptionsUIUpdateMessage aMessage:
                    _lastDriversMessages.Add(aMessage);
                    break;

                case BulkRefreshDataUIUpdateMessage aMessage:
                    // From a bulk message, only the DriverOptionsUIUpdateMessage entries are kept,
                    // in their original order.
                    _lastDriversMessages.AddRange(aMessage.ListOfUIUpdateMessages.Where(x => x is DriverOptionsUIUpdateMessage).Cast<DriverOptionsUIUpdateMessage>());
                    break;
            }
        }

        public List<IUIUpdateMessage> GetInitializationMessages(Guid aTargetControlID)
        {
            // Returns null for every target; this worksheet supplies no initial messages.
            return null;
        }

        public List<IUIUpdateMessage> BroadcastUIUpdateMessages()
        {
            // Returns the list itself. Nothing in this class adds to it, so it stays empty.
            return _messagesToBroadcast;
        }

        public void PaintControl(SessionStatusUIUpdateMessage aSessionUIUpdateMessage, bool aFlashFlag)
        {
        }

        public DatabaseRequest[] GetDatabaseRequests()
        {
            return null;
        }

        public List<BrivoVik.Core.Definitions.UIUpdate.Database.IUIDbMessage> GetDatabaseMessages()
        {
            return null;
        }

        #endregion IUIUpdateControl

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (components != null)
                {
                    components.Dispose();
                }
                if (_params != null)
                {
                    // Removes the same handler as CloseWorksheet, so disposing without closing
                    // does not leave this control subscribed.
                    _params.ParametersChanged -= this._params_ParametersChanged;
                }
            }
            base.Dispose(disposing);
        }

        #region Control Events

        private void btn_AddScenario_Click(object sender, EventArgs e)
        {
            StrategyPlannerControl aControl = new StrategyPlannerControl(_params, this._raceduration);
            // Names follow the count before adding; with two scenarios present, the new one
            // becomes "Strategy 3".
            aControl.StrategyName = "Strategy " + (_raceScenarios.Count() + 1);
            this._raceScenarios.Add(aControl);
            // The stored driver messages are replayed before the tab is shown, so the new scenario
            // starts with the same driver data as the others.
            foreach (var item in _lastDriversMessages)
            {
                aControl.ReceiveUIUpdateMessage(item);
            }

            AddControlToTab(aControl);
            tab_Scenarios.Refresh();
        }

        #endregion Control Events

        private void btn_OpenParameters_Click(object sender, EventArgs e)
        {
            // The editor works on the shared parameters in a modal dialog. The change event is
            // raised after it closes, whatever the dialog result.
            using (StrategyToolsParametersEditorForm editor = new StrategyToolsParametersEditorForm(_strategyParameters))
            {
                editor.ShowDialog();
                _strategyParameters.RaiseParametersChangedEvent();
            }
        }
    }
}
