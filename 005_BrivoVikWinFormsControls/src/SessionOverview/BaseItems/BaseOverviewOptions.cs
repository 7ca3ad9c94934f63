/*
 * Holds the layout and display settings shared by an overview and its rows, and raises
 * PropertyChanged whenever a setter stores a different value. Each setter compares first, so
 * assigning the current value raises nothing. CallerMemberName supplies the property name, which
 * BaseOverviewElementOwner matches against HeightForRow. The fields start with a 50 px row height,
 * an X scaling of 30, an 80 px title column, 6 px between rows and a black background.
 * Highlighting, outlines and extra right width start off, and the X axis mode starts at its enum
 * default.
 */
using System.Runtime.CompilerServices;

namespace BrivoVik.WinFormsControls.SessionOverview.BaseItems
{
    public class BaseOverviewOptions : System.ComponentModel.INotifyPropertyChanged, IBaseOverviewOptions
    {
        private int myHeightForCar = 50;
        private double _xAxisScaling = 30;
        private int _elementsXOffset = 80;
        private int _spacingBetweenElementOwners = 6;
        private bool _blackBackground = true;
        private bool _highlightSelectedElements;
        private float _additionalWidthToShowAtRight;
        private eXAxisMode myXAxisMode;
        private bool myOutlineRows;

        /// <summary>
        /// Divisor that turns times or lap counts into pixels: at the default 30, a 60-unit span is
        /// 2 px wide. Elements skip their dimension update when this is zero or negative.
        /// </summary>
        public double XAxisScaling
        {
            get { return _xAxisScaling; }
            set
            {
                if (_xAxisScaling != value)
                {
                    _xAxisScaling = value;
                    OnPropertyChanged();
                }
            }
        }

        /// <summary>
        /// Pixel width of the title column. Elements start drawing at this X, and the owner's title
        /// cell fills it.
        /// </summary>
        public int ElementsXOffset
        {
            get { return _elementsXOffset; }
            set
            {
                if (_elementsXOffset != value)
                {
                    _elementsXOffset = value;
                    OnPropertyChanged();
                }
            }
        }

        /// <summary>
        /// Row height in pixels. Each bar's height and top are fractions of it, and a change here
        /// makes owners remeasure their title text.
        /// </summary>
        public int HeightForRow
        {
            get { return myHeightForCar; }
            set
            {
                if (myHeightForCar != value)
                {
                    myHeightForCar = value;
                    OnPropertyChanged();
                }
            }
        }

        public int SpacingBetweenElementOwners
        {

            get { return _spacingBetweenElementOwners; }
            set
            {
                if (_spacingBetweenElementOwners != value)
                {
                    _spacingBetweenElementOwners = value;
                    OnPropertyChanged();
                }
            }
        }

        public bool BlackBackground
        {
            get { return _blackBackground; }
            set
            {
                if (_blackBackground != value)
                {
                    _blackBackground = value;
                    OnPropertyChanged();
                }
            }
        }
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// When this is on, a selected element or row draws a 2 px border instead of 1 px.
        /// </summary>
        public bool HighlightSelectedElements
        {
            get { return _highlightSelectedElements; }
            set
            {
                if (_highlightSelectedElements != value)
                {
                    _highlightSelectedElements = value;
                    OnPropertyChanged();
                }
            }
        }

        public float AdditionalWidthToShowAtRight
        {
            get { return _additionalWidthToShowAtRight; }
            set
            {
                if (_additionalWidthToShowAtRight != value)
                {
                    _additionalWidthToShowAtRight = value;
                    OnPropertyChanged();
                }
            }
        }

        public eXAxisMode XAxisMode
        {
            get { return myXAxisMode; }
            set
            {
                if (myXAxisMode != value)
                {
                    myXAxisMode = value;
                    OnPropertyChanged();
                }
            }
        }

        public bool OutlineRows
        {
            get { return myOutlineRows; }
            set
            {
                if (myOutlineRows != value)
                {
                    myOutlineRows = value;
                    OnPropertyChanged();
                }
            }
        }

        /// <summary>
        /// With no subscribers the event is null and nothing is invoked.
        /// </summary>
        protected void OnPropertyChanged([CallerMemberName] string propertyName = null)
        {
            this.PropertyChanged?.Invoke(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
        }
    }
}
