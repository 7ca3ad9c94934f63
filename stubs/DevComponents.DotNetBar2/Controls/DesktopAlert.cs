// Stand-in for DevComponents.DotNetBar.Controls.DesktopAlert (DevComponents DotNetBar): a short message shown in a small
// window at a corner of the screen, closed after a few seconds or by a click; a click hands the alert's id to the given action.
using System;
using System.Drawing;
using System.Windows.Forms;

namespace DevComponents.DotNetBar.Controls
{
    public static class DesktopAlert
    {
        public static void Show(string message, eDesktopAlertColor colorScheme = eDesktopAlertColor.Default, eAlertPosition position = eAlertPosition.BottomRight) =>
            Show(message, null, eSymbolSet.Awesome, Color.Empty, colorScheme, position, 5, 0, null);

        /// <summary>
        /// symbol, symbolSet and symbolColor are ignored here, so only the message is shown, unlike
        /// DotNetBar, which draws the symbol beside the text.
        /// </summary>
        public static void Show(string message, string symbol, eSymbolSet symbolSet, Color symbolColor, eDesktopAlertColor colorScheme,
            eAlertPosition position, int autoCloseTimeOut, long alertId, Action<long> alertClickAction)
        {
            var form = new Form
            {
                FormBorderStyle = FormBorderStyle.None,
                ShowInTaskbar = false,
                TopMost = true,
                StartPosition = FormStartPosition.Manual,
                Size = new Size(340, 90),
                BackColor = BackColorOf(colorScheme),
                ForeColor = colorScheme == eDesktopAlertColor.White || colorScheme == eDesktopAlertColor.Yellow ? Color.Black : Color.White
            };
            var label = new Label { Dock = DockStyle.Fill, Text = message, TextAlign = ContentAlignment.MiddleLeft, Padding = new System.Windows.Forms.Padding(10) };
            form.Controls.Add(label);
            EventHandler click = (s, e) =>
            {
                form.Close();
                alertClickAction?.Invoke(alertId);
            };
            label.Click += click;
            form.Click += click;
            Rectangle wa = Screen.PrimaryScreen.WorkingArea;
            int left = wa.Left + 8, right = wa.Right - form.Width - 8, top = wa.Top + 8, bottom = wa.Bottom - form.Height - 8;
            switch (position)
            {
                case eAlertPosition.TopLeft: form.Location = new Point(left, top); break;
                case eAlertPosition.TopRight: form.Location = new Point(right, top); break;
                case eAlertPosition.BottomLeft: form.Location = new Point(left, bottom); break;
                case eAlertPosition.Bottom: form.Location = new Point((wa.Left + wa.Right - form.Width) / 2, bottom); break;
                default: form.Location = new Point(right, bottom); break;
            }
            if (autoCloseTimeOut > 0)
            {
                var timer = new System.Windows.Forms.Timer { Interval = autoCloseTimeOut * 1000 };
                timer.Tick += (s, e) => { timer.Dispose(); if (!form.IsDisposed) form.Close(); };
                timer.Start();
            }
            form.Show();
        }

        private static Color BackColorOf(eDesktopAlertColor c)
        {
            switch (c)
            {
                case eDesktopAlertColor.AccentBlue: return Color.FromArgb(43, 87, 154);
                case eDesktopAlertColor.AccentRed: return Color.FromArgb(164, 38, 44);
                case eDesktopAlertColor.Gray: return Color.DimGray;
                case eDesktopAlertColor.Green: return Color.SeaGreen;
                case eDesktopAlertColor.Red: return Color.Firebrick;
                case eDesktopAlertColor.RoyalBlue: return Color.RoyalBlue;
                case eDesktopAlertColor.White: return Color.White;
                case eDesktopAlertColor.Yellow: return Color.Gold;
                default: return Color.FromArgb(45, 45, 48);
            }
        }
    }
}
