/*
 * Hosts a StrategyOverview control inside a double-buffered auto-scroll panel and adapts it to the
 * worksheet, UI-update and filtering interfaces. The constructor creates the inner control through
 * a virtual factory, places it in the panel and subscribes to its two message events. Those events
 * queue messages in two lists, which the framework later collects through
 * BroadcastUIUpdateMessages and GetDatabaseMessages. Paint calls, incoming update messages and
 * filter refreshes are forwarded to the inner control. Display settings round-trip through a
 * "StrategyOverview" XML element plus the filter's own XML, with virtual hooks that let subclasses
 * add their own settings.
 */
using BeldeVel.Core.NETStandard.Helpers;
using BrivoVik.Core.Definitions.DataContainers;
using BrivoVik.Core.Definitions.Enums;
using BrivoVik.Core.Definitions.UIUpdate.Database;
using BrivoVik.Core.Definitions.UIUpdate.Implementations;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using BrivoVik.DAL;
using BrivoVik.DAL.Entities;
using BrivoVik.Desktop.Definitions.Worksheet;
using BrivoVik.WinFormsControls.Filtering;
using BrivoVik.WinFormsControls.SessionOverview.BaseItems;
using BrivoVik.WinFormsControls.Workbook;
using Microsoft.EntityFrameworkCore;
using MoreLinq.Extensions;
using NodaTime;
using OxyPlot;
using OxyPlot.Annotations;
using OxyPlot.Axes;
using OxyPlot.Series;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.Linq;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using System.Xml;

namespace BrivoVik.WinFormsControls.SessionOverview.StrategyOverview
{
    /// <summary>
    /// A worksheetControl class to wrap up the strategy scoreboard
    /// </summary>
    public class StrategyOverviewWorksheetControl : IUIUpdateControl, IWorksheetControlInternal, IFilterableControl
    {
        /// <summary>
        /// Assigned once in the constructor; almost every property and method here reads or
        /// forwards to it, so it must be non-null before anything else runs.
        /// </summary>
        private StrategyOverview _strategyOverview;
        /// <summary>
        /// Only the base AddStrategyOverviewToScrollableControl assigns this, so an override that
        /// skips base must also override WorksheetControl or that property returns null.
        /// </summary>
        private DoubleBufferedPanel _panel;

        #region Properties

        protected StrategyOverview StrategyOverview { get { return _strategyOverview; } }

        /// <summary>
        /// Delegates with a session length of 6 and a race of 50 laps.
        /// </summary>
        public StrategyOverviewWorksheetControl()
            : this(6, 50)
        {            
        }

        #endregion

        #region Variables

        /// <summary>
        /// Filled by the inner control's BroadcastUIUpdateMessage event; BroadcastUIUpdateMessages
        /// hands out this same list instance rather than a copy.
        /// </summary>
        List<IUIUpdateMessage> _broadcastMessages = new List<IUIUpdateMessage>();
        /// <summary>
        /// Filled by the inner control's SubmitDBInsertMessage event and drained by
        /// GetDatabaseMessages.
        /// </summary>
        List<IUIDbMessage> _broadcastDbMessages = new List<IUIDbMessage>();

        #endregion

        #region Constructors

        /// <summary>
        /// Backing value for WorksheetName and Name.
        /// </summary>
        private string _name = "";

        #endregion

        /// <summary>
        /// Order matters: AddStrategyOverviewToScrollableControl adds the _strategyOverview field,
        /// not its argument, so the field must be assigned first. Because GetStrategyOverview is
        /// virtual and called here, a subclass override runs before the subclass constructor body,
        /// so it cannot rely on the subclass's own constructor-set fields.
        /// </summary>
        public StrategyOverviewWorksheetControl(double aSessionLength, int raceDurationLaps)
        {
            _strategyOverview = GetStrategyOverview(aSessionLength, raceDurationLaps);

            AddStrategyOverviewToScrollableControl(_strategyOverview);

            _strategyOverview.BroadcastUIUpdateMessage += _strategyOverview_BroadcastUIUpdateMessage;
            _strategyOverview.SubmitDBInsertMessage += _strategyOverview_SubmitDBInsertMessage;

            // Assigned to the field directly, so no WorksheetNameChanged event fires during
            // construction.
            _name = "Strategy Overview";
        }

