/*
 * Shows a narrow two-column grid of cars, with the car number and the best time without tow, for
 * one gap threshold whose value becomes the header of the best column. Car messages add rows or
 * recolour existing ones. Tow crossing messages go with the row list and the gap to
 * TowAnalysisHelpers and cause a resort when it reports a change. Reset messages set every best
 * time to double.MaxValue. The control sizes itself to its two columns, widening the first column
 * as wider car numbers arrive, and raises ResizeRequired when its vertical scroll bar appears or
 * disappears.
 */
#region

using System;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using BeldeVel.Core.NETStandard.Helpers;
using BeldeVel.Core.NETStandard.Logging;
using BrivoVik.Core;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using BrivoVik.Desktop.Definitions.Worksheet;
using BrivoVik.WinFormsControls.Filtering;
using BrivoVik.WinFormsControls.Scoreboards;
using NLog;

#endregion

namespace BrivoVik.WinFormsControls.TowAnalysis;

public class TowScoreboardGapItemControl : ScoreboardDGV<TowScoreboardGapItemDataContainer>
{
    private static readonly ExtendedLogger logger = LogManager.LogFactory.GetCurrentClassLogger<ExtendedLogger>();

    private int myIndex;
    private double _gap;
    private int _col1Width;

    /// <summary>
    /// Rows are sorted on BestNoTow in the given direction. The first column starts at the larger
    /// of a two-digit number and its header, each plus one pixel. For example, measurements of 14.2
    /// and 9.6 give Max(15.2, 10.6), which is cut to 15.
    /// </summary>
    public TowScoreboardGapItemControl(int anIndex, double gap, ListSortDirection aListSortDirection)
        : base(
            new AdvBindingList<TowScoreboardGapItemDataContainer>(new DefaultScoreboardSorter(aListSortDirection),
                "BestNoTow", aListSortDirection), "", x => Color.Black, true, false, true)
    {
        using (var graphics = CreateGraphics())
        {
            _col1Width = (int)Math.Max(
                graphics.MeasureString("00", DefaultCellStyle.Font).Width + 1,
                graphics.MeasureString(Columns[0].HeaderText, ColumnHeadersDefaultCellStyle.Font).Width + 1);
        }

        VerticalScrollBar.VisibleChanged += HandleVerticalScrollBarVisibleChanged;

        myIndex = anIndex;
        Dock = DockStyle.None;

        AutoSizeColumnsEachRefresh = false;
        DrawSortGlyph = false;

        _gap = gap;

        RefreshColumnNames();
        SetWidth();

        SetStyle(ControlStyles.OptimizedDoubleBuffer, true);
    }

    public AdvBindingList<TowScoreboardGapItemDataContainer> ListOfCars => myList;

    public bool IsVisible { get; set; } = true;

    /// <summary>
    /// The BestNoTow column header shows this grid's gap value in place of its escaped header text;
    /// other columns keep their own text.
    /// </summary>
    protected override string GetColumnHeaderTextFromEscapedText(string anEscapedColumnHeader, string aColName)
    {
        if (aColName == "BestNoTow")
        {
            return _gap.ToStringInvariant();
        }

        return anEscapedColumnHeader;
    }

    public event ResizeRequiredEventHandler ResizeRequired;

    public delegate void ResizeRequiredEventHandler();

    private void HandleVerticalScrollBarVisibleChanged(object sender, EventArgs e)
    {
        SetWidth();
        ResizeRequired?.Invoke();
    }

