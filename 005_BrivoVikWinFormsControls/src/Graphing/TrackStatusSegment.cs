/*
 * Describes a stretch of one track status in elapsed time and in laps, and owns a semi-transparent
 * rectangle annotation that shades that stretch behind an OxyPlot chart's axes. The fill comes
 * from the user option colour for the status and is re-read by RefreshColour. UpdateAnnotation
 * switches the rectangle's X range between time bounds and lap bounds, or collapses it.
 */
using System;
using System.Drawing;
using OxyPlot.Annotations;
using BrivoVik.Core.Definitions.Enums;

namespace BrivoVik.WinFormsControls.Graphing;

public class TrackStatusSegment
{
    public Guid ID { get; set; }
    public eTrackStatus TrackStatus { get; set; }
    public double StartTime { get; set; }
    public double EndTime { get; set; }
    public string Location { get; set; }
    public RectangleAnnotation Annotation { get; set; }
    public int StartLap { get; set; }
    public int EndLap { get; set; }

    public TrackStatusSegment(Guid anID, eTrackStatus aTrackStatus, double aStartTime, double anEndTime, int startLap, int endLap, string aLocation)
    {
        ID = anID;
        TrackStatus = aTrackStatus;
        StartTime = aStartTime;
        EndTime = anEndTime;
        Location = aLocation;
        StartLap = startLap;
        EndLap = endLap;

        Color color = WinFormsControlsUserOptions.GetTrackStatusColour(TrackStatus);

        // The constructor uses the time range; UpdateAnnotation must be called to switch to laps.
        Annotation = new RectangleAnnotation
                         {
                             MinimumX = StartTime,
                             MaximumX = EndTime
                         };
        
        // Alpha 125 of 255 makes the shading about half transparent, so series drawn over it stay
        // visible.
        Annotation.Fill = OxyPlot.OxyColor.FromAColor(125, OxyPlotHelpers.GetOxyColor(color));
        Annotation.Layer = OxyPlot.Annotations.AnnotationLayer.BelowAxes;
    }

    public void RefreshColour()
    {
        Color color = WinFormsControlsUserOptions.GetTrackStatusColour(TrackStatus);
        Annotation.Fill = OxyPlot.OxyColor.FromAColor(125, OxyPlotHelpers.GetOxyColor(color));
    }

    public void UpdateAnnotation(ScatterPlot.eTrackStatusMode trackStatusMode)
    {
        
        // Enum values not listed here leave the current range unchanged.
        switch (trackStatusMode)
        {            
            case ScatterPlot.eTrackStatusMode.ByLapNumber:
                Annotation.MinimumX = StartLap;
                Annotation.MaximumX = EndLap;
                break;

            case ScatterPlot.eTrackStatusMode.ByElapsedTime:
                Annotation.MinimumX = StartTime;
                Annotation.MaximumX = EndTime;
                break;

            case ScatterPlot.eTrackStatusMode.None:
                // Both bounds at -1 give a zero-width rectangle at x = -1, so nothing is shaded
                // where X is non-negative.
                Annotation.MinimumX = -1;
                Annotation.MaximumX = -1;
                break;
        }
    }
}
