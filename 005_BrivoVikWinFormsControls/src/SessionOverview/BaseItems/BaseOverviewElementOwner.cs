/*
 * Groups the bars of one car into a row of the overview and draws the row's title cell. The owner
 * keeps the element list and pushes track length, user options messages and dimension updates down
 * to each element. It paints the elements through PaintChildren, filtered by ShouldDrawElement.
 * PaintDrawableElementOwner draws a title cell holding the car ID at the current scroll offset and
 * records that offset, which the hit test then uses, so collisions follow the last title paint.
 * The row also listens to its options object and marks the cached car-ID text for recalculation
 * when the row height changes.
 */
using BeldeVel.Core.WinForms.Helpers;
using BeldeVel.Core.WinForms.InteractiveShapes;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using BrivoVik.WinFormsControls.Filtering;
using BrivoVik.WinFormsControls.Scoreboards;
using BrivoVik.WinFormsControls.StringDrawing;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using System.ComponentModel;
using System.Linq;

namespace BrivoVik.WinFormsControls.SessionOverview.BaseItems
{
    public abstract class BaseOverviewElementOwner<idType, optionsType, T> : IIdentifiableDataContainer, IFilterableItem, IInteractiveShape where optionsType : IBaseOverviewOptions 
        where T: BaseOverviewElement<idType, optionsType>
    {
        #region Properties

        /// <summary>
        /// Cached text for the title cell. The constructor and SetCarPitStatus set its string, and
        /// a change in row height flags it for remeasuring.
        /// </summary>
        protected StringDrawerCache myCarIDStringCache = new StringDrawerCache();

        public Color DrawingColour { get; set; }

        public int Position { get; set; }

        /// <summary>
        /// Setting the value copies it into every element currently in the list. Elements added
        /// later keep whatever track length they were built with.
        /// </summary>
        public double TrackLength
        {
            get { return _trackLength; }
            set
            {
                _trackLength = value;
                foreach (var drawableElement in myElements)
                {
                    drawableElement.TrackLength = _trackLength;
                }
            }
        }

        protected optionsType Options
        {
            get { return myOptions; }
        }

        /// <summary>
        /// Exposes the live list itself, not a copy. GetRightMostPoint relies on its order, since
        /// it reads only the last entry.
        /// </summary>
        public List<T> DrawableElements
        {
            get { return myElements; }
        }

        protected float TopMostCoordinate
        {
            get { return myTopLeftLocation.Y; }
        }
        #endregion

        #region Data Members

        private List<T> myElements = new List<T>();
        private string myCarID;
        private string myCategoryID;
        private double _trackLength;
        private optionsType myOptions;
        private PointF myTopLeftLocation;
        private int myTitleXOffset;

        #endregion

        #region Public Methods

        /// <summary>
        /// TrackLength is set while the list is still empty, so no element is touched. Subscribing
        /// to PropertyChanged gives the options object a reference to this owner through the
        /// handler.
        /// </summary>
        public BaseOverviewElementOwner(string aCarID, string aCategoryID, Color aCarColour, optionsType anOptions, double trackLength)
        {
            myCarID = aCarID;
            myCarIDStringCache.StringValue = myCarID;
            myCategoryID = aCategoryID;
            DrawingColour = aCarColour;
          
            TrackLength = trackLength;
            myOptions = anOptions;
            myOptions.PropertyChanged += HandleOptionsPropertyChanged;
        }


        public void HandleUserOptionsUIUpdateMessage(UserOptionsUIUpdateMessage userOptionsMessage)
        {
            foreach (var drawableElement in DrawableElements)
            {
                drawableElement.HandleUserOptionsUIUpdateMessage(userOptionsMessage);
            }
        }

        /// <summary>
        /// Only a HeightForRow change is acted on here, because the title text must be remeasured
        /// for the new row height. Other option changes take effect through the next dimension
        /// update and paint.
        /// </summary>
        private void HandleOptionsPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            switch (e.PropertyName)
            {
                case nameof(IBaseOverviewOptions.HeightForRow):
                {
                    myCarIDStringCache.RecalculationRequired = true;
                    break;
                }
            }
        }

