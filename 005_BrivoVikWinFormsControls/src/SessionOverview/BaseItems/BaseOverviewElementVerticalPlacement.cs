/*
 * Holds where a bar sits vertically within a row, as two fractions of the row height: its top
 * offset and its height.
 */
namespace BrivoVik.WinFormsControls.SessionOverview.BaseItems
{
    public class BaseOverviewElementVerticalPlacement
    {
        public BaseOverviewElementVerticalPlacement(double aStartPositionRatio, double aHeightRatio)
        {
            StartPositionRatio = aStartPositionRatio;
            HeightRatio = aHeightRatio;
        }

        public double StartPositionRatio { get; set; }
        public double HeightRatio { get; set; }
    }
}
