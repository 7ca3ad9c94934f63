using OxyPlot;

namespace BrivoVik.WinFormsControls.GpsData
{
    /// <summary>
    /// A lap of a car as the trace draws it, solid unless set otherwise.
    /// </summary>
    public class LapToPlotModel
    {
        public LapToPlotModel(GpsSpeedCarModel aCar, GpsSpeedLapModel aLap)
        {
            Car = aCar;
            Lap = aLap;
        }

        public GpsSpeedCarModel Car { get; }

        public GpsSpeedLapModel Lap { get; }

        public LineStyle LineStyle { get; set; } = LineStyle.Solid;
    }
}