        protected virtual void AddStrategyOverviewToScrollableControl(StrategyOverview aStrategyOverview)
        {
            // Fill docking plus AutoScroll lets the panel show scroll bars when the overview is
            // larger than the visible area.
            _panel = new DoubleBufferedPanel() { Dock = DockStyle.Fill, AutoScroll = true };
            _panel.Controls.Add(_strategyOverview);

            _panel.Scroll += _panel_Scroll;
        }

        private void _panel_Scroll(object sender, ScrollEventArgs se)
        {
            // Only a horizontal scroll while auto-scaling is on switches it off; vertical
            // scrolling leaves the setting unchanged, and nothing here switches it back on.
            if (_strategyOverview != null && _strategyOverview.AutoHorizontalScale == true
                && se.ScrollOrientation == ScrollOrientation.HorizontalScroll)
            {
                _strategyOverview.AutoHorizontalScale = false;
            }
        }

        private void _strategyOverview_SubmitDBInsertMessage(object sender, SubmitDBMessageEventArgs e)
        {
            // Queued, not sent: the message waits until the framework calls GetDatabaseMessages.
            _broadcastDbMessages.Add(e.Message);
        }

        private void _strategyOverview_BroadcastUIUpdateMessage(object sender, BroadcastUIUpdateMessageEventArgs e)
        {
            // Queued until the framework reads BroadcastUIUpdateMessages.
            _broadcastMessages.Add(e.Message);
        }

        /// <summary>
        /// Factory hook so a subclass can supply a derived overview; the base returns a plain
        /// StrategyOverview built from the same two arguments.
        /// </summary>
        protected virtual StrategyOverview GetStrategyOverview(double aSessionLength, int raceDurationLaps)
        {
            return new StrategyOverview(aSessionLength, raceDurationLaps);
        }

        protected void RaiseAddNewWorksheetControlEvent(IWorksheetControl aNewControl)
        {
            // Does nothing when no handler is attached.
            AddNewWorksheet?.Invoke(this, aNewControl);
        }

        #region ControlID
        public Guid ControlID
        {
            // The inner control's ID is reused as this worksheet's ID and as the target of every
            // request built in GetDatabaseRequests.
            get { return _strategyOverview.ControlID; }
        }
        #endregion

        public bool ReinitializationFlag { get; set; }

        #region RequiresPaint

        public bool RequiresPaint
        {
            get { return true; }
        }

        #endregion

        #region RunsInUIThread

        public bool RunsInUIThread
        {
            get { return true; }
        }

        #endregion
        #region UseBulkInitialization
        
        public bool UseBulkInitialization
        {
            get { return true; }
        }

        #endregion

        #region BroadcastUIUpdateMessages

        public List<IUIUpdateMessage> BroadcastUIUpdateMessages()
        {
            // Returns the live list, so later events keep appending to what the caller holds.
            return _broadcastMessages;
        }

        #endregion
        #region GetDatabaseMessages

        public List<IUIDbMessage> GetDatabaseMessages()
        {
            // Copies before clearing, so the caller gets a stable snapshot and each queued message
            // is handed out only once.
            List<IUIDbMessage> retValue = _broadcastDbMessages.ToList();
            _broadcastDbMessages.Clear();
            return retValue;
        }

        #endregion

        #region GetDatabaseRequests

