using OxyPlot;
using OxyPlot.Annotations;
using OxyPlot.Axes;

namespace BrivoVik.WinFormsControls.GpsData
{
    /// <summary>
    /// A line along the bottom of one stacked Y axis, across the X axis, so the channels of the
    /// live telemetry layout read as separate strips.
    /// </summary>
    public class YAxisSeparatorAnnotation : Annotation
    {
        private readonly Axis _xAxis;
        private readonly Axis _yAxis;

        public YAxisSeparatorAnnotation(Axis anXAxis, Axis aYAxis)
        {
            _xAxis = anXAxis;
            _yAxis = aYAxis;
            XAxisKey = anXAxis.Key;
            YAxisKey = aYAxis.Key;
        }

        public OxyColor Color { get; set; } = OxyColors.Gray;

        public override void Render(IRenderContext rc)
        {
            double y = _yAxis.Transform(_yAxis.ActualMinimum);
            double left = _xAxis.Transform(_xAxis.ActualMinimum);
            double right = _xAxis.Transform(_xAxis.ActualMaximum);
            // Axes not laid out yet give no position.
            if (double.IsNaN(y) || double.IsNaN(left) || double.IsNaN(right))
                return;

            rc.DrawLine(new[] { new ScreenPoint(left, y), new ScreenPoint(right, y) }, Color, 1, EdgeRenderingMode.Automatic);
        }
    }
}
