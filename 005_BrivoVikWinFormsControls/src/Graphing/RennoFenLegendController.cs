/*
 * Binds a DotNetBar ribbon of legend, title and axis-title options two-way to an OxyPlot
 * PlotModel, and saves and restores those options as XML. The constructor binds each ribbon item
 * to a bool or string property of this control. The setters write into the model's first legend,
 * its IsLegendVisible or Title, or a local field, then raise PropertyChanged so the bindings
 * re-read, and RefreshChart. The twelve position buttons behave as one exclusive choice: each
 * getter compares the single LegendPosition value, and any move re-notifies all twelve. SaveToXML
 * writes one child element, which LoadFromXML reads back for format version 2.
 */
using System;
using System.Windows.Forms;
using System.ComponentModel;
using OxyPlot;
using OxyPlot.Legends;
using OxyPlot.Axes;
using BrivoVik.WinFormsControls.Properties;
using BeldeVel.Core.NETStandard.Helpers;
using System.Xml;

namespace BrivoVik.WinFormsControls.Graphing
{
    public partial class RennoFenLegendController : System.Windows.Forms.UserControl, INotifyPropertyChanged
    {
        #region private fields

        /// <summary>
        /// Kept only here and reported through events and XML; no axis of _plotModel is changed by
        /// this class when it flips.
        /// </summary>
        private bool _axisTitlesVisible = true;
        /// <summary>
        /// When false the model's Title is blanked, but _graphTitle keeps its text, so turning the
        /// title back on restores it.
        /// </summary>
        private bool _titleVisible = true;
        /// <summary>
        /// Every legend getter and setter indexes Legends[0], so the model passed in needs at least
        /// one legend before any of them is read.
        /// </summary>
        private PlotModel _plotModel;
        /// <summary>
        /// Set to true by the GraphTitle setter, which is the path typed text takes. Cleared by
        /// Reset. While true, SetNewDefaultTitle updates only the default and leaves the shown
        /// title alone.
        /// </summary>
        private bool _graphTitleCustomized;
        /// <summary>
        /// The title Reset returns to, and the one SetNewDefaultTitle shows while the title is not
        /// customized.
        /// </summary>
        private string _defaultGraphTitle;
        private string _graphTitle; // cannot be computed, will be user changable

        #endregion private fields

        #region constructor
        public RennoFenLegendController(PlotModel aPlotModel)
        {
            // Creates the ribbon items; it must run before the DataBindings calls below, because
            // those items are null until then.
            InitializeComponent();

            // Assigned before the bindings are added, because nearly every bound getter
            // dereferences _plotModel.
            _plotModel = aPlotModel;

            // Each position button's Checked is bound two-way to the matching LegendLocation
            // property. A click writes through the setter at once, and this class's
            // PropertyChanged events push the recomputed value back to the button.
            btn_LegendTopLeft.DataBindings.Add("Checked", this, nameof(LegendLocationTopLeft), false, DataSourceUpdateMode.OnPropertyChanged);
            btn_LegendTopMiddle.DataBindings.Add("Checked", this, nameof(LegendLocationTopCenter), false, DataSourceUpdateMode.OnPropertyChanged);
            btn_LegendTopRight.DataBindings.Add("Checked", this, nameof(LegendLocationTopRight), false, DataSourceUpdateMode.OnPropertyChanged);
            btn_LegendRightTop.DataBindings.Add("Checked", this, nameof(LegendLocationRightTop), false, DataSourceUpdateMode.OnPropertyChanged);
            btn_LegendRightMiddle.DataBindings.Add("Checked", this, nameof(LegendLocationRightMiddle), false, DataSourceUpdateMode.OnPropertyChanged);
            btn_LegendRightBottom.DataBindings.Add("Checked", this, nameof(LegendLocationRightBottom), false, DataSourceUpdateMode.OnPropertyChanged);
            btn_LegendBottomRight.DataBindings.Add("Checked", this, nameof(LegendLocationBottomRight), false, DataSourceUpdateMode.OnPropertyChanged);
            btn_LegendBottomCenter.DataBindings.Add("Checked", this, nameof(LegendLocationBottomCenter), false, DataSourceUpdateMode.OnPropertyChanged);
            btn_LegendBottomLeft.DataBindings.Add("Checked", this, nameof(LegendLocationBottomLeft), false, DataSourceUpdateMode.OnPropertyChanged);
            btn_LegendLeftBottom.DataBindings.Add("Checked", this, nameof(LegendLocationLeftBottom), false, DataSourceUpdateMode.OnPropertyChanged);
            btn_LegendLeftMiddle.DataBindings.Add("Checked", this, nameof(LegendLocationLeftMiddle), false, DataSourceUpdateMode.OnPropertyChanged);
            btn_LegendLeftTop.DataBindings.Add("Checked", this, nameof(LegendLocationLeftTop), false, DataSourceUpdateMode.OnPropertyChanged);
            // Check box items are bound through CheckedBindable rather than Checked, while the
            // button items above bind Checked directly.
            chb_LegendInsideChartArea.DataBindings.Add("CheckedBindable", this, nameof(LegendInsideChartArea), false, DataSourceUpdateMode.OnPropertyChanged);
            chb_LegendVisible.DataBindings.Add("CheckedBindable", this, nameof(LegendVisible), false, DataSourceUpdateMode.OnPropertyChanged);
            chb_TitleVisible.DataBindings.Add("CheckedBindable", this, nameof(TitleVisible), false, DataSourceUpdateMode.OnPropertyChanged);
            chb_AxisTitlesVisible.DataBindings.Add("CheckedBindable", this, nameof(AxisTitlesVisible), false, DataSourceUpdateMode.OnPropertyChanged);
            // With OnPropertyChanged each text change is pushed into GraphTitle, so typing in the
            // box marks the title as customized.
            tb_Title.DataBindings.Add("Text", this, nameof(GraphTitle), false, DataSourceUpdateMode.OnPropertyChanged);
        }

