/*
 * Hosts the tow analysis worksheet. It holds one tow scoreboard control and one gaps control that
 * shares the scoreboard's appearance view model, shown as Scoreboard, Gaps and Graph tabs next to
 * a settings ribbon. Three ribbon text boxes are data-bound to the threshold and reference-car
 * properties of the scoreboard control. Incoming UI update messages go to both child controls,
 * while layout saving and loading go only through the scoreboard control. Worksheet name, filter
 * and JSON table requests are answered from this control's Name and from the scoreboard's grid and
 * filter.
 */
#region

using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Runtime.CompilerServices;
using System.Windows.Forms;
using System.Xml;
using DevComponents.DotNetBar;
using BeldeVel.ProjectFramework.Definitions;
using BrivoVik.Core;
using BrivoVik.Core.Definitions.UIUpdate.Database;
using BrivoVik.Core.Definitions.UIUpdate.Implementations;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using BrivoVik.Desktop.Definitions.PlugInFramework;
using BrivoVik.Desktop.Definitions.Worksheet;
using BrivoVik.WinFormsControls.Filtering;
using BrivoVik.WinFormsControls.Graphing;
using BrivoVik.WinFormsControls.Scoreboards;
using BrivoVik.WinFormsControls.Workbook;
using IWorksheetControl = BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl;

#endregion

namespace BrivoVik.WinFormsControls.TowAnalysis;

