/*
 * Models one rectangular bar on a session overview row and paints it with System.Drawing. A caller
 * first runs UpdatePanelDimensions with the shared options and the row's Y offset. That call turns
 * either a time span or a lap span into a pixel width, height and top-left point, and keeps them
 * in private fields. PaintDrawableElement, or Draw with the options given at construction, then
 * fills and outlines that rectangle and passes on to HandleAdditionalDrawing for subclass detail.
 * Hit testing and the IInteractiveShape members read the same stored rectangle, so they reflect
 * the last dimension update. Virtual hooks with empty bodies let subclasses add drawing, moving,
 * resizing and click handling.
 */
using BeldeVel.Core.NETStandard.Logging;
using BeldeVel.Core.WinForms.Helpers;
using BeldeVel.Core.WinForms.InteractiveShapes;
using BrivoVik.Core.Definitions;
using BrivoVik.Core.Definitions.Enums;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using NLog;
using System;
using System.Drawing;
using System.Windows;
using System.Windows.Forms;
using Point = System.Drawing.Point;

namespace BrivoVik.WinFormsControls.SessionOverview.BaseItems
{
    public abstract class BaseOverviewElement<IDTType, OptionsType> : IInteractiveShape where OptionsType : IBaseOverviewOptions
    {
        #region Properties

        /// <summary>
        /// Not used by the drawing code here; the owner copies its own value into every element in
        /// its list when its TrackLength is set.
        /// </summary>
        public double TrackLength { get; set; }

        protected OptionsType Options
        {
            get { return myOptions; }
        }

        public IDTType ID
        {
            get { return myID; }
        }

        public double StartTime
        {
            get { return myStartTime; }
            set { myStartTime = value; }
        }

        public double EndTime
        {
            get { return myCurrentEndTime; }
            set { myCurrentEndTime = value; }
        }

        public int StartingLap
        {
            get { return myStartingLap; }
            set { myStartingLap = value; }
        }

        public int NumberOfLaps
        {
            get { return myNumberOfLaps; }
            set { myNumberOfLaps = value; }
        }

        /// <summary>
        /// Pixel X of the bar's right edge. Returns 0 while the element is unplaced, which the code
        /// marks with a top-left of exactly (0,0), so a bar really placed at that point reads the
        /// same way.
        /// </summary>
        public float RightMostCoordinate
        {
            get
            {
                if (myTopLeftLocation == default(PointF)) return 0f;
                return myTopLeftLocation.X + myWidth;
            }
        }

        protected float LeftMostCoordinate
        {
            get { return myTopLeftLocation.X; }
        }

        protected float Width
        {
            get { return myWidth; }
        }

        protected float Height
        {
            get { return myHeight; }
        }

        protected float TopMostCoordinate
        {
            get { return myTopLeftLocation.Y; }
        }

        public BaseOverviewElementVerticalPlacement BaseOverviewElementType
        {
            get { return myType; }
            set { myType = value; }
        }

        public Color DrawingColour { get; set; }

        public bool Visible { get; set; } = true;

        #endregion

        #region Data Members

        /// <summary>
        /// These statics are read from the global settings once per closed generic type. Every
        /// element of that type shares them, so HandleUserOptionsUIUpdateMessage on any one element
        /// overwrites the lap-time flag for all of them.
        /// </summary>
        private static readonly ExtendedLogger _logger = NLog.LogManager.LogFactory.GetCurrentClassLogger<ExtendedLogger>();
        protected static bool _lapTimeAsSpeed = BrivoVikCoreGlobals.ShowLapTimesAsSpeed;
        protected static eUnitsScheme _unitScheme = BrivoVikCoreGlobals.UnitScheme;

