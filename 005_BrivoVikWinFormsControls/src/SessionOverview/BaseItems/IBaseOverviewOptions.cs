/*
 * Display options for session overview views, with change notification from
 * INotifyPropertyChanged: background, row height and outline, x-axis scaling and mode, element
 * offset and spacing, highlighting and extra right width.
 */
using System.ComponentModel;

namespace BrivoVik.WinFormsControls.SessionOverview.BaseItems;

public interface IBaseOverviewOptions : INotifyPropertyChanged
{
    bool BlackBackground { get; set; }

    int ElementsXOffset { get; set; }

    int HeightForRow { get; set; }

    double XAxisScaling { get; set; }

    int SpacingBetweenElementOwners { get; set; }

    bool HighlightSelectedElements { get; set; }

    float AdditionalWidthToShowAtRight { get; set; }

    eXAxisMode XAxisMode { get; set; }

    bool OutlineRows { get; set; }
}
