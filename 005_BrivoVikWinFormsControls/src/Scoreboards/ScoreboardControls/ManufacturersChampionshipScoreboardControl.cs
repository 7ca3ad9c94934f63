/*
 * Tracks race cars from UI update messages and shows a manufacturers' championship table, with one
 * row per manufacturer holding points from earlier rounds and points from the current race. Car
 * messages go to a car manager that shares the _cars list with this control. Each new car make is
 * mapped to a manufacturer name through _manufacturersLookUp. Position and championship-parameter
 * messages trigger a full points recount. Changing the category filter, excluded cars or mode
 * rebuilds the lookup, then the rows, then previous points, then race points, in that order.
 * Manufacturer mappings and previous points are saved to and restored from XML.
 */
using DevComponents.DotNetBar;
using DevComponents.DotNetBar.Controls;
using DevComponents.DotNetBar.SuperGrid;
using BeldeVel.Core.NETStandard.Helpers;
using BeldeVel.Core.WinForms.Helpers;
using BrivoVik.Core.Definitions.Enums;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using BrivoVik.WinFormsControls.ElementConfiguration;
using BrivoVik.WinFormsControls.Scoreboards.ScoreboardDataContainers;
using BrivoVik.WinFormsControls.Scoreboards.ScoreboardDataContainers.ChampionshipScoreboard;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Linq;
using System.Xml;

namespace BrivoVik.WinFormsControls.Scoreboards.ScoreboardControls
{
    public class ManufacturersChampionshipScoreboardControl : BaseScoreboardControl<ManufacturersChampionshipDataContainer>
    {
        /// <summary>
        /// Rows shown in the grid, one per distinct manufacturer. The sorter is built with the
        /// "Position" property, which OrderManufacturersByPoints assigns.
        /// </summary>
        private AdvBindingList<ManufacturersChampionshipDataContainer> myList;

        private ScoreboardDGV<ManufacturersChampionshipDataContainer> myDGV;

        /// <summary>
        /// Shares the _cars list with this control, so cars the manager adds become visible here.
        /// The factory builds a new points container from each new car's ID, colour, category and
        /// make.
        /// </summary>
        private UICarManager<ChampionshipPointsScoreboardDataContainer> _uiCarManager;

        /// <summary>
        /// Maps a car make to the manufacturer name shown in the table. Several makes may map to
        /// the same name. Apart from loading from XML, a make is added only from a car that passes
        /// IsCarAllowedForCalculation.
        /// </summary>
        private Dictionary<string, string> _manufacturersLookUp = new Dictionary<string, string>();
        /// <summary>
        /// Maps a finishing position to points. It stays null until a championship-parameters
        /// message arrives, and while it is null every points lookup returns 0.
        /// </summary>
        private Dictionary<int, double>? _championshipPointsStructure = null;
        private List<ChampionshipPointsScoreboardDataContainer> _cars = new List<ChampionshipPointsScoreboardDataContainer>();
        /// <summary>
        /// Every make seen, paired with its display manufacturer and matched by
        /// DefaultManufacturer. It is persisted to XML, so renamed mappings survive reloads and are
        /// reused when the make appears again.
        /// </summary>
        private List<ChampionshipManufacturerItem> _manufacturersList = new List<ChampionshipManufacturerItem>();
        /// <summary>
        /// An empty string means cars of every category count.
        /// </summary>
        private string _allowedCategory = "";
        /// <summary>
        /// Car numbers left out of the calculation; they are only applied in WEC mode.
        /// </summary>
        private HashSet<string> _excludedCars = new HashSet<string>();

        /// <summary>
        /// Points each manufacturer carried into this race, matched to rows by manufacturer name.
        /// </summary>
        private List<ManufacturersChampionshipPointsItem> _previousManufacturersPoints = new List<ManufacturersChampionshipPointsItem>();
        private eChampionshipScoreboardMode _championshipMode = eChampionshipScoreboardMode.IMSAManufacturers;

        public ManufacturersChampionshipScoreboardControl()
        {
            myList = new AdvBindingList<ManufacturersChampionshipDataContainer>(new DefaultScoreboardSorter(ListSortDirection.Ascending), "Position",
                new ManufacturersChampionshipDataContainer(""));
            myDGV = new ScoreboardDGV<ManufacturersChampionshipDataContainer>(
                myList,
                "\\g",
                (x) =>
                {
                    return GetManufacturerColour(x);
                },
                true, false, false);

            _uiCarManager = new UICarManager<ChampionshipPointsScoreboardDataContainer>(Color.White, _cars,
              (x) => new ChampionshipPointsScoreboardDataContainer(x.ItemID, x.CarColor, x.CategoryString, x.CarMake, false), null);

            myList.FilterAllSortCategoies = true;

            SetListAndDGV(myList, myDGV);
            SetAppearanceOptions();
            InitializeFiltering();
        }