        public virtual DatabaseRequest[] GetDatabaseRequests()
        {
            // Asks for session, lap, stint tyre and team settings data, each with an empty string
            // array and addressed back to the inner control's ID.
            return new DatabaseRequest[] { new DatabaseRequest(eDatabaseRequestType.Session, new string[] { },_strategyOverview.ControlID),
                new DatabaseRequest(eDatabaseRequestType.Lap, new string[] { }, _strategyOverview.ControlID),
                new DatabaseRequest(eDatabaseRequestType.StintTyre, new string[] { }, _strategyOverview.ControlID),
                new DatabaseRequest(eDatabaseRequestType.TeamSettings, new string[] { }, _strategyOverview.ControlID) };
        }

        #endregion

        #region GetInitializationMessages

        public List<IUIUpdateMessage> GetInitializationMessages(Guid aTargetControlID)
        {
            // Returns null rather than an empty list.
            return null;
        }

        #endregion

        public void PaintControl(SessionStatusUIUpdateMessage aSessionUIUpdateMessage, bool aFlashFlag)
        {
            // Painting is done entirely by the inner control; the flash flag is passed through
            // unchanged.
            _strategyOverview.PaintControl(aSessionUIUpdateMessage,aFlashFlag);
        }

        public void ReceiveUIUpdateMessage(IUIUpdateMessage anUpdateMessage)
        {
            _strategyOverview.ReceiveUIUpdateMessage(anUpdateMessage);
        }

        #region IFilterableControl implementation

        public FilterObject FilterObject
        {
            get { return _strategyOverview.FilterObject; }
        }

        public void RefreshFilter()
        {
            // Only raises a flag on the inner control; the actual re-filtering is left to the
            // inner control.
            _strategyOverview.SetRefreshFilterFlag();
        }

        #endregion

        #region events

        public event RequestCloseWorksheetEventHandler? RequestCloseWorksheet;
        public event WorksheetNameChangedEventHandler? WorksheetNameChanged;
        public event AddNewWorksheetEventHandler? AddNewWorksheet;

        #endregion

        #region WorksheetName
        public string WorksheetName
        {
            get { return _name; }
            set 
            {
                // Same-name assignments return early, so WorksheetNameChanged fires only on a real
                // change.
                if (value == _name)
                    return;
                _name = value;
                WorksheetNameChanged?.Invoke(this, value);
            }
        }

        #endregion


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
            // Always false, and the setter ignores the value.
            get { return false; }
            set
            {
            }
        }      

        #region WorkSheetIcon

        public Icon WorksheetIcon
        {
            get { return BrivoVik.WinFormsControls.Properties.Resources.StrategyScoreboard; }
        }

        #endregion

        #region WorksheetControl

        public virtual Control WorksheetControl
        {
            // Hands the framework the scrolling panel, not the overview itself, so the scroll
            // handler stays active.
            get { return _panel; }
        }

        #endregion

        #region Name

        public string Name
        {
            // Alias for WorksheetName, so setting Name also raises WorksheetNameChanged when the
            // value differs.
            get { return WorksheetName; }
            set { WorksheetName = value; }
        }

        #endregion

        #region GetRibbonBar

        public virtual DevComponents.DotNetBar.RibbonBar[] GetRibbonBar()
        {
            // Returns the inner control's four ribbon bars in the order listed here.
            return new DevComponents.DotNetBar.RibbonBar[] { 
                _strategyOverview.rbn_1,
                _strategyOverview.RibbonBar2,
                _strategyOverview.RibbonBar1,
                _strategyOverview.RibbonBar3
            };
        }

        #endregion

        public bool CloseWorksheet()
        {
            // Always reports success after closing the inner control.
            _strategyOverview.Close();
            return true;
        }


        #region SaveToXML

