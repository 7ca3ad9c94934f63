/*
 * Hosts two scoreboard grids, one for car championship points and one for manufacturers, and shows
 * one or the other according to the selected championship mode. The ribbon settings are data-bound
 * either to the car control or to this control's own properties, and those properties pass each
 * change on to the manufacturers control. Appearance events from the car control are copied onto
 * the manufacturers control so both grids look the same. Incoming UI update messages go to both
 * controls. Saving a layout writes the mode, category and excluded cars, plus one XML subtree per
 * child control, and CloseWorksheet detaches the relayed events before closing both children.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.DataAnnotations;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using System.Xml;
using DevComponents.DotNetBar;
using DevComponents.DotNetBar.SuperGrid;
using BeldeVel.Core.NETStandard.Extensions;
using BeldeVel.Core.NETStandard.Helpers;
using BeldeVel.ProjectFramework.Definitions;
using BrivoVik.Core.Definitions.Enums;
using BrivoVik.Core.Definitions.UIUpdate.Database;
using BrivoVik.Core.Definitions.UIUpdate.Implementations;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using BrivoVik.Desktop.Definitions.PlugInFramework;
using BrivoVik.Desktop.Definitions.Worksheet;
using BrivoVik.WinFormsControls.Filtering;
using BrivoVik.WinFormsControls.Properties;
using BrivoVik.WinFormsControls.Scoreboards.AdditionalForms;
using BrivoVik.WinFormsControls.Scoreboards.ScoreboardControls;
using BrivoVik.WinFormsControls.Scoreboards.ScoreboardDataContainers;
using BrivoVik.WinFormsControls.Workbook;

using ChampionshipScoreboard = BrivoVik.WinFormsControls.Scoreboards.ScoreboardDataContainers.ChampionshipScoreboard;

namespace BrivoVik.WinFormsControls.Scoreboards.UserInterfaces;

public partial class ChampionshipPointsScoreboardUserInterface : UserControl, IWorksheetControlInternal, IUIUpdateControl, INotifyPropertyChanged, IConfigurableScoreboardAppearance, IFilterableControl
{
    /// <summary>
    /// Drained by BroadcastUIUpdateMessages and GetDatabaseMessages, which hand back copies and
    /// then clear these lists.
    /// </summary>
    private List<IUIUpdateMessage> _uiMessagesForBroadcast = [];
    private List<IUIDbMessage> _dbMessagesBroadcast = [];
    private ChampionshipPointsScoreboardControl myScoreboardControl;
    /// <summary>
    /// Fixed for the lifetime of the instance; exposed as ControlID and used to tag this control's
    /// database request.
    /// </summary>
    private Guid myControlID = Guid.NewGuid();
    /// <summary>
    /// Starts at the enum's default value. Because the ScoreboardMode setter returns early when the
    /// value is unchanged, the constructor calls SetScoreboardsVisibility explicitly after
    /// assigning Cars.
    /// </summary>
    private ChampionshipScoreboard.eChampionshipScoreboardMode _scoreboardMode;
    private readonly ManufacturersChampionshipScoreboardControl _manufacturersScoreboardControl;
    private string _allowedCategory;
    private string _excludedCars;
    private bool _reinitializationFlag;
    
    #region IFilterableControl

    /// <summary>
    /// Explicit implementation that reads and writes Control.Name, the same value WorksheetName
    /// exposes.
    /// </summary>
    string IFilterableControl.Name
    {
        get => Name;
        set => Name = value;
    }

    #endregion
    
    public ChampionshipPointsScoreboardUserInterface()
    {
        InitializeComponent();
        Dock = DockStyle.Fill;
        Name = "Championship Points";
        // A virtual call made from the constructor, so an override runs before any derived
        // constructor body has executed.
        myScoreboardControl = GetChampionshipPointsScoreboardControl();
        _manufacturersScoreboardControl = new ManufacturersChampionshipScoreboardControl();

        // The checkbox's CheckedBindable value is written into the car control on every property
        // change, not on validation.
        cb_Points.DataBindings.Add("CheckedBindable", myScoreboardControl, "UseClassPositions", false, DataSourceUpdateMode.OnPropertyChanged);
        cb_PointsAsInteger.DataBindings.Add("CheckedBindable", myScoreboardControl, "PointsAsInteger", false, DataSourceUpdateMode.OnPropertyChanged);
        
        // The ribbon bar was added in InitializeComponent; both grids are always children, and
        // SetScoreboardsVisibility decides which of them are visible.
        Controls.Add(myScoreboardControl.ScoreboardDGV);
        Controls.Add(_manufacturersScoreboardControl.ScoreboardDGV);

        ScoreboardMode = ChampionshipScoreboard.eChampionshipScoreboardMode.Cars;
        SetScoreboardsVisibility();
        cmb_ChampionshipMode.ComboBoxEx!.DisplayMember = "Item1";
        cmb_ChampionshipMode.ComboBoxEx!.ValueMember = "Item2";
        // Builds one (display name, value) tuple per enum member, taking the name from its
        // DisplayAttribute; Item1 is shown in the list and Item2 is the selected value.
        cmb_ChampionshipMode.ComboBoxEx!.DataSource = Enum.GetValues(typeof(ChampionshipScoreboard.eChampionshipScoreboardMode)).Cast<Enum>().Select(value => new Tuple<string, Enum>(value.GetAttribute<DisplayAttribute>().Name, value)).ToList();
        // Binds the selected value to ScoreboardMode, so picking an entry runs that property's
        // setter and updates grid visibility.
        cmb_ChampionshipMode.ComboBoxEx!.DataBindings.Add("SelectedValue", this, "ScoreboardMode", false, DataSourceUpdateMode.OnPropertyChanged);

        // OnValidation commits the text only when the box validates, so filtering is not re-run on
        // each keystroke.
        tb_AllowedClass.DataBindings.Add(new Binding("Text", this, "AllowedCategory", true, DataSourceUpdateMode.OnValidation));
        tb_ExcludedCars.DataBindings.Add(new Binding("Text", this, "ExcludedCars", true, DataSourceUpdateMode.OnValidation));

        // These relays keep the manufacturers grid's background, font and columns in step with the
        // car grid; CloseWorksheet removes them.
        myScoreboardControl.ScoreboardAppearanceViewModel.ChangeBlackBackground += ScoreboardAppearanceViewModel_ChangeBlackBackground;
        myScoreboardControl.ScoreboardAppearanceViewModel.ChangeDGVFont += ScoreboardAppearanceViewModel_ChangeDGVFont;
        myScoreboardControl.ScoreboardAppearanceViewModel.UpdateScoreboardColumns += ScoreboardAppearanceViewModel_UpdateScoreboardColumns;
    }
    
    /// <summary>
    /// Passes the same column options straight to the manufacturers view model.
    /// </summary>
    private void ScoreboardAppearanceViewModel_UpdateScoreboardColumns(object sender, UpdateScoreboardColumnsEventArgs e)
    {
        _manufacturersScoreboardControl.ScoreboardAppearanceViewModel.ExecuteUpdateScoreboardColumns(e.ColumnOptionsFormParameters);
    }
    
    private void ScoreboardAppearanceViewModel_ChangeDGVFont(Font aFont)
    {
        _manufacturersScoreboardControl.ScoreboardAppearanceViewModel.Font = aFont;
    }

    private void ScoreboardAppearanceViewModel_ChangeBlackBackground(bool aBlackBackground)
    {
        _manufacturersScoreboardControl.ScoreboardAppearanceViewModel.BlackBackground = aBlackBackground;
    }
    
    public string AllowedCategory
    {
        get => _allowedCategory;
        set
        {
            // The equality guard stops a binding or XML load that writes identical text from
            // re-filtering the manufacturers control.
            if (_allowedCategory == value) return;
            _allowedCategory = value;
            _manufacturersScoreboardControl.ChangeAllowedCategory(_allowedCategory);
        }
    }

    public string ExcludedCars
    {
        get => _excludedCars;
        set
        {
            if (_excludedCars == value) return;
            _excludedCars = value;
            _manufacturersScoreboardControl.ChangeExcludedCars(_excludedCars);
        }
    }
        
    /// <summary>
    /// The manufacturers grid is visible for any non-default mode, the car grid only for Cars, and
    /// the excluded-cars row only for WECManufacturers. RecalcLayout lets the ribbon re-measure
    /// after that row appears or disappears.
    /// </summary>
    private void SetScoreboardsVisibility()
    {
        _manufacturersScoreboardControl.ScoreboardDGV.Visible = _scoreboardMode != default;
        myScoreboardControl.ScoreboardDGV.Visible = _scoreboardMode == ChampionshipScoreboard.eChampionshipScoreboardMode.Cars;
        itemContainer4.Visible = _scoreboardMode == ChampionshipScoreboard.eChampionshipScoreboardMode.WECManufacturers;
        RibbonBar1.RecalcLayout();
    }

    public ChampionshipScoreboard.eChampionshipScoreboardMode ScoreboardMode
    {
        get => _scoreboardMode;
        set
        {
            if (_scoreboardMode == value) return;
            _scoreboardMode = value;
            // Only non-default modes are passed on; the default mode leaves the manufacturers
            // control's own mode unchanged.
            if (_scoreboardMode != default)
                _manufacturersScoreboardControl.ChangeChampionshipMode(_scoreboardMode);
            SetScoreboardsVisibility();
        }
    }

    /// <summary>
    /// Override point that lets a subclass supply a derived car scoreboard control.
    /// </summary>
    protected virtual ChampionshipPointsScoreboardControl GetChampionshipPointsScoreboardControl()
    {
        return new ChampionshipPointsScoreboardControl();
    }

    #region IUIUpdateControl

    public Guid ControlID => myControlID;

    /// <summary>
    /// Requests session data with an empty argument list, tagged with this control's ID.
    /// </summary>
    public DatabaseRequest[] GetDatabaseRequests()
    {
        return [new DatabaseRequest(eDatabaseRequestType.Sessions, [], ControlID)];
    }

    /// <summary>
    /// Paint messages go only to the car control.
    /// </summary>
    public void PaintControl(SessionStatusUIUpdateMessage aSessionUIUpdateMessage, bool aFlashFlag)
    {
        myScoreboardControl.ReceiveUIUpdateMessage(aSessionUIUpdateMessage);
    }

    /// <summary>
    /// Every message goes to both controls, car control first, whichever grid is visible.
    /// </summary>
    public void ReceiveUIUpdateMessage(IUIUpdateMessage anUpdateMessage)
    {
        myScoreboardControl.ReceiveUIUpdateMessage(anUpdateMessage);
        _manufacturersScoreboardControl.ReceiveUIUpdateMessage(anUpdateMessage);
    }

    public bool RequiresPaint => false;
    public bool RunsInUIThread => true;
    /// <summary>
    /// Returning null supplies no initialization messages.
    /// </summary>
    public List<IUIUpdateMessage> GetInitializationMessages(Guid aTargetControlID) => null;
    public bool UseBulkInitialization => false;

    public bool ReinitializationFlag
    {
        get => _reinitializationFlag;
        set
        {
            if (_reinitializationFlag == value) return;
            _reinitializationFlag = value;
        }
    }

    #endregion IUIUpdateControl

    public Icon WorksheetIcon => Resources.ScoreboardIcon;

    public bool CanBeSavedInLayout => true;

    public RibbonBar[] GetRibbonBar() => new List<RibbonBar> { RibbonBar1 }.ToArray();

    public IProjectObject GetWorksheetProjectControl()
    {
        return null;
    }

    /// <summary>
    /// Always reports false and ignores writes.
    /// </summary>
    public bool IsAddedToProject
    {
        get => false;
        set { }
    }

    /// <summary>
    /// Children are handled in document order, and unknown element names are skipped. Each property
    /// assignment runs its setter, so loading a mode also updates visibility and the manufacturers
    /// control.
    /// </summary>
    public void LoadFromXML(XmlElement parentXMLElement)
    {
        foreach (XmlElement element in parentXMLElement.ChildNodes)
        {
            switch (element.Name)
            {
                case "ScoreboardMode":
                    try
                    {
                        // Enum.Parse expects the member name that SaveToXML writes with ToString;
                        // if parsing fails, the empty catch keeps the current mode.
                        ScoreboardMode = (ChampionshipScoreboard.eChampionshipScoreboardMode)Enum.Parse(typeof(ChampionshipScoreboard.eChampionshipScoreboardMode), element.InnerText);
                    }
                    catch
                    {
                        // ignored
                    }
                    break;
                case "AllowedCategory":
                    AllowedCategory = element.InnerText;
                    break;
                case "ExcludedCars":
                    ExcludedCars = element.InnerText;
                    break;
                case "CarScoreboard":
                    myScoreboardControl.LoadFromXML(element);
                    break;
                case "ManufacturerScoreboard":
                    _manufacturersScoreboardControl.LoadFromXML(element);
                    break;
            }
        }
    }

    public event RequestCloseWorksheetEventHandler RequestCloseWorksheet;
    public event WorksheetNameChangedEventHandler WorksheetNameChanged;
    public event AddNewWorksheetEventHandler AddNewWorksheet;
    public event PropertyChangedEventHandler PropertyChanged;

    /// <summary>
    /// Writes three plain values, then fills two child elements through their controls before
    /// appending them; LoadFromXML matches these same element names.
    /// </summary>
    public void SaveToXML(XmlElement parentXMLElement)
    {
        XMLHelperFunctions.WriteToXML("ScoreboardMode", ScoreboardMode.ToString(), parentXMLElement);
        XMLHelperFunctions.WriteToXML("AllowedCategory", AllowedCategory, parentXMLElement);
        XMLHelperFunctions.WriteToXML("ExcludedCars", ExcludedCars, parentXMLElement);
        XmlElement carScoreboardElement = parentXMLElement.OwnerDocument.CreateElement("CarScoreboard");
        XmlElement manufacturerScoreboardElement = parentXMLElement.OwnerDocument.CreateElement("ManufacturerScoreboard");
        myScoreboardControl.SaveToXML(carScoreboardElement);
        _manufacturersScoreboardControl.SaveToXML(manufacturerScoreboardElement);
        parentXMLElement.AppendChild(carScoreboardElement);
        parentXMLElement.AppendChild(manufacturerScoreboardElement);
    }

    /// <summary>
    /// Detaches the relays first so the car view model no longer references this control, then
    /// closes both children; it reports true every time.
    /// </summary>
    public bool CloseWorksheet()
    {
        myScoreboardControl.ScoreboardAppearanceViewModel.ChangeBlackBackground -= ScoreboardAppearanceViewModel_ChangeBlackBackground;
        myScoreboardControl.ScoreboardAppearanceViewModel.ChangeDGVFont -= ScoreboardAppearanceViewModel_ChangeDGVFont;
        myScoreboardControl.ScoreboardAppearanceViewModel.UpdateScoreboardColumns -= ScoreboardAppearanceViewModel_UpdateScoreboardColumns;
        myScoreboardControl.CloseControl();
        _manufacturersScoreboardControl.CloseControl();
        return true;
    }

    public HHRibbonBar[] GetRibbonBars()
    {
        return null;
    }

    public bool RenameAllowed => true;

    /// <summary>
    /// Raises WorksheetNameChanged only when the name actually changes.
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
        }
    }

    public Control WorksheetControl => this;
    public ScoreboardAppearanceViewModel ScoreboardAppearanceViewModel => myScoreboardControl.ScoreboardAppearanceViewModel;
    public FilterObject FilterObject => myScoreboardControl.FilterObject;

    /// <summary>
    /// Returns null instead of an empty list when nothing is queued; otherwise returns a copy and
    /// empties the queue, so each message is handed out once.
    /// </summary>
    public List<IUIUpdateMessage> BroadcastUIUpdateMessages()
    {
        if (_uiMessagesForBroadcast.Count == 0) return null;
        List<IUIUpdateMessage> tempBroadcastList = [];
        tempBroadcastList.AddRange(_uiMessagesForBroadcast);
        _uiMessagesForBroadcast.Clear();
        return tempBroadcastList;
    }

    public List<IUIDbMessage> GetDatabaseMessages()
    {
        if (_dbMessagesBroadcast.Count == 0) return null;
        List<IUIDbMessage> tempList = [];
        tempList.AddRange(_dbMessagesBroadcast);
        _dbMessagesBroadcast.Clear();
        return tempList;
    }

    /// <summary>
    /// The dialog edits clones, so cancelling leaves the car control's list untouched. On OK the
    /// list is replaced with fresh clones of the edited entries, then every car's initial points
    /// are reset before all points are recalculated.
    /// </summary>
    private void btn_StartingPoints_Click(object sender, EventArgs e)
    {
        BindingListWithRemove<KeyValuePair<double>> tempPointsInitial = [];
        foreach (KeyValuePair<double> keyValuePair in myScoreboardControl.PointsBeforeThisRace)
            tempPointsInitial.Add(keyValuePair.Clone());
        ChampionshipPointsStartingPoints tempForm = new(tempPointsInitial);
        if (tempForm.ShowDialog() != DialogResult.OK) return;

        myScoreboardControl.PointsBeforeThisRace.Clear();
        foreach (KeyValuePair<double> keyValuePair in tempPointsInitial)
            myScoreboardControl.PointsBeforeThisRace.Add(keyValuePair.Clone());
        myScoreboardControl.ResetInitialPointsForAllCars();
        myScoreboardControl.RecalculatePointsForAllCars();
    }

    public void RefreshFilter()
    {
        myScoreboardControl.UpdateFilter();
    }

    /// <summary>
    /// Recalculates points for the car control only; the manufacturers control is not touched.
    /// </summary>
    private void btn_RefreshPoints_Click(object sender, EventArgs e)
    {
        myScoreboardControl.RecalculatePointsForAllCars();
    }

    /// <summary>
    /// Wired to the Manufacturers Starting Points button; the manufacturers control handles the
    /// editing itself.
    /// </summary>
    private void btn_editPoints_Click(object sender, EventArgs e)
    {
        _manufacturersScoreboardControl.EditPreviousPoints();
    }
}
