/*
 * Defines a result enum and a car contract with a read-only identity and report name but settable
 * display and classification fields.
 */
using System;
using System.Drawing;

namespace BrivoVik.WinFormsControls.ElementConfiguration;

/// <summary>
/// Three outcomes: nothing changed, an existing item was updated, or a new one was added.
/// </summary>
public enum eCarMessageResult
{
    NoChange,
    ItemUpdated,
    ItemAdded
}
public interface IBaseUICar
{
    #region Public Methods

    public String ToString();

    #endregion
    #region Properties

    public Color CarColor { set; get; }
    public String CarID { get; }
    public String ReportName { get; }
    public String CategoryID { set; get; }
    public Boolean IsClassLeader { set; get; }
    public Boolean IsVisible { set; get; }
    public String TyreManufacturerID { set; get; }

    #endregion
}
