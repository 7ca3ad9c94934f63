/*
 * Holds one manufacturer's row in a manufacturers championship table, with its position, its
 * points before and this race, and a computed total.
 */
using System.ComponentModel;

namespace BrivoVik.WinFormsControls.Scoreboards.ScoreboardDataContainers
{
    public class ManufacturersChampionshipDataContainer : IIdentifiableDataContainer, INotifyColumnChanged
    {
        public ManufacturersChampionshipDataContainer(string name)
        {
            Manufacturer = name;
        }

        public int Position { get; set; }

        private string _manufacturer = "";
        public string Manufacturer
        {
            get { return _manufacturer; }
            set
            {
                _manufacturer = value;
            }

        }

        public double PointsBefore { get; set;}
        
        public double PointsThisRace { get; set; }

        [DisplayName("Total Points")]
        public double PointsAfter => PointsThisRace + PointsBefore; 
        
        [Browsable(false)]
        public string ItemID
        {
            // The row ID is the position number, so the ID changes whenever Position changes,
            // while SecondarySortID stays the manufacturer name.
            get { return Position.ToString(); }
        }

        [Browsable(false)]
        public string SecondarySortID
        {
            get { return Manufacturer;}
        }

        [Browsable(false)]
        public bool IsRowHightLighted { get; set; } = false;

        public event NotifyColumnChangedEventEventHandler NotifyColumnChangedEvent;
        public void RaiseNotifyColumnChangedEvent(string aName)
        {
            // Nothing in this class calls this method, so a change to Position or the points
            // raises no event unless the caller raises it.
            NotifyColumnChangedEvent?.Invoke(aName);
        }
    }
}