        private IDTType myID;
        private double myStartTime;
        private double myCurrentEndTime;
        /// <summary>
        /// The default placement fills the whole row: it starts at the row top (ratio 0) and takes
        /// the full row height (ratio 1).
        /// </summary>
        private BaseOverviewElementVerticalPlacement myType = new BaseOverviewElementVerticalPlacement(0, 1);
        private int myStartingLap;
        private int myNumberOfLaps;
        private OptionsType myOptions;
        private float myWidth;
        private float myHeight;
        private PointF myTopLeftLocation;

        #endregion

        #region Public Methods

        /// <summary>
        /// Start, end and lap fields stay zero until they are set through the properties. With
        /// those values the bar gets zero width in Time mode and is unplaced in Distance mode, so
        /// it is not painted.
        /// </summary>
        public BaseOverviewElement(IDTType anID, OptionsType anOptions, double trackLength)
        {
            myID = anID;
            myOptions = anOptions;

            TrackLength = trackLength;
        }

        /// <summary>
        /// Time-span form. Laps stay zero, so in Distance mode this element stays unplaced until
        /// StartingLap and NumberOfLaps are set.
        /// </summary>
        public BaseOverviewElement(IDTType anID, double aStartTime, double anEndTime, OptionsType anOptions, double trackLength)
    {
      myID = anID;
      myStartTime = aStartTime;
      myCurrentEndTime = anEndTime;
      myType = new BaseOverviewElementVerticalPlacement(0, 1);
      myOptions = anOptions;

      TrackLength = trackLength;
    }

        /// <summary>
        /// Full form. It also takes a vertical placement, so the bar can fill only a band of the
        /// row.
        /// </summary>
        public BaseOverviewElement(IDTType anID, double aStartTime, double anEndTime,int startingLap,int numberOfLaps,OptionsType anOptions,BaseOverviewElementVerticalPlacement aType, double trackLength)
        {
            myID = anID;
            myStartTime = aStartTime;
            myCurrentEndTime = anEndTime;
            myType = aType;
            myOptions = anOptions;
            myStartingLap = startingLap;
            myNumberOfLaps = numberOfLaps;

            TrackLength = trackLength;
    }

        /// <summary>
        /// The base version returns DrawingColour and ignores the options. Subclasses override it
        /// to pick a colour from element state or options.
        /// </summary>
        public virtual Color GetDrawingColour(OptionsType anOptions)
        {
            return DrawingColour;
        }

        /// <summary>
        /// Runs from UpdatePanelDimensionsInternal only when the computed width differs from the
        /// stored one. At that moment Width already holds the new value, but Height and the
        /// location still hold the previous ones.
        /// </summary>
        protected virtual void HandleElementWidthChanged()
        {
        }

        public virtual void HandleUserOptionsUIUpdateMessage(UserOptionsUIUpdateMessage userOptionsMessage)
        {
            _lapTimeAsSpeed = userOptionsMessage.SpeedAsLapTime;
        }

        /// <summary>
        /// Recomputes the bar's rectangle for the current axis mode. A zero or negative scale
        /// returns at once and keeps the previous rectangle. Time mode uses end minus start as the
        /// span; if end is before start, the element is marked unplaced. Distance mode uses the lap
        /// count and starting lap; zero or fewer laps marks it unplaced. Any other mode throws, and
        /// the message names the mode from the construction-time options rather than from
        /// anOptions.
        /// </summary>
        public virtual void UpdatePanelDimensions(OptionsType anOptions, double aYOffset)
        {
            if (anOptions.XAxisScaling <= 0)
            {
				return;
            }

            switch (anOptions.XAxisMode)
            {
                case eXAxisMode.Time:
                {
                    if (myCurrentEndTime < myStartTime)
                    {
                        myTopLeftLocation = default(PointF);
                        return;
                    }

                    UpdatePanelDimensionsInternal(anOptions, aYOffset, myCurrentEndTime - myStartTime, myStartTime);
                    break;
                }
                case eXAxisMode.Distance:
                {
                    if (myNumberOfLaps <= 0)
                    {
                        myTopLeftLocation = default(PointF);
                        return;
                    }

                    UpdatePanelDimensionsInternal(anOptions,aYOffset,myNumberOfLaps, myStartingLap);
                    break;
                }
                default:
                {
                    throw new NotImplementedException($"BaseOverviewElement does not have an implemention for eXAxisMode {myOptions.XAxisMode}");
                }
            }


        }

