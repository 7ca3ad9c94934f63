/*
 * Holds one car's row for a tow gap grid. The car number shows as the # column and the best time
 * without tow shows as Best, while position, category, colour and highlight are marked
 * Browsable(false).
 */
#region

using System.ComponentModel;
using System.Drawing;
using BrivoVik.Core;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using BrivoVik.WinFormsControls.Filtering;
using BrivoVik.WinFormsControls.Scoreboards;

#endregion

namespace BrivoVik.WinFormsControls.TowAnalysis;

public class TowScoreboardGapItemDataContainer : IIdentifiableDataContainer, IFilterableItem, IHighlightRow,
    ITowAnalysisDataContainer
{
    #region Constructor

    public TowScoreboardGapItemDataContainer(string carId, string category, Color carColor)
    {
        CarID = carId;
        _categoryId = category;
        RowColour = carColor;
    }

    #endregion

    #region Fields

    private string _categoryId;

    #endregion

    #region IIdentifiableDataInterface Members

    [DisplayName("#")]
    public string CarID { get; set; }

    /// <summary>
    /// Each instance gets its own value with deltas and speed allowed. Reset messages in the gap
    /// grid set it to double.MaxValue.
    /// </summary>
    [DisplayName("Best")]
    public TimeDataType BestNoTow { get; set; } = new TimeDataType(nameof(BestNoTow),
        new TimeDataTypeInitializationContainer { IsDeltaAble = true, IsAllowedSpeed = true })
      ;
    [Browsable(false)]
    public TimeDataType NoTowPosition { get; set; } = new TimeDataType(nameof(NoTowPosition), true, false, false,
        false, "", RefDisplayMode.Value, false, false, false, 1, true);
    #endregion
    #region IFilterableItem Members

    [Browsable(false)] public string ItemID => CarID;

    /// <summary>
    /// The secondary sort key is the hidden NoTowPosition turned into text.
    /// </summary>
    [Browsable(false)] public string SecondarySortID => NoTowPosition.ToString();

    /// <summary>
    /// Starts with the category given to the constructor and can be replaced by later car messages.
    /// </summary>
    [Browsable(false)]
    public string CategoryID
    {
        get { return _categoryId; }
        set { _categoryId = value; }
    }

    /// <summary>
    /// No car is ever treated as class leader in this grid.
    /// </summary>
    [Browsable(false)]
    public bool IsClassLeader => false;

    #endregion
    #region IHighlightRow Members

    [Browsable(false)] public bool IsRowHightLighted { get; set; }

    [Browsable(false)] public Color RowColour { get; set; }

    #endregion
    #region ITowAnalysisDataContainer Members

    public void AddCrossing(TowSectionCrossingItem crossingItem)
    {
    }



    #endregion
}