        /// <summary>
        /// Stores the row's top Y and recomputes every element's rectangle with the same Y offset.
        /// Both paint methods read these stored positions, so this call must come before painting
        /// after any option or data change.
        /// </summary>
        public virtual void UpdatePanelDimensions(optionsType anOptions, double aYOffset)
        {
            myTopLeftLocation = new PointF(0, (float)aYOffset);
            foreach (var drawableElement in myElements)
            {
                drawableElement.UpdatePanelDimensions(anOptions, aYOffset);
            }
        }

        /// <summary>
        /// Returns the right edge of the last element in the list. It returns 0 when the list is
        /// empty or that last element is unplaced, and it does not look at the other elements.
        /// </summary>
        public double GetRightMostPoint()
        {
            if (myElements.Count == 0) return 0;
            return myElements[myElements.Count -1].RightMostCoordinate;
        }

        protected virtual void HandleAdditionalDrawing(Graphics g, optionsType anOptions,Size anOverallSize)
        {

        }

        protected virtual bool ShouldDrawElement(T element, optionsType options)
        {
            return true;
        }
        /// <summary>
        /// Paints each element that passes ShouldDrawElement, then the subclass overlay. When
        /// OutlineRows is on, it then draws two 3 px lines in the car colour across the full width,
        /// one pixel above the row top and one pixel below its bottom.
        /// </summary>
        public void PaintChildren(Graphics g, int aScrollOffset, optionsType anOptions, Size anOverallSize)
        {
            foreach (T drawableElement in myElements)
            {
                if (ShouldDrawElement(drawableElement, anOptions))
                {
                    drawableElement.PaintDrawableElement(g, anOptions);
                }
            }

            HandleAdditionalDrawing(g,anOptions,anOverallSize);
            if (anOptions.OutlineRows)
            {
                using(Pen p = new Pen(DrawingColour, 3))
                {
                    g.DrawLine(p,0, TopMostCoordinate-1f, anOverallSize.Width, TopMostCoordinate-1f);
                    g.DrawLine(p, 0, TopMostCoordinate + anOptions.HeightForRow+1f, anOverallSize.Width, TopMostCoordinate + anOptions.HeightForRow+1f);
                }
            }
        }

        /// <summary>
        /// Uses a thicker border when this row or any of its elements is selected and highlighting
        /// is on. ChildIsSelected scans the whole element list on each call.
        /// </summary>
        protected virtual float GetBorderWidth()
        {
            return ((IsSelected || ChildIsSelected()) && myOptions.HighlightSelectedElements) ? 2 : 1;
        }

        protected virtual void HandleAdditionalDrawingForElementOwnerTitle(Graphics g, int aScrollOffset, optionsType anOptions)
        {
        }

        /// <summary>
        /// Marks a car in the pits by appending an asterisk to the title text; false restores the
        /// plain car ID. The stored CarID does not change.
        /// </summary>
        public void SetCarPitStatus(bool pitIn)
        {
            if (pitIn)
            {
                myCarIDStringCache.StringValue = myCarID + "*";
            }
            else
            {
                myCarIDStringCache.StringValue = myCarID;
            }
        }

        /// <summary>
        /// Draws the title cell at X = aScrollOffset, so it stays at the visible left edge while
        /// the content scrolls. The cell is ElementsXOffset - 1 wide, for example 79 px with the
        /// default offset of 80, which leaves one pixel before the element area starts. Both colour
        /// branches draw the same alpha-235 fill. The car ID is drawn centred and bold, in a text
        /// colour chosen to contrast the background.
        /// </summary>
        public virtual void PaintDrawableElementOwner(Graphics g, int aScrollOffset, optionsType anOptions)
        {
            // Saved for GetMyBoundingRectangle, so hit testing on the title follows the last
            // painted scroll position.
            myTitleXOffset = aScrollOffset;
            Color borderColor = GetBorderColour(anOptions);
            Color backgroundColor = GetBackgroundColor(anOptions);
            if (ColorFunctionsWinForms.GetTextColor(backgroundColor) == Color.Black)
            {
                using (SolidBrush brush = new SolidBrush(Color.FromArgb(235, backgroundColor.R, backgroundColor.G, backgroundColor.B)))
                {
                    g.FillRectangle(brush, aScrollOffset, myTopLeftLocation.Y, myOptions.ElementsXOffset -1, myOptions.HeightForRow);
                }
            }
            else
            {
                using (SolidBrush brush = new SolidBrush(Color.FromArgb(235, backgroundColor.R, backgroundColor.G, backgroundColor.B)))
                {
                    g.FillRectangle(brush, aScrollOffset, myTopLeftLocation.Y, myOptions.ElementsXOffset -1, myOptions.HeightForRow);
                }
            }

            using (Pen p = new Pen(Color.FromArgb(235, borderColor.R, borderColor.G, borderColor.B), GetBorderWidth()))
            {
                g.DrawRectangle(p, aScrollOffset, myTopLeftLocation.Y, myOptions.ElementsXOffset -1, myOptions.HeightForRow);
            }

            StringWritingFunctions.WriteStringToStint(myOptions.ElementsXOffset, myCarIDStringCache, myOptions.HeightForRow, g, aScrollOffset, myTopLeftLocation.Y, ColorFunctionsWinForms.GetTextColor(backgroundColor), 500, HorizontalAlignment.Center, FontStyle.Bold);

            HandleAdditionalDrawingForElementOwnerTitle(g, aScrollOffset, anOptions);
        }