        /// <summary>
        /// Worked example in Time mode with scaling 30, ElementsXOffset 80, HeightForRow 50 and the
        /// default placement. Start 120 and end 180 give width 60/30 = 2 px, X = 80 + 120/30 = 84,
        /// height 50 and Y = aYOffset. XAxisScaling is a divisor, so a larger value squeezes bars
        /// narrower.
        /// </summary>
        private void UpdatePanelDimensionsInternal(OptionsType anOptions, double aYOffset, double newWidth, double startingXValue)
        {
            double width = newWidth * (1/anOptions.XAxisScaling);
            // This is an exact comparison against the stored float. The hook fires only on a
            // change, and that includes the first update away from width 0.
            if (width != myWidth)
            {
                myWidth = (float)width;
                HandleElementWidthChanged();
            }
            
            // HeightRatio sets the bar's share of the row height and StartPositionRatio its offset
            // from the row top. For example, ratios 0.5 and 0.5 on a 50 px row give a 25 px bar
            // that starts 25 px down.
            myHeight = (float)(anOptions.HeightForRow * myType.HeightRatio);
            myTopLeftLocation = new PointF((float)(anOptions.ElementsXOffset + (startingXValue * (1 / anOptions.XAxisScaling))), (float)(aYOffset + (anOptions.HeightForRow * myType.StartPositionRatio)));
        }

        protected virtual void HandleAdditionalDrawing(Graphics g, Color aTextColour, OptionsType anOptions)
        {

        }

        /// <summary>
        /// Uses a 2 px border only when this bar is selected and highlighting is on, and 1 px
        /// otherwise. It reads the construction-time options, not the ones passed to painting.
        /// </summary>
        protected virtual float GetBorderWidth()
        {
            return IsSelected && myOptions.HighlightSelectedElements ? 2 : 1;
        }

        public virtual void PaintDrawableElement(Graphics g, OptionsType anOptions)
        {
            // Skips painting while the element is unplaced, or when its width or height is zero,
            // negative, infinite or NaN, so FillRectangle and DrawRectangle are reached only with
            // a positive, finite size.
            if (myTopLeftLocation == default(PointF) || myWidth <= 0 || myHeight <= 0 || double.IsInfinity(myWidth) || double.IsNaN(myWidth) || double.IsInfinity(myHeight) || double.IsNaN(myHeight))
            {
                return;
            }
            try
            {
                Color elementColour = GetDrawingColour(anOptions);
                Color borderColor = GetBorderColour(anOptions);
                // Both branches draw the same fill (alpha 235 over the element colour) and the
                // same opaque border. They differ only in the text colour handed to
                // HandleAdditionalDrawing: black when the helper picks black text for the fill,
                // white otherwise.
                if (ColorFunctionsWinForms.GetTextColor(elementColour) == Color.Black)
                {
                    using (SolidBrush brush = new SolidBrush(Color.FromArgb(235, elementColour.R, elementColour.G, elementColour.B)))
                    {
                        g.FillRectangle(brush, myTopLeftLocation.X, myTopLeftLocation.Y, myWidth, myHeight);
                    }

                    using (Pen pen = new Pen(Color.FromArgb(255, borderColor.R, borderColor.G, borderColor.B), GetBorderWidth()))
                    {
                        g.DrawRectangle(pen, myTopLeftLocation.X, myTopLeftLocation.Y, myWidth, myHeight);
                    }
                    HandleAdditionalDrawing(g,Color.Black, anOptions);
                }
                else
                {
                    using (SolidBrush brush = new SolidBrush(Color.FromArgb(235, elementColour.R, elementColour.G, elementColour.B)))
                    {
                        g.FillRectangle(brush, myTopLeftLocation.X, myTopLeftLocation.Y, myWidth, myHeight);
                    }
                    using (Pen pen = new Pen(Color.FromArgb(255, borderColor.R, borderColor.G, borderColor.B), GetBorderWidth()))
                    {
                        g.DrawRectangle(pen, myTopLeftLocation.X, myTopLeftLocation.Y, myWidth, myHeight);
                    }
                    HandleAdditionalDrawing(g, Color.White, anOptions);
                }
            }
            catch (Exception e)
            {
                // Drawing errors are logged with the rectangle values and not rethrown, so the
                // owner's loop in PaintChildren goes on to the next element.
                _logger.Error(e, "{400C5BA4-396D-42F9-A2B8-B071A753E6E3}", $"Error in PaintDrawableElement myTopLeftLocation: {myTopLeftLocation.X}, {myTopLeftLocation.Y}; width: {myWidth}; height: {myHeight}");
            }
        }