        /// <summary>
        /// Rebuilds the rows from scratch, adding one row per distinct mapped name; for example
        /// makes A and B both mapped to X give a single row X. The new rows carry none of the
        /// earlier values, which is why every caller then runs UpdatePreviousPoints and
        /// UpdateManufacturerPoints.
        /// </summary>
        public void UpdateVisibleList()
        {
            myList.Clear();
            foreach (string manufacturer in _manufacturersLookUp.Values)
            {
                if (!myList.Any(x => x.Manufacturer == manufacturer))
                {
                    AddNewItem(new ManufacturersChampionshipDataContainer(manufacturer));
                }
            }
        }

        /// <summary>
        /// The lookup is cleared and refilled because cars outside the new category must drop out
        /// of it. Passing false avoids a full rebuild for each car, and a single rebuild follows
        /// the loop.
        /// </summary>
        public void ChangeAllowedCategory(string allowedCategories)
        {
            _allowedCategory = allowedCategories;
            _manufacturersLookUp.Clear();
            foreach (ChampionshipPointsScoreboardDataContainer car in _cars)
            {
                UpdateManufacturersFromCar(car, false);
            }
            UpdateVisibleList();
            UpdatePreviousPoints();
            UpdateManufacturerPoints();
        }

        public void ChangeExcludedCars(string excludedCars)
        {
            _excludedCars.Clear();

            if (!string.IsNullOrEmpty(excludedCars))
            {
                // Splits on commas or semicolons, drops empty pieces and trims each one; for
                // example "7, 8;;9" gives 7, 8 and 9.
                string[] listOfCars = excludedCars.Split(new char[] { ',', ';' }, StringSplitOptions.RemoveEmptyEntries);
                foreach (var item in listOfCars)
                {
                    _excludedCars.Add(item.Trim());
                }
            }
            // Exclusions change which cars pass IsCarAllowedForCalculation, so the lookup must be
            // rebuilt from the remaining cars.
            _manufacturersLookUp.Clear();
            foreach (ChampionshipPointsScoreboardDataContainer car in _cars)
            {
                UpdateManufacturersFromCar(car, false);
            }
            UpdateVisibleList();
            UpdatePreviousPoints();
            UpdateManufacturerPoints();

        }

        /// <summary>
        /// The mode decides whether exclusions apply, so the set of counted cars, and with it the
        /// lookup, can change.
        /// </summary>
        public void ChangeChampionshipMode(eChampionshipScoreboardMode mode)
        {
            _championshipMode = mode;
            _manufacturersLookUp.Clear();

            foreach (ChampionshipPointsScoreboardDataContainer car in _cars)
            {
                UpdateManufacturersFromCar(car, false);
            }
            UpdateVisibleList();
            UpdatePreviousPoints();
            UpdateManufacturerPoints();
        }