        /// <summary>
        /// Writes one child element under the given parent holding the display settings and two
        /// string lists. Some doubles use the invariant culture and others use the current culture;
        /// LoadFromXML parses each field the same way it was written.
        /// </summary>
        public void SaveToXML(XmlElement parentXMLElement)
        {
            XmlDocument doc = parentXMLElement.OwnerDocument;
            XmlElement myElem = doc.CreateElement("StrategyOverview");

            XMLHelperFunctions.WriteToXML(doc, "RaceDurationSeconds", _strategyOverview.RaceDurationSeconds.ToString(), myElem);
            XMLHelperFunctions.WriteToXML(doc, "HorizontalResolution", _strategyOverview.HorizontalResolution.ToString(), myElem);
            XMLHelperFunctions.WriteToXML(doc, "VerticalResolution", _strategyOverview.VerticalResolution.ToString(), myElem);
            XMLHelperFunctions.WriteToXML(doc, "ShowFutureStints", _strategyOverview.ShowFutureStints.ToString(), myElem);
            XMLHelperFunctions.WriteToXML(doc, "TimeInSeconds", _strategyOverview.TimeInSeconds.ToString(), myElem);
            XMLHelperFunctions.WriteToXML(doc, "ShowAlternateStrategy", _strategyOverview.ShowAlternateStrategy.ToString(), myElem);
            XMLHelperFunctions.WriteToXML(doc, "BlackBackground", _strategyOverview.BlackBackground.ToString(), myElem);
            XMLHelperFunctions.WriteToXML(doc, "OutlineRows", _strategyOverview.OutlineRows.ToString(), myElem);
            XMLHelperFunctions.WriteToXML(doc, "DistanceBased", _strategyOverview.DistanceMode.ToString(), myElem);
            XMLHelperFunctions.WriteToXML(doc, "RaceDuractionLaps", _strategyOverview.RaceDurationLaps.ToString(), myElem);
            XMLHelperFunctions.WriteToXML(doc, "AutoXAxisMode", _strategyOverview.AutoXAxisMode.ToString(), myElem);

            XMLHelperFunctions.WriteToXML(doc, "ColourTyresBySpecification", _strategyOverview.RaceVisualiserOptions.ColourTyresBySpecification.ToString(), myElem);

            XMLHelperFunctions.WriteToXML(doc, "AutoHorizontalScale", _strategyOverview.AutoHorizontalScale.ToString(), myElem);
            XMLHelperFunctions.WriteToXML(doc, "RaceAutoScaleMode", _strategyOverview.RaceAutoScaleMode.ToString(), myElem);
            // Written with the invariant culture, so a value such as 2.5 stays "2.5" under locales
            // that use a decimal comma.
            XMLHelperFunctions.WriteToXML(doc, "AutoScaleWindowSize", _strategyOverview.AutoScaleWindowSize.ToString(CultureInfo.InvariantCulture), myElem);

            XMLHelperFunctions.WriteToXML(doc, "ShowAnnotationLabels", _strategyOverview.ShowAnnotationLabels.ToString(), myElem);
            XMLHelperFunctions.WriteToXML(doc, "ShowAnnotationMarkers", _strategyOverview.ShowAnnotationMarkers.ToString(), myElem);

            XMLHelperFunctions.WriteToXML(doc, "StintColourMode", _strategyOverview.RaceVisualiserOptions.StrategyOverviewStintColourMode.ToString(), myElem);
            XMLHelperFunctions.WriteToXML(doc, "LowerThresholdForHeatMap", _strategyOverview.RaceVisualiserOptions.LowerThresholdForHeatMap.ToString(CultureInfo.InvariantCulture), myElem);
            XMLHelperFunctions.WriteToXML(doc, "DatumForDegradationHeatMap", _strategyOverview.RaceVisualiserOptions.DatumForDegradationHeatMap.ToString(CultureInfo.InvariantCulture), myElem);

            XMLHelperFunctions.SaveListOfStrings(_strategyOverview.RaceVisualiserOptions.ParametersToShow, "ParametersToShow", myElem);
            XMLHelperFunctions.SaveListOfStrings(_strategyOverview.RaceVisualiserOptions.Annotations, "Annotations", myElem);

            // The filter XML below goes to the parent, as a sibling of this element, which is why
            // LoadFromXML passes the parent element to FilterObject.LoadXML.
            parentXMLElement.AppendChild(myElem);

            if (_strategyOverview.FilterObject != null)
            {
                _strategyOverview.FilterObject.SaveXML(parentXMLElement);
            }

            // Called after the append with the new element, so subclass settings are stored inside
            // the same "StrategyOverview" node.
            SaveStrategyOverviewWorksheetControl(myElem);
        }

