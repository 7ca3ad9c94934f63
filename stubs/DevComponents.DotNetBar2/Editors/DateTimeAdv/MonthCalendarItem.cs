// Stand-in for DevComponents.Editors.DateTimeAdv.MonthCalendarItem (DevComponents DotNetBar Editors): the settings of a date
// input's pop-up calendar.
using System;
using System.Drawing;
using DevComponents.DotNetBar;

namespace DevComponents.Editors.DateTimeAdv
{
    public class MonthCalendarItem
    {
        public ElementStyle BackgroundStyle { get; } = new ElementStyle();
        public ElementStyle CommandsBackgroundStyle { get; } = new ElementStyle();
        public ElementStyle NavigationBackgroundStyle { get; } = new ElementStyle();
        public DateTime[] AnnuallyMarkedDates { get; set; } = new DateTime[0];
        public DateTime[] MonthlyMarkedDates { get; set; } = new DateTime[0];
        /// <summary>
        /// The marked dates are only kept; the picker's drop-down calendar does not bold them as
        /// DotNetBar does.
        /// </summary>
        public DateTime[] MarkedDates { get; set; } = new DateTime[0];
        public DayOfWeek[] WeeklyMarkedDays { get; set; } = new DayOfWeek[0];
        public DateTime DisplayMonth { get; set; }
        public bool DayClickAutoClosePopup { get; set; } = true;
        public bool ClearButtonVisible { get; set; }
        public bool TodayButtonVisible { get; set; }
        public Size CalendarDimensions { get; set; } = new Size(1, 1);
    }
}
