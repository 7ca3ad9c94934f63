// Stand-in for DevComponents.Editors.DateTimeAdv.DateTimeInput (DevComponents DotNetBar Editors): a date/time input shown as a
// System.Windows.Forms.DateTimePicker; Format/CustomFormat and DateTimeSelectorVisibility choose what it edits.
using System;
using System.Windows.Forms;
using DevComponents.DotNetBar;

namespace DevComponents.Editors.DateTimeAdv
{
    public class DateTimeInput : DateTimePicker, System.ComponentModel.ISupportInitialize
    {
        private eDateTimePickerFormat _format = eDateTimePickerFormat.Short;
        private eDateTimeSelectorVisibility _selector = eDateTimeSelectorVisibility.DateSelector;

        public ElementStyle BackgroundStyle { get; } = new ElementStyle();
        public MonthCalendarItem MonthCalendar { get; } = new MonthCalendarItem();
        public InputButtonSettings ButtonDropDown { get; } = new InputButtonSettings { Visible = true };
        public InputButtonSettings ButtonFreeText { get; } = new InputButtonSettings();
        public InputButtonSettings ButtonClear { get; } = new InputButtonSettings();
        public InputButtonSettings ButtonCustom { get; } = new InputButtonSettings();
        public InputButtonSettings ButtonCustom2 { get; } = new InputButtonSettings();
        public eDotNetBarStyle Style { get; set; }
        public bool IsPopupCalendarOpen { get; set; }

        public new eDateTimePickerFormat Format
        {
            get => _format;
            set
            {
                _format = value;
                base.Format = value == eDateTimePickerFormat.Custom ? DateTimePickerFormat.Custom
                    : value == eDateTimePickerFormat.Long ? DateTimePickerFormat.Long : DateTimePickerFormat.Short;
            }
        }

        public eDateTimeSelectorVisibility DateTimeSelectorVisibility
        {
            get => _selector;
            // Both gives the date drop-down only here, since a DateTimePicker cannot show date and
            // time selectors at once as DotNetBar's input does.
            set
            {
                _selector = value;
                ShowUpDown = value == eDateTimeSelectorVisibility.TimeSelector;
            }
        }

        public void BeginInit() { }

        public void EndInit() { }
    }
}