    /// <summary>
    /// The second column fits the larger of a time such as 00:00.000 and its header with two extra
    /// W characters. The control's width is the column sum plus 20 when the vertical scroll bar
    /// shows, otherwise plus 2: columns of 15 and 60 give 95 or 77. Setting Width to 10 and back
    /// forces a real size change even when the new width equals the old one.
    /// </summary>
    public void SetWidth()
    {
        int firstColumnWidth;
        int secondColumnWidth;
        using (var graphics = CreateGraphics())
        {
            firstColumnWidth = _col1Width;

            secondColumnWidth = (int)Math.Max(
                graphics.MeasureString("00:00.000", DefaultCellStyle.Font).Width + 1,
                graphics.MeasureString(Columns[1].HeaderText + "WW", ColumnHeadersDefaultCellStyle.Font).Width + 1);
        }

        Columns[0].Width = firstColumnWidth;
        Columns[1].Width = secondColumnWidth;

        Width = VerticalScrollBar.Visible
            ? firstColumnWidth + secondColumnWidth + 20
            : firstColumnWidth + secondColumnWidth + 2;

        var width = Width;
        Width = 10;
        Width = width;
    }

    /// <summary>
    /// Measures the first column again against a three-digit number and the header, dropping any
    /// width gained from car numbers. Only SetWidth applies the result to the column.
    /// </summary>
    internal void ResetColumn1Width()
    {
        using (var graphics = CreateGraphics())
        {
            _col1Width = (int)Math.Max(
                graphics.MeasureString("000", DefaultCellStyle.Font).Width + 1,
                graphics.MeasureString(Columns[0].HeaderText, ColumnHeadersDefaultCellStyle.Font).Width + 1);
        }
    }
    #region Car message

    /// <summary>
    /// For a car that already has a row, updates its colour and its category, unless the category
    /// string is exactly the value checked below, and returns false. Otherwise adds a row and
    /// returns true. The first column only ever widens, and SetWidth runs only when the new car
    /// number needs more room.
    /// </summary>
    public bool HandleCarMessage(CarUIUpdateMessage aMessage)
    {
        foreach (var carInfo in myList.OriginalList)
        {
            if (carInfo.CarID != aMessage.ItemID)
                continue;

            carInfo.RowColour = aMessage.CarColor;

            if (aMessage.CategoryString != "%^&*&^%")
                carInfo.CategoryID = aMessage.CategoryString;

            return false;
        }

        var newCar = new TowScoreboardGapItemDataContainer(aMessage.ItemID, aMessage.CategoryString,
            aMessage.CarColor);

        myList.Add(newCar);

        using (var graphics = CreateGraphics())
        {
            var newColumn1Width = (int)Math.Max(graphics.MeasureString(aMessage.ItemID, DefaultCellStyle.Font).Width + 1,
                graphics.MeasureString(Columns[0].HeaderText, ColumnHeadersDefaultCellStyle.Font).Width + 1);

            if (newColumn1Width > _col1Width)
            {
                _col1Width = newColumn1Width;
                SetWidth();
            }
        }

        return true;
    }

    #endregion
    #region Tow Messages

    public void HandleTowRawCrossingUIUpdateMessage(TowRawCrossingUIUpdateMessage message)
    {
        if (TowAnalysisHelpers.HandleTowRawCrossingUIUpdateMessage(message, myList.OriginalList, _gap))
        {
            myList.RefreshSort();
        }
    }


    #endregion

    #region IUIUpdateControl Members

    public void ReceiveUIUpdateMessage(IUIUpdateMessage message)
    {
        if (message is CarUIUpdateMessage carMessage)
        {
            HandleCarMessage(carMessage);
            return;
        }

        if (message is TowRawCrossingUIUpdateMessage towCrossingMessage)
        {
            HandleTowRawCrossingUIUpdateMessage(towCrossingMessage);
            return;
        }

        // Reset clears the best times but does not resort here; the order changes on the next
        // RefreshSort.
        if (message is TowResetUIUpdateMessage or ResetUIUpdateMessage)
        {
            foreach (TowScoreboardGapItemDataContainer carInfo in myList.OriginalList)
            {
                carInfo.BestNoTow.SetValue(double.MaxValue);
            }
        }
        else if (message is TrackUIUpdateMessage trackUpdateMessage)
            TrackLength = trackUpdateMessage.TrackDefinition.TrackLength;
    }

    #endregion

    #region Helpers

    public void RefreshScoreboard()
    {
        myList.RefreshSort();
        Refresh();
        Update();
    }

    #endregion
}
