/*
 * Builds a series from a stint's enabled laps, ordered from fastest to slowest fuel-corrected lap
 * time. With CalculateAverage set, each entry is the mean of the fastest k laps; otherwise the
 * entries are the sorted times themselves.
 */
using System.Collections.Generic;
using System.Linq;

namespace BrivoVik.WinFormsControls.SessionOverview.StintAnalysis
{
    public class StintAnalysisRaisingAverage
    {
        public List<StintLapV2> Laps { get; set; }

        public bool CalculateAverage { get; set; } = true;

        public List<double> RaisingAverageData { get; set; } = new List<double>();

        public StintAnalysisRaisingAverage(List<StintLapV2> aLaps)
        {
            Laps = aLaps;
        }

        public void UpdateRaisingAverageList()
        {
            // Disabled laps are excluded, and no enabled laps gives an empty list. Example: times
            // 97, 90 and 92 sort to 90, 92, 97, giving averages 90, 91 and 93.
            List<double> data = Laps.Where(x => x.Enabled).OrderBy(x => x.FuelCorrectedLapTime)
                .Select(x => x.FuelCorrectedLapTime).ToList();

            RaisingAverageData.Clear();

            if (CalculateAverage)
            {
                double sumSoFar = 0;

                for (int i = 0; i < data.Count(); i++)
                {
                    sumSoFar += data[i];
                    RaisingAverageData.Add(sumSoFar / (i + 1));
                }
            }
            else
            {
                RaisingAverageData.AddRange(data);
            }
        }
    }
}
