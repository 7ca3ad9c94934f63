using DevComponents.DotNetBar;
using DevComponents.DotNetBar.SuperGrid;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using BrivoVik.Core.Definitions.UIUpdate.Implementations;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using BrivoVik.Core;
using BrivoVik.WinFormsControls.Filtering;
using BrivoVik.WinFormsControls.Workbook;
using BrivoVik.Core.Definitions.UIUpdate.Database;
using BeldeVel.Core;
using OxyPlot.WindowsForms;
using OxyPlot;
using BrivoVik.WinFormsControls.ElementConfiguration;
using BrivoVik;
namespace BrivoVik.WinFormsControls.Graphing
{
    public abstract class BaseCarGraphUserControl<TCar> : UserControl, IUIUpdateControl, IWorksheetControlInternal, Desktop.Definitions.Worksheet.IWorksheetControl, IFilterableControl where TCar : BaseCarGraphCar
    {
        private System.ComponentModel.IContainer components;

        /// <summary>
        /// Method to create a new car for this graph
        /// </summary>
        /// <param name="message"></param>
        /// <returns></returns>
        protected abstract TCar GetNewCar(CarUIUpdateMessage message);

        protected List<TCar> _cars = new List<TCar>();
        private Guid _id = Guid.NewGuid();
        protected FilterObject _filterObject = new FilterObject();

        protected ElementConfiguration.UICarManager<TCar> _carManager;
        protected RennoFen _chart;
        protected RennoFenAxisLimitsController _axisLimitsController;
        protected RennoFenBasicControls _basicControls;
        protected RennoFenLegendController _lengendController;
        private bool _disposed = false;
        protected bool _cleanupDone = false;

        /// <summary>
        /// Constructor
        /// </summary>
        public BaseCarGraphUserControl ()
        {
            InitializeComponent ();

            //Create the filter object and subscribe to the update events
            _filterObject.FilterChanged += _filterobject_FilterChanged;

            _carManager = new ElementConfiguration.UICarManager<TCar>(Color.Black,
                                                                      _cars,
                                                                      x =>
                                                                      {
                                                                          return GetNewCar(x);
                                                                      });

            this._chart = new RennoFen();
            this._chart.Dock = System.Windows.Forms.DockStyle.Fill;
            this._chart.ActivateRefreshTimer(5000);
            Controls.Add(this._chart);

            this._axisLimitsController = new RennoFenAxisLimitsController (this._chart);
            this._axisLimitsController.RefreshChart += RefreshChart;

            this._basicControls = new RennoFenBasicControls (this._chart);

            this._lengendController = new RennoFenLegendController (this._chart.PlotModel);
            this._lengendController.LegendInsideChartArea = false;
            this._lengendController.RefreshChart += RefreshChart;
        }

        /// <summary>
        /// Implementation of <see cref="IUIUpdateControl.RunsInUIThread ">IUIUpdateControl.RunsInUIThread</see>
        /// </summary>
        public bool RunsInUIThread
        {
            get
            {
                return true;
            }
        }

        private void CleanupResources()
        {
            if (_cleanupDone)
                return;
            _cleanupDone = true;

            //Unsubscribe from the filter object and dispose it
            _filterObject.FilterChanged -= _filterobject_FilterChanged;
            _filterObject.Dispose();

            if (_axisLimitsController != null)
            {
                _axisLimitsController.RefreshChart -= RefreshChart;
                _axisLimitsController.Dispose();
                _axisLimitsController = null;
            }

            if (_lengendController != null)
            {
                _lengendController.RefreshChart -= RefreshChart;
                _lengendController.Dispose();
                _lengendController = null;
            }

            if (_basicControls != null)
            {
                _basicControls.Dispose();
                _basicControls = null;
            }

            if (_chart != null)
            {
                _chart.Shutdown();
                _chart.Dispose();
                _chart = null;
            }

            _carManager = null;
            GC.Collect();
        }

