using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using System.Xml;
using DevComponents.DotNetBar;
using BeldeVel.ProjectFramework.Definitions;
using BrivoVik.Core.Definitions.UIUpdate.Database;
using BrivoVik.Core.Definitions.UIUpdate.Implementations;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using BrivoVik.Desktop.Definitions;
using BrivoVik.Desktop.Definitions.Worksheet;
using BrivoVik.WinFormsControls.Filtering;
using BrivoVik.WinFormsControls.Workbook;

namespace BrivoVik.WinFormsControls.Scoreboards.UserInterfaces;

public class AttackModeScoreboardUserInterface : UserControl, IWorksheetControlInternal, IUIUpdateControl, IConfigurableScoreboardAppearance, IFilterableControl, INotifyPropertyChanged
{
    #region Variables
    private ScoreboardControls.AttackModeScoreboardControl myScoreboardControl;
    private Guid myControlID = Guid.NewGuid();
    private List<IUIUpdateMessage> _uiMessagesForBroadcast = [];
    private List<IUIDbMessage> _dbMessagesBroadcast = [];
    private bool _reinitializationFlag;
    private IContainer components;
    public ScoreboardAppearanceViewModel ScoreboardAppearanceViewModel => myScoreboardControl.ScoreboardAppearanceViewModel;
    #endregion Variables
    public AttackModeScoreboardUserInterface()
    {
        InitializeComponent();
        Dock = DockStyle.Fill;
        // InitializeComponent has already set Name to the type name. This later assignment wins
        // and becomes the initial worksheet name.
        Name = "Attack Mode Scoreboard";

        myScoreboardControl = GetAttackModeScoreboardControl();

        // Only the grid is hosted. As a child control it is disposed by base.Dispose together with
        // this control.
        Controls.Add(myScoreboardControl.ScoreboardDGV);
    }

    /// <summary>
    /// This is called from the constructor, so an override runs before the derived class's own
    /// constructor body and cannot rely on that class's fields being set.
    /// </summary>
    protected virtual ScoreboardControls.AttackModeScoreboardControl GetAttackModeScoreboardControl() => new();

    /// <summary>
    /// Guid which uniquely identifies this control among all instances
    /// </summary>
    public Guid ControlID => myControlID;

    /// <summary>
    /// Used by the UIUpdateController to determine which UIDBUpdate messages to send to this control
    /// </summary>
    public DatabaseRequest[] GetDatabaseRequests()
    {
        // Returns an empty array rather than null, so this control requests no database updates.
        return [];
    }

    /// <summary>
    /// This message is used to simulate handling of UIUpdateMessages and to paint the scoreboard
    /// </summary>
    public void PaintControl(SessionStatusUIUpdateMessage aSessionUIUpdateMessage, bool aFlashFlag)
    {
        myScoreboardControl.ReceiveUIUpdateMessage(aSessionUIUpdateMessage);
    }

    /// <summary>
    /// Forward the received UIUpdateMessage to the containing scoreboard control, which distributes it to any custom UI classes
    /// </summary>
    public void ReceiveUIUpdateMessage(IUIUpdateMessage anUpdateMessage)
    {
        myScoreboardControl.ReceiveUIUpdateMessage(anUpdateMessage);
    }

    /// <summary>
    /// Does this control need to be notified of wmPaint messages
    /// </summary>
    public bool RequiresPaint => true;

    /// <summary>
    /// Does this control run in the UI thread (regardless of whether it runs in design-mode)
    /// </summary>
    public bool RunsInUIThread => true;

    /// <summary>
    /// Get Messages which are to be used when the control is initialized. This method can be used to make updates when the control is created or to create the initial session.
    /// If this is not needed then null can be returned
    /// </summary>
    public List<IUIUpdateMessage> GetInitializationMessages(Guid aTargetControlID)
    {
        return null;
    }
    public bool UseBulkInitialization => false;

    /// <summary>
    /// This is not presently used by the scoreboard
    /// </summary>
    public bool ReinitializationFlag
    {
        get => _reinitializationFlag;
        set
        {
            if (_reinitializationFlag == value)
                return;

            _reinitializationFlag = value;
            RaisePropertyChanged(nameof(ReinitializationFlag));
        }
    }

