/*
 * Edits one strategy-overview annotation as a single row: a Single/Area mode box, a label box,
 * start and end time selectors, a colour picker and a remove button. A constructor takes a key of
 * the form "label;start;end;argb" and fills the row from it. GetAnnotation builds a key of the
 * same four-field shape from the current values. In Single mode the end selector is hidden, and
 * its value is replaced by the start value whenever a key is built. The remove button asks for
 * confirmation, then raises RemoveParameter with this control so a container can drop the row.
 */
using DevComponents.DotNetBar;
using DevComponents.DotNetBar.Controls;
using global::System;
using global::System.Collections.Generic;
using global::System.ComponentModel;
using global::System.Linq;
using global::System.Runtime.CompilerServices;
using BeldeVel.Core.WinForms.UpDownItemManagement;

namespace BrivoVik.WinFormsControls.SessionOverview.StrategyOverview
{
    public partial class StrategyOverviewAnnotationConfigControl : System.Windows.Forms.UserControl, IUpDownRemovableParameter, INotifyPropertyChanged
    {
        // Public Properties
        // =================
        public string SelectedParameterValue
        {
            get
            {
                return selectedParameterValue;
            }
            set
            {
                // Ordinal comparison: a value that differs only in letter case still counts as a
                // change, while an equal value returns early and raises no event.
                if (string.Equals(selectedParameterValue, value, StringComparison.Ordinal))
                {
                    return ;
                }


                selectedParameterValue = value;
                OnPropertyChanged(nameof(SelectedParameterValue));
            }
        }
        private string selectedParameterValue;
        

        public StrategyOverviewAnnotationConfigControl()
        {
            MyInitialize("");
        }

        public StrategyOverviewAnnotationConfigControl(string aAnnotation)
        {
            MyInitialize(aAnnotation);
        }

        /// <summary>
        /// The key must not be null, since Count() is called on it before any other check.
        /// </summary>
        private void MyInitialize(string aAnnotationKey)
        {
            InitializeComponent();

            if (aAnnotationKey.Count() == 0)
            {
                //Set Default Values
                cbxModeSelect.SelectedIndex = 0;
                tsxEndTime.Hide();
                // A new annotation starts in Single mode with an orange colour.
                cbxColorPicker.SelectedColor = System.Drawing.Color.Orange;
            }
            else
            {
                //Set Default Values
                cbxModeSelect.SelectedIndex = 0;
                tsxEndTime.Hide();
                var annotationKeyElements = aAnnotationKey.Split(';');
                // A key that does not split into exactly four fields keeps the Single-mode
                // defaults, and the label and colour stay as the designer set them.
                if (annotationKeyElements.Count() == 4)
                {
                    tbxLabel.Text = annotationKeyElements.ElementAt(0);
                    // Convert.ToInt32 throws on a field that is not a whole number, so a malformed
                    // time or colour field fails the constructor.
                    tsxStartTime.Seconds = Convert.ToInt32(annotationKeyElements.ElementAt(1));
                    tsxEndTime.Seconds = Convert.ToInt32(annotationKeyElements.ElementAt(2));
                    System.Drawing.Color strategyColor = System.Drawing.Color.FromArgb(Convert.ToInt32(annotationKeyElements.ElementAt(3)));
                    // Stored colours carry alpha 128 from GetAnnotation; forcing alpha 255 shows
                    // them opaque in the picker. For example, the stored value -2130729728 reads
                    // as A=128, R=255, G=165, B=0 and comes back as opaque orange.
                    cbxColorPicker.SelectedColor = System.Drawing.Color.FromArgb(255, strategyColor.R, strategyColor.G, strategyColor.B);
                    // The start and end fields are compared as text, so "600" and "0600" would
                    // select Area mode even though both give 600 seconds.
                    if (annotationKeyElements.ElementAt(1) != annotationKeyElements.ElementAt(2))
                    {
                        cbxModeSelect.SelectedIndex = 1;
                        tsxEndTime.Show();
                    }
                }
            }
        }

        public string GetAnnotation()
        {
            if (cbxModeSelect.SelectedIndex == 0)
            {
                // Copying start into end makes a Single annotation store equal times, which is
                // what MyInitialize reads back as Single mode.
                tsxEndTime.Seconds = tsxStartTime.Seconds;
            }
            System.Drawing.Color _SelectedColor =  System.Drawing.Color.FromArgb(128, cbxColorPicker.SelectedColor);
            // Semicolons in the label become commas so the key always splits into four fields
            // again. For example, label "Pit;In", 600 s and orange give
            // "Pit,In;600;600;-2130729728".
            return tbxLabel.Text.Replace(";", ",") + ";" + Convert.ToString(tsxStartTime.Seconds) + ";" + Convert.ToString(tsxEndTime.Seconds) + ";" + Convert.ToString(_SelectedColor.ToArgb());

        }
        public System.Windows.Forms.Control ParameterDisplayControl
        {
            get
            {
                return this;
            }
        }

        public delegate void MoveParameterDownEventHandler(object sender, UpDownRemovableParameterChangeEventArgs e);
        public delegate void MoveParameterUpEventHandler(object sender, UpDownRemovableParameterChangeEventArgs e);
        public delegate void RemoveParameterEventHandler(object sender, UpDownRemovableParameterChangeEventArgs e);

        public event EventHandler<UpDownRemovableParameterChangeEventArgs> MoveParameterDown;
        public event EventHandler<UpDownRemovableParameterChangeEventArgs> MoveParameterUp;
        public event EventHandler<UpDownRemovableParameterChangeEventArgs> RemoveParameter;

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// CallerMemberName fills in the calling member's name when no name is passed.
        /// </summary>
        protected void OnPropertyChanged([CallerMemberName] string propertyName = null)
        {
            OnPropertyChanged(new PropertyChangedEventArgs(propertyName));
        }

        protected virtual void OnPropertyChanged(PropertyChangedEventArgs eventArgs)
        {
            // With no subscribers the null-conditional call does nothing.
            PropertyChanged?.Invoke(this, eventArgs);
        }

        private void btn_Remove_Click(object sender, EventArgs e)
        {
            System.Windows.Forms.DialogResult Result = System.Windows.Forms.MessageBox.Show("Are you sure you want to remove this annotation from the strategy overview", "Confirm Delete", System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Question);
            // The event is raised only when the user confirms and a handler is attached; answering
            // No leaves the row in place.
            if (Result == System.Windows.Forms.DialogResult.Yes && RemoveParameter != null)
            {
                RemoveParameter(this, new UpDownRemovableParameterChangeEventArgs(this));
            }
        }

        private string GetHHMMTextFormatFromTimeSec(int pTimeSec)
        {
            int _Hours = pTimeSec / 3600;
            int _Minutes = (pTimeSec - _Hours * 3600) / 60;
            return _Hours.ToString("00") + ":" + _Minutes.ToString("00");
        }

        private void cbxModeSelect_SelectedIndexChanged(object sender, EventArgs e)
        {
            // Area mode (index 1) shows the end selector. Single mode hides it, because its value
            // is overwritten with the start time when the key is built.
            if (cbxModeSelect.SelectedIndex == 0)
            {
                tsxEndTime.Hide();
            }
            else
            {
                tsxEndTime.Show();
            }
        }
    }

    /// <summary>
    /// Carries the mouse details of a click together with the stint that was clicked.
    /// </summary>
    public class StintClickedEventArgs : EventArgs
    {
        public global::System.Windows.Forms.MouseEventArgs MouseEventArgs { get; set; }
        public StrategyOverviewStint ClickedStint { get; set; }
    }
}