        public void UpdateManufacturerPoints()
        {
            // Counts only cars whose make is mapped and that pass the category and exclusion
            // checks. Both switch branches consume this lazy query.
            IEnumerable<ChampionshipPointsScoreboardDataContainer> carsToAssessForPoints = _cars.Where(x => _manufacturersLookUp.ContainsKey(x.CarMake) && IsCarAllowedForCalculation(x));

            switch (_championshipMode)
            {
                case eChampionshipScoreboardMode.IMSAManufacturers:
                    {
                        // IMSA: orders all counted cars by class position and maps each car to its
                        // manufacturer. Distinct keeps the first occurrence, so each manufacturer
                        // is ranked by its best car. For example, A in P1, B in P2 and A in P3
                        // give [A, B], so A scores position-1 points and B position-2 points.
                        List<string> positionsInRace = carsToAssessForPoints.OrderBy(x => x.PositionInClass).Select(y => _manufacturersLookUp[y.CarMake]).Distinct().ToList();

                        int currentPosition = 1;
                        foreach (var manuf in positionsInRace)
                        {
                            ManufacturersChampionshipDataContainer? manufacturerInTable = myList.FirstOrDefault(x => x.Manufacturer == manuf);
                            if (manufacturerInTable != null)
                            {
                                manufacturerInTable.PointsThisRace = GetPointsForThisRace(currentPosition);
                                // The rank advances only when a matching row exists, so a name
                                // with no row does not take up a points position.
                                currentPosition++;
                            }

                        }
                        break;
                    }
                case eChampionshipScoreboardMode.WECManufacturers:

                    {

                        List<ChampionshipPointsScoreboardDataContainer> carsToAssess = carsToAssessForPoints.ToList();

                        Dictionary<ChampionshipPointsScoreboardDataContainer, double> positionPoints = new Dictionary<ChampionshipPointsScoreboardDataContainer, double>();

                        // WEC: ranks cars within each category as 1, 2, 3… in class-position
                        // order. Points depend on that order, not on the raw PositionInClass
                        // value.
                        foreach (var item in carsToAssess.GroupBy(x => x.Category))
                        {
                            int currentPosition = 1;
                            foreach (ChampionshipPointsScoreboardDataContainer car in item.OrderBy(x => x.PositionInClass))
                            {
                                positionPoints[car] = GetPointsForThisRace(currentPosition);
                                currentPosition++;
                            }

                        }

                        foreach (ManufacturersChampionshipDataContainer manufacturer in myList)
                        {
                            // Gathers this manufacturer's counted cars across all categories, best
                            // class position first. Only the first two contribute; for example,
                            // cars worth 25, 18 and 15 give 43.
                            IOrderedEnumerable<ChampionshipPointsScoreboardDataContainer> carsInClass = carsToAssess.Where(x => _manufacturersLookUp[x.CarMake] == manufacturer.Manufacturer).OrderBy(x => x.PositionInClass);
                            double pointsForThisManufactuerer = 0;
                            int position = 0;
                            foreach (ChampionshipPointsScoreboardDataContainer car in carsInClass)
                            {
                                if (position >= 2)
                                {
                                    break;
                                }
                                pointsForThisManufactuerer += positionPoints[car];
                                position++;
                            }
                            manufacturer.PointsThisRace = pointsForThisManufactuerer;
                        }

                        break;
                    }
                case eChampionshipScoreboardMode.Cars:
                    // The Cars mode has no manufacturer calculation and throws if selected.
                    throw new NotSupportedException();
            }
            // Race points changed, so the table ranking is recomputed.
            OrderManufacturersByPoints();
        }

