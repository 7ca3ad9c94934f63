/*
 * Shows championship points per car: the points held before this race, the points earned from the
 * current position, and the total after. Messages come in through ReceiveUIUpdateMessage and are
 * routed by type. Position messages store the overall or class position and then recompute every
 * car. A championship parameters message replaces the position-to-points table and also recomputes
 * every car. Starting points live in _pointsBeforeThisRace, are saved to and loaded from XML, and
 * are copied onto matching rows when a car is added and after loading. UseClassPositions picks
 * which position is looked up, and PointsAsInteger is pushed to each row's display.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Xml;
using DevComponents.DotNetBar;
using DevComponents.DotNetBar.SuperGrid;
using BeldeVel.Core.NETStandard.Helpers;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using BrivoVik.WinFormsControls.ElementConfiguration;
using BrivoVik.WinFormsControls.Scoreboards.ScoreboardDataContainers;

namespace BrivoVik.WinFormsControls.Scoreboards.ScoreboardControls
{
    public class ChampionshipPointsScoreboardControl : BaseScoreboardControl<ChampionshipPointsScoreboardDataContainer>
    {
        private UICarManager<ChampionshipPointsScoreboardDataContainer> _uiCarManager;

        /// <summary>
        /// Maps a finishing position to points; it stays null until a parameters message arrives,
        /// and a position with no entry scores 0.
        /// </summary>
        private Dictionary<int, double> _championshipPointsStructure;

        private bool _useClassPositions;

        private bool _pointsAsInteger;

        protected AdvBindingList<ChampionshipPointsScoreboardDataContainer> _list;

        /// <summary>
        /// Starting points per car, matched to rows by comparing each entry's Key with the car ID.
        /// </summary>
        private List<KeyValuePair<double>> _pointsBeforeThisRace = new List<KeyValuePair<double>>();

        public bool UseClassPositions
        {
            get => _useClassPositions;
            set
            {
                // Setting the same value raises no change notification.
                if (_useClassPositions == value) { return; }

                _useClassPositions = value;

                // Changing this does not recompute points by itself; the new choice applies at the
                // next recalculation.
                OnPropertyChanged("UseClassPositions");
            }
        }

        public bool PointsAsInteger
        {
            get => _pointsAsInteger;
            set
            {
                if (_pointsAsInteger == value) {return;}

                _pointsAsInteger = value;

                // Existing rows are updated before listeners are notified; rows added later get
                // the flag through the factory.
                UpdateCarsPointsAsInteger();

                OnPropertyChanged("PointsAsInteger");
            }
        }
        /// <summary>
        /// Returns the field itself, so callers edit the same list that
        /// ResetInitialPointsForAllCars and SaveToXML read.
        /// </summary>
        public List<KeyValuePair<double>> PointsBeforeThisRace => _pointsBeforeThisRace;

        protected override ChampionshipPointsScoreboardDataContainer GetNewDataContainer()
        {
            return null;
        }

        public ChampionshipPointsScoreboardControl()
        {

            _list = new AdvBindingList<ChampionshipPointsScoreboardDataContainer>(new DefaultScoreboardSorter(ListSortDirection.Ascending), "Position", ListSortDirection.Ascending);

            // The factory passes the current _pointsAsInteger, so new rows match the setting at
            // the time they are added.
            _uiCarManager = new UICarManager<ChampionshipPointsScoreboardDataContainer>(Color.White, _list, x => new ChampionshipPointsScoreboardDataContainer(x.ItemID, x.CarColor, x.CategoryString, x.CarMake, _pointsAsInteger), x => AddNewItem(x));

            ScoreboardDGV<ChampionshipPointsScoreboardDataContainer> scoreboardDGV = new ScoreboardDGV<ChampionshipPointsScoreboardDataContainer>(_list, "", x => _uiCarManager.GetCategoryColour(x), true, false, false);

            SetListAndDGV(_list, scoreboardDGV);

            SetAppearanceOptions();

            InitializeFiltering();
        }


        public void ReceiveUIUpdateMessage(IUIUpdateMessage aMessage)
        {
            if (aMessage is BulkRefreshDataUIUpdateMessage)
            {
                // Inner messages of a bulk refresh are dispatched with anAllowRefresh false.
                foreach (var msg in ((BulkRefreshDataUIUpdateMessage)aMessage).ListOfUIUpdateMessages)
                {
                    ReceiveUIUpdateMessage(msg, false);
                }
            }
            else
            {
                ReceiveUIUpdateMessage(aMessage, true);
            }

        }

        private void UpdateCarsPointsAsInteger()
        {
            foreach (var car in _list.OriginalList)
            {
                car.ChangeDisplayPointsAsInteger(_pointsAsInteger);
            }

        }

        public void ReceiveUIUpdateMessage(IUIUpdateMessage aMessage, bool anAllowRefresh)
        {
            if (aMessage is CarUIUpdateMessage)
            {
                HandleCarUIUpdateMessage((CarUIUpdateMessage)aMessage);
                return;
            }

            if (aMessage is CategoryUIUpdateMessage)
            {
                HandleCategoryUIUpdateMessage((CategoryUIUpdateMessage)aMessage);
                return;
            }

            if (aMessage is ResetUIUpdateMessage)
            {
                HandleResetUIUpdateMessage();
                _uiCarManager.HandleResetUIUpdateMessage();
                return;
            }

            if (aMessage is PositionUIUpdateMessage)
            {
                // The car manager handles the position before the points are recomputed.
                _uiCarManager.HandlePositionUIUpdateMessage((PositionUIUpdateMessage)aMessage);
                HandlePositionUIUpdateMessage((PositionUIUpdateMessage)aMessage);
                return;
            }

            if (aMessage is ChampionshipParametersUIUpdateMessage)
            {
                HandleChampionshipParametersUIUpdateMessage((ChampionshipParametersUIUpdateMessage)aMessage);
                return;
            }

            if (aMessage is UserOptionsUIUpdateMessage)
            {
                HandleUserOptionsUIUpdateMessage((UserOptionsUIUpdateMessage)aMessage);
                return;
            }
        }

        private void HandleChampionshipParametersUIUpdateMessage(ChampionshipParametersUIUpdateMessage aMessage)
        {
            // Replacing the table recomputes every row; a null table turns each recalculation into
            // a no-op.
            _championshipPointsStructure = aMessage.ChampionshipPointsStructure;
            RecalculatePointsForAllCars();
        }

        private void HandlePositionUIUpdateMessage(PositionUIUpdateMessage aMessage)
        {
            if (aMessage.PosType == PositionUIUpdateMessage.PositionType.Overall)
            {

                var car = _list.OriginalList.FirstOrDefault(x => x.CarID == aMessage.ItemID);
                if (car != null)
                {
                    UpdateTimeDataTypeValue(car.Position, car, "Position", aMessage.Position);

                    // Every car is recomputed, not only the one whose position changed.
                    RecalculatePointsForAllCars();
                }

            }

            else // class position updated
            {
                var car = _list.OriginalList.FirstOrDefault(x => x.CarID == aMessage.ItemID);
                if (car != null)
                {
                    // The class position is written straight to the row, without going through
                    // UpdateTimeDataTypeValue.
                    car.PositionInClass = aMessage.Position;
                    RecalculatePointsForAllCars();
                }
            }
        }

        private void HandleCategoryUIUpdateMessage(CategoryUIUpdateMessage aMessage)
        {
            _uiCarManager.HandleCategoryUIUpdateMessage(aMessage);
        }

        private void HandleCarUIUpdateMessage(CarUIUpdateMessage aMessage)
        {
            if (_uiCarManager.HandleCarUIUpdateMessage(aMessage) == eCarMessageResult.ItemAdded)
            {
                // Starting points are reapplied to all rows on every add, which gives the new row
                // its value if it has an entry.
                ResetInitialPointsForAllCars();

                //This is the first car to be added, so need to do a refresh of the datagrid.
                if (_list.OriginalList.Count == 1)
                {
                    ResetBS();
                }
            }
        }

        /// <summary>
        /// Rows with no entry keep their current PointsBefore, and entries for car IDs without a
        /// row are skipped.
        /// </summary>
        public void ResetInitialPointsForAllCars()
        {
            foreach (var item in _pointsBeforeThisRace)
            {
                var car = _list.OriginalList.FirstOrDefault(x => x.CarID == item.Key);
                if (car != null)
                {
                    UpdateTimeDataTypeValue(car.PointsBefore, car, "PointsBefore", item.Value);
                }
            }
        }

        public virtual void RecalculatePointsForAllCars()
        {
            foreach (var car in _list.OriginalList)
            {
                RecalculatePointsForCar(car);
            }
        }

        protected int GetPosition(ChampionshipPointsScoreboardDataContainer aCar)
        {
            // The overall position is cast to int, so any fractional part is dropped.
            return _useClassPositions ? aCar.PositionInClass : (int)aCar.Position.Value;
        }

        /// <summary>
        /// For example, with a table of {1: 25, 2: 18}, position 2 returns 18 and position 3
        /// returns 0.
        /// </summary>
        protected double GetPointsForThisRace(int position)
        {
            if (_championshipPointsStructure == null) return 0;
            if (!_championshipPointsStructure.ContainsKey(position)) return 0;

            return _championshipPointsStructure[position];
        }

        protected virtual void RecalculatePointsForCar(ChampionshipPointsScoreboardDataContainer aCar)
        {
            // With no table, existing points are left as they are rather than set to zero.
            if (_championshipPointsStructure == null) return;

            int position = GetPosition(aCar);

            double ptsThis = GetPointsForThisRace(position);

            UpdateTimeDataTypeValue(aCar.PointsThisRace, aCar, "PointsThisRace", ptsThis);

            // Double.MaxValue marks a car with no starting points; PointsBefore 100 plus 18 gives
            // 118, while the marker gives just 18.
            if (aCar.PointsBefore.Value != Double.MaxValue)
            {
                double ptsAfter = aCar.PointsBefore.Value + ptsThis;
                UpdateTimeDataTypeValue(aCar.PointsAfter, aCar, "PointsAfter", ptsAfter);
            }
            else
            {
                UpdateTimeDataTypeValue(aCar.PointsAfter, aCar, "PointsAfter", ptsThis);
            }
        }

        public override void SaveToXML(XmlElement parentXMLElement)
        {
            // The base state is written first, then the starting points in their own element, then
            // the two flags as child elements.
            base.SaveToXML(parentXMLElement);

            XmlElement newElement = parentXMLElement.OwnerDocument.CreateElement("StartingChampionshipPoints");
            parentXMLElement.AppendChild(newElement);

            XMLHelperFunctions.SaveISaveableList(_pointsBeforeThisRace, newElement, "StartingChampionshipPoint");

            XmlDocument doc = parentXMLElement.OwnerDocument;
            XMLHelperFunctions.WriteToXML(doc, "UseClassPositions", UseClassPositions.ToString(), parentXMLElement);
            XMLHelperFunctions.WriteToXML(doc, "PointsAsInteger", PointsAsInteger.ToString(), parentXMLElement);
        }

        public override void LoadFromXML(XmlElement parentXMLElement)
        {
            base.LoadFromXML(parentXMLElement);

            foreach (XmlElement childNode in parentXMLElement.ChildNodes)
            {
                switch (childNode.Name)
                {
                    case "StartingChampionshipPoints":
                        // The starting points are loaded into the existing list object, which
                        // PointsBeforeThisRace also returns.
                        XMLHelperFunctions.LoadISaveableList(_pointsBeforeThisRace, childNode, "StartingChampionshipPoint");
                        break;

                    case "UseClassPositions":
                        // Text that does not parse leaves the setting unchanged; continue and
                        // break have the same effect here.
                        if (!Boolean.TryParse(childNode.InnerText, out bool aBool)) { continue; }
                        UseClassPositions = aBool;
                        break;

                    case "PointsAsInteger":
                        if (Boolean.TryParse(childNode.InnerText, out bool bBool))
                        {
                            // Assigning through the property pushes the flag to existing rows and
                            // raises the change notification.
                            PointsAsInteger = bBool;
                        }
                        break;
                }
            }

            // Applies the loaded starting points to any rows already in the list.
            ResetInitialPointsForAllCars();
        }

    }


}
