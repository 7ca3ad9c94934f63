using BrivoVik.WinFormsControls.ElementConfiguration;
using OxyPlot;

namespace BrivoVik.WinFormsControls.Graphing
{
    /// <summary>
    /// Represents a Car in a graph
    /// </summary>
    public abstract class BaseCarGraphCar : BaseUICar, IDisposable
    {
        /// <summary>
        /// The car ID fills both of the first two base parameters.
        /// </summary>
        public BaseCarGraphCar(string aCarID, Color aCarColour, string aCategoryID, string aTyreManufacturerID)
                              : base(aCarID, aCarID, aCarColour, aCategoryID, aTyreManufacturerID)
        {

        }

        /// <summary>
        /// Colour: and UseFixedColour can not be changed by this method
        /// </summary>
        /// <param name="lineThickness"></param>
        /// <param name="lineStyle"></param>
        public abstract bool UpdateSeriesAppearance(double lineThickness, LineStyle lineStyle);

        /// <summary>
        /// Empty here; CloseWorksheet calls it on each car, so override it to release per-car
        /// resources.
        /// </summary>
        public virtual void Dispose()
        {
           
        }
    }
}
