/*
 * Holds lists of best-lap sector data, plus a small holder for an integer power mode, as plain
 * data objects with no base message class. The four lists sit side by side, one per kind of sector
 * or trap, and Clear empties all of them in one call.
 */
using System.Collections.Generic;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using BrivoVik.Core.Definitions.Enums;
using System.Diagnostics.CodeAnalysis;
using BeldeVel.Core;
using Newtonsoft.Json;

namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
{
    public class BestLapBestSectorsInformation
    {
        /// <summary>
        /// Starts every list empty rather than null, so Clear and Add work at once on a default
        /// instance.
        /// </summary>
        public BestLapBestSectorsInformation()
        {
            SectorTimesFromBestLap = new List<BestSectorTimeInfo>();
            NonTrackSectorsFromBestLap = new List<BestSectorTimeInfo>();
            SpeedSectorsFromBestLap = new List<BestSectorTimeInfo>();
            SpeedTrapsFromBestLap = new List<BestSectorTimeInfo>();
        }

        /// <summary>
        /// Stores the given list references as they are, with no copy; a null argument leaves that
        /// property null and makes Clear throw a NullReferenceException.
        /// </summary>
        public BestLapBestSectorsInformation(List<BestSectorTimeInfo> sectorTimesFromBestLap, List<BestSectorTimeInfo> nonTrackSectorsFromBestLap, List<BestSectorTimeInfo> speedSectorsFromBestLap, List<BestSectorTimeInfo> speedTrapsFromBestLap)
        {
            SectorTimesFromBestLap = sectorTimesFromBestLap;
            NonTrackSectorsFromBestLap = nonTrackSectorsFromBestLap;
            SpeedSectorsFromBestLap = speedSectorsFromBestLap;
            SpeedTrapsFromBestLap = speedTrapsFromBestLap;
        }

        public List<BestSectorTimeInfo> SectorTimesFromBestLap { get; set; }

        public List<BestSectorTimeInfo> NonTrackSectorsFromBestLap { get; set; }

        public List<BestSectorTimeInfo> SpeedSectorsFromBestLap { get; set; }
        public List<BestSectorTimeInfo> SpeedTrapsFromBestLap { get; set; }
        /// <summary>
        /// Empties the lists in place, so any other object holding the same list instances sees
        /// them emptied too.
        /// </summary>
        public void Clear()
        {
            SectorTimesFromBestLap.Clear();
            NonTrackSectorsFromBestLap.Clear();
            SpeedSectorsFromBestLap.Clear();
            SpeedTrapsFromBestLap.Clear();

        }
    }

    public class BestLapExtraInfo
    {
        public BestLapExtraInfo() { }

        public BestLapExtraInfo(int powerMode)
        {
            PowerMode = powerMode;
        }

        public int PowerMode
        {
            get; set;
        }
    }
}
