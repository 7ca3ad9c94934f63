/*
 * Groups the data exported for one session: two integer settings, lists of cars, categories and
 * flag segments, and the overall best, all set once through the constructor.
 */
namespace BrivoVik.WinFormsControls.Export
{
    public class SessionDataExport
    {
        public int XBestCount{ get; }
        public int XPercentPercentage{ get; }
        public List<CarExport> Cars { get; }
        public List<CategoryExport> Categories { get; }
        public List<FlagSegmentExport> FlagSegments { get; }
        public BestOverallExport BestOverall { get; }

        /// <summary>
        /// The lists are stored as passed, not copied, so later changes made by the caller show
        /// through these getters.
        /// </summary>
        public SessionDataExport(int xBestCount, int xPercentPercentage, List<CarExport> cars, List<CategoryExport> categories, BestOverallExport bestOverall, List<FlagSegmentExport> flagSegments)
        {
            this.XBestCount = xBestCount;
            this.XPercentPercentage = xPercentPercentage;
            this.Cars = cars;
            this.Categories = categories;
            this.BestOverall = bestOverall;
            FlagSegments = flagSegments;
        }
    }
}