        private bool ChildIsSelected()
        {
            return DrawableElements.Any(x => x.IsSelected);
        }

        protected virtual Color GetBorderColour(optionsType anOptions)
        {
            if (anOptions.BlackBackground)
            {
                return Color.White;
            }

            return Color.Black;
        }

        protected virtual Color GetBackgroundColor(optionsType options)
        {
            return DrawingColour;
        }

        #endregion

        #region Interface: IIdentifiableDataContainer

        /// <summary>
        /// Both the item ID and the secondary sort key are the car ID.
        /// </summary>
        public string ItemID
        {
            get { return myCarID; }
        }

        public string SecondarySortID
        {
            get { return myCarID; }
        }

        #endregion

        #region Car Details
        public string CarID
        {
            get { return myCarID; }
            protected set { myCarID = value; }
        }

        public string CategoryID
        {
            get { return myCategoryID; }
            protected set { myCategoryID = value; }
        }

        public bool IsClassLeader { get; set; }

        /// <summary>
        /// All four driver-grade flags are fixed to false for overview rows.
        /// </summary>
        public bool IsPlatinumDriver
        {
            get { return false; }
        }

        public bool IsGoldDriver
        {
            get { return false; }
        }

        public bool IsSilverDriver
        {
            get { return false; }
        }

        public bool IsBronzeDriver
        {
            get { return false; }
        }
        #endregion

        #region InteractiveShape 

        public bool Dragging { get; set; }

        public Point MouseOffset { get; set; }

        public bool IsSelected { get; set; }

        public eDraggingMode DraggingMode { get; set; }

        /// <summary>
        /// Location reports X 0 and the row's top Y from the last dimension update, not the title's
        /// scroll offset. Setting it forwards to SetNewLocation, which is empty here.
        /// </summary>
        public Point Location
        {
            get { return new Point((int)myTopLeftLocation.X,(int)myTopLeftLocation.Y); }
            set { SetNewLocation(value); }
        }

        public virtual void SetNewLocation(Point aPoint)
        {
        }

        /// <summary>
        /// Empty: rows are painted through PaintDrawableElementOwner and PaintChildren, which need
        /// a scroll offset and an overall size that Draw does not receive.
        /// </summary>
        public void Draw(Graphics g)
        {
        }

        /// <summary>
        /// Tests only the title cell, treating the point as a 2x2 square; the element bars are not
        /// part of this rectangle.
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

        public virtual bool AllowMove
        {
            get { return false; }
        }

        public virtual bool AllowResize
        {
            get { return false; }
        }

        public bool Visible { get; set; } = true;


        public virtual void HandleMouseClick(MouseEventArgs e)
        {
        }

        public virtual void HandleDoubleClick(MouseEventArgs e)
        {
        }

        #endregion

        public virtual void SetNewResizedWidth(double aWidth)
        {
        }

        #region Drawing

        protected Rectangle GetMyBoundingRectangle()
        {
            // Covers the title cell: ElementsXOffset wide and one row tall, starting at the X
            // where the title cell was last painted.
            return new Rectangle(myTitleXOffset, (int)myTopLeftLocation.Y, myOptions.ElementsXOffset , myOptions.HeightForRow);
        }
        #endregion
    }
}
