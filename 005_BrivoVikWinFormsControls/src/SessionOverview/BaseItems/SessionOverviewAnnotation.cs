/*
 * Holds one time-range annotation with a label, a colour code and a cached label drawer; Update
 * marks that cache for recalculation.
 */
using BrivoVik.WinFormsControls.StringDrawing;
namespace BrivoVik.WinFormsControls.SessionOverview.BaseItems;

public class SessionOverviewAnnotation
{
private StringDrawerCache myLabelString = new();

public double StartTime { get; set; }

public double EndTime { get; set; }

public string Label { get; set; }

public string ColorCode { get; set; }

public SessionOverviewAnnotation(double aStartTime, double anEndTime)
{
    StartTime = aStartTime;
    EndTime = anEndTime;
    Label = "Test";
    myLabelString.StringValue = Label;
    ColorCode = "#00ff00";
}

public StringDrawerCache LabelString()
{
    return myLabelString;
}

public void Update()
{
    myLabelString.RecalculationRequired = true;
}

public SessionOverviewAnnotation(string aAnnotationKey)
{

    List<string> aValues = aAnnotationKey.Split(';').ToList();

    if(aValues.Count != 4 )
    {
        StartTime = -1;
        EndTime = -1;
        return ;
    }

    Label = aValues.ElementAt(0);
    StartTime = Convert.ToDouble(aValues.ElementAt(1));
    EndTime = Convert.ToDouble(aValues.ElementAt(2));
    ColorCode = aValues.ElementAt(3);
    myLabelString.StringValue = Label;
}
}
