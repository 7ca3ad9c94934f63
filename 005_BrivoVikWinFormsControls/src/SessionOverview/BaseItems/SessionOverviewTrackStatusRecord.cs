/*
 * Represents one track status period as a fixed interactive shape on the session overview.
 * UpdatePanelDimensions turns the time range or lap range into a pixel rectangle, using the
 * options' XAxisScaling and ElementsXOffset. Width and position start at zero, so it must run
 * before Draw, BoundingRect or IsCollision give useful results. The shape cannot be moved or
 * resized, and the base class ignores clicks.
 */
using System.Drawing.Drawing2D;
using BeldeVel.Core.WinForms.InteractiveShapes;
using BrivoVik.Core.Definitions.Enums;
namespace BrivoVik.WinFormsControls.SessionOverview.BaseItems;

/// <summary>
/// SessionOverviewTrackStatusRecord
/// </summary>
public class SessionOverviewTrackStatusRecord<optionsType> : IInteractiveShape where optionsType : IBaseOverviewOptions
{
public Guid ID { get; set; }

public eTrackStatus TrackStatus { get; set; }

public virtual double StartTime { get; set; }

public virtual double EndTime { get; set; }

public int StartLap { get; set; }

public int EndLap { get; set; }

protected optionsType Options
{
    get
    {
        return myOptions;
    }
}

private float myWidth;

/// <summary>
/// Bar height in pixels; nothing in this class changes it.
/// </summary>
private float myHeight = 8;

private PointF myTopLeftLocation;

private optionsType myOptions;

public Point MouseOffset { get; set; }

public bool Visible { get; set; } = true;

public bool Dragging { get; set; }

public eDraggingMode DraggingMode { get; set; }

public bool IsSelected { get; set; }

public SessionOverviewTrackStatusRecord(Guid anID, eTrackStatus aTrackStatus, double aStartTime, double anEndTime, optionsType anOptions)
{
    ID = anID;
    TrackStatus = aTrackStatus;
    StartTime = aStartTime;
    EndTime = anEndTime;
    myOptions = anOptions;
    StartLap = -1;
    EndLap = -1;
}
public SessionOverviewTrackStatusRecord(Guid anID, eTrackStatus aTrackStatus, double aStartTime, double anEndTime, int startLap, int endLap, optionsType anOptions)
{
    ID = anID;
    TrackStatus = aTrackStatus;
    StartTime = aStartTime;
    EndTime = anEndTime;
    myOptions = anOptions;
    StartLap = startLap;
    EndLap = endLap;
}

public virtual void UpdatePanelDimensions()
{
    switch(Options.XAxisMode)
    {
        case eXAxisMode.Time:
            // A reversed range returns early and keeps the previous geometry. Example: 60 s to 180
            // s at 2 s per pixel gives a width of 60 px, starting 30 px after ElementsXOffset.
            if(EndTime < StartTime) return;
            double newWidth = (EndTime - StartTime) * (1/myOptions.XAxisScaling);
            if(newWidth != myWidth)
            {
                myWidth = (float)newWidth;
            }
            myTopLeftLocation = new PointF((float)(myOptions.ElementsXOffset + StartTime * (1/myOptions.XAxisScaling)), 0);
            break;
        case eXAxisMode.Distance:
            if(EndLap < StartLap) return;
            // Laps count inclusively, hence the +1. Example: laps 3 to 5 at 0.1 laps per pixel
            // give a width of 30 px, starting 30 px after the offset. Other axis modes leave the
            // geometry unchanged.
            double newWidth2 = (EndLap- StartLap + 1) * (1 / myOptions.XAxisScaling);
            if(newWidth2 != myWidth)
            {
                myWidth = (float)newWidth2;
            }
            myTopLeftLocation = new PointF((float)(myOptions.ElementsXOffset + StartLap * (1 / myOptions.XAxisScaling)), 0);
            break;
    }
}

/// <summary>
/// The setter ignores its value; the position comes only from UpdatePanelDimensions.
/// </summary>
public Point Location { get => new Point((int)Math.Round(myTopLeftLocation.X), (int)Math.Round(myTopLeftLocation.Y)); set { } }
/// <summary>
/// Rounds the float geometry to whole pixels; Y stays 0, because the vertical offset is applied
/// only in DrawOffsetted.
/// </summary>
public Rectangle BoundingRect => new Rectangle(new Point((int)Math.Round(myTopLeftLocation.X), (int)Math.Round(myTopLeftLocation.Y)), new Size((int)Math.Round(myWidth), (int)Math.Round(myHeight)));

/// <summary>Whether this item is movable </summary>
public bool AllowMove => false;

/// <summary>Whether this item is resizable </summary>
public bool AllowResize => false;


public virtual void HandleMouseClick(MouseEventArgs e)
{
    //nothing for the TrackStatus
}

public virtual void HandleDoubleClick(MouseEventArgs e)
{
}

public virtual void Draw(Graphics g)
{
    DrawOffsetted(g, 0);
}

public virtual void DrawOffsetted(Graphics g, int aYOffset = 0)
{
    Color aColor = WinFormsControlsUserOptions.GetTrackStatusColour(TrackStatus); 
    // Waving is drawn as a diagonal hatch over green; every other status is a solid fill in its
    // configured colour.
    if(TrackStatus != eTrackStatus.Waving)
    {
        using(SolidBrush aBrush = new SolidBrush(aColor))
        {
            g.FillRectangle(aBrush, myTopLeftLocation.X, Convert.ToSingle(aYOffset), myWidth, myHeight);
        }
    }
    else
    {
        using(HatchBrush aBrush = new HatchBrush(HatchStyle.ForwardDiagonal, aColor, Color.Green))
        {
            g.FillRectangle(aBrush, myTopLeftLocation.X, Convert.ToSingle(aYOffset), myWidth, myHeight);
        }
    }
    
    // The black outline is drawn only on light backgrounds.
    if(!myOptions.BlackBackground)
    {
        using (Pen aPen = new Pen(Color.Black))
        {
            g.DrawRectangle(aPen, myTopLeftLocation.X, Convert.ToSingle(aYOffset), myWidth, myHeight);
        }
    }
}


public bool IsCollision(Point aPoint)
{
    // A point counts as a hit when a 2x2 square placed at it overlaps the bounding rectangle.
    Rectangle aRect = new Rectangle(aPoint, new Size(2, 2));
    if(BoundingRect.IntersectsWith(aRect))
    {
        return true;
    }

    return false;
}

public virtual void SetNewResizedWidth(double aWidth)
{
}
}