        /// <summary>
        /// Returns a white border on a black background and a black border otherwise.
        /// </summary>
        protected virtual Color GetBorderColour(OptionsType anOptions)
        {
            if (anOptions.BlackBackground)
            {
                return Color.White;
            }

            return Color.Black;
        }

        /// <summary>
        /// Truncates the float geometry to whole pixels. Hit testing and BoundingRect both use this
        /// rectangle.
        /// </summary>
        protected Rectangle GetMyBoundingRectangle()
        {
            return new Rectangle((int)myTopLeftLocation.X, (int)myTopLeftLocation.Y, (int)myWidth, (int)myHeight);
        }

        /// <summary>
        /// Returns the truncated top-left point that Location reports.
        /// </summary>
        protected Point GetMyLocation(int aYOffset)
        {
            return new Point((int)myTopLeftLocation.X, (int)myTopLeftLocation.Y);
        }

        #endregion

        #region InteractiveShape

        public bool Dragging { get; set; }

        public Point MouseOffset { get; set; }

        public bool IsSelected { get; set; }

        public eDraggingMode DraggingMode { get; set; }

        /// <summary>
        /// Reading returns the last computed top-left. Setting forwards to SetNewLocation, which is
        /// empty here, so unless a subclass overrides it the position changes only through
        /// UpdatePanelDimensions.
        /// </summary>
        public Point Location
        {
            get { return GetMyLocation(50); }
            set { SetNewLocation(value); }
        }

        public virtual void SetNewLocation(Point aPoint)
        {
        }

        /// <summary>
        /// Drawing path for the interface. It paints with the options passed at construction.
        /// </summary>
        public void Draw(Graphics g)
        {
            PaintDrawableElement(g, myOptions);
        }

        /// <summary>
        /// Treats the point as a 2x2 pixel square and reports a hit when that square overlaps the
        /// truncated bar rectangle, which gives a little tolerance at the edges.
        /// </summary>
        public bool IsCollision(Point aPoint)
        {
            Rectangle pointBoundingRect = new Rectangle(aPoint, new System.Drawing.Size(2, 2));
            if (GetMyBoundingRectangle().IntersectsWith(pointBoundingRect))
            {
                return true;
            }

            return false;
        }

        public Rectangle BoundingRect
        {
          get { return GetMyBoundingRectangle(); }
        }

        /// <summary>
        /// Both flags are false here, so by default a bar reports that it can be neither moved nor
        /// resized.
        /// </summary>
        public virtual bool AllowMove
        {
            get { return false; }
        }

        public virtual bool AllowResize
        {
            get { return false; }
        }


        public virtual void HandleDoubleClick(MouseEventArgs e)
        {
        }

        public virtual void SetNewResizedWidth(double aWidth)
        {
        }
        #endregion

        public virtual void HandleMouseClick(MouseEventArgs e)
        {
        }
    }
}
