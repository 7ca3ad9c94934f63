/*
 * Collects timestamped log lines in a bounded in-memory buffer and mirrors them into a read-only
 * window that is built on demand. Append always writes to the buffer. Once Show has built the
 * window, Append also writes to its text box, marshalling onto the UI thread when called from
 * another thread. Closing the window by hand only hides it, so the same text box keeps receiving
 * lines.
 */
using System;
using System.Drawing;
using System.Text;
using System.Windows.Forms;

namespace BrivoVik.CalvaLor
{
    /// <summary>
    /// Buffer condiviso + finestra minimale del log CalvaLor.
    /// </summary>
    internal static class PluginLog
    {
        private const int MaxChars = 200000;
        private static readonly object _sync = new object();
        private static readonly StringBuilder _buffer = new StringBuilder();

        private static Form _form;
        private static TextBox _txt;

        public static void Append(string message)
        {
            try
            {
                string line = "[" + DateTime.Now.ToString("HH:mm:ss") + "] " + message + Environment.NewLine;

                TextBox txt;
                lock (_sync)
                {
                    _buffer.Append(line);
                    // Past MaxChars only the newest half is kept: at 200,050 chars, 100,050 are
                    // removed, leaving 100,000.
                    if (_buffer.Length > MaxChars)
                        _buffer.Remove(0, _buffer.Length - (MaxChars / 2));

                    // The text box is captured under the lock, but the UI update runs outside it
                    // so the lock is not held during BeginInvoke or AppendText.
                    txt = _txt;
                }

                if (txt == null)
                    return;

                // BeginInvoke needs a created handle, so without one the line is applied directly.
                if (txt.IsHandleCreated && txt.InvokeRequired)
                    txt.BeginInvoke((Action)(() => Apply(txt, line)));
                else
                    Apply(txt, line);
            }
            catch
            {
                // il log non deve mai rompere la pipeline
            }
        }

        private static void Apply(TextBox txt, string line)
        {
            if (txt.IsDisposed)
                return;

            // The window has its own cap. Once it holds more than MaxChars it is emptied before
            // appending, unlike the buffer, which is trimmed.
            if (txt.TextLength > MaxChars)
                txt.Clear();

            txt.AppendText(line);
        }

        public static void Show()
        {
            try
            {
                lock (_sync)
                {
                    if (_form == null || _form.IsDisposed)
                        Build();
                }

                if (!_form.Visible)
                    _form.Show();

                _form.BringToFront();
                _form.Activate();
            }
            catch
            {
            }
        }

        private static void Build()
        {
            // Build runs inside the lock, so no Append can land between this snapshot of the
            // buffer and the assignment of _txt.
            var txt = new TextBox
            {
                Dock = DockStyle.Fill,
                Multiline = true,
                ScrollBars = ScrollBars.Vertical,
                ReadOnly = true,
                Font = new System.Drawing.Font("Consolas", 9f),
                BackColor = Color.White,
                Text = _buffer.ToString()
            };

            var btnClear = new Button { Text = "Pulisci log", Dock = DockStyle.Bottom, Height = 30 };
            btnClear.Click += delegate
            {
                lock (_sync) { _buffer.Clear(); }
                txt.Clear();
            };

            var form = new Form
            {
                Text = "CalvaLor v" + CalvaLorPluginEntry.Version + " - Log",
                Width = 700,
                Height = 450,
                StartPosition = FormStartPosition.CenterScreen
            };

            form.Controls.Add(txt);
            form.Controls.Add(btnClear);

            form.FormClosing += delegate (object sender, FormClosingEventArgs e)
            {
                // Only a user close is turned into Hide. Other close reasons let the form close
                // and be disposed, and then Show rebuilds it because IsDisposed is true.
                if (e.CloseReason == CloseReason.UserClosing)
                {
                    e.Cancel = true;
                    form.Hide();
                }
            };

            _form = form;
            _txt = txt;
        }
    }
}