        /// <summary>
        /// Empty in the base class; override to write extra children into the element passed from
        /// SaveToXML.
        /// </summary>
        protected virtual void SaveStrategyOverviewWorksheetControl(XmlElement aParentElem)
        { }

        /// <summary>
        /// Empty in the base class; called from LoadFromXML once per matching element, after the
        /// built-in settings are applied.
        /// </summary>
        protected virtual void LoadStrategyOverviewWorksheetControl(XmlElement aParentElem)
        { }

        #endregion


        #region LoadFromXML

        /// <summary>
        /// Scans the direct children of the parent for "StrategyOverview" elements and applies each
        /// recognised setting as it is read. Unknown names are skipped. A malformed value makes the
        /// matching Parse call throw, and settings applied before that point stay applied. The two
        /// string lists are gathered first and pushed only after the scan.
        /// </summary>
        public void LoadFromXML(XmlElement parentXMLElement)
        {
            List<string> parametersToShow = new List<string>();
            List<string> annotations = new List<string>();

            // If there are several matching elements, each is processed in turn: later scalar
            // values overwrite earlier ones, and list entries accumulate.
            for (int i = 0; i <= parentXMLElement.ChildNodes.Count - 1; i++)
            {

                if (parentXMLElement.ChildNodes[i].Name == "StrategyOverview")
                {
                    XmlElement thisElem = (XmlElement)parentXMLElement.ChildNodes[i];

                    for (int j = 0; j <= thisElem.ChildNodes.Count - 1; j++)
                    {

                        switch (thisElem.ChildNodes[j].Name)
                        {
                            case "HorizontalResolution":
                                // Parsed with the current culture, matching the culture-less
                                // ToString used in SaveToXML.
                                _strategyOverview.HorizontalResolution = double.Parse(thisElem.ChildNodes[j].InnerText);                                
                                break;
                            case "VerticalResolution":
                                _strategyOverview.VerticalResolution = double.Parse(thisElem.ChildNodes[j].InnerText);                                
                                break;
                            case "ShowFutureStints":
                                _strategyOverview.ShowFutureStints = bool.Parse(thisElem.ChildNodes[j].InnerText);                                
                                break;
                            case "TimeInSeconds":
                                _strategyOverview.TimeInSeconds = bool.Parse(thisElem.ChildNodes[j].InnerText);                                
                                break;
                            case "AutoHorizontalScale":
                                _strategyOverview.AutoHorizontalScale = bool.Parse(thisElem.ChildNodes[j].InnerText);                                
                                break;                            
                            case "ShowAlternateStrategy":
                                _strategyOverview.ShowAlternateStrategy = bool.Parse(thisElem.ChildNodes[j].InnerText);                                
                                break;
                            case "OutlineRows":
                                _strategyOverview.OutlineRows = bool.Parse(thisElem.ChildNodes[j].InnerText);                                
                                break;
                            case "ParametersToShow":
                                // Only collected here; the list is applied after the scan, once
                                // every matching element has been read.
                                XMLHelperFunctions.LoadListOfStrings(parametersToShow, (XmlElement)thisElem.ChildNodes[j]);
                                break;
                            case "Annotations":
                                XMLHelperFunctions.LoadListOfStrings(annotations, (XmlElement)thisElem.ChildNodes[j]);
                                break;
                            case "RaceAutoScaleMode":
                                // Matching is case-sensitive, so the text must be an exact
                                // eModeName as written by ToString in SaveToXML.
                                _strategyOverview.RaceAutoScaleMode =
                                    (eAutoScaleMode)Enum.Parse(typeof(eAutoScaleMode), thisElem.ChildNodes[j].InnerText, false);
                                break;
                            case "AutoScaleWindowSize":
                                // Invariant culture matches SaveToXML, so "2.5" parses the same on
                                // every locale.
                                _strategyOverview.AutoScaleWindowSize = double.Parse(thisElem.ChildNodes[j].InnerText, CultureInfo.InvariantCulture);
                                break; 
                            case "ShowAnnotationMarkers":
                                _strategyOverview.ShowAnnotationMarkers = bool.Parse(thisElem.ChildNodes[j].InnerText);
                                break;
                            case "ShowAnnotationLabels":
                                _strategyOverview.ShowAnnotationLabels = bool.Parse(thisElem.ChildNodes[j].InnerText);
                                break;
                            case "BlackBackground":
                                _strategyOverview.BlackBackground = bool.Parse(thisElem.ChildNodes[j].InnerText);
                                break;
                            case "DistanceBased":
                                _strategyOverview.DistanceMode = bool.Parse(thisElem.ChildNodes[j].InnerText);
                                break;
                            case "AutoXAxisMode":
                                _strategyOverview.AutoXAxisMode = bool.Parse(thisElem.ChildNodes[j].InnerText);
                                break;                           
                            case "ColourTyresBySpecification":
                                _strategyOverview.RaceVisualiserOptions.ColourTyresBySpecification =
                                    bool.Parse(thisElem.ChildNodes[j].InnerText);
                                break;
                            case "StintColourMode":
                                _strategyOverview.RaceVisualiserOptions.StrategyOverviewStintColourMode =
                                    (eStrategyOverviewStintColourMode)Enum.Parse(typeof(eStrategyOverviewStintColourMode), thisElem.ChildNodes[j].InnerText, false);
                                break;
                            case "LowerThresholdForHeatMap":
                                _strategyOverview.RaceVisualiserOptions.LowerThresholdForHeatMap = double.Parse(thisElem.ChildNodes[j].InnerText, CultureInfo.InvariantCulture);
                                break;
                            case "DatumForDegradationHeatMap":
                                _strategyOverview.RaceVisualiserOptions.DatumForDegradationHeatMap = double.Parse(thisElem.ChildNodes[j].InnerText, CultureInfo.InvariantCulture);
                                break;
                        }
                    }

                    LoadStrategyOverviewWorksheetControl(thisElem);                    
                }
            }

            // An empty or absent list leaves the current parameter selection untouched rather than
            // clearing it.
            if (parametersToShow.Count > 0)
            {
                _strategyOverview.RaceVisualiserOptions.UpdateListOfParametersToShow(parametersToShow);                
            }

            if (annotations.Count > 0)
            {
                // Annotations go to both the options object and the overview itself, so both hold
                // the same list.
                _strategyOverview.RaceVisualiserOptions.UpdateListOfAnnotations(annotations);
                _strategyOverview.UpdateListOfAnnotations(annotations);
            }

            if (_strategyOverview.FilterObject != null)
            {
                // Loaded from the parent because SaveToXML wrote the filter beside, not inside,
                // the "StrategyOverview" element; RefreshFilter then flags the inner control to
                // re-apply it.
                _strategyOverview.FilterObject.LoadXML(parentXMLElement);
                RefreshFilter();
            }
        }

        #endregion

        #region GetRibbonBars
        public BrivoVik.Desktop.Definitions.PlugInFramework.HHRibbonBar[] GetRibbonBars()
        {
            // Returns null; the ribbon content comes from GetRibbonBar instead.
            return null;
        }

        #endregion

        #region GetWorksheetProjectControl
        public BeldeVel.ProjectFramework.Definitions.IProjectObject GetWorksheetProjectControl()
        {
            // Returns null.
            return null;
        }

        #endregion
    }

}
