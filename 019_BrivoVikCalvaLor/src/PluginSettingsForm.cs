/*
 * A modal dialog that shows the current PluginConfig as a two-column table of labelled inputs and,
 * on OK, builds a new config in Result without applying it. Each text input is registered in
 * _boxes under the name of the property it edits, and OnOk reads it back by that same key, so the
 * keys used in the constructor and in OnOk must match. OnOk validates the fields in a fixed order
 * and stops at the first bad one, showing a warning, focusing that box and leaving the dialog
 * open. Only when every field parses does it set Result and close with DialogResult.OK.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.Windows.Forms;

namespace BrivoVik.CalvaLor
{
    internal sealed class PluginSettingsForm : Form
    {
        /// <summary>
        /// The settings snapshot taken at construction. OnOk edits a clone of it, so the dialog
        /// never changes the instance held by PluginSettings.
        /// </summary>
        private readonly PluginConfig _original;
        private readonly Dictionary<string, TextBox> _boxes = new Dictionary<string, TextBox>();
        private readonly TableLayoutPanel _table;
        private readonly ComboBox _cmbTyreChange;
        private readonly CheckBox _chkTyreApi;
        private readonly CheckBox _chkSessionAuto;
        private readonly CheckBox _chkLocalService;

        /// <summary>
        /// Stays null on Cancel or a window close; it is set only after every field in OnOk
        /// validates.
        /// </summary>
        public PluginConfig Result { get; private set; }

        public PluginSettingsForm()
        {
            _original = PluginSettings.Current;

            Text = "CalvaLor v" + CalvaLorPluginEntry.Version + " - Impostazioni";
            FormBorderStyle = FormBorderStyle.Sizable;
            MaximizeBox = false;
            MinimizeBox = false;
            ShowInTaskbar = false;
            StartPosition = FormStartPosition.CenterScreen;
            // The height is capped at the screen's working area minus 80 pixels so the dialog fits
            // on small screens; the scroll panel handles the overflow.
            ClientSize = new Size(560, Math.Min(660, Screen.PrimaryScreen.WorkingArea.Height - 80));
            MinimumSize = new Size(480, 360);

            _table = new TableLayoutPanel
            {
                Dock = DockStyle.Top,
                AutoSize = true,
                AutoSizeMode = AutoSizeMode.GrowAndShrink,
                ColumnCount = 2,
                Padding = new Padding(16, 8, 16, 8)
            };
            // Percent styles act as relative weights, so 270 to 240 splits the width about 53% to
            // 47%.
            _table.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 270f));
            _table.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 240f));

            AddHeader("API WEC");
            AddText("TyreApiUrl", "URL base API WEC (es. .../wec/v1):", _original.TyreApiUrl);
            AddText("TyreApiKey", "API key (X-API-KEY):", _original.TyreApiKey);
            AddText("SeasonID", "Season ID:", _original.SeasonID);
            AddText("EventID", "Event ID:", _original.EventID);
            AddText("SessionID", "Session ID:", _original.SessionID);
            _chkSessionAuto = new CheckBox { Text = "Attivo", Checked = _original.SessionAutoDetectEnabled, AutoSize = true };
            AddRow("Riconoscimento automatico sessione:", _chkSessionAuto);

            AddHeader("Webservice locale");
            _chkLocalService = new CheckBox { Text = "Attivo", Checked = _original.LocalServiceEnabled, AutoSize = true };
            AddRow("Webservice locale:", _chkLocalService);
            AddText("LocalServicePort", "Porta webservice locale:", _original.LocalServicePort.ToString(CultureInfo.InvariantCulture));

            AddHeader("Gomme");
            _chkTyreApi = new CheckBox { Text = "Attive", Checked = _original.TyreApiEnabled, AutoSize = true };
            AddRow("Chiamate API pit gomme:", _chkTyreApi);

            AddHeader("Pit stop (secondi)");
            AddText("FiaRefillSeconds", "FIA Refill time (s):", Num(_original.FiaRefillSeconds));
            AddText("PitlaneSeconds", "Pitlane time (s):", Num(_original.PitlaneSeconds));
            AddText("RestartSeconds", "Tempo ripartenza (s):", Num(_original.RestartSeconds));

            AddHeader("Soglie tempo cambio gomme (secondi)");
            AddText("TyreMin2", "Min 2 gomme (s):", Num(_original.TyreMin2));
            AddText("TyreLimit24", "Max 2 = Min 4 gomme (s):", Num(_original.TyreLimit24));
            AddText("TyreMax4", "Max 4 = allerta (s):", Num(_original.TyreMax4));

            AddHeader("Medie");
            AddText("LapTimeOutlierPercent", "Outlier lap time (% min):", Num(_original.LapTimeOutlierPercent));
            AddText("ConsumptionAvgWindow", "Finestra media consumo (giri):", _original.ConsumptionAvgWindow.ToString(CultureInfo.InvariantCulture));
            AddText("LapTimeAvgWindow", "Finestra media lap time (giri):", _original.LapTimeAvgWindow.ToString(CultureInfo.InvariantCulture));

            AddHeader("Sec to OT - tempo cambio gomme (secondi)");
            AddText("TyreChangeIntermedie", "Cambio gomme intermedie (s):", Num(_original.TyreChangeIntermedie));
            AddText("TyreChangeEstreme", "Cambio gomme estreme (s):", Num(_original.TyreChangeEstreme));
            AddText("TyreChangeTutte", "Cambio gomme tutte (s):", Num(_original.TyreChangeTutte));
            _cmbTyreChange = new ComboBox { DropDownStyle = ComboBoxStyle.DropDownList, Width = 130 };
            _cmbTyreChange.Items.AddRange(new object[] { "Nessuna", "Intermedie", "Estreme", "Tutte" });
            // A stored selection that is not in the list gives index -1 and falls back to the
            // first entry, "Nessuna", the same default Normalize uses.
            int idx = _cmbTyreChange.Items.IndexOf(_original.TyreChangeSelection);
            _cmbTyreChange.SelectedIndex = idx >= 0 ? idx : 0;
            AddRow("Gomma cambiata (Sec to OT):", _cmbTyreChange);

            var ok = new Button { Text = "OK", Width = 80 };
            ok.Click += delegate { OnOk(); };
            // Cancel closes the form through its DialogResult. OK has none, so a failed validation
            // in OnOk leaves the form open.
            var cancel = new Button { Text = "Annulla", Width = 80, DialogResult = DialogResult.Cancel };

            var buttons = new FlowLayoutPanel
            {
                Dock = DockStyle.Bottom,
                FlowDirection = FlowDirection.RightToLeft,
                Height = 48,
                Padding = new Padding(16, 8, 16, 8)
            };
            // In a right-to-left flow the first control added sits rightmost, so Cancel ends up to
            // the right of OK.
            buttons.Controls.Add(cancel);
            buttons.Controls.Add(ok);

            // The table is docked to the top and sizes itself inside a scrolling panel, so a long
            // list scrolls instead of being cut off.
            var scroll = new Panel { Dock = DockStyle.Fill, AutoScroll = true };
            scroll.Controls.Add(_table);
            Controls.Add(scroll);
            Controls.Add(buttons);

            AcceptButton = ok;
            CancelButton = cancel;
        }

        private static string Num(double v)
        {
            // Invariant culture shows a dot as the decimal separator, and TryNumber parses that
            // form back.
            return v.ToString(CultureInfo.InvariantCulture);
        }

        private void AddHeader(string text)
        {
            var lbl = new Label
            {
                Text = text,
                AutoSize = true,
                Font = new System.Drawing.Font(Font, FontStyle.Bold),
                Margin = new Padding(0, 10, 0, 2)
            };
            _table.Controls.Add(lbl);
            _table.SetColumnSpan(lbl, 2);
        }

        private void AddRow(string label, Control control)
        {
            // The table fills cells left to right, so each AddRow puts the label in column 0 and
            // the control in column 1; headers span both columns.
            _table.Controls.Add(new Label { Text = label, AutoSize = true, Anchor = AnchorStyles.Left, Margin = new Padding(0, 6, 0, 0) });
            control.Anchor = AnchorStyles.Left;
            _table.Controls.Add(control);
        }

        private void AddText(string key, string label, string value)
        {
            // Only TyreApiUrl and TyreApiKey get the wide box; other Tyre keys such as TyreMin2
            // fail the suffix test.
            bool wide = key.StartsWith("Tyre", StringComparison.Ordinal) && (key.EndsWith("Url") || key.EndsWith("Key"));
            var box = new TextBox { Width = wide ? 220 : 90, Text = value };
            _boxes[key] = box;
            AddRow(label, box);
        }

        private static bool TryNumber(string text, out double value)
        {
            // A comma is turned into a dot, so "3,5" parses as 3.5. Negative values are rejected
            // and zero is accepted.
            return double.TryParse((text ?? string.Empty).Trim().Replace(',', '.'),
                NumberStyles.Float, CultureInfo.InvariantCulture, out value) && value >= 0.0;
        }

        private bool ReadNumber(string key, string label, out double value)
        {
            // The key must have been registered by AddText, or the dictionary lookup throws.
            if (TryNumber(_boxes[key].Text, out value))
                return true;

            MessageBox.Show("Valore non valido per \"" + label.TrimEnd(':') + "\": serve un numero maggiore o uguale a 0.",
                Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
            _boxes[key].Focus();
            return false;
        }

        private bool ReadWindow(string key, string label, out int value)
        {
            // Windows must be whole numbers of at least 1, so "0" and "1.5" are both rejected.
            if (int.TryParse(_boxes[key].Text.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, out value) && value > 0)
                return true;

            MessageBox.Show("Valore non valido per \"" + label.TrimEnd(':') + "\": serve un intero maggiore di 0.",
                Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
            _boxes[key].Focus();
            return false;
        }

        private void OnOk()
        {
            PluginConfig c = _original.Clone();

            c.SeasonID = _boxes["SeasonID"].Text.Trim();
            c.EventID = _boxes["EventID"].Text.Trim();
            c.SessionID = _boxes["SessionID"].Text.Trim();

            c.TyreApiUrl = _boxes["TyreApiUrl"].Text.Trim();
            c.TyreApiKey = _boxes["TyreApiKey"].Text.Trim();
            // The port is checked first against 1 to 65535, the same range Normalize enforces.
            if (!int.TryParse(_boxes["LocalServicePort"].Text.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, out int port) || port <= 0 || port > 65535)
            {
                MessageBox.Show("Porta webservice locale non valida (1-65535).", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                _boxes["LocalServicePort"].Focus();
                return;
            }
            c.LocalServicePort = port;

            if (!ReadNumber("FiaRefillSeconds", "FIA Refill time (s):", out double fiaRefill))
                return;
            // ReadNumber accepts 0, so this field and the outlier percent get an extra check for a
            // value above 0, matching Normalize, which would reset 0 to the default.
            if (fiaRefill <= 0.0)
            {
                MessageBox.Show("FIA Refill time deve essere maggiore di 0.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                _boxes["FiaRefillSeconds"].Focus();
                return;
            }

            c.FiaRefillSeconds = fiaRefill;
            if (!ReadNumber("PitlaneSeconds", "Pitlane time (s):", out double pitlane))
                return;
            c.PitlaneSeconds = pitlane;
            if (!ReadNumber("RestartSeconds", "Tempo ripartenza (s):", out double restart))
                return;
            c.RestartSeconds = restart;

            if (!ReadNumber("TyreMin2", "Min 2 gomme (s):", out double tMin))
                return;
            c.TyreMin2 = tMin;
            if (!ReadNumber("TyreLimit24", "Max 2 = Min 4 gomme (s):", out double tL24))
                return;
            c.TyreLimit24 = tL24;
            if (!ReadNumber("TyreMax4", "Max 4 = allerta (s):", out double tMax))
                return;
            c.TyreMax4 = tMax;

            if (!ReadNumber("LapTimeOutlierPercent", "Outlier lap time (% min):", out double outLap))
                return;
            if (outLap <= 0.0)
            {
                MessageBox.Show("Outlier lap time deve essere maggiore di 0.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                _boxes["LapTimeOutlierPercent"].Focus();
                return;
            }

            c.LapTimeOutlierPercent = outLap;
            if (!ReadWindow("ConsumptionAvgWindow", "Finestra media consumo (giri):", out int cw))
                return;
            c.ConsumptionAvgWindow = cw;
            if (!ReadWindow("LapTimeAvgWindow", "Finestra media lap time (giri):", out int lw))
                return;
            c.LapTimeAvgWindow = lw;

            if (!ReadNumber("TyreChangeIntermedie", "Cambio gomme intermedie (s):", out double ti))
                return;
            c.TyreChangeIntermedie = ti;
            if (!ReadNumber("TyreChangeEstreme", "Cambio gomme estreme (s):", out double te))
                return;
            c.TyreChangeEstreme = te;
            if (!ReadNumber("TyreChangeTutte", "Cambio gomme tutte (s):", out double tt))
                return;
            c.TyreChangeTutte = tt;
            // SelectedItem cannot be null, because the constructor always sets an index and
            // DropDownList blocks free text.
            c.TyreChangeSelection = (string)_cmbTyreChange.SelectedItem;

            c.TyreApiEnabled = _chkTyreApi.Checked;
            c.SessionAutoDetectEnabled = _chkSessionAuto.Checked;
            c.LocalServiceEnabled = _chkLocalService.Checked;

            // Result is set before the dialog result, so a caller reading it after ShowDialog
            // returns OK finds it filled.
            Result = c;
            DialogResult = DialogResult.OK;
            Close();
        }
    }
}
