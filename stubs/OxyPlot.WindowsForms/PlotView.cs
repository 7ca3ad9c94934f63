// Stand-in for OxyPlot.WindowsForms.PlotView: a control that shows a PlotModel, drawn with System.Drawing through
// GraphicsRenderContext, and passes mouse down/move/up/wheel to its controller (PlotController by default) as OxyPlot
// input, so the model's pan, zoom, tracker and the callers' own bindings work.
using System.Drawing;
using System.Windows.Forms;

namespace OxyPlot.WindowsForms
{
    /// <summary>
    /// Hosts a PlotModel. Setting Model detaches the old model and attaches this view. Painting
    /// renders the model, then any zoom rectangle, then the tracker text. Mouse input is turned
    /// into OxyPlot events for ActualController. Keyboard input is not passed on, unlike OxyPlot's
    /// PlotView, which hands key presses to its controller, so the controller's key bindings have
    /// no effect here.
    /// </summary>
    public class PlotView : Control, IPlotView
    {
        private PlotModel model;
        private IController defaultController;
        private OxyRect? zoomRectangle;
        private TrackerHitResult tracker;

        public PlotView()
        {
            DoubleBuffered = true;
            PanCursor = Cursors.Hand;
            ZoomRectangleCursor = Cursors.SizeNWSE;
            ZoomHorizontalCursor = Cursors.SizeWE;
            ZoomVerticalCursor = Cursors.SizeNS;
        }

        public PlotModel Model
        {
            get => model;
            set
            {
                if (model == value) return;
                ((IPlotModel)model)?.AttachPlotView(null);
                model = value;
                ((IPlotModel)model)?.AttachPlotView(this);
                InvalidatePlot(true);
            }
        }

        public IController Controller { get; set; }
        public Cursor PanCursor { get; set; }
        public Cursor ZoomRectangleCursor { get; set; }
        public Cursor ZoomHorizontalCursor { get; set; }
        public Cursor ZoomVerticalCursor { get; set; }

        public PlotModel ActualModel => model;
        Model IView.ActualModel => model;
        public IController ActualController => Controller ?? (defaultController ??= new PlotController());
        public OxyRect ClientArea => new OxyRect(0, 0, ClientSize.Width, ClientSize.Height);

        public void InvalidatePlot(bool updateData = true)
        {
            ((IPlotModel)model)?.Update(updateData);
            Invalidate();
        }

        public void HideTracker() { tracker = null; Invalidate(); }
        public void ShowTracker(TrackerHitResult trackerHitResult) { tracker = trackerHitResult; Invalidate(); }
        public void HideZoomRectangle() { zoomRectangle = null; Invalidate(); }
        public void ShowZoomRectangle(OxyRect rectangle) { zoomRectangle = rectangle; Invalidate(); }
        public void SetClipboardText(string text) => Clipboard.SetText(text);

        public void SetCursorType(CursorType cursorType)
        {
            Cursor = cursorType switch
            {
                CursorType.Pan => PanCursor,
                CursorType.ZoomRectangle => ZoomRectangleCursor,
                CursorType.ZoomHorizontal => ZoomHorizontalCursor,
                CursorType.ZoomVertical => ZoomVerticalCursor,
                _ => Cursors.Arrow,
            };
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            if (model == null) return;
            e.Graphics.Clear(BackColor);
            using (var rc = new GraphicsRenderContext(e.Graphics))
            {
                ((IPlotModel)model).Render(rc, ClientArea);
                if (zoomRectangle is OxyRect r)
                    rc.DrawRectangle(r, OxyColor.FromAColor(40, OxyColors.Black), OxyColors.Black, 1, EdgeRenderingMode.Automatic);
                if (tracker != null)
                    rc.DrawText(tracker.Position, tracker.ToString(), OxyColors.Black, null, 12, 500, 0, HorizontalAlignment.Left, VerticalAlignment.Bottom, null);
            }
        }

        protected override void OnMouseDown(MouseEventArgs e)
        {
            base.OnMouseDown(e);
            Focus();
            Capture = true;
            ActualController.HandleMouseDown(this, ToDown(e));
        }

        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);
            ActualController.HandleMouseMove(this, new OxyMouseEventArgs { Position = new ScreenPoint(e.X, e.Y), ModifierKeys = Keys() });
        }

        protected override void OnMouseUp(MouseEventArgs e)
        {
            base.OnMouseUp(e);
            Capture = false;
            ActualController.HandleMouseUp(this, new OxyMouseEventArgs { Position = new ScreenPoint(e.X, e.Y), ModifierKeys = Keys() });
        }

        protected override void OnMouseEnter(EventArgs e)
        {
            base.OnMouseEnter(e);
            ActualController.HandleMouseEnter(this, new OxyMouseEventArgs { ModifierKeys = Keys() });
        }

        protected override void OnMouseLeave(EventArgs e)
        {
            base.OnMouseLeave(e);
            ActualController.HandleMouseLeave(this, new OxyMouseEventArgs { ModifierKeys = Keys() });
        }

        protected override void OnMouseWheel(MouseEventArgs e)
        {
            base.OnMouseWheel(e);
            ActualController.HandleMouseWheel(this, new OxyMouseWheelEventArgs { Delta = e.Delta, Position = new ScreenPoint(e.X, e.Y), ModifierKeys = Keys() });
        }

        private OxyMouseDownEventArgs ToDown(MouseEventArgs e) => new OxyMouseDownEventArgs
        {
            ChangedButton = e.Button switch
            {
                MouseButtons.Left => OxyMouseButton.Left,
                MouseButtons.Middle => OxyMouseButton.Middle,
                MouseButtons.Right => OxyMouseButton.Right,
                MouseButtons.XButton1 => OxyMouseButton.XButton1,
                MouseButtons.XButton2 => OxyMouseButton.XButton2,
                _ => OxyMouseButton.None,
            },
            ClickCount = e.Clicks,
            Position = new ScreenPoint(e.X, e.Y),
            ModifierKeys = Keys(),
        };

        private static OxyModifierKeys Keys()
        {
            var keys = OxyModifierKeys.None;
            if ((ModifierKeys & System.Windows.Forms.Keys.Shift) != 0) keys |= OxyModifierKeys.Shift;
            if ((ModifierKeys & System.Windows.Forms.Keys.Control) != 0) keys |= OxyModifierKeys.Control;
            if ((ModifierKeys & System.Windows.Forms.Keys.Alt) != 0) keys |= OxyModifierKeys.Alt;
            return keys;
        }
    }
}
