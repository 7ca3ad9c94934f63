/*
 * Plots the selected lap numeric tag values against lap number, one line per car and tag.
 * GetDatabaseRequests asks for car info, session info and the descriptors of the selected tag IDs.
 * HandleUIUpdateMessage builds laps from lap messages and stores tag values from tag messages,
 * rebuilding that tag's series from every stored lap. RefreshFilter then puts on the chart the
 * series of shown cars for the selected tags. The configure dialog and LoadFromXML both replace
 * _currentLapNumericTagIds, set ReinitializationFlag and update the titles.
 */
using BeldeVel.Core.NETStandard.Graphing;
using BeldeVel.Core.NETStandard.Helpers;
using BrivoVik.Core.Definitions.Enums;
using BrivoVik.Core.Definitions.UIUpdate.Implementations;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using BrivoVik.Desktop.Definitions.PlugInFramework;
using BrivoVik.WinFormsControls.Filtering;
using OxyPlot.Series;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using DevComponents.DotNetBar;
using System.Windows.Forms;

namespace BrivoVik.WinFormsControls.Graphing.LapNumericTagGraph
{
    public partial class LapNumericTagGraphControl : BaseCarGraphUserControl<LapNumericTagGraphCar>, IUIUpdateControl, IFilterableControl
    {
        /// <summary>
        /// Every tag definition that the configure dialog offers, also used to look up display
        /// names for titles.
        /// </summary>
        private IEnumerable<LapNumericTagItemDefinition> _lapNumericTagDefinitions;
        protected RennoFenBasicCSVExporter _csvExporter;
        public LapNumericTagGraphControl(IEnumerable<LapNumericTagItemDefinition> lapNumericTagDefinitions)
            : base()
        {
            InitializeComponent();

            Dock = DockStyle.Fill;

            _lapNumericTagDefinitions = lapNumericTagDefinitions;

            _chart.XAxisTitle = "Lap Number";

            _csvExporter = new RennoFenBasicCSVExporter(_chart);
        } 
        /// <summary>
        /// The third request carries the selected tag IDs as strings and is sent with an empty
        /// array when nothing is selected.
        /// </summary>
        public override DatabaseRequest[] GetDatabaseRequests()
        {
            return [
                new DatabaseRequest(
                    eDatabaseRequestType.AllCarInfo,
                    [],
                    ControlID),
                new DatabaseRequest(
                    eDatabaseRequestType.CurrentSessionInfo,
                    [],
                    ControlID),
                new DatabaseRequest(
                    eDatabaseRequestType.LapNumericTimeTypeDescriptors,
                    _currentLapNumericTagIds.Select(x => x.ToString()).ToArray(),
                    ControlID)];
        }
        protected override LapNumericTagGraphCar GetNewCar(CarUIUpdateMessage message)
        {
            LapNumericTagGraphCar car = new LapNumericTagGraphCar(
                aCarID: message.ItemID, 
                aCarColour: message.CarColor, 
                aCategoryID: message.CategoryString,
                aTyreManufacturerID: message.TyreManufacturer);
            return car;
        }
        /// <summary>
        /// Lap messages are dropped when the car is unknown or a lap with the same lap ID is
        /// already stored.
        /// </summary>
        protected override void HandleUIUpdateMessage(IUIUpdateMessage message, bool refreshChart)
        {
            base.HandleUIUpdateMessage(message, refreshChart);

            if (message is LapUIUpdateMessage lapMsg)
            {
                var car = _carManager.GetCarByID(lapMsg.ItemID);

                if (car != null)
                {
                    if (!car.Laps.Values.Any(x => x.LapID == lapMsg.LapID))
                    {
                        // Red flag and all yellow or VSC yellow statuses count as yellow; for
                        // example, RedFlag gives true and any status not listed gives false.
                        bool isYellow = lapMsg.TrackStatus switch
                        {
                            eTrackStatus.RedFlag or eTrackStatus.YellowFlag or eTrackStatus.VSCLocalYellowFlag or eTrackStatus.VSCFullCourseYellowFlag => true,
                            _ => false,
                        };

                        LapNumericTagGraphLap lap = new LapNumericTagGraphLap(
                            car: car,
                            lapId: lapMsg.LapID,
                            lapNumber: lapMsg.LapNumber,
                            stintLapNumber: lapMsg.StintLapNumber,
                            lapTime: lapMsg.Laptime,
                            driverName: lapMsg.DriverName,
                            isInOut: lapMsg.IsInLap || lapMsg.IsOutLap,
                            isYellow: isYellow);

                        // Laps are keyed by lap number, so series points come out in lap order
                        // later. SortedList.Add throws if a different lap with the same lap number
                        // is already stored.
                        car.Laps.Add(lap.LapNumber, lap);

                        if (refreshChart)
                        {
                            RefreshChart();
                        }
                    }
                }
            }
            else if (message is LapNumericTagUIUpdateMessage lapTagMsg)
            {
                var car = _carManager.GetCarByID(lapTagMsg.ItemID);
                if (car != null)
                {
                    // A tag value for a lap that has not arrived yet finds no lap and is
                    // discarded.
                    var lap = car.Laps.Values.FirstOrDefault(x => x.LapID ==  lapTagMsg.LapID);  
                    if (lap != null)
                    {
                        if (!lap.LapNumericTagValues.ContainsKey(lapTagMsg.TagTypeID))
                        {
                            // Insert-or-overwrite: a repeated value for the same tag on the same
                            // lap replaces the earlier one.
                            lap.LapNumericTagValues.Add(lapTagMsg.TagTypeID, 0);
                        }
                        lap.LapNumericTagValues[lapTagMsg.TagTypeID] = lapTagMsg.TagValue;

                        // The first value of a tag for a car creates its series in the car colour,
                        // titled with the car ID. RefreshFilter then runs so the new line can
                        // appear if the tag is selected.
                        if (!car.LapNumericTagSeries.ContainsKey(lapTagMsg.TagTypeID))
                        {
                            HHOxyLineSeries lineSeries = new HHOxyLineSeries
                            {
                                Color = OxyPlotHelpers.GetOxyColor(car.CarColor),
                                Title = car.CarID
                            };
                            car.LapNumericTagSeries.Add(lapTagMsg.TagTypeID, lineSeries);

                            if (refreshChart)
                            {
                                RefreshFilter();
                            }
                        }
                        // The whole series is rebuilt from all laps in lap-number order, skipping
                        // laps without the tag. For example, values on laps 1 and 3 only give
                        // points (1, v1) and (3, v3).
                        car.LapNumericTagSeries[lapTagMsg.TagTypeID].Points.Clear();
                        foreach (var lapX in car.Laps)
                        {
                            if(lapX.Value.LapNumericTagValues.ContainsKey(lapTagMsg.TagTypeID))
                            {
                                car.LapNumericTagSeries[lapTagMsg.TagTypeID].Points.Add(new OxyPlot.DataPoint(lapX.Value.LapNumber, lapX.Value.LapNumericTagValues[lapTagMsg.TagTypeID]));
                            }
                        }

                        // A redraw happens only when the tag is currently selected and the car
                        // passes the filter.
                        if(refreshChart && _currentLapNumericTagIds.Any(x => x == lapTagMsg.TagTypeID) && _filterObject.ShouldCarBeShown(lapTagMsg.ItemID, false))
                        {
                            RefreshChart();
                        }
                    }    
                }
            }
        }
        /// <summary>
        /// After cleanup no ribbon bars are returned.
        /// </summary>
        public override DevComponents.DotNetBar.RibbonBar[] GetRibbonBar()
        {
            if (_cleanupDone)
                return [];

            return [_axisLimitsController.RibbonBar, _lengendController.RibbonBar, _basicControls.rbn_BasicOptions, _csvExporter.rbn_CSVExport, rbn_GraphOptions];
        }
        /// <summary>
        /// Series are added car by car in _cars order, and within each car in the order of the
        /// selected tag IDs. Cars hidden by the filter and tags a car has no series for are
        /// skipped.
        /// </summary>
        public override void RefreshFilter()
        {
            _chart.ClearSeries();

            List<HHOxyLineSeries> seriesToAdd = [];

            foreach (var car in _cars)
            {
                if (_filterObject.ShouldCarBeShown(car.CarID, false))
                {   
                    foreach (var tag in _currentLapNumericTagIds)
                    {
                        if (car.LapNumericTagSeries.ContainsKey(tag))
                        {
                            seriesToAdd.Add(car.LapNumericTagSeries[tag]);
                        }
                    }
                }
            }

            _chart.AddSeriesRange(seriesToAdd);
        }