        /// <summary>
        /// The category filter applies in every mode, while the excluded-number check applies only
        /// in WEC mode. Numbers must match exactly, after the trimming done in ChangeExcludedCars.
        /// </summary>
        private bool IsCarAllowedForCalculation(ChampionshipPointsScoreboardDataContainer car)
        {
            if (!string.IsNullOrEmpty(_allowedCategory) && _allowedCategory != car.Category)
            {
                return false;
            }
            if (_championshipMode == eChampionshipScoreboardMode.WECManufacturers)
            {
                if (_excludedCars.Contains(car.CarNumber))
                {
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Opens a modal editor on the current previous-points list and replaces it only when the
        /// dialog returns OK. Race points are left as they are, and only the previous points and
        /// the ranking are refreshed.
        /// </summary>
        public void EditPreviousPoints()
        {
            var frm = new AdditionalForms.ManufacturerChampionshipStartingPointsForm(_previousManufacturersPoints);
            var res = frm.ShowDialog();
            if (res == System.Windows.Forms.DialogResult.OK)
            {
                _previousManufacturersPoints = frm.ManufacturerPoints;
                UpdatePreviousPoints();
            }
        }

        /// <summary>
        /// A manufacturer with no saved entry starts from 0.
        /// </summary>
        public void UpdatePreviousPoints()
        {
            foreach (ManufacturersChampionshipDataContainer manufacturer in myList)
            {
                ManufacturersChampionshipPointsItem? previousPoints = _previousManufacturersPoints.FirstOrDefault(x => x.Item == manufacturer.Manufacturer);
                if (previousPoints == null)
                {
                    manufacturer.PointsBefore = 0;
                }
                else
                {
                    manufacturer.PointsBefore = previousPoints.Points;
                }
            }
            OrderManufacturersByPoints();
        }

        /// <summary>
        /// Assigns 1-based positions by PointsAfter, highest first. OrderByDescending is stable, so
        /// tied rows keep their current list order.
        /// </summary>
        private void OrderManufacturersByPoints()
        {
            IOrderedEnumerable<ManufacturersChampionshipDataContainer> orderedList = myList.OrderByDescending(x => x.PointsAfter);
            int currentPosition = 1;
            foreach (ManufacturersChampionshipDataContainer item in orderedList)
            {
                item.Position = currentPosition;
                currentPosition++;
            }
        }

        public Color GetManufacturerColour(string manufacturerId)
        {
            return Color.White;
        }

        /// <summary>
        /// Stores per-car points for the car's class position. It does nothing until a points table
        /// exists.
        /// </summary>
        private void RecalculatePointsForCar(ChampionshipPointsScoreboardDataContainer car)
        {
            if (_championshipPointsStructure == null) { return; }

            car.PointsThisRace.SetValue(GetPointsForThisRace(car.PositionInClass));
        }

        /// <summary>
        /// Positions missing from the table score 0; for example, with {1:25, 2:18}, position 3
        /// gives 0.
        /// </summary>
        protected double GetPointsForThisRace(int position)
        {
            if (_championshipPointsStructure == null) { return 0; }

            if (_championshipPointsStructure.ContainsKey(position))
            {
                return _championshipPointsStructure[position];
            }
            return 0;
        }

        /// <summary>
        /// Refreshes every car's own points first, then the manufacturer totals and ranking.
        /// </summary>
        private void RecalculatePointsForAllCars()
        {
            foreach (ChampionshipPointsScoreboardDataContainer car in _cars)
            {
                RecalculatePointsForCar(car);
            }
            UpdateManufacturerPoints();
        }

        protected override ManufacturersChampionshipDataContainer? GetNewDataContainer()
        {
            return null;
        }

        protected override eSectorTypes GetSectorListColumns()
        {
            return eSectorTypes.ClassPosition | eSectorTypes.POSchange | eSectorTypes.DistanceToNextCar | eSectorTypes.LeaderDifference;
        }

        /// <summary>
        /// A bulk message is unpacked and each inner message is handled with false; a single
        /// message is handled with true.
        /// </summary>
        public void ReceiveUIUpdateMessage(IUIUpdateMessage aMessage)
        {
            if (aMessage is BulkRefreshDataUIUpdateMessage)
            {
                foreach (IUIUpdateMessage item in ((BulkRefreshDataUIUpdateMessage)aMessage).ListOfUIUpdateMessages)
                {
                    ReceiveUIUpdateMessage(item, false);
                }
            }
            else
            {
                ReceiveUIUpdateMessage(aMessage, true);
            }
        }

        public void ReceiveUIUpdateMessage(IUIUpdateMessage aMessage, bool anAllowRefresh)
        {
            if (aMessage is CarUIUpdateMessage)
            {
                HandleCarUIUpdateMessage((CarUIUpdateMessage)aMessage);
            }
            else if (aMessage is ResetUIUpdateMessage)
            {
                // The reset is applied both to this control and to the shared car list held by the
                // manager.
                HandleResetUIUpdateMessage();
                _uiCarManager.HandleResetUIUpdateMessage();
            }
            else if (aMessage is PositionUIUpdateMessage)
            {
                _uiCarManager.HandlePositionUIUpdateMessage((PositionUIUpdateMessage)aMessage);
                HandlePositionUIUpdateMessage((PositionUIUpdateMessage)aMessage);
            }
            else if (aMessage is ChampionshipParametersUIUpdateMessage)
            {
                HandleChampionshipParametersUIUpdateMessage((ChampionshipParametersUIUpdateMessage)aMessage);
            }
            else if (aMessage is UserOptionsUIUpdateMessage)
            {
                HandleUserOptionsUIUpdateMessage((UserOptionsUIUpdateMessage)aMessage);
            }
        }

        private void HandlePositionUIUpdateMessage(PositionUIUpdateMessage aMessage)
        {
            // Class positions go into PositionInClass, which drives all points. Overall positions
            // are stored in Position. Both cases recount every car.
            if (aMessage.PosType == PositionUIUpdateMessage.PositionType.Category)
            {
                ChampionshipPointsScoreboardDataContainer? uiCar = _cars.FirstOrDefault(x => x.CarID == aMessage.ItemID);
                if (uiCar != null)
                {
                    uiCar.PositionInClass = aMessage.Position;
                    RecalculatePointsForAllCars();
                }


            }
            else
            {
                ChampionshipPointsScoreboardDataContainer? Scar = _cars.FirstOrDefault(x => x.CarID == aMessage.ItemID);
                if (Scar != null)
                {
                    Scar.Position.SetValue(aMessage.Position);
                    RecalculatePointsForAllCars();
                }
            }
        }

        private void HandleChampionshipParametersUIUpdateMessage(ChampionshipParametersUIUpdateMessage aMessage)
        {
            // A new points table changes every value, so everything is recomputed.
            _championshipPointsStructure = aMessage.ChampionshipPointsStructure;
            RecalculatePointsForAllCars();
        }

        /// <summary>
        /// The manager adds or updates the car first; NoChange stops processing here. A newly added
        /// car or a changed make can introduce a new make, so the lookup is checked in those cases.
        /// </summary>
        private void HandleCarUIUpdateMessage(CarUIUpdateMessage carMessage)
        {
            eCarMessageResult distributionCode =
            _uiCarManager.HandleCarUIUpdateMessage(carMessage);

            if (distributionCode == eCarMessageResult.NoChange)
            {
                return;
            }

            bool refresh = false;

            if (distributionCode == eCarMessageResult.ItemAdded)
            {
                refresh = true;
            }

            // First relies on the manager having placed this car in the shared _cars list; it
            // throws if the car is absent.
            ChampionshipPointsScoreboardDataContainer uiCar = _cars.First(x => x.CarID == carMessage.ItemID);
            if (uiCar.CarMake != carMessage.CarMake)
            {
                // The old make stays in the lookup and is not removed.
                uiCar.CarMake = carMessage.CarMake;
                refresh = true;
            }
            if (refresh)
            {
                UpdateManufacturersFromCar(uiCar, true);
            }
        }

        /// <summary>
        /// Registers a make only the first time an allowed car shows it. A saved mapping from
        /// _manufacturersList is reused when one exists; otherwise the make becomes its own
        /// manufacturer and is recorded for saving. With forceRefresh, the rows and points are
        /// rebuilt only when a make was actually added.
        /// </summary>
        private void UpdateManufacturersFromCar(ChampionshipPointsScoreboardDataContainer car, bool forceRefresh)
        {
            if (!IsCarAllowedForCalculation(car))
            {
                return;
            }

            if (!_manufacturersLookUp.ContainsKey(car.CarMake))
            {
                ChampionshipManufacturerItem? item = _manufacturersList.FirstOrDefault(x => x.DefaultManufacturer == car.CarMake);
                _manufacturersLookUp.Add(car.CarMake, item == null ? car.CarMake : item.Manufacturer);
                if (item == null)
                {
                    _manufacturersList.Add(new ChampionshipManufacturerItem(car.CarMake, car.CarMake));
                }

                if (forceRefresh)
                {
                    UpdateVisibleList();
                    UpdatePreviousPoints();
                    UpdateManufacturerPoints();
                }
            }
        }


        /// <summary>
        /// Writes the base settings, then a Manufacturers element holding the make mappings and a
        /// ManufacturersPoints element holding the previous points.
        /// </summary>
        override public void SaveToXML(XmlElement parentXMLElement)
        {
            base.SaveToXML(parentXMLElement);

            XmlElement manufList = parentXMLElement.OwnerDocument.CreateElement("Manufacturers");
            parentXMLElement.AppendChild(manufList);
            _manufacturersList.Cast<ISaveableToXML>().ToList().SaveISaveableList(manufList, "Manuf");

            XmlElement manufPointsList = parentXMLElement.OwnerDocument.CreateElement("ManufacturersPoints");
            parentXMLElement.AppendChild(manufPointsList);
            _previousManufacturersPoints.Cast<ISaveableToXML>().ToList().SaveISaveableList(manufPointsList, "previousManuf");
        }

        /// <summary>
        /// Child elements are recognised by name, and any other names are ignored. Saved mappings
        /// are written into the lookup with the indexer, so a repeated make overwrites the earlier
        /// entry rather than throwing. The lookup is not cleared first.
        /// </summary>
        override public void LoadFromXML(XmlElement parentXMLElement)
        {
            base.LoadFromXML(parentXMLElement);

            foreach (XmlElement element in parentXMLElement.ChildNodes)
            {
                switch (element.Name)
                {
                    case "Manufacturers":
                        List<ChampionshipManufacturerItem> savedManufacturers = new List<ChampionshipManufacturerItem>();
                        savedManufacturers.LoadISaveableList(element, "Manuf");
                        _manufacturersList.Clear();
                        foreach (ChampionshipManufacturerItem manufacturer in savedManufacturers)
                        {
                            _manufacturersList.Add(manufacturer);
                            _manufacturersLookUp[manufacturer.DefaultManufacturer] = manufacturer.Manufacturer;
                        }
                        break;

                    case "ManufacturersPoints":
                        List<ManufacturersChampionshipPointsItem> savedPoints = new List<ManufacturersChampionshipPointsItem>();

                        savedPoints.LoadISaveableList(element, "previousManuf");
                        _previousManufacturersPoints.Clear();
                        foreach (ManufacturersChampionshipPointsItem point in savedPoints)
                        {
                            _previousManufacturersPoints.Add(point);
                        }
                        break;
                }
            }

            // Recounts car and manufacturer points, then reapplies the loaded previous points. The
            // rows themselves are not rebuilt here.
            RecalculatePointsForAllCars();
            UpdatePreviousPoints();
        }


    }
}