public class TowAnalysisScoreboardUserInterface : UserControl, IWorksheetControlInternal, IWorksheetControl,
    IUIUpdateControl, INotifyPropertyChanged, IConfigurableScoreboardAppearance, IFilterableControl,
    IReportJsonTableProvider
{
    private TowAnalysisScoreboardGapsControl myGapsControl;
    private TowAnalysisScoreboardControl myScoreboardControl;

    /// <summary>
    /// The order of steps matters. InitializeComponent runs first because it creates the text box
    /// items bound below. InitializeTabs runs last because it places the scoreboard grid, graph and
    /// gaps control, which must already exist. The background handler is called once directly with
    /// the saved default, so the graph theme is set before any change event arrives.
    /// </summary>
    public TowAnalysisScoreboardUserInterface()
    {
        InitializeComponent();
        Dock = DockStyle.Fill;
        Name = "Tow Analysis";

        myScoreboardControl = new TowAnalysisScoreboardControl();

        myScoreboardControl.ScoreboardAppearanceViewModel.ChangeBlackBackground +=
            ScoreboardAppearanceViewModel_ChangeBlackBackground;
        ScoreboardAppearanceViewModel_ChangeBlackBackground(Properties.Settings.Default
            .DefaultScoreboardBlackBackground);

        myGapsControl = new TowAnalysisScoreboardGapsControl(myScoreboardControl.ScoreboardAppearanceViewModel);

        // OnPropertyChanged mode pushes each edit of the text straight into the scoreboard
        // property instead of waiting for validation. Formatting is enabled so the text converts
        // to the property types.
        tb_TowGap.DataBindings.Add("Text", myScoreboardControl, "TowGapToCarInFrontThreshold", true,
            DataSourceUpdateMode.OnPropertyChanged);
        tb_MinSpeed.DataBindings.Add("Text", myScoreboardControl, "MinSpeedThreshold", true,
            DataSourceUpdateMode.OnPropertyChanged);
        tb_ReferenceCar.DataBindings.Add("Text", myScoreboardControl, "ReferenceCar", true,
            DataSourceUpdateMode.OnPropertyChanged);

        InitializeTabs();
    }

    public Guid ControlID { get; } = Guid.NewGuid();

    /// <summary>
    /// Switches the tow graph between the black and white themes and redraws it. It is called both
    /// from the appearance view model event and once during construction.
    /// </summary>
    private void ScoreboardAppearanceViewModel_ChangeBlackBackground(bool aBlackBackground)
    {
        myScoreboardControl.TowGraph.UpdateTheme(aBlackBackground ? eRennoFenTheme.Black : eRennoFenTheme.White);
        myScoreboardControl.TowGraph.RefreshChart();
    }

    private void InitializeTabs()
    {
        SuperTabControl tc1 = new SuperTabControl { Dock = DockStyle.Fill };
        SuperTabControlPanel tc1p1 = new SuperTabControlPanel { Dock = DockStyle.Fill };
        SuperTabControlPanel tc1p2 = new SuperTabControlPanel { Dock = DockStyle.Fill };
        SuperTabControlPanel tc1p3 = new SuperTabControlPanel { Dock = DockStyle.Fill };

        SuperTabItem tc1s1 = new SuperTabItem { GlobalItem = false, Text = "Scoreboard" };
        SuperTabItem tc1s2 = new SuperTabItem { GlobalItem = false, Text = "Graph" };
        SuperTabItem tc1s3 = new SuperTabItem { GlobalItem = false, Text = "Gaps" };

        tc1p1.TabItem = tc1s1;
        tc1p2.TabItem = tc1s2;
        tc1p3.TabItem = tc1s3;

        tc1s1.AttachedControl = tc1p1;
        tc1s2.AttachedControl = tc1p2;
        tc1s3.AttachedControl = tc1p3;

        tc1.Controls.Add(tc1p1);
        tc1.Controls.Add(tc1p3);
        tc1.Controls.Add(tc1p2);

        tc1p1.Controls.Add(myScoreboardControl.ScoreboardDGV);
        tc1p2.Controls.Add(myScoreboardControl.TowGraph);
        tc1p3.Controls.Add(myGapsControl);

        // Panels are added to the tab control in a different order from the tabs. The visible tab
        // order comes from this AddRange: Scoreboard, Gaps, Graph.
        tc1.Tabs.AddRange(new BaseItem[] { tc1s1, tc1s3, tc1s2 });

        tc1.TabStyle = eSuperTabStyle.Office2010Dock;
        tc1.SelectedTabFont = new Font("Microsoft Sans Serif", 8.25F, FontStyle.Bold);
        tc1.TabFont = new Font("Microsoft Sans Serif", 8.25F, FontStyle.Regular, GraphicsUnit.Point, (byte)0);
        tc1.BackColor = Color.White;

        Controls.Add(tc1);
    }

    #region IUIUpdateControl Members

    public bool RunsInUIThread => true;

    public bool UseBulkInitialization => true;

    public bool RequiresPaint => false;

    private bool reinitializationFlag;

    public bool ReinitializationFlag
    {
        get { return reinitializationFlag; }
        set
        {
            if (reinitializationFlag == value)
                return;

            reinitializationFlag = value;
            OnPropertyChanged();
        }
    }

    /// <summary>
    /// Broadcast, database and initialization requests all return null, so this control takes in
    /// updates but supplies none.
    /// </summary>
    public List<IUIUpdateMessage> BroadcastUIUpdateMessages() => null;

    public List<IUIDbMessage> GetDatabaseMessages() => null;

    public DatabaseRequest[] GetDatabaseRequests() => null;

    public List<IUIUpdateMessage> GetInitializationMessages(Guid aTargetControlID) => null;

    public void PaintControl(SessionStatusUIUpdateMessage aSessionUIUpdateMessage, bool aFlashFlag)
    {
    }

    /// <summary>
    /// Each message goes to the scoreboard control first and then to the gaps control, and each
    /// child decides what to do with it.
    /// </summary>
    public void ReceiveUIUpdateMessage(IUIUpdateMessage anUpdateMessage)
    {
        myScoreboardControl.ReceiveUIUpdateMessage(anUpdateMessage);
        myGapsControl.ReceiveUIUpdateMessage(anUpdateMessage);
    }

    #endregion

    #region IWorksheetControl Members

    public Icon WorksheetIcon => Properties.Resources.ScoreboardIcon;

    public bool CanBeSavedInLayout => true;

    /// <summary>
    /// Supplies three ribbons in this order: the scoreboard's legend ribbon, this control's
    /// settings ribbon with the threshold boxes and Export button, and the scoreboard's axis limits
    /// ribbon.
    /// </summary>
    public RibbonBar[] GetRibbonBar() =>
        [myScoreboardControl.LegendController.RibbonBar, RibbonBar1, myScoreboardControl.AxisLimitsController.RibbonBar];

    public IProjectObject GetWorksheetProjectControl() => null;

    /// <summary>
    /// The getter always reports false. Setting true therefore raises PropertyChanged without
    /// storing anything, and setting false does nothing.
    /// </summary>
    public bool IsAddedToProject
    {
        get { return false; }
        set
        {
            if (IsAddedToProject == value)
                return;

            OnPropertyChanged();
        }
    }

    /// <summary>
    /// Layout loading is handed wholly to the scoreboard control; the gaps control takes no part in
    /// it.
    /// </summary>
    public void LoadFromXML(XmlElement parentXMLElement)
    {
        myScoreboardControl.LoadFromXML(parentXMLElement);
    }

    public event RequestCloseWorksheetEventHandler RequestCloseWorksheet;
    public event WorksheetNameChangedEventHandler WorksheetNameChanged;
    public event AddNewWorksheetEventHandler AddNewWorksheet;

    public void SaveToXML(XmlElement parentXMLElement)
    {
        myScoreboardControl.SaveToXML(parentXMLElement);
    }

    /// <summary>
    /// Closes both child controls and always allows the close by returning true.
    /// </summary>
    public bool CloseWorksheet()
    {
        myScoreboardControl.CloseControl();
        myGapsControl.CloseControl();
        return true;
    }

    public HHRibbonBar[] GetRibbonBars() => null;

    public bool RenameAllowed => true;

    /// <summary>
    /// Backed by the control's Name, which IFilterableControl.Name also exposes.
    /// WorksheetNameChanged fires only when the value differs, but PropertyChanged is raised on
    /// every set.
    /// </summary>
    public string WorksheetName
    {
        get => Name;
        set
        {
            if (value != Name)
            {
                Name = value;
                WorksheetNameChanged?.Invoke(this, value);
            }

            OnPropertyChanged();
        }
    }

    public Control WorksheetControl => this;

    #endregion

    public event PropertyChangedEventHandler PropertyChanged;

    protected void OnPropertyChanged([CallerMemberName] string propertyName = null)
    {
        PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
    }

    public void RefreshFilter()
    {
        myScoreboardControl.UpdateFilter();
    }

    public FilterObject FilterObject => myScoreboardControl.FilterObject;
    public ScoreboardAppearanceViewModel ScoreboardAppearanceViewModel => myScoreboardControl.ScoreboardAppearanceViewModel;

    string IFilterableControl.Name
    {
        get => base.Name;
        set => base.Name = value;
    }

  /// <summary>
  /// Wraps the scoreboard grid's table, titled with this worksheet's name, in a one-element array.
  /// It returns null when the grid gives nothing.
  /// </summary>
  public JSONTableItem[] GetJSONTableItem()
  {
    var item = myScoreboardControl.ScoreboardDGV.GetJSONTableItem(Name, false);

    if (item == null)
      return null;

    return [item];
  }

  private void btn_ExportTowData_Click(object sender, EventArgs e)
    {
        myScoreboardControl.Export();
    }

    #region Designer

    private IContainer components;
    internal RibbonBar RibbonBar1;
    private ItemContainer itemContainer1;
    private ItemContainer itemContainer2;
    private ItemContainer itemContainer3;
    private ItemContainer itemContainer4;
    private LabelItem labelItem2;
    private TextBoxItem tb_TowGap;
    private LabelItem labelItem3;
    private TextBoxItem tb_MinSpeed;
    private LabelItem labelItem4;
    private TextBoxItem tb_ReferenceCar;
    private ButtonItem btn_ExportTowData;

    protected override void Dispose(bool disposing)
    {
        if (disposing && components != null)
        {
            components.Dispose();
        }

        base.Dispose(disposing);
    }

    /// <summary>
    /// Builds the settings ribbon. itemContainer1 stacks three rows vertically, each a 160-wide
    /// label and a text box for tow gap, minimum speed and reference car. The Export button
    /// follows, wired to its click handler.
    /// </summary>
    private void InitializeComponent()
    {
        this.RibbonBar1 = new DevComponents.DotNetBar.RibbonBar();
        this.itemContainer1 = new DevComponents.DotNetBar.ItemContainer();
        this.itemContainer2 = new DevComponents.DotNetBar.ItemContainer();
        this.itemContainer3 = new DevComponents.DotNetBar.ItemContainer();
        this.itemContainer4 = new DevComponents.DotNetBar.ItemContainer();
        this.labelItem2 = new DevComponents.DotNetBar.LabelItem();
        this.tb_TowGap = new DevComponents.DotNetBar.TextBoxItem();
        this.labelItem3 = new DevComponents.DotNetBar.LabelItem();
        this.tb_MinSpeed = new DevComponents.DotNetBar.TextBoxItem();
        this.labelItem4 = new DevComponents.DotNetBar.LabelItem();
        this.tb_ReferenceCar = new DevComponents.DotNetBar.TextBoxItem();
        this.btn_ExportTowData = new DevComponents.DotNetBar.ButtonItem();
        this.SuspendLayout();
        //
        // RibbonBar1
        //
        this.RibbonBar1.AutoOverflowEnabled = true;
        this.RibbonBar1.BackgroundMouseOverStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
        this.RibbonBar1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
        this.RibbonBar1.ContainerControlProcessDialogKey = true;
        this.RibbonBar1.DragDropSupport = true;
        this.RibbonBar1.Items.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.itemContainer1,
            this.btn_ExportTowData});
        this.RibbonBar1.LicenseKey = "YOUR-LICENSE-KEY";
        this.RibbonBar1.Location = new System.Drawing.Point(249, 166);
        this.RibbonBar1.Name = "RibbonBar1";
        this.RibbonBar1.Size = new System.Drawing.Size(335, 98);
        this.RibbonBar1.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
        this.RibbonBar1.TabIndex = 14;
        this.RibbonBar1.Text = "Settings";
        this.RibbonBar1.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
        this.RibbonBar1.TitleStyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square;
        //
        // itemContainer1
        //
        this.itemContainer1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
        this.itemContainer1.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical;
        this.itemContainer1.Name = "itemContainer1";
        this.itemContainer1.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.itemContainer2,
            this.itemContainer3,
            this.itemContainer4});
        this.itemContainer1.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
        //
        // itemContainer2
        //
        this.itemContainer2.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
        this.itemContainer2.Name = "itemContainer2";
        this.itemContainer2.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.labelItem2,
            this.tb_TowGap});
        this.itemContainer2.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
        //
        // itemContainer3
        //
        this.itemContainer3.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
        this.itemContainer3.Name = "itemContainer3";
        this.itemContainer3.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.labelItem3,
            this.tb_MinSpeed});
        this.itemContainer3.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
        //
        // itemContainer4
        //
        this.itemContainer4.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
        this.itemContainer4.Name = "itemContainer4";
        this.itemContainer4.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.labelItem4,
            this.tb_ReferenceCar});
        this.itemContainer4.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
        //
        // labelItem2
        //
        this.labelItem2.Name = "labelItem2";
        this.labelItem2.Text = "No Tow Gap [s]";
        this.labelItem2.Width = 160;
        //
        // tb_TowGap
        //
        this.tb_TowGap.GlobalItem = false;
        this.tb_TowGap.Name = "tb_TowGap";
        this.tb_TowGap.Text = "textBoxItem1";
        this.tb_TowGap.WatermarkColor = System.Drawing.SystemColors.GrayText;
        //
        // labelItem3
        //
        this.labelItem3.Name = "labelItem3";
        this.labelItem3.Text = "Min Speed [mph]";
        this.labelItem3.Width = 160;
        //
        // tb_MinSpeed
        //
        this.tb_MinSpeed.GlobalItem = false;
        this.tb_MinSpeed.Name = "tb_MinSpeed";
        this.tb_MinSpeed.Text = "150";
        this.tb_MinSpeed.WatermarkColor = System.Drawing.SystemColors.GrayText;
        //
        // labelItem4
        //
        this.labelItem4.Name = "labelItem4";
        this.labelItem4.Text = "Reference Car";
        this.labelItem4.Width = 160;
        //
        // tb_ReferenceCar
        //
        this.tb_ReferenceCar.GlobalItem = false;
        this.tb_ReferenceCar.Name = "tb_ReferenceCar";
        this.tb_ReferenceCar.Text = "";
        this.tb_ReferenceCar.WatermarkColor = System.Drawing.SystemColors.GrayText;
        //
        // btn_ExportTowData
        //
        this.btn_ExportTowData.GlobalItem = false;
        this.btn_ExportTowData.Name = "btn_ExportTowData";
        this.btn_ExportTowData.SubItemsExpandWidth = 14;
        this.btn_ExportTowData.Text = "Export";
        this.btn_ExportTowData.Click += new System.EventHandler(this.btn_ExportTowData_Click);
        //
        // TowAnalysisScoreboardUserInterface
        //
        this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
        this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
        this.Controls.Add(this.RibbonBar1);
        this.Name = "TowAnalysisScoreboardUserInterface";
        this.Size = new System.Drawing.Size(832, 430);
        this.ResumeLayout(false);
    }

    #endregion
}
