/*
 * Worksheet that hosts a SessionNotesScoreboardControl's grid together with a ribbon bar holding
 * Add Note and Delete Note buttons. The constructor gives the scoreboard control this worksheet's
 * ControlID and the two outgoing queue lists, and this class later drains those same list
 * instances. Both buttons have their Enabled property bound to SessionLoaded. SessionLoaded is
 * true once a SessionStatusUIUpdateMessage with a non-empty SessionID has arrived through
 * ReceiveUIUpdateMessage. That method records the session ID, raises PropertyChanged for
 * SessionLoaded when the ID changes, and then forwards every message to the scoreboard control.
 * The remaining worksheet members delegate to the scoreboard control or return fixed values.
 */
using BeldeVel.ProjectFramework.Definitions;
using BrivoVik.Core.Definitions.Enums;
using BrivoVik.Core.Definitions.UIUpdate.Database;
using BrivoVik.Core.Definitions.UIUpdate.Implementations;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using BrivoVik.Desktop.Definitions.Worksheet;
using BrivoVik.WinFormsControls.Scoreboards.ScoreboardControls;
using BrivoVik.WinFormsControls.Workbook;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using System.Xml;

namespace BrivoVik.WinFormsControls.Scoreboards.UserInterfaces
{
    /// <summary>
    /// The UserInterface of the session meta data Scoreboard
    /// </summary>
    public partial class SessionNotesUserInterface : UserControl, IWorksheetControlInternal, IUIUpdateControl, INotifyPropertyChanged
    {
        /// <summary>
        /// Created in the constructor; the grid, note editing, XML persistence and closing all go
        /// through it.
        /// </summary>
        private SessionNotesScoreboardControl myScoreboardControl;
        /// <summary>
        /// The UserInterface of the Session Notes Scoreboard
        /// </summary>
        public SessionNotesUserInterface()
        {
            this.InitializeComponent();

            this.Dock = System.Windows.Forms.DockStyle.Fill;
            this.Name = "Session Notes";

            // The lists and myControlID are passed in here, although they are declared below.
            // Field initializers run before the constructor body, so they are already created and
            // non-null at this point.
            this.myScoreboardControl = new SessionNotesScoreboardControl( myControlID, _uiMessagesForBroadcast, _dbMessagesBroadcast);
            this.Controls.Add(this.myScoreboardControl.ScoreboardDGV);

            // Binds each button's Enabled property to SessionLoaded with
            // update-on-property-changed, so the buttons start disabled. They refresh only when
            // PropertyChanged is raised with the name "SessionLoaded".
            this.btn_AddNote.DataBindings.Add("Enabled", this, "SessionLoaded", true, DataSourceUpdateMode.OnPropertyChanged);
            this.btn_DeleteNote.DataBindings.Add("Enabled", this, "SessionLoaded", true, DataSourceUpdateMode.OnPropertyChanged);
        }

        private List<IUIUpdateMessage> _uiMessagesForBroadcast = new List<IUIUpdateMessage>();
        private List<IUIDbMessage> _dbMessagesBroadcast = new List<IUIDbMessage>();
        /// <summary>
        /// Guid.Empty means no session; this is the only state SessionLoaded reads.
        /// </summary>
        private Guid _currentSessionID = Guid.Empty;
        /// <summary>
        /// Flag to indicate if a session has been loaded
        /// </summary>
        public bool SessionLoaded
        {
            get
            {
                return _currentSessionID != Guid.Empty;
            }
        }

        private Guid myControlID = Guid.NewGuid();
        /// <summary>
        /// <see cref="IUIUpdateControl.ControlID"/>
        /// </summary>
        public Guid ControlID
        {
            get
            {
                return this.myControlID;
            }
        }

        /// <summary>
        /// <see cref="IUIUpdateControl.GetDatabaseRequests"/>
        /// </summary>
        /// <returns></returns>
        public DatabaseRequest[] GetDatabaseRequests()
        {
            // One request for project qualifying session data, tagged with this ControlID, which
            // is the same ID handed to the scoreboard control in the constructor.
            List<DatabaseRequest> myReqs = new List<DatabaseRequest>
            {
                new DatabaseRequest( eDatabaseRequestType.eProjectQualifyingSessionData, new string[0], this.ControlID ),
            };
            return myReqs.ToArray();
        }

        /// <summary>
        /// <see cref="IUIUpdateControl.PaintControl"/>
        /// </summary>
        /// <param name="aSessionUIUpdateMessage"></param>
        /// <param name="aFlashFlag"></param>
        public void PaintControl(SessionStatusUIUpdateMessage aSessionUIUpdateMessage, bool aFlashFlag)
        {
            // This path forwards the status message without updating _currentSessionID, so only
            // ReceiveUIUpdateMessage changes the button state.
            this.myScoreboardControl.ReceiveUIUpdateMessage(aSessionUIUpdateMessage);
        }

