/*
 * Tracks where each car last crossed a timing point and orders the cars on track. Flying-sector
 * messages update a car's latest sector index and exit time, and lap messages keep its two latest
 * start/finish times. The comparison reads those sector values, so messages must be handled before
 * sorting for the order to be current. The manager keeps the caller's list and changes its items
 * in place.
 */
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;

using System;
using System.Collections.Generic;
using System.ComponentModel.Design.Serialization;
using System.Linq;

namespace BrivoVik.WinFormsControls.LiveCrossingOrder
{
    public class OnTrackOrderManager<T> where T: IOnTrackOrderedCar
    {
        private IList<T> _cars;

        public OnTrackOrderManager(IList<T> cars)
        {
            _cars = cars;
        }

        /// <summary>
        /// Returns true only when a flying-sector message matches a car ID; other sector modes and
        /// unknown IDs return false.
        /// </summary>
        public bool HandleSectorUIUpdateMessage(SectorUIUpdateMessage aMessage)
        {
            if (aMessage.SectorMode == BrivoVik.Core.Definitions.Enums.eSectorTypes.FlyingSector)
            {
                foreach (var car in _cars)
                {
                    if (car.CarID == aMessage.ItemID)
                    {
                        car.LastSectorIndexCrossing = aMessage.NextSectorIndex;
                        car.LastSectorTimeCrossing = aMessage.SectorExitTime;
                        return true;
                    }
                }
            }

            return false;
        }

        public void HandleLapUIUpdateMessage(LapUIUpdateMessage message)
        {
            var currentCar = _cars.FirstOrDefault(x => x.CarID == message.ItemID);
            if (currentCar is null)
            {
                return;
            }
            // Shifts the previous crossing back one slot so that SFCrossing1 holds the newest time
            // and SFCrossing2 the one before.
            currentCar.SFCrossing2 = currentCar.SFCrossing1;
            currentCar.SFCrossing1 = message.ElapsedTime;
        }

        public Comparison<T> CompareCarsForOnTrackOrder
        {
            get
            {
                return (p1, p2) =>
                {
                    // Cars that are not stopped always sort ahead of cars that are stopped.
                    if (p1.IsStoppedOnTrack != p2.IsStoppedOnTrack)
                    {
                        if (!p1.IsStoppedOnTrack)
                        {
                            return -1;
                        }
                        else
                        {
                            return 1;
                        }
                    }

                    // Within the same sector, the earlier exit time sorts first.
                    if (p1.LastSectorIndexCrossing == p2.LastSectorIndexCrossing)
                    {
                        return p1.LastSectorTimeCrossing.CompareTo(p2.LastSectorTimeCrossing);
                    }
                    else
                    {
                        // The negation puts the higher sector index first; for example, index 3
                        // sorts before index 2.
                        return -1 * p1.LastSectorIndexCrossing.CompareTo(p2.LastSectorIndexCrossing);                        
                    }
                };
            }
        }
    }
}
