/*
 * Worksheet wrapper that hosts an OvalQualifyingScoreboardControl's grid, filling its parent, and
 * adapts it to the worksheet, UI-update, appearance and filter interfaces. Update messages come in
 * through ReceiveUIUpdateMessage and PaintControl, and both hand them straight to the scoreboard
 * control. Layout load and save, closing, the appearance model and filtering are likewise
 * delegated to that control. The control asks the update framework for one database request,
 * project qualifying session data, tagged with its own ControlID. Two outgoing queues are drained
 * by BroadcastUIUpdateMessages and GetDatabaseMessages, which return null when a queue is empty
 * and otherwise return a copy and clear the queue.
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
using System.Diagnostics.CodeAnalysis;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using System.Xml;
using DCo = DevComponents.DotNetBar;

namespace BrivoVik.WinFormsControls.Scoreboards.UserInterfaces
{
    /// <summary>
    /// The UserInterface of the Oval Qualifying Scoreboard
    /// </summary>
    public partial class OvalQualifyingScoreboardUserInterface : UserControl, IWorksheetControlInternal, IUIUpdateControl, INotifyPropertyChanged, IConfigurableScoreboardAppearance, Filtering.IFilterableControl
    {
        /// <summary>
        /// Created in the constructor and never replaced; every delegating member reaches the
        /// scoreboard through this field.
        /// </summary>
        private OvalQualifyingScoreboardControl myScoreboardControl;

        /// <summary>
        /// Outgoing queues read and cleared by BroadcastUIUpdateMessages and GetDatabaseMessages.
        /// </summary>
        private List<IUIUpdateMessage> _uiMessagesForBroadcast = new List<IUIUpdateMessage>();
        private List<IUIDbMessage> _dbMessagesBroadcast = new List<IUIDbMessage>();

        public OvalQualifyingScoreboardUserInterface()
        {
            this.InitializeComponent();

            this.Dock = System.Windows.Forms.DockStyle.Fill;
            this.Name = "Oval Qualifying Scoreboard";
            
            myScoreboardControl = new OvalQualifyingScoreboardControl();
            // Only the scoreboard's grid is added to Controls. The scoreboard control object
            // itself stays in the field so messages, XML and filter calls can reach it.
            this.Controls.Add( myScoreboardControl.ScoreboardDGV );
        }

        /// <summary>
        /// A new Guid per instance that is fixed for its lifetime; it is passed into the
        /// DatabaseRequest built in GetDatabaseRequests.
        /// </summary>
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
            // A single request with an empty parameter array, tagged with this control's ID.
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
        public void PaintControl( SessionStatusUIUpdateMessage aSessionUIUpdateMessage, bool aFlashFlag )
        {
            // aFlashFlag is not used here. The session status message follows the same path as any
            // other update message.
            this.myScoreboardControl.ReceiveUIUpdateMessage( aSessionUIUpdateMessage );
        }

        /// <summary>
        /// <see cref="IUIUpdateControl.ReceiveUIUpdateMessage"/>
        /// </summary>
        /// <param name="anUpdateMessage"></param>
        public void ReceiveUIUpdateMessage( IUIUpdateMessage anUpdateMessage )
        {
            this.myScoreboardControl.ReceiveUIUpdateMessage( anUpdateMessage );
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
                // Reports true, declaring that this control runs on the UI thread.
                return true;
            }
        }

        public List<IUIUpdateMessage> GetInitializationMessages(Guid aTargetControlID)
        {
            // Returns null rather than an empty list, and UseBulkInitialization below reports
            // false.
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

        /// <summary>
        /// Backing field for ReinitializationFlag; it starts as false.
        /// </summary>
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
                // Uses the shared scoreboard icon resource.
                return Properties.Resources.ScoreboardIcon;
            }
        }

        public bool CanBeSavedInLayout
        {
            // Reports true, so the worksheet can be saved in a layout.
            get { return true; }
        }

        /// <summary>
        /// <see cref="IWorksheetControl.GetRibbonBar"/>
        /// </summary>
        /// <returns></returns>
        public DCo.RibbonBar[] GetRibbonBar()
        {
            // The list stays empty, so no ribbon bars are contributed.
            List<DCo.RibbonBar> myRibbonBars = new List<DCo.RibbonBar>();

            return myRibbonBars.ToArray();
        }

        /// <summary>
        /// <see cref="IWorksheetControl.GetWorksheetProjectControl"/>
        /// </summary>
        /// <returns></returns>
        public IProjectObject GetWorksheetProjectControl()
        {
            // Returns null: there is no project object for this worksheet.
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
            // Layout restore is handled entirely by the scoreboard control, reading from the given
            // element.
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
            // Shuts down the scoreboard control and then returns true, so a close request is never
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
            // Returns null rather than an empty array.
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
                // PropertyChanged for WorksheetName is raised on every set, even when the value is
                // the same.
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
                // The worksheet control is this UserControl itself.
                return this;
            }
        }

        #region IConfigurableScoreboardAppearance Members

        /// <summary>
        /// <see cref="IConfigurableScoreboardAppearance.ScoreboardAppearanceViewModel"/>
        /// </summary>
        public ScoreboardAppearanceViewModel ScoreboardAppearanceViewModel
        {
            get
            {
                // The appearance settings live in the scoreboard control and are passed through
                // unchanged.
                return this.myScoreboardControl.ScoreboardAppearanceViewModel;
            }
        }

        #endregion


        #region IFilterableControl Members

        /// <summary>
        /// <see cref="IFilterableControl.Name"/>
        /// </summary>
        string Filtering.IFilterableControl.Name
        {
            get
            {
                // Explicit interface member over the same Name that WorksheetName uses. A rename
                // made here changes the worksheet name too, but raises neither
                // WorksheetNameChanged nor PropertyChanged.
                return this.Name;
            }
            set
            {
                this.Name = value;
            }
        }

        /// <summary>
        /// <see cref="IFilterableControl.FilterObject"/>
        /// </summary>
        public Filtering.FilterObject FilterObject
        {
            get
            {
                // The filter state is owned by the scoreboard control and exposed here as is.
                return this.myScoreboardControl.FilterObject;
            }
        }

        #endregion


        /// <summary>
        /// <see cref="IUIUpdateControl.BroadcastUIUpdateMessages"/>
        /// </summary>
        /// <returns></returns>
        public List<IUIUpdateMessage> BroadcastUIUpdateMessages()
        {
            // An empty queue yields null rather than an empty list, so callers must check for
            // null.
            if (_uiMessagesForBroadcast.Count == 0)
            {
                return null;
            }
            else
            {
                List<IUIUpdateMessage> returnList = new List<IUIUpdateMessage>();
                returnList.AddRange(_uiMessagesForBroadcast);
                // The copy is taken before clearing, so the caller owns the returned list and the
                // next call starts from an empty queue. Example: with 3 messages queued, a list of
                // 3 is returned and the queue count drops to 0.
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
            if (_dbMessagesBroadcast.Count == 0)
            {
                return null;
            }
            else
            {
                List<IUIDbMessage> returnList = new List<IUIDbMessage>();
                returnList.AddRange(_dbMessagesBroadcast);
                _dbMessagesBroadcast.Clear();

                return returnList;
            }
        }


        /// <summary>
        /// <see cref="IFilterableControl.RefreshFilter"/>
        /// </summary>
        public void RefreshFilter()
        {
            // Asks the scoreboard control to reapply its current filter.
            myScoreboardControl.UpdateFilter();
        }

    }
}
