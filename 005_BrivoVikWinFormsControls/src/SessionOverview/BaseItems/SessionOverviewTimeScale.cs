/*
 * Draws the horizontal axis of the session overview, using the options' XAxisScaling in axis units
 * per pixel. CalculateScale picks the major tick spacing from the axis mode and scaling.
 * PaintScale draws a gridline at each half step, labels the whole steps, and adds a final labelled
 * tick at the session end. PaintScale only reads the stored spacing, so CalculateScale must be
 * called after the scaling or the mode changes.
 */
namespace BrivoVik.WinFormsControls.SessionOverview.BaseItems;

public class SessionOverviewTimeScale
{
private IBaseOverviewOptions myOptions;
/// <summary>
/// Major tick spacing in axis units: seconds in Time mode, whole units in Distance mode.
/// </summary>
private double myMajorScale = 1;

public SessionOverviewTimeScale(IBaseOverviewOptions anOptions)
{
    myOptions = anOptions;
}

public void PaintScale(Graphics g, Size aSize, double aSessionDuration, int aHeight, int aYOffset)
{
    Color aColor = Color.Black;
    if(myOptions.BlackBackground)
    {
        aColor = Color.White;
    }

    double wMaxSessionOverviewSize = aSessionDuration * (1 / myOptions.XAxisScaling) + myOptions.ElementsXOffset;

    using(Pen aPen = new(aColor, 2))
    using(Font aFont = new("Arial", 10))
    using(SolidBrush aBrush = new(aColor))
    {
        // The first mark sits half a major step after the offset. For example, a 3600 s step at 36
        // s per pixel puts it 50 px in, and the even, labelled marks fall at 100 px, 200 px and so
        // on.
        float x = Convert.ToSingle(myOptions.ElementsXOffset + myMajorScale / 2 * (1 / myOptions.XAxisScaling));
        int i;
        // The loop stops at the control edge, at the pixel of the session end, or once the whole
        // step i/2 (integer division) reaches the duration.
        for(i = 1; x < aSize.Width && x < wMaxSessionOverviewSize && i/2 * myMajorScale < aSessionDuration; i++)
        {
            if(i % 2 == 0)
            {
                g.DrawLine(aPen, new PointF(x, aYOffset), new PointF(x, aYOffset + 5));
                g.DrawLine(aPen, new PointF(x, aYOffset + aHeight), new PointF(x, aSize.Height));

                string aCaption = GetLabelString(i / 2 * myMajorScale);

                SizeF aSize1 = g.MeasureString(aCaption, aFont);
                g.DrawString(aCaption, aFont, aBrush, new PointF(x - aSize1.Width / 2, aYOffset + 8));
            }
            else
            {
                g.DrawLine(aPen, new PointF(x, aYOffset + aHeight), new PointF(x, aSize.Height));
            }

            x += Convert.ToSingle(myMajorScale / 2  / myOptions.XAxisScaling);
        }

        string aCaptionResult = GetLabelString(aSessionDuration);
        SizeF aSizeResult = g.MeasureString(aCaptionResult, aFont);
        x = Convert.ToSingle(myOptions.ElementsXOffset + aSessionDuration / myOptions.XAxisScaling); 

        g.DrawLine(aPen, new PointF(x, aYOffset), new PointF(x, aYOffset + 5));
        g.DrawLine(aPen, new PointF(x, aYOffset + aHeight), new PointF(x, aSize.Height));
        g.DrawString(aCaptionResult, aFont, aBrush, new PointF(x - aSizeResult.Width / 2, aYOffset + 8));
    }
}

private string GetLabelString(double xValue)
{
    switch(myOptions.XAxisMode)
    {
        case eXAxisMode.Time:
            // Converts seconds to H:MM; for example, 5400 gives 1.5 hours, shown as "1:30".
            double hours = xValue / 3600;
            int iHour = (int)hours;
            double restMin = (hours - iHour) * 60;
            return iHour.ToString() + ":" + Convert.ToInt32(restMin).ToString("D2");
        case eXAxisMode.Distance:
            return ((int)Math.Round(xValue)).ToString();
        default:
            throw new NotImplementedException($"GetLabelString not implemented for eXAxisMode {myOptions.XAxisMode}");
    }
}

public void CalculateScale()
{
    switch(myOptions.XAxisMode)
    {
        case eXAxisMode.Time:
            CalculateTimeScale();
            break;
        case eXAxisMode.Distance:
            CalculateDistanceScale();
            break;
        default:
            throw new NotImplementedException($"CalculateScale not implemented for eXAxisMode {myOptions.XAxisMode}");
    }
}

private void CalculateDistanceScale()
{
    int yMajorScaleDistancePixel = 50;

    // Aims for one major step per 50 px, rounded to a whole unit and never below 1; for example,
    // 0.1 units per pixel gives 5.
    double aValue = myOptions.XAxisScaling * yMajorScaleDistancePixel;

    myMajorScale = Math.Round(aValue);

    if(myMajorScale < 1)
    {
        myMajorScale = 1;
    }
}

private void CalculateTimeScale()
{
    int yMajorScaleTimePixel = 100;
    // aValue is the span of 100 px expressed in hours; above one hour the step becomes that span
    // rounded to whole hours.
    double aValue = myOptions.XAxisScaling * Convert.ToDouble(yMajorScaleTimePixel) / 3600;
    if(aValue > 1)
    {
        myMajorScale = Math.Round(aValue) * 3600;
    }
    else
    {
        // Below an hour the step is 1/n hour for one of these divisors. The walk stops when the
        // gap to 1/n starts to grow and steps back one. For example, 9 s per pixel gives 0.25 h,
        // with gaps 0.25, 0.083, 0 and 0.083, so n = 4 and the step is 900 s.
        double[] aSmallTimeScalesInHours = { 2, 3, 4, 6, 12, 30, 60, 120, 180, 240, 360, 720 };
        bool searching = true;
        int i = 0;
        double myDistance = double.MaxValue;
        while(searching)
        {
            double distance = Math.Abs(1 / aSmallTimeScalesInHours[i] - aValue);
            if(distance > myDistance)
            {
                i--;
                searching = false;
            }
            else
            {
                myDistance = distance;
                if(i == aSmallTimeScalesInHours.Count() - 1)
                {
                    searching = false;
                }
                else
                {
                    i++;
                }
            }
        }
        myMajorScale = 1 / aSmallTimeScalesInHours[i] * 3600;
    }
}
}