        /// <summary>
        /// On OK the selection is replaced and a reinitialisation is flagged; on Cancel the current
        /// selection stays as it was.
        /// </summary>
        private void btn_ConfigureGraph_Click(object sender, EventArgs e)
        {
            ConfigureLapNumericTagGraphForm frm = new (_lapNumericTagDefinitions, _currentLapNumericTagIds);
            if (frm.ShowDialog() == DialogResult.OK)
            {
                _currentLapNumericTagIds.Clear();
                _currentLapNumericTagIds.AddRange(frm.GetSelectedLapNumericTags());

                ReinitializationFlag = true;
                UpdateCharTitles();
            }
        }

        /// <summary>
        /// With several tags selected, each found definition overwrites the titles, so the last one
        /// found wins. IDs without a definition are skipped, and an empty selection leaves the
        /// titles unchanged.
        /// </summary>
        private void UpdateCharTitles()
        {
            foreach (var tagId in _currentLapNumericTagIds)
            {
                var definition = _lapNumericTagDefinitions.FirstOrDefault(x => x.ID == tagId);
                if (definition != null)
                {
                    _chart.YAxisTitle = definition.DisplayName;
                    _chart.ChartTitle = definition.DisplayName + " vs. Lap Number";
                }
            }
        }

        public override void SaveToXML(XmlElement parentXMLElement)
        {
            base.SaveToXML(parentXMLElement);

            // IDs are saved as strings under SelectedLapNumericTagIds, the element name
            // LoadFromXML looks for.
            XMLHelperFunctions.SaveListOfStrings(_currentLapNumericTagIds.Select(x => x.ToString()), "SelectedLapNumericTagIds", parentXMLElement);
        }

        /// <summary>
        /// Guid.Parse throws on a stored string that is not a valid GUID. ReinitializationFlag and
        /// the titles are set even when no SelectedLapNumericTagIds element is present.
        /// </summary>
        public override void LoadFromXML(XmlElement parentXMLElement)
        {
            base.LoadFromXML(parentXMLElement);

            foreach (XmlNode childXMLNode in parentXMLElement.ChildNodes)
            {
                if (childXMLNode.Name == "SelectedLapNumericTagIds")
                {
                    List<string> fromXML = [];
                    XMLHelperFunctions.LoadListOfStrings(fromXML, (XmlElement)childXMLNode);

                    _currentLapNumericTagIds.Clear();
                    _currentLapNumericTagIds.AddRange(fromXML.Select(x => Guid.Parse(x)));
                }
            }

            ReinitializationFlag = true;
            UpdateCharTitles();
        }

        /// <summary>
        /// Explicit interface implementation that maps the filter's Name onto the control's own
        /// Name.
        /// </summary>
        string IFilterableControl.Name { get => Name; set => Name = value; }
    }
}