        /// <summary>
        /// <see cref="IUIUpdateControl.ReceiveUIUpdateMessage"/>
        /// </summary>
        /// <param name="anUpdateMessage"></param>
        public void ReceiveUIUpdateMessage(IUIUpdateMessage anUpdateMessage)
        {
            // Only session status messages can change the tracked session. Example: the first
            // status with ID X sets _currentSessionID to X and enables both buttons, and later
            // messages with X change nothing. A later status carrying Guid.Empty would disable the
            // buttons again.
            if (anUpdateMessage is SessionStatusUIUpdateMessage)
            {
                SessionStatusUIUpdateMessage ssuim = (SessionStatusUIUpdateMessage)anUpdateMessage;
                if (ssuim.SessionID != this._currentSessionID)
                {
                    this._currentSessionID = ssuim.SessionID;
                    // Raised only on a change of ID, which is what re-evaluates the two Enabled
                    // bindings.
                    this.PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("SessionLoaded"));
                }
            }
            // Every message, including session status messages, still reaches the scoreboard
            // control after the session check.
            this.myScoreboardControl.ReceiveUIUpdateMessage(anUpdateMessage);
        }

        /// <summary>
        /// <see cref="IUIUpdateControl.RequiresPaint"/>
        /// </summary>
        public bool RequiresPaint
        {
            get
            {
                // Reports false, so the control does not ask to be painted.
                return false;
            }
        }


        /// <summary>
        /// <see cref="IUIUpdateControl.RunsInUIThread"/>
        /// </summary>
        public bool RunsInUIThread
        {
            get
            {
                // Reports true, declaring that this control runs on the UI thread; the data
                // bindings set up in the constructor act on controls on that thread.
                return true;
            }
        }

        /// <summary>
        /// <see cref="IUIUpdateControl.GetInitializationMessages"/>
        /// </summary>
        /// <param name="aTargetControlID"></param>
        /// <returns></returns>
        public List<IUIUpdateMessage> GetInitializationMessages(Guid aTargetControlID)
        {
            // Returns null rather than an empty list; UseBulkInitialization below reports false.
            return null;
        }

        /// <summary>
        /// <see cref="IUIUpdateControl.UseBulkInitialization"/>
        /// </summary>
        public bool UseBulkInitialization
        {
            get
            {
                return false;
            }
        }

        private bool _reinitializationFlag = false;

        /// <summary>
        /// <see cref="IWorksheetControl.ReinitializationFlag"/>
        /// </summary>
        public bool ReinitializationFlag
        {
            get
            {
                return this._reinitializationFlag;
            }
            set
            {
                // The equality check means assigning the current value raises no PropertyChanged.
                if (this._reinitializationFlag == value) { return; }
                this._reinitializationFlag = value;
                OnPropertyChanged(new PropertyChangedEventArgs("ReinitializationFlag"));
            }
        }

        /// <summary>
        /// <see cref="IWorksheetControl.WorksheetIcon"/>
        /// </summary>
        public Icon WorksheetIcon
        {
            get
            {
                // Uses the notes icon resource rather than the scoreboard icon.
                return Properties.Resources.Notes;
            }
        }

        /// <summary>
        /// <see cref="IWorksheetControl.CanBeSavedInLayout"/>
        /// </summary>
        public bool CanBeSavedInLayout
        {
            get { return true; }
        }

        /// <summary>
        /// <see cref="IWorksheetControl.GetRibbonBar"/>
        /// </summary>
        /// <returns></returns>
        public DevComponents.DotNetBar.RibbonBar[] GetRibbonBar()
        {
            List<DevComponents.DotNetBar.RibbonBar> myRibbonBars = new List<DevComponents.DotNetBar.RibbonBar>();
            // Returns the designer-built RibbonBar1 holding the two note buttons, so the host can
            // show them; GetRibbonBars returns null.
            myRibbonBars.Add(this.RibbonBar1);
            return myRibbonBars.ToArray();
        }

        /// <summary>
        /// <see cref="IWorksheetControl.GetWorksheetProjectControl"/>
        /// </summary>
        /// <returns></returns>
        public IProjectObject GetWorksheetProjectControl()
        {
            return null;
        }

        /// <summary>
        /// <see cref="IWorksheetControl.IsAddedToProject"/>
        /// </summary>
        public bool IsAddedToProject
        {
            get
            {
                return false;
            }
            set
            {
                if (this.IsAddedToProject == value) { return; }
                OnPropertyChanged(new PropertyChangedEventArgs("IsAddedToProject"));
            }
        }

        /// <summary>
        /// <see cref="IWorksheetControl.LoadFromXML"/>
        /// </summary>
        /// <param name="parentXMLElement"></param>
        public void LoadFromXML(XmlElement parentXMLElement)
        {
            // Layout restore is handled by the scoreboard control, reading from the given element.
            this.myScoreboardControl.LoadFromXML(parentXMLElement);
        }

        /// <summary>
        /// <see cref="IWorksheetControl.RequestCloseWorksheet"/>
        /// </summary>
        public event RequestCloseWorksheetEventHandler RequestCloseWorksheet;
        /// <summary>
        /// <see cref="IWorksheetControl.WorksheetNameChanged"/>
        /// </summary>
        public event WorksheetNameChangedEventHandler WorksheetNameChanged;
        /// <summary>
        /// <see cref="IWorksheetControl.AddNewWorksheet"/>
        /// </summary>
        public event AddNewWorksheetEventHandler AddNewWorksheet;