        #region IWorksheetControl Implementation
        /// <summary>
        /// Implementation of <see cref="IWorksheetControl.ControlID">IWorksheetControl.ControlID</see>
        /// </summary>
        public Guid ControlID
        {
            get
            {
                return _id;
            }
        }

        /// <summary>
        /// Implementation of <see cref="IWorksheetControl.UseBulkInitialization">IWorksheetControl.UseBulkInitialization</see>
        /// </summary>
        public bool UseBulkInitialization
        {
            get
            { 
                return true; 
            }
        }

        /// <summary>
        /// Implementation of <see cref="IWorksheetControl.RequiresPaint">IWorksheetControl.RequiresPaint</see>
        /// </summary>
        public bool RequiresPaint 
        {
            get
            {
                //Only requires the update of data fields
                return false;
            }
        }

        /// <summary>
        /// Implementation of <see cref="IWorksheetControl.ReinitializationFlag">IWorksheetControl.ReinitializationFlag</see>
        /// </summary>
        public bool ReinitializationFlag { get; set; }

        /// <summary>
        /// Implementation of <see cref="IWorksheetControl.WorksheetName">IWorksheetControl.WorksheetName</see>
        /// </summary>
        public string WorksheetName
        {
            get
            {
                return this.Name;
            }

            set
            {
                if (this.Name == value)
                    return;

                this.Name = value;
                this.WorksheetNameChanged?.Invoke(this, this.Name);
            }
        }

        /// <summary>
        /// Implementation of <see cref="IWorksheetControl.RenameAllowed">IWorksheetControl.RenameAllowed</see>
        /// </summary>
        public bool RenameAllowed
        {
            get
            {
                return true;
            }
        }

        /// <summary>
        /// Flags if this control can be saved in a layout file
        /// </summary>
        public bool CanBeSavedInLayout
        {
            get
            {
                return true;
            }
        }

        /// <summary>
        /// Flags if the control was relaoded to the project
        /// </summary>
        public bool IsAddedToProject { get; set; }

        /// <summary>
        /// Implementation of <see cref="IWorksheetControl.WorksheetIcon">IWorksheetControl.WorksheetIcon</see>
        /// </summary>
        public Icon WorksheetIcon
        {
            get
            {
                return null;
            }
        }

        /// <summary>
        /// Implementation of <see cref="IWorksheetControl.WorksheetControl">IWorksheetControl.WorksheetContol</see>
        /// </summary>
        public Control WorksheetControl
        {
            get
            {
                return this;
            }
        }

        /// <summary>
        /// Implementation of <see cref="IFilterableControl.FilterObject">IFilterableControl.FilterObject</see>
        /// </summary>
        public FilterObject FilterObject
        {
            get
            {
                return _filterObject;
            }
        }
        #endregion

        #region Setters and Getters
        /// <summary>
        /// Implementation of <see cref="IUIUpdateControl.BroadcastUIUpdateMessage">IUIUpdateControl.BroadcastUIUpdateMessage</see>
        /// </summary>
        /// <returns></returns>
        public List<IUIUpdateMessage> BroadcastUIUpdateMessages()
        {
            return null;    
        }

        /// <summary>
        /// Implementation of <see cref="IUIUpdateControl.GetDatabaseMessages">IUIUpdateControl.GetDatabaseMessages</see>
        /// </summary>
        /// <returns></returns>
        public List<IUIDbMessage> GetDatabaseMessages()
        {
            return null;
        }

        /// <summary>
        /// Implementation of <see cref="IUIUpdateControl.GetDatabaseRequests">IUIUpdateControl.GetDatabaseRequest</see>
        /// </summary>
        /// <returns></returns>
        public virtual DatabaseRequest[] GetDatabaseRequests()
        {
            return null;
        }

        /// <summary>
        /// Implementation of <see cref="IUIUpdateControl.GetInitializationMessages">IUIUpdateControl.GetInitializationMessages</see>
        /// </summary>
        public List<IUIUpdateMessage> GetInitializationMessages(Guid aTargetControlID)
        {
            return null;
        }

