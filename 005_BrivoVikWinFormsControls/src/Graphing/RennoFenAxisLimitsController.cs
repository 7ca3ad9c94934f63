/*
 * Builds a toolbar of axis-limit settings for a RennoFen plot and keeps it in step with that plot
 * in both directions. The constructor binds the checkboxes and text boxes either to this control's
 * own properties, which forward to the plot and its axes, or straight to the plot's properties.
 * When an axis reports a change, the axis handlers re-read the bindings so the boxes show the
 * limits now in effect. SaveToXML writes the same settings plus the reference lines to an XML
 * subtree, and LoadFromXML reads them back through the same property setters, so loading raises
 * the same refreshes and side effects as editing.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows.Forms;
using BeldeVel.Core.NETStandard.Helpers;
using BeldeVel.Core.WinForms.Helpers;
using BrivoVik.WinFormsControls.Properties;
using OxyPlot.Annotations;
using OxyPlot.Axes;

namespace BrivoVik.WinFormsControls.Graphing;

public partial class RennoFenAxisLimitsController : UserControl, INotifyPropertyChanged
{
    private bool _blockAxisChangedEvents = false;
    /// <summary>
    /// The plot whose settings are shown; the constructor keeps its X and Y axes in the two fields
    /// below and attaches the change handlers to those axis objects.
    /// </summary>
    private RennoFen _plot;
    private LinearAxis _xAxis;
    private LinearAxis _yAxis;


    /// <summary>
    /// Raised by the AutoScale setters so that bindings on those properties, including the negated
    /// Enabled bindings, re-read their values.
    /// </summary>
    public event PropertyChangedEventHandler PropertyChanged;
    /// <summary>
    /// Raised after any change that needs the chart redrawn: a new manual limit, auto-scaling
    /// switched on, or a limit loaded from XML.
    /// </summary>
    public event EventHandler RefreshChart;

    /// <summary>
    /// Every control this constructor touches comes from InitializeComponent, so that call must
    /// stay first.
    /// </summary>
    public RennoFenAxisLimitsController(RennoFen plot)
    {
        InitializeComponent();

        _plot = plot;

        _xAxis = _plot.XAxis;
        _yAxis = _plot.YAxis;

        // OnPropertyChanged pushes a checkbox tick into the property at once, with no need to
        // leave the control first.
        chb_AutoXLimits.DataBindings.Add("CheckedBindable", this, nameof(AutoScaleXAxis), formattingEnabled: false, updateMode: DataSourceUpdateMode.OnPropertyChanged);
        chb_AutoYLimits.DataBindings.Add("CheckedBindable", this, nameof(AutoScaleYAxis), formattingEnabled: false, updateMode: DataSourceUpdateMode.OnPropertyChanged);
        chb_MovingXWindowEnabled.DataBindings.Add("CheckedBindable", plot, nameof(RennoFen.MovingWindowForXAxisEnabled), formattingEnabled: false, updateMode: DataSourceUpdateMode.OnPropertyChanged);
        tb_MovingXWindowSize.DataBindings.Add("Text", plot, nameof(RennoFen.MovingWindowForXAxis), formattingEnabled: false, updateMode: DataSourceUpdateMode.OnPropertyChanged);
        chb_SetYAxisMaxAsPercentageOfMinimum.DataBindings.Add("CheckedBindable", plot, nameof(RennoFen.SetYAxisMaxAsPercentOfMinIsEnabled), formattingEnabled: false, updateMode: DataSourceUpdateMode.OnPropertyChanged);
        chb_SetYAxisMinAsPercentageOfMaximum.DataBindings.Add("CheckedBindable", plot, nameof(RennoFen.SetYAxisMinAsPercentOfMaxIsEnabled), formattingEnabled: false, updateMode: DataSourceUpdateMode.OnPropertyChanged);
        tb_YAxisMaxAsPercentOfMin.DataBindings.Add("Text", plot, nameof(RennoFen.YAxisMaxPercentDifferenceFromMinimum), formattingEnabled: false, updateMode: DataSourceUpdateMode.OnPropertyChanged);
        tb_YAxisMinAsPercentOfMax.DataBindings.Add("Text", plot, nameof(RennoFen.YAxisMinPercentDifferenceFromMaximum), formattingEnabled: false, updateMode: DataSourceUpdateMode.OnPropertyChanged);

        // Each manual limit box can be edited only while auto-scaling of its axis is off. This
        // Enabled binding must be added before the Text binding below: the axis handlers find it
        // at index 0 and the Text binding at index 1.
        tb_ManualXMaximum.DataBindings.Add(new NegateBinding("Enabled", this, nameof(AutoScaleXAxis)));
        tb_ManualXMinimum.DataBindings.Add(new NegateBinding("Enabled", this, nameof(AutoScaleXAxis)));
        tb_ManualYMaximum.DataBindings.Add(new NegateBinding("Enabled", this, nameof(AutoScaleYAxis)));
        tb_ManualYMinimum.DataBindings.Add(new NegateBinding("Enabled", this, nameof(AutoScaleYAxis)));

        // The limit boxes show one decimal ("F1", so 12.345 appears as 12.3) and write back only
        // on validation, so the axis is not zoomed at each keystroke; a null value shows as 0.
        tb_ManualXMaximum.DataBindings.Add("Text", this, nameof(XAxisMaximum), formattingEnabled: true, updateMode: DataSourceUpdateMode.OnValidation, nullValue: 0, formatString: "F1");
        tb_ManualXMinimum.DataBindings.Add("Text", this, nameof(XAxisMinimum), formattingEnabled: true, updateMode: DataSourceUpdateMode.OnValidation, nullValue: 0, formatString: "F1");
        tb_ManualYMaximum.DataBindings.Add("Text", this, nameof(YAxisMaximum), formattingEnabled: true, updateMode: DataSourceUpdateMode.OnValidation, nullValue: 0, formatString: "F1");
        tb_ManualYMinimum.DataBindings.Add("Text", this, nameof(YAxisMinimum), formattingEnabled: true, updateMode: DataSourceUpdateMode.OnValidation, nullValue: 0, formatString: "F1");

        // Lets zooming or panning done directly on the plot show up in the boxes; see the handlers
        // below.
        _xAxis.AxisChanged += HandleXAxisChanged;
        _yAxis.AxisChanged += HandleYAxisChanged;
    }

    /// <summary>
    /// Opens the reference line dialog on the plot's current lines and replaces them only when it
    /// closes with OK; the using block disposes the form either way.
    /// </summary>
    private void btn_EditAnnotations_Click(object sender, EventArgs e)
    {
        using (GraphReferenceLinesForm form = new GraphReferenceLinesForm(_plot.GetReferenceLines()))
        {
            if (form.ShowDialog() == DialogResult.OK)
            {
                _plot.SetReferenceLines(form.GetLines());
            }
        }
    }

    /// <summary>
    /// Exposes the designer-built bar to callers of this control.
    /// </summary>
    public DevComponents.DotNetBar.RibbonBar RibbonBar => RibbonBar3;

    public bool AutoScaleXAxis
    {
        get { return _plot.AutoScaleXAxis; }
        // Switching auto-scaling off also clears the plot's moving X window. The redraw is
        // requested only when switching it on; switching it off leaves the current limits as they
        // are.
        set
        {
            if (value != _plot.AutoScaleXAxis)
            {
                _plot.AutoScaleXAxis = value;

                if (!_plot.AutoScaleXAxis)
                {
                    _plot.MovingWindowForXAxisEnabled = false;
                }
                // Raised after the plot is updated so the negated Enabled bindings on the X limit
                // boxes read the new state.
                PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(AutoScaleXAxis)));
                if (_plot.AutoScaleXAxis == true)
                {
                    RefreshChart?.Invoke(this, new EventArgs());
                }
            }
        }
    }
    public bool AutoScaleYAxis
    {
        get { return _plot.AutoScaleYAxis; }
        set
        {
            if (value != _plot.AutoScaleYAxis)
            {
                _plot.AutoScaleYAxis = value;
                PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(AutoScaleYAxis)));
                if (_plot.AutoScaleYAxis == true)
                {
                    RefreshChart?.Invoke(this, new EventArgs());
                }
            }
        }
    }
    /// <summary>
    /// Reads the actual limit now in effect rather than a configured one. Setting it zooms from the
    /// current actual minimum to the new value, so with actual limits 0..100, setting 50 gives
    /// 0..50.
    /// </summary>
    public double XAxisMaximum
    {
        get { return _xAxis.ActualMaximum; }
        set
        {
            if (value != _xAxis.ActualMaximum)
            {
                _xAxis.Zoom(_xAxis.ActualMinimum, value);
                RefreshChart?.Invoke(this, new EventArgs());
            }
        }
    }
    /// <summary>
    /// Mirror of XAxisMaximum: keeps the current actual maximum and moves only the minimum.
    /// </summary>
    public double XAxisMinimum
    {
        get { return _xAxis.ActualMinimum; }
        set
        {
            if (value != _xAxis.ActualMinimum)
            {
                _xAxis.Zoom(value, _xAxis.ActualMaximum);
                RefreshChart?.Invoke(this, new EventArgs());
            }
        }
    }
    public double YAxisMaximum
    {
        get { return _yAxis.ActualMaximum; }
        set
        {
            if (value != _yAxis.ActualMaximum)
            {
                _yAxis.Zoom(_yAxis.ActualMinimum, value);
                RefreshChart?.Invoke(this, new EventArgs());
            }
        }
    }
    public double YAxisMinimum
    {
        get { return _yAxis.ActualMinimum; }
        set
        {
            if (value != _yAxis.ActualMinimum)
            {
                _yAxis.Zoom(value, _yAxis.ActualMaximum);
                RefreshChart?.Invoke(this, new EventArgs());
            }
        }
    }

    /// <summary>
    /// Refreshes the checkbox and both X limit boxes from their sources. The indices follow the
    /// order the constructor added the bindings in: 0 is the checkbox value or the box's Enabled
    /// binding, 1 is the box's Text binding.
    /// </summary>
    private void HandleXAxisChanged(object sender, OxyPlot.Axes.AxisChangedEventArgs e)
    {
        chb_AutoXLimits.DataBindings[0].ReadValue();
        tb_ManualXMinimum.DataBindings[0].ReadValue();
        tb_ManualXMaximum.DataBindings[0].ReadValue();
        tb_ManualXMinimum.DataBindings[1].ReadValue();
        tb_ManualXMaximum.DataBindings[1].ReadValue();
    }

    private void HandleYAxisChanged(object sender, OxyPlot.Axes.AxisChangedEventArgs e)
    {
        chb_AutoYLimits.DataBindings[0].ReadValue();
        tb_ManualYMinimum.DataBindings[0].ReadValue();
        tb_ManualYMaximum.DataBindings[0].ReadValue();
        tb_ManualYMinimum.DataBindings[1].ReadValue();
        tb_ManualYMaximum.DataBindings[1].ReadValue();
    }


    /// <summary>
    /// Writes a RennoFenAxisLimitsController child under the given element. Manual limits are
    /// written only for an axis that is not auto-scaled; the other settings are always written, as
    /// bools in .NET's "True"/"False" form and numbers in invariant culture.
    /// </summary>
    public void SaveToXML(System.Xml.XmlElement parentXMLElement)
    {
        var subParentXMLElement = parentXMLElement.OwnerDocument.CreateElement(nameof(RennoFenAxisLimitsController)); // we create a subelement so we can easily use the LoadFromXML recursively
        parentXMLElement.AppendChild(subParentXMLElement);
        // Stored as the negation of auto-scaling, so AutoScaleXAxis = false is written as
        // ManualXLimits = True; the loader negates it back.
        XMLHelperFunctions.WriteToXML("ManualXLimits", (!AutoScaleXAxis).ToString(), subParentXMLElement);
        XMLHelperFunctions.WriteToXML("ManualYLimits", (!AutoScaleYAxis).ToString(), subParentXMLElement);
        if (!AutoScaleXAxis)
        {
            XMLHelperFunctions.WriteToXML("MaxX", XAxisMaximum.ToStringInvariant(), subParentXMLElement);
            XMLHelperFunctions.WriteToXML("MinX", XAxisMinimum.ToStringInvariant(), subParentXMLElement);
        }
        if(!AutoScaleYAxis)
        {
            XMLHelperFunctions.WriteToXML("MaxY", YAxisMaximum.ToStringInvariant(), subParentXMLElement);
            XMLHelperFunctions.WriteToXML("MinY", YAxisMinimum.ToStringInvariant(), subParentXMLElement);
        }
        XMLHelperFunctions.WriteToXML("MovingWindowForXAxisEnabled", _plot.MovingWindowForXAxisEnabled.ToString(), subParentXMLElement);
        XMLHelperFunctions.WriteToXML("MovingWindowForXAxis", _plot.MovingWindowForXAxis.ToStringInvariant(), subParentXMLElement);
        XMLHelperFunctions.WriteToXML("SetYAxisMaxAsPercentOfMinIsEnabled", _plot.SetYAxisMaxAsPercentOfMinIsEnabled.ToString(), subParentXMLElement);
        XMLHelperFunctions.WriteToXML("SetYAxisMinAsPercentOfMaxIsEnabled", _plot.SetYAxisMinAsPercentOfMaxIsEnabled.ToString(), subParentXMLElement);
        XMLHelperFunctions.WriteToXML("YAxisMaxPercentDifferenceFromMinimum", _plot.YAxisMaxPercentDifferenceFromMinimum.ToStringInvariant(), subParentXMLElement);
        XMLHelperFunctions.WriteToXML("YAxisMinPercentDifferenceFromMaximum", _plot.YAxisMinPercentDifferenceFromMaximum.ToStringInvariant(), subParentXMLElement);

        var annotationElement = parentXMLElement.OwnerDocument.CreateElement("ReferenceLines");
        subParentXMLElement.AppendChild(annotationElement);

        // Only line annotations tagged with the string "ReferenceLine" are saved; any other
        // annotation on the plot is left out.
        foreach (var lineAnnotation in _plot.PlotModel.Annotations.OfType<LineAnnotation>().Where(a => a.Tag as string == "ReferenceLine")) 
        {
            var annotationXMLElement = parentXMLElement.OwnerDocument.CreateElement("ReferenceLine");
            annotationXMLElement.SetAttribute("Text", lineAnnotation.Text);
            annotationXMLElement.SetAttribute("Y", lineAnnotation.Y.ToStringInvariant());
            // The OxyPlot colour is turned into a System.Drawing colour so it can be stored as one
            // signed ARGB integer, which the loader reads back with Color.FromArgb.
            var c = System.Drawing.Color.FromArgb(lineAnnotation.Color.A, lineAnnotation.Color.R, lineAnnotation.Color.G, lineAnnotation.Color.B);
            annotationXMLElement.SetAttribute("ColorArgb", c.ToArgb().ToString(System.Globalization.CultureInfo.InvariantCulture));
            annotationElement.AppendChild(annotationXMLElement);
        }
    }

    public void LoadFromXML(System.Xml.XmlElement parentXMLElement, int version)
    {
        // Version 1 files keep the settings directly under the parent element, and version 2 files
        // under a RennoFenAxisLimitsController child. Any other version loads nothing.
        switch (version)
        {
            case 1:
                LoadPropertiesFromXml(parentXMLElement);
                break;
            case 2:
                // SelectSingleNode with a plain name looks only among the direct children of the
                // parent element.
                var subParentXMLElement = (System.Xml.XmlElement)parentXMLElement.SelectSingleNode(nameof(RennoFenAxisLimitsController)); // check if there is a subelement
                if (subParentXMLElement != null) // BUT might be null In case the XML was created with an old version
                {
                    LoadPropertiesFromXml(subParentXMLElement);
                }
                break;
        }
    }


    /// <summary>
    /// Applies child elements one at a time in document order through the same setters the UI uses.
    /// With the order SaveToXML writes, ManualXLimits is applied before
    /// MovingWindowForXAxisEnabled, so the moving window cleared by turning auto-scaling off is
    /// then set back to its saved value. Elements with unknown names are ignored; a malformed bool
    /// or number in any setting makes Parse throw.
    /// </summary>
    private void LoadPropertiesFromXml(System.Xml.XmlElement parentXMLElement)
    {
        for (int i = 0; i <= parentXMLElement.ChildNodes.Count - 1; i++)
        {
            switch (parentXMLElement.ChildNodes[i].Name)
            {
                case "ManualXLimits":
                    // A stored "True" means manual limits, so this sets AutoScaleXAxis to false.
                    AutoScaleXAxis = !bool.Parse(parentXMLElement.ChildNodes[i].InnerText);
                    break;
                case "ManualYLimits":
                    AutoScaleYAxis = !bool.Parse(parentXMLElement.ChildNodes[i].InnerText);
                    break;
                case "MinX":
                    XAxisMinimum = double.Parse(parentXMLElement.ChildNodes[i].InnerText, System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture);
                    break;
                case "MaxX":
                    // Reads the sibling MinX as well and applies both limits in one Zoom. If MinX
                    // is absent, the axis's current actual minimum is kept.
                    var maxX = double.Parse(parentXMLElement.ChildNodes[i].InnerText, System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture);
                    var minXElement = parentXMLElement["MinX"];
                    var minX = minXElement != null ? double.Parse(minXElement.InnerText, System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture) : _xAxis.ActualMinimum;
                    // Zooms the axis directly rather than through the XAxisMaximum setter, so both
                    // saved limits are applied together and the redraw is requested even when the
                    // maximum is unchanged.
                    _xAxis.Zoom(minX, maxX);
                    RefreshChart?.Invoke(this, new EventArgs());
                    break;
                case "MinY":
                    YAxisMinimum = double.Parse(parentXMLElement.ChildNodes[i].InnerText, System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture);
                    break;
                case "MaxY":
                    var maxY = double.Parse(parentXMLElement.ChildNodes[i].InnerText, System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture);
                    var minYElement = parentXMLElement["MinY"];
                    var minY = minYElement != null ? double.Parse(minYElement.InnerText, System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture) : _yAxis.ActualMinimum;
                    _yAxis.Zoom(minY, maxY);
                    RefreshChart?.Invoke(this, new EventArgs());
                    break;
                case "MovingWindowForXAxisEnabled":
                    _plot.MovingWindowForXAxisEnabled = bool.Parse(parentXMLElement.ChildNodes[i].InnerText);
                    break;
                case "MovingWindowForXAxis":
                    _plot.MovingWindowForXAxis = double.Parse(parentXMLElement.ChildNodes[i].InnerText, System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture);
                    break;
                case "SetYAxisMaxAsPercentOfMinIsEnabled":
                    _plot.SetYAxisMaxAsPercentOfMinIsEnabled = bool.Parse(parentXMLElement.ChildNodes[i].InnerText);
                    break;
                case "SetYAxisMinAsPercentOfMaxIsEnabled":
                    _plot.SetYAxisMinAsPercentOfMaxIsEnabled = bool.Parse(parentXMLElement.ChildNodes[i].InnerText);
                    break;
                case "YAxisMaxPercentDifferenceFromMinimum":
                    _plot.YAxisMaxPercentDifferenceFromMinimum = double.Parse(parentXMLElement.ChildNodes[i].InnerText, System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture);
                    break;
                case "YAxisMinPercentDifferenceFromMaximum":
                    _plot.YAxisMinPercentDifferenceFromMaximum = double.Parse(parentXMLElement.ChildNodes[i].InnerText, System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture);
                    break;
                case "ReferenceLines":
                    var newLines = new List<GraphReferenceLine>();
                    // Entries without a parseable Y value are skipped rather than failing the
                    // load; the list built here replaces all existing reference lines, even when
                    // it ends up empty.
                    foreach (System.Xml.XmlNode annotationNode in parentXMLElement.ChildNodes[i].ChildNodes)
                    {
                        if (annotationNode.Name == "ReferenceLine")
                        {
                            // A missing Text attribute leaves the line's name null.
                            var text = annotationNode.Attributes["Text"]?.Value;
                            if (double.TryParse(annotationNode.Attributes["Y"]?.Value, System.Globalization.NumberStyles.Any,
                                    System.Globalization.CultureInfo.InvariantCulture, out double yValue))
                            {
                                // Red is the colour used when ColorArgb is missing or not a valid
                                // integer.
                                var c = System.Drawing.Color.Red;
                                if (int.TryParse(annotationNode.Attributes["ColorArgb"]?.Value, System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture, out int colorArgb))
                                {
                                    c = System.Drawing.Color.FromArgb(colorArgb);
                                }
                                newLines.Add(new GraphReferenceLine{ Name = text, Value = yValue, Color = c });
                            }
                        }
                    }
                    _plot.SetReferenceLines(newLines);
                    break;
            }
        }
    }
}
