using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;

using System.ComponentModel;
using System.Drawing;


namespace BrivoVik.WinFormsControls.ElementConfiguration;

/// <summary>Represents basic info about a car for UI purposes.</summary>
public class BaseUICar : IBaseUICar
{
    protected string myCarID;
    protected string myReportName;
    /// <summary>
    /// The constructors set the colour fields directly, so OnCarColourChanged never runs during
    /// construction.
    /// </summary>
    protected Color myCarColour;
    protected string myCategoryID;
    protected Color myCategoryColour;

    private string myTyreManufacturerID;

    /// <summary>Gets/sets the colour to be displayed on the UI for this car.</summary>
    [Browsable(false)] // this stops this getting serialized in the AllPropertiesDialog, and causing various potential infinite loops
    public Color CarColor
    {
        get => myCarColour;
        set
        {
            // Leaves early on an equal value, so OnCarColourChanged fires only on a real change.
            if (myCarColour == value)
            {
                return;
            }

            myCarColour = value;
            OnCarColourChanged();
        }
    }

    // This factors out getting the colour for the car.
    // The host application can assign colours based on Class and/or team, so
    // make this overridable, so the colour can be written into the property upon being set
    protected virtual void OnCarColourChanged(){ }
    

    /// <summary>Is this car currently the overall leader.</summary>
    [Browsable(false)]
    public bool IsOverallLeader { get; set; }

    /// <summary>Is this car currently the class leader .</summary>
    [Browsable(false)]
    public bool IsClassLeader { get; set; }

    /// <summary>Gets/sets whether this car is currently visible.</summary>
    [Browsable(false)]
    public bool IsVisible { get; set; }

    /// <summary>The car ID that this belongs to.</summary>
    [Browsable(false)]
    public string CarID
    {
        // Read-only after construction because UICarManager uses it as the lookup key.
        get => myCarID;
    }

    /// <summary>The name to display on the UI for this car, in max length of say 3 characters.</summary>
    [Browsable(false)]
    public string ReportName
    {
        get => myReportName;
        set => myReportName = value;
    }

    /// <summary>The Category ID that this car is opperating within.</summary>
    [Browsable(false)]
    public string CategoryID
    {
        get => myCategoryID;
        set => myCategoryID = value;
    }

    /// <summary>The tyre manufacturer for this car's tyres. Empty if not known/cannot be determined</summary>
    [Browsable(false)]
    public string TyreManufacturerID
    {
        get => myTyreManufacturerID;
        set => myTyreManufacturerID = value;
    }

    public BaseUICar(string aCarID, string aReportName, Color aCarColour, string aCategoryID, string aTyreManufacturerID)
    {
        myCarID = aCarID;
        myReportName = aReportName;
        myCarColour = aCarColour;
        myCategoryID = aCategoryID;
        myTyreManufacturerID = aTyreManufacturerID;
    }

    public BaseUICar(string aCarID, Color aCarColour, string aCategoryID, string aTyreManufacturerID)
    {
        myCarID = aCarID;
        // With no report name given, the car ID is shown instead.
        myReportName = aCarID;
        myCarColour = aCarColour;
        myCategoryID = aCategoryID;
        myTyreManufacturerID = aTyreManufacturerID;
    }

    public override string ToString()
    {
        // Returns the car ID, so list controls and debug views show the ID.
        return myCarID;
    }
}

/// <summary>
/// Passes no adder or disposer, so new cars go straight into the plain list.
/// </summary>
public class BasicUICarManager : UICarManager<BaseUICar>
{
    public BasicUICarManager(Color aDefaultColour)
        : base(aDefaultColour, new List<BaseUICar>(), x => new BaseUICar(x.ItemID, x.ReportName, x.CarColor, x.CategoryString, x.TyreManufacturer))
    {
    }
}