        /// <summary>
        /// <see cref="INotifyPropertyChanged.PropertyChanged"/>
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Raises the <see cref="PropertyChanged"/> event
        /// </summary>
        /// <param name="eventArgs"></param>
        protected void OnPropertyChanged(PropertyChangedEventArgs eventArgs)
        {
            // The null-conditional call means raising the event with no subscribers does nothing.
            this.PropertyChanged?.Invoke(this, eventArgs);
        }

        /// <summary>
        /// <see cref="IWorksheetControl.SaveToXML"/>
        /// </summary>
        /// <param name="parentXMLElement"></param>
        public void SaveToXML(XmlElement parentXMLElement)
        {
            // The counterpart of LoadFromXML; the scoreboard control writes its own state under
            // the given element.
            this.myScoreboardControl.SaveToXML(parentXMLElement);
        }

        /// <summary>
        /// <see cref="IWorksheetControl.CloseWorksheet"/>
        /// </summary>
        /// <returns></returns>
        public bool CloseWorksheet()
        {
            // Shuts down the scoreboard control and then returns true, so a close is never
            // refused.
            this.myScoreboardControl.CloseControl();
            return true;
        }

        /// <summary>
        /// <see cref="IWorksheetControl.GetRibbonBars"/>
        /// </summary>
        /// <returns></returns>
        public BrivoVik.Desktop.Definitions.PlugInFramework.HHRibbonBar[] GetRibbonBars()
        {
            return null;
        }

        /// <summary>
        /// <see cref="IWorksheetControl.RenameAllowed"/>
        /// </summary>
        public bool RenameAllowed
        {
            get { return true; }
        }

        /// <summary>
        /// <see cref="IWorksheetControl.WorksheetName"/>
        /// </summary>
        public string WorksheetName
        {
            get
            {
                return this.Name;
            }
            set
            {
                // Name is changed and WorksheetNameChanged raised only when the value differs.
                // PropertyChanged for WorksheetName is raised on every set.
                if (value != this.Name)
                {
                    this.Name = value;
                    this.WorksheetNameChanged?.Invoke(this, value);
                }
                OnPropertyChanged(new PropertyChangedEventArgs("WorksheetName"));
            }
        }

        /// <summary>
        /// <see cref="IWorksheetControl.WorksheetControl"/>
        /// </summary>
        public Control WorksheetControl
        {
            get
            {
                return this;
            }
        }

        /// <summary>
        /// <see cref="IConfigurableScoreboardAppearance.ScoreboardAppearanceViewModel"/>
        /// </summary>
        public ScoreboardAppearanceViewModel ScoreboardAppearanceViewModel
        {
            get
            {
                // The appearance settings are passed through from the scoreboard control
                // unchanged.
                return this.myScoreboardControl.ScoreboardAppearanceViewModel;
            }
        }



        /// <summary>
        /// <see cref="IUIUpdateControl.BroadcastUIUpdateMessages"/>
        /// </summary>
        /// <returns></returns>
        public List<IUIUpdateMessage> BroadcastUIUpdateMessages()
        {
            // An empty queue yields null, so callers must check for null. Otherwise the queued
            // messages are copied out and the queue is cleared.
            if (_uiMessagesForBroadcast.Count == 0)
            {
                return null;
            }
            else
            {
                List<IUIUpdateMessage> returnList = new List<IUIUpdateMessage>();
                returnList.AddRange(_uiMessagesForBroadcast);
                // Clear acts on the same list instance that was passed to the scoreboard control
                // in the constructor.
                _uiMessagesForBroadcast.Clear();

                return returnList;
            }
        }

        /// <summary>
        /// <see cref="IUIUpdateControl.GetDatabaseMessages"/>
        /// </summary>
        /// <returns></returns>
        public List<IUIDbMessage> GetDatabaseMessages()
        {
            // Same drain rule as above for database messages: null when empty, else a copy of the
            // queue.
            if (_dbMessagesBroadcast.Count == 0)
            {
                return null;
            }
            else
            {
                List<IUIDbMessage> returnList = new List<IUIDbMessage>();
                returnList.AddRange(_dbMessagesBroadcast);
                // Clears the database queue instance that was shared with the scoreboard control
                // at construction.
                _dbMessagesBroadcast.Clear();

                return returnList;
            }
        }

        private void btn_AddNote_Click(object sender, EventArgs e)
        {
            // Reachable only while SessionLoaded is true, because the button's Enabled property is
            // bound to it; the scoreboard control creates the note.
            this.myScoreboardControl.AddNewSessionNote();
        }

        private void btn_DeleteNote_Click(object sender, EventArgs e)
        {
            // Also gated by SessionLoaded; the scoreboard control removes the note that is
            // selected in its grid.
            this.myScoreboardControl.DeleteSelectedSessionNote();
        }
    }
}