        /// <summary>
        /// Implementation of <see cref="IUIUpdateControl.PaintControl">IUIUpdateControl.PaintControl</see>
        /// </summary>
        /// <param name="aSessionUIUpdateMessage"></param>
        /// <param name="aFlashFlag"></param>
        public void PaintControl(SessionStatusUIUpdateMessage aSessionUIUpdateMessage, bool aFlashFlag)
        {
            //nothing to paint on this control...
        }

        /// <summary>
        /// Implementation of <see cref="IUIUpdateControl.ReceiveUIUpdateMessage">IUIUpdateControl.ReceiveUIUpdateMessage</see>
        /// </summary>      
        /// <param name="updateMessage"></param>
        public void ReceiveUIUpdateMessage (IUIUpdateMessage updateMessage)
        {
            var bulkMessage = updateMessage as BulkRefreshDataUIUpdateMessage;
            if (bulkMessage != null)
            {
                foreach (var message in bulkMessage.ListOfUIUpdateMessages)
                {
                    HandleUIUpdateMessage (message, refreshChart: false);
                }
                RefreshFilter ();
                RefreshChart ();
            }
            else
            {
                HandleUIUpdateMessage (updateMessage, refreshChart: true);
            }
        }

        /// <summary>
        /// Closes the Worksheet
        /// </summary>
        public bool CloseWorksheet()
        {
            if (IsDisposed)
                return true;

            if (InvokeRequired)
            {
                this.BeginInvoke(new Func<bool>(CloseWorksheet));
                return true;
            }

            if(_chart != null)
            {
                _chart.ClearSeries();
            }
           
            if (_carManager != null)
            {
                foreach(var car in _cars)
                {
                    car.Dispose();
                }
                this._carManager.HandleResetUIUpdateMessage();
            }

            _cars.Clear();

            if(_chart != null)
            {
                _chart.RefreshChart();
            }
         

            if (IsDisposed)
            {
                CleanupResources();
                return true;
            }

            if (IsHandleCreated)
            {
                this.BeginInvoke(new Action(CleanupResources));
            }
            else
            {
                CleanupResources();
            }

            return true;

        }

        /// <summary>
        /// Implementation of <see cref="IWorksheetControl.SaveToXML">IWorksheetControl.SaveToXML</see>
        /// </summary>
        /// <param name="parentXMLElement"></param>
        public virtual void SaveToXML(System.Xml.XmlElement parentXMLElement)
        {
            System.Xml.XmlElement filterElement = parentXMLElement.OwnerDocument.CreateElement("FilterObject");
            _filterObject.SaveXML(filterElement);
            parentXMLElement.AppendChild(filterElement);
        }

        /// <summary>
        /// Implementation of <see cref="IWorksheetControl.LoadFromXML">IWorksheetControl.LoadFromXML</see>
        /// </summary>
        /// <param name="parentXMLElement"></param>
        public virtual void LoadFromXML(System.Xml.XmlElement parentXMLElement)
        {
            foreach (System.Xml.XmlNode node in parentXMLElement.ChildNodes)
            {
                if (node.Name == "FilterObject")
                {
                    _filterObject.LoadXML(node);
                }
            }
        }

        /// <summary>
        /// Implementation of <see cref="IUIUpdateControl.GetRibbonBars">IUIUpdateControl.GetRibbonBars</see>
        /// </summary>
        /// <returns></returns>
        public BrivoVik.Desktop.Definitions.PlugInFramework.HHRibbonBar[] GetRibbonBars()
        {
            return null;
        }

        /// <summary>
        /// Implementation of <see cref="IUIUpdateControl.GetRibbonBar">IUIUpdateControl.GetRibbonBar</see>
        /// </summary>
        /// <returns></returns>
        public virtual RibbonBar[] GetRibbonBar()
        {
            return new RibbonBar[] { _axisLimitsController.RibbonBar, _lengendController.RibbonBar, _basicControls.rbn_BasicOptions };
        }