        #endregion constructor

        #region public dependency properties
        /// <summary>
        /// Raised after a setting changes the plot model or a display flag; this class never
        /// redraws the chart itself.
        /// </summary>
        public event EventHandler RefreshChart;
        public event PropertyChangedEventHandler PropertyChanged;
        /// <summary>
        /// True when the first legend's placement is Inside; false means Outside, the only other
        /// value the setter writes.
        /// </summary>
        public bool LegendInsideChartArea
        {
            get { return _plotModel.Legends[0].LegendPlacement == LegendPlacement.Inside;  }
            set
            {
                if (LegendInsideChartArea == value)
                {
                    return;
                }
                // Maps true to Inside and false to Outside.
                LegendPlacement lp = value ? LegendPlacement.Inside : LegendPlacement.Outside;
                // Refresh happens only when the placement really changes; the notification after
                // the if still runs so the bound check box re-reads the value.
                if (_plotModel.Legends[0].LegendPlacement != lp)
                {
                    _plotModel.Legends[0].LegendPlacement = lp;
                    PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(LegendInsideChartArea)));
                    RefreshChart?.Invoke(this, new EventArgs());
                }
                NotifyPropertyChanged(nameof(LegendInsideChartArea));
            }
        }

        public bool LegendVisible
        {
            // Reads and writes the model's IsLegendVisible directly, so a change made to the model
            // elsewhere shows up here on the next read.
            get { return _plotModel.IsLegendVisible; }
            set {
                if (value != _plotModel.IsLegendVisible)
                {
                    _plotModel.IsLegendVisible = value;
                    PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(LegendVisible)));
                    RefreshChart?.Invoke(this, new EventArgs());
                }
                // Runs even when nothing changed, so the bound check box is re-synchronised with
                // the model value.
                NotifyPropertyChanged(nameof(LegendVisible));
            }
        }

        public bool AxisTitlesVisible
        {
            // Unlike LegendVisible, this flag lives in a field of this control rather than in the
            // plot model.
            get { return _axisTitlesVisible; }
            set
            {
                if (value != _axisTitlesVisible)
                {
                    _axisTitlesVisible = value;
                    NotifyPropertyChanged(nameof(AxisTitlesVisible));
                    PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(AxisTitlesVisible)));
                    RefreshChart?.Invoke(this, new EventArgs());
                }
            }
        }

        #endregion public dependency properties

        /// <summary>
        /// Exposes the designer-built ribbon bar, which holds every option item of this control, to
        /// callers.
        /// </summary>
        public DevComponents.DotNetBar.RibbonBar RibbonBar
        {
            get { return rib_Legend; }
        }

        #region event handlers
        /// <summary>
        /// Changing this flag reapplies the current title to the model through
        /// RefreshTitleDisplayed, which also raises RefreshChart.
        /// </summary>
        public bool TitleVisible
        {
            get { return _titleVisible; }
            set
            {
                if (value == _titleVisible)
                    return;
                _titleVisible = value;
                NotifyPropertyChanged(nameof(TitleVisible));
                PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(TitleVisible)));
                RefreshTitleDisplayed();
            }
        }

        /// <summary>
        /// Writes the field rather than the GraphTitle property, so _graphTitleCustomized stays
        /// false. When the bound text box then gets the default text back and writes it to
        /// GraphTitle, the equality check there returns early and the flag is not set again.
        /// </summary>
        private void btn_ResetTitle_Click(object sender, EventArgs e)
        {
            _graphTitle =  _defaultGraphTitle;
            _graphTitleCustomized = false;
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(GraphTitle)));
            RefreshTitleDisplayed();
        }

        /// <summary>
        /// Any real change marks the title customized, whether it comes from typing in the bound
        /// text box or from code. Example: after SetNewDefaultTitle("A") and then GraphTitle = "B",
        /// a later SetNewDefaultTitle("C") leaves "B" shown until Reset shows "C".
        /// </summary>
        public string GraphTitle
        {
            get { return _graphTitle; }
            set
            {
                // The early return on equal text stops a value echoed back by the binding from
                // marking the title customized or raising RefreshChart again.
                if (_graphTitle == value)
                    return;
                _graphTitle = value;
                NotifyPropertyChanged(nameof(GraphTitle));
                _graphTitleCustomized = true;
            
                PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(GraphTitle)));
                RefreshTitleDisplayed();
            }
        }

        /// <summary>
        /// Always stores the new default. The shown title follows it only while the user has not
        /// customized it. The field is written directly, so the customized flag stays false.
        /// </summary>
        public void SetNewDefaultTitle(string newDefaultTitle)
        {
            _defaultGraphTitle = newDefaultTitle;
            if (!_graphTitleCustomized)
            {
                _graphTitle = newDefaultTitle;            
                PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(GraphTitle)));
                RefreshTitleDisplayed();
            }
        }

        /// <summary>
        /// Pushes the title state into the model: an empty Title while hidden, otherwise
        /// _graphTitle, which may be null if no default or title was ever set. It then raises
        /// RefreshChart.
        /// </summary>
        private void RefreshTitleDisplayed()
        {
            if (!TitleVisible)
            {
                _plotModel.Title = "";
            }
            else
            {
                _plotModel.Title = _graphTitle;
            }
            RefreshChart?.Invoke(this, new EventArgs());
        }

        /// <summary>
        /// Notifies all twelve position properties, because moving the legend changes the value of
        /// two of them: the old position's getter becomes false and the new one's becomes true.
        /// Their bound buttons re-read and the previous button unchecks. It ends with one
        /// RefreshChart.
        /// </summary>
        private void RaiseLegendChangedEvents()
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(LegendLocationTopLeft)));
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(LegendLocationTopCenter)));
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(LegendLocationTopRight)));
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(LegendLocationRightTop)));
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(LegendLocationRightMiddle)));
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(LegendLocationRightBottom)));
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(LegendLocationBottomRight)));
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(LegendLocationBottomCenter)));
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(LegendLocationBottomLeft)));
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(LegendLocationLeftBottom)));
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(LegendLocationLeftMiddle)));
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(LegendLocationLeftTop)));
            RefreshChart?.Invoke(this, new EventArgs());
        }

        // checkbox handlers
        public bool LegendLocationTopLeft
        {
            // Each position property is true only while the first legend sits at that exact
            // position, so at most one of the twelve is true at a time.
            get { return _plotModel.Legends[0].LegendPosition == LegendPosition.TopLeft; }
            set
            {
                // Returns early when the button already matches the model. A false sent to the
                // currently true property passes this check but changes nothing below.
                if (LegendLocationTopLeft == value)
                {
                    return;
                }
                // Only true moves the legend. Example: clicking the checked Top Left button
                // auto-unchecks it and writes false. The position stays TopLeft, and the
                // notification below makes the binding re-read true, so the button is checked
                // again.
                if (value)
                {
                    _plotModel.Legends[0].LegendPosition = LegendPosition.TopLeft;
                    // Top and bottom positions lay the legend out horizontally, while the left and
                    // right positions use vertical.
                    _plotModel.Legends[0].LegendOrientation = LegendOrientation.Horizontal;
                    RaiseLegendChangedEvents();
                }
                // Runs whether or not the legend moved, so a refused false still gets the button
                // re-synchronised.
                NotifyPropertyChanged(nameof(LegendLocationTopLeft));
            }
        }

        public bool LegendLocationTopCenter
        {
            get { return _plotModel.Legends[0].LegendPosition == LegendPosition.TopCenter; }
            set
            {
                if (LegendLocationTopCenter == value)
                {
                    return;
                }
                if (value)
                {
                    _plotModel.Legends[0].LegendPosition = LegendPosition.TopCenter;
                    _plotModel.Legends[0].LegendOrientation = LegendOrientation.Horizontal;
                    RaiseLegendChangedEvents();

                }
                NotifyPropertyChanged(nameof(LegendLocationTopCenter));
            }
        }

        public bool LegendLocationTopRight
        {
            get { return _plotModel.Legends[0].LegendPosition == LegendPosition.TopRight; }
            set
            {
                if (LegendLocationTopRight == value)
                {
                    return;
                }
                if (value)
                {
                    _plotModel.Legends[0].LegendPosition = LegendPosition.TopRight;
                    _plotModel.Legends[0].LegendOrientation = LegendOrientation.Horizontal;
                    RaiseLegendChangedEvents();
                }
                NotifyPropertyChanged(nameof(LegendLocationTopRight));

            }
        }

        public bool LegendLocationRightTop
        {
            get { return _plotModel.Legends[0].LegendPosition == LegendPosition.RightTop; }
            set
            {
                if (LegendLocationRightTop == value)
                {
                    return;
                }
                if (value)
                {
                    // The right-hand positions switch the orientation to vertical, matching the
                    // side positions on the left.
                    _plotModel.Legends[0].LegendPosition = LegendPosition.RightTop;
                    _plotModel.Legends[0].LegendOrientation = LegendOrientation.Vertical;
                    RaiseLegendChangedEvents();
                }
                NotifyPropertyChanged(nameof(LegendLocationRightTop));
            }
        }

        public bool LegendLocationRightMiddle
        {
            get { return _plotModel.Legends[0].LegendPosition == LegendPosition.RightMiddle; }
            set
            {
                if (LegendLocationRightMiddle == value)
                {
                    return;
                }
                if (value)
                {
                    _plotModel.Legends[0].LegendPosition = LegendPosition.RightMiddle;
                    _plotModel.Legends[0].LegendOrientation = LegendOrientation.Vertical;
                    RaiseLegendChangedEvents();
                }
                NotifyPropertyChanged(nameof(LegendLocationRightMiddle));
            }
        }

        public bool LegendLocationRightBottom
        {
            get { return _plotModel.Legends[0].LegendPosition == LegendPosition.RightBottom; }
            set
            {
                if (LegendLocationRightBottom == value)
                {
                    return;
                }
                if (value)
                {
                    _plotModel.Legends[0].LegendPosition = LegendPosition.RightBottom;
                    _plotModel.Legends[0].LegendOrientation = LegendOrientation.Vertical;
                    RaiseLegendChangedEvents();
                }
                NotifyPropertyChanged(nameof(LegendLocationRightBottom));
            }
        }

        public bool LegendLocationBottomRight
        {
            get { return _plotModel.Legends[0].LegendPosition == LegendPosition.BottomRight; }
            set
            {
                if (LegendLocationBottomRight == value)
                {
                    return;
                }
                if (value)
                {
                    // Bottom positions use horizontal orientation, the same as the top row.
                    _plotModel.Legends[0].LegendPosition = LegendPosition.BottomRight;
                    _plotModel.Legends[0].LegendOrientation = LegendOrientation.Horizontal;
                    RaiseLegendChangedEvents();
                }
                NotifyPropertyChanged(nameof(LegendLocationBottomRight));

            }
        }

        public bool LegendLocationBottomCenter
        {
            get { return _plotModel.Legends[0].LegendPosition == LegendPosition.BottomCenter; }
            set
            {
                if (LegendLocationBottomCenter == value)
                {
                    return;
                }
                if (value)
                {
                    _plotModel.Legends[0].LegendPosition = LegendPosition.BottomCenter;
                    _plotModel.Legends[0].LegendOrientation = LegendOrientation.Horizontal;
                    RaiseLegendChangedEvents();
                }
                NotifyPropertyChanged(nameof(LegendLocationBottomCenter));

            }
        }

        public bool LegendLocationBottomLeft
        {
            get { return _plotModel.Legends[0].LegendPosition == LegendPosition.BottomLeft; }
            set
            {
                if (LegendLocationBottomLeft == value)
                {
                    return;
                }
                if (value)
                {
                    _plotModel.Legends[0].LegendPosition = LegendPosition.BottomLeft;
                    _plotModel.Legends[0].LegendOrientation = LegendOrientation.Horizontal;
                    RaiseLegendChangedEvents();
                }
                NotifyPropertyChanged(nameof(LegendLocationBottomLeft));

            }
        }

        public bool LegendLocationLeftBottom
        {
            get { return _plotModel.Legends[0].LegendPosition == LegendPosition.LeftBottom; }
            set
            {
                if (LegendLocationLeftBottom == value)
                {
                    return;
                }
                if (value)
                {
                    // The left-hand positions use vertical orientation, like the right-hand ones.
                    _plotModel.Legends[0].LegendPosition = LegendPosition.LeftBottom;
                    _plotModel.Legends[0].LegendOrientation = LegendOrientation.Vertical;
                    RaiseLegendChangedEvents();
                }
                NotifyPropertyChanged(nameof(LegendLocationLeftBottom));
            }
        }

        public bool LegendLocationLeftMiddle
        {
            get { return _plotModel.Legends[0].LegendPosition == LegendPosition.LeftMiddle;  }
            set
            {
                if (LegendLocationLeftMiddle == value)
                {
                    return;
                }
                if (value)
                {
                    _plotModel.Legends[0].LegendPosition = LegendPosition.LeftMiddle;
                    _plotModel.Legends[0].LegendOrientation = LegendOrientation.Vertical;
                    RaiseLegendChangedEvents();
                }
                NotifyPropertyChanged(nameof(LegendLocationLeftMiddle));
            }
        }

        public bool LegendLocationLeftTop
        {
            get { return _plotModel.Legends[0].LegendPosition == LegendPosition.LeftTop; }
            set
            {
                if (LegendLocationLeftTop == value)
                {
                    return;
                }
                if (value)
                {
                    _plotModel.Legends[0].LegendPosition = LegendPosition.LeftTop;
                    _plotModel.Legends[0].LegendOrientation = LegendOrientation.Vertical;
                    RaiseLegendChangedEvents();
                }
                NotifyPropertyChanged(nameof(LegendLocationLeftTop));
            }
        }

        #endregion event handlers

        /// <summary>
        /// Appends one element named after this class under parentXMLElement and writes each
        /// setting as a child with its text value. Bools are written with ToString, and the legend
        /// orientation and position as the integers of their enum values. The customized flag and
        /// the default title are saved too, so a reload keeps the reset behaviour of the title.
        /// </summary>
        public void SaveToXML(XmlElement parentXMLElement)
        {
            // safe all the properties here!
            var thisXMLElement = parentXMLElement.OwnerDocument.CreateElement(nameof(RennoFenLegendController));
            parentXMLElement.AppendChild(thisXMLElement);
            XMLHelperFunctions.WriteToXML(nameof(TitleVisible), TitleVisible.ToString(), thisXMLElement);
            XMLHelperFunctions.WriteToXML(nameof(GraphTitle), GraphTitle, thisXMLElement);
            XMLHelperFunctions.WriteToXML("DefaultGraphTitle", _defaultGraphTitle, thisXMLElement);
            XMLHelperFunctions.WriteToXML("GraphTitleCustomized", _graphTitleCustomized.ToString(), thisXMLElement);
            XMLHelperFunctions.WriteToXML(nameof(AxisTitlesVisible), AxisTitlesVisible.ToString(), thisXMLElement);
            XMLHelperFunctions.WriteToXML(nameof(LegendVisible), LegendVisible.ToString(), thisXMLElement);
            XMLHelperFunctions.WriteToXML(nameof(LegendInsideChartArea), LegendInsideChartArea.ToString(), thisXMLElement);
            // Orientation is saved separately from position, and on load it is restored as stored
            // rather than derived again from the position.
            XMLHelperFunctions.WriteToXML(nameof(LegendOrientation), ((int)_plotModel.Legends[0].LegendOrientation).ToString(), thisXMLElement);
            XMLHelperFunctions.WriteToXML(nameof(LegendPosition), ((int)_plotModel.Legends[0].LegendPosition).ToString(), thisXMLElement);
        }

        /// <summary>
        /// Version 1 reads the settings straight from parentXMLElement. Version 2 first selects the
        /// child element that SaveToXML writes; if that element is absent nothing is loaded. Any
        /// other version number loads nothing.
        /// </summary>
        public void LoadFromXML(XmlElement parentXMLElement, int version)
        {
            switch (version)
            {
                case 1:
                    {
                        LoadPropertiesFromXml(parentXMLElement);
                        break;
                    }
                case 2:
                    {
                        // SelectSingleNode with a bare name matches only a direct child element
                        // with that name.
                        var myXMLNode = parentXMLElement.SelectSingleNode("RennoFenLegendController");
                        if (myXMLNode != null)
                        {
                            LoadPropertiesFromXml((XmlElement)myXMLNode);
                        };
                        break;
                    }
            }
        }

        /// <summary>
        /// Walks the children in document order and applies those it recognises; unknown element
        /// names are skipped. bool.Parse and int.Parse throw FormatException on text that is not a
        /// bool or an integer, which stops the load part way.
        /// </summary>
        private void LoadPropertiesFromXml(XmlElement parentXMLElement)
        {
            for (int i = 0; i <= parentXMLElement.ChildNodes.Count - 1; i++)
            {
                switch (parentXMLElement.ChildNodes[i].Name)
                {
                    case nameof(LegendVisible):
                        {
                            LegendVisible = bool.Parse(parentXMLElement.ChildNodes[i].InnerText);
                            break;
                        }
                    case nameof(AxisTitlesVisible):
                        {
                            AxisTitlesVisible = bool.Parse(parentXMLElement.ChildNodes[i].InnerText);
                            break;
                        }
                    case nameof(TitleVisible):
                        {
                            // In the order SaveToXML writes, TitleVisible comes before GraphTitle.
                            // This refresh can therefore show the old title; the
                            // RefreshTitleDisplayed call after the loop applies the final state.
                            TitleVisible = bool.Parse(parentXMLElement.ChildNodes[i].InnerText);
                            break;
                        }
                    case "GraphTitleCustomized":
                        {
                            // The stored flag is restored as saved; the title below is written to
                            // the field rather than the property, so loading it does not force the
                            // flag to true.
                            _graphTitleCustomized = bool.Parse(parentXMLElement.ChildNodes[i].InnerText);
                            break;
                        }
                    case nameof(GraphTitle):
                        {
                            _graphTitle = parentXMLElement.ChildNodes[i].InnerText;
                            // Notifies the bound text box of the loaded title without going
                            // through the setter, so the flag just loaded stays as it is.
                            NotifyPropertyChanged(nameof(GraphTitle));
                            break;
                        }
                    case "DefaultGraphTitle":
                        {
                            _defaultGraphTitle = parentXMLElement.ChildNodes[i].InnerText;
                            break;
                        }                        
                    case nameof(LegendInsideChartArea):
                        {
                            LegendInsideChartArea = bool.Parse(parentXMLElement.ChildNodes[i].InnerText);
                            break;
                        }
                    case nameof(LegendOrientation):
                        {
                            // The casts below are not range-checked; a stored integer is applied
                            // as given, even one outside the enum.
                            _plotModel.Legends[0].LegendOrientation = (LegendOrientation)int.Parse(parentXMLElement.ChildNodes[i].InnerText);
                            break;
                        }
                    case nameof(LegendPosition):
                        {
                            // Position is written directly without notifying, so the buttons stay
                            // stale until RaiseLegendChangedEvents runs after the loop.
                            _plotModel.Legends[0].LegendPosition = (LegendPosition)int.Parse(parentXMLElement.ChildNodes[i].InnerText);
                            break;
                        }
                }
            }
            // Re-syncs all twelve position buttons with the loaded position and raises
            // RefreshChart. The title refresh that follows applies the loaded title and its
            // visibility to the model.
            RaiseLegendChangedEvents();
            RefreshTitleDisplayed();
        }

        /// <summary>
        /// Shared helper that raises PropertyChanged for the given property name; when no handler
        /// is attached, nothing is raised.
        /// </summary>
        protected void NotifyPropertyChanged(string propertyName)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }
    }
}