    /// <summary>
    /// Return the project icon to use for this control
    /// </summary>
    public Icon WorksheetIcon => Properties.Resources.ScoreboardIcon;

    /// <summary>
    /// This result is used to determine whether the IWorksheetControl can be saved in the layout / project. It gives the class designer the option of choosing whether the state needs to be saved.
    /// Default should be true (unless a particular reason is preventing it). For example the wizard does not need to be serialized / saved
    /// </summary>
    public bool CanBeSavedInLayout => true;

    /// <summary>
    /// Return a ribbon bar for this control. If there is no ribbon bar to return, it should return null
    /// </summary>
    public RibbonBar[] GetRibbonBar()
    {
        List<RibbonBar> barList = new();

        return barList.ToArray();
    }

    /// <summary>
    /// Get the project item that is currently associated with this control
    /// </summary>
    public IProjectObject? GetWorksheetProjectControl()
    {
        return null;
    }

    /// <summary>
    /// Determine whether this control is participating in a project
    /// </summary>
    public bool IsAddedToProject
    {
        get => false;
        set
        {
            if (IsAddedToProject == value)
                return;

            RaisePropertyChanged(nameof(IsAddedToProject));
        }
    }

    public void LoadFromXML(XmlElement parentXMLElement)
    {
        myScoreboardControl.LoadFromXML(parentXMLElement);
    }

    #region Events
    public event RequestCloseWorksheetEventHandler? RequestCloseWorksheet;
    public event WorksheetNameChangedEventHandler? WorksheetNameChanged;
    public event AddNewWorksheetEventHandler? AddNewWorksheet;
    public event PropertyChangedEventHandler? PropertyChanged;
    #endregion Events

    protected void RaisePropertyChanged(string propertyName)
    {
        PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
    }

    public void SaveToXML(XmlElement parentXMLElement)
    {
        myScoreboardControl.SaveToXML(parentXMLElement);
    }

    /// <summary>
    /// Always reports success after closing the hosted scoreboard.
    /// </summary>
    public bool CloseWorksheet()
    {
        myScoreboardControl.CloseControl();
        return true;
    }

    public BrivoVik.Desktop.Definitions.PlugInFramework.HHRibbonBar[] GetRibbonBars()
    {
        return null;
    }

    public bool RenameAllowed => true;

    /// <summary>
    /// WorksheetNameChanged fires only when the name really changes. PropertyChanged is raised on
    /// every set, even when the same name is assigned.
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

            RaisePropertyChanged(nameof(WorksheetName));
        }
    }

    /// <summary>
    /// Renaming through the filter interface writes Name directly, so neither WorksheetNameChanged
    /// nor PropertyChanged is raised.
    /// </summary>
    string IFilterableControl.Name { get => Name; set => Name = value; }

    public Control WorksheetControl => this;

    // ReSharper disable once InconsistentNaming
    public List<IUIUpdateMessage> BroadcastUIUpdateMessages()
    {
        if (_uiMessagesForBroadcast.Count == 0)
        { return null; }

        List<IUIUpdateMessage> aList = new();
        aList.AddRange(_uiMessagesForBroadcast);
        _uiMessagesForBroadcast.Clear();

        return aList;
    }

    // ReSharper disable once InconsistentNaming
    public List<IUIDbMessage> GetDatabaseMessages()
    {
        if (_dbMessagesBroadcast.Count == 0)
        { return null; }

        List<IUIDbMessage> aList = new();
        aList.AddRange(_dbMessagesBroadcast);
        _dbMessagesBroadcast.Clear();

        return aList;
    }

    public FilterObject FilterObject => myScoreboardControl.FilterObject;

    public void RefreshFilter()
    {
        myScoreboardControl.UpdateFilter();
    }

    protected override void Dispose(bool disposing)
    {
        if (disposing && components != null)
        {
            components.Dispose();
        }
        base.Dispose(disposing);
    }

    private void InitializeComponent()
    {
        SuspendLayout();
        AutoScaleDimensions = new SizeF(6F, 13F);
        AutoScaleMode = AutoScaleMode.Font;
        Name = "AttackModeScoreboardUserInterface";
        Size = new Size(756, 529);
        ResumeLayout(false);
    }
}