        public event Desktop.Definitions.Worksheet.RequestCloseWorksheetEventHandler RequestCloseWorksheet;
        public event Desktop.Definitions.Worksheet.WorksheetNameChangedEventHandler WorksheetNameChanged;
        public event Desktop.Definitions.Worksheet.AddNewWorksheetEventHandler AddNewWorksheet;

        /// <summary>
        /// Implementation of <see cref="IWorksheetControl.GetWorksheetProjectControl"/>
        /// </summary>
        /// <returns></returns>
        public BeldeVel.ProjectFramework.Definitions.IProjectObject GetWorksheetProjectControl()
        {
            return null;
        }
        #endregion

        public virtual void RefreshFilter()
        {
        }

        protected virtual void HandleUIUpdateMessage (IUIUpdateMessage message, bool refreshChart)
        {
            _filterObject.ReceiveUIUpdateMessage (message);

            if (message is CarUIUpdateMessage carMessage)
            {
                HandleCarUIUpdateMessage (carMessage, refreshChart);
            }
            else if (message is CategoryUIUpdateMessage categoryMessage)
            {
                HandleCategoryUIUpdateMessage (categoryMessage);
            }
            else if (message is ResetUIUpdateMessage)
            {
                this._carManager.HandleResetUIUpdateMessage ();
                //Clear series data
                this._chart.ClearSeries();
            }
        }
   
        protected virtual void HandleCategoryUIUpdateMessage (CategoryUIUpdateMessage categoryMessage)
        {   
            this._carManager.HandleCategoryUIUpdateMessage (categoryMessage);
        }

        /// <summary>
        /// handles the <see cref="CarUIUpdateMessage"/>
        /// </summary>
        /// <param name="carMsg"></param>
        protected virtual void HandleCarUIUpdateMessage (CarUIUpdateMessage carMsg, bool allowRefresh)
        {
            var result = _carManager.HandleCarUIUpdateMessage (carMsg);

            if (allowRefresh)
            {
                if (result == eCarMessageResult.ItemAdded || result == eCarMessageResult.ItemUpdated)
                {
                    RefreshChart();
                }
            }

            foreach (var car in _cars)
            {
                if (car.CarID == carMsg.ItemID)
                {
                    if (car.UpdateSeriesAppearance(carMsg.LineWidth, OxyPlotHelpers.GetOxyLineStyle(carMsg.LineStyle)))
                    {
                        RefreshChart();
                    }
                    break;
                }
            }
        }

        private void RefreshChart(object sender, EventArgs e)
        {
            this._chart.RefreshChart();
        }

        protected virtual void RefreshChart()
        {
            this._chart.SetTimerRefreshFlag ();
        }

        void _filterobject_FilterChanged (object sender, FilterChangedEventArgs e)
        {
            this.RefreshFilter ();
        }

        string Filtering.IFilterableControl.Name { get => this.Name; set => this.Name = value; }

        /// <summary> 
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            DisposeAdditional(disposing);
            if (disposing && (components != null))
            {
                components.Dispose();
            }


            base.Dispose(disposing);
        }

        private void DisposeAdditional(bool disposing)
        {
            if (!disposing)
                return;

            if (_disposed)
                return;

            _disposed = true;

            if (IsDisposed)
            {
                CleanupResources();
                return;
            }

            if (IsHandleCreated && InvokeRequired)
            {
                Invoke(new Action(CleanupResources));
            }
            else
            {
                CleanupResources();
            }
        }

        #region Component Designer generated code

        /// <summary> 
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.SuspendLayout();
            // 
            // BaseCarGraphUserControl
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.White;
            this.Name = "BaseCarGraphUserControl";
            this.Size = new System.Drawing.Size(1003, 630);
            this.ResumeLayout(false);
        }
        #endregion
    }
}
