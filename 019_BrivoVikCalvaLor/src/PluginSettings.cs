/*
 * Holds the plugin configuration. PluginConfig is the plain settings object with its defaults, and
 * PluginSettings owns the current instance. On first use it loads that instance from
 * CalvaLor\settings.json under the user's application-data folder. Apply clones and normalizes the
 * incoming config, compares its JSON with the current one and swaps it in under the lock; only if
 * something differed does it write the file and raise Changed. Load and Save swallow every
 * exception, so a missing or unreadable file simply leaves the defaults in place.
 */
using System;
using System.IO;
using System.Text.Json;

namespace BrivoVik.CalvaLor
{
    internal sealed class PluginConfig
    {
        public string SeasonID { get; set; } = "26";
        public string EventID { get; set; } = "52";
        public string SessionID { get; set; } = "236";
        public bool SessionAutoDetectEnabled { get; set; } = true;

        public double FiaRefillSeconds { get; set; } = 40.0;
        public double PitlaneSeconds { get; set; } = 30.0;
        public double RestartSeconds { get; set; } = 1.2;
        public double TyreMin2 { get; set; } = 3.0;
        public double TyreLimit24 { get; set; } = 8.0;
        public double TyreMax4 { get; set; } = 16.0;
        public double LapTimeOutlierPercent { get; set; } = 105.0;
        public int ConsumptionAvgWindow { get; set; } = 15;
        public int LapTimeAvgWindow { get; set; } = 10;
        public string TyreChangeSelection { get; set; } = "Nessuna";
        public bool LocalServiceEnabled { get; set; } = true;
        public int LocalServicePort { get; set; } = 8085;
        /// <summary>Chiamata alla API WEC per i pit gomme.</summary>
        public bool TyreApiEnabled { get; set; } = true;
        public string TyreApiUrl { get; set; } = "https://api.timing-service.example/wec/v1/";
        public string TyreApiKey { get; set; } = string.Empty;

        /// <summary>Sec to OT: tempo di cambio gomme per tipo (secondi).</summary>
        public double TyreChangeIntermedie { get; set; }
        public double TyreChangeEstreme { get; set; }
        public double TyreChangeTutte { get; set; }

        public PluginConfig Clone()
        {
            // Every property is a value type or a string, so this shallow copy shares no mutable
            // state with the source.
            return (PluginConfig)MemberwiseClone();
        }
    }

    internal static class PluginSettings
    {
        private static readonly object _sync = new object();
        /// <summary>
        /// Starting from defaults means Current is never null, even when Load finds no file.
        /// </summary>
        private static PluginConfig _current = new PluginConfig();

        public static event Action Changed;

        static PluginSettings()
        {
            Load();
        }

        /// <summary>
        /// Returns the shared instance, not a copy. Apply replaces the instance instead of mutating
        /// it, so a reference read here keeps its values.
        /// </summary>
        public static PluginConfig Current
        {
            get
            {
                lock (_sync)
                {
                    return _current;
                }
            }
        }

        public static string SessionID
        {
            get { return Current.SessionID; }
        }

        private static string FilePath
        {
            get
            {
                string folder = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData);
                return Path.Combine(folder, "CalvaLor", "settings.json");
            }
        }

        public static void Apply(PluginConfig config)
        {
            if (config == null)
                return;

            // The caller's object is cloned before normalizing, so Apply never mutates what it was
            // given.
            PluginConfig normalized = Normalize(config.Clone());
            bool changed;
            lock (_sync)
            {
                // Comparing the serialized JSON catches a difference in any property. It compares
                // the normalized input, so a value that Normalize resets to the current one counts
                // as no change.
                changed = Serialize(normalized) != Serialize(_current);
                _current = normalized;
            }

            if (!changed)
                return;

            // Saving and raising the event happen outside the lock; Changed handlers see the new
            // Current.
            Save(normalized);
            Changed?.Invoke();
        }

        /// <summary>
        /// Repairs values instead of rejecting them: port 70000 becomes 8085, and a window of 0
        /// becomes 15 or 10. PitlaneSeconds, RestartSeconds, the tyre thresholds and the TyreChange
        /// times are not checked here, so any value passes through.
        /// </summary>
        private static PluginConfig Normalize(PluginConfig c)
        {
            c.SeasonID = (c.SeasonID ?? string.Empty).Trim();
            c.EventID = (c.EventID ?? string.Empty).Trim();
            c.SessionID = (c.SessionID ?? string.Empty).Trim();
            c.TyreApiUrl = (c.TyreApiUrl ?? string.Empty).Trim();
            if (c.TyreApiUrl.Length == 0)
                c.TyreApiUrl = "https://api.timing-service.example/wec/v1/";
            c.TyreApiKey = (c.TyreApiKey ?? string.Empty).Trim();

            if (c.FiaRefillSeconds <= 0.0)
                c.FiaRefillSeconds = 40.0;
            if (c.LapTimeOutlierPercent <= 0.0)
                c.LapTimeOutlierPercent = 105.0;
            if (c.ConsumptionAvgWindow <= 0)
                c.ConsumptionAvgWindow = 15;
            if (c.LapTimeAvgWindow <= 0)
                c.LapTimeAvgWindow = 10;
            if (string.IsNullOrWhiteSpace(c.TyreChangeSelection))
                c.TyreChangeSelection = "Nessuna";
            if (c.LocalServicePort <= 0 || c.LocalServicePort > 65535)
                c.LocalServicePort = 8085;

            return c;
        }

        private static string Serialize(PluginConfig c)
        {
            return JsonSerializer.Serialize(c);
        }

        private static void Load()
        {
            try
            {
                string path = FilePath;
                // With no file the defaults stay in memory, and nothing is written until an Apply
                // actually changes something.
                if (!File.Exists(path))
                    return;

                var parsed = JsonSerializer.Deserialize<PluginConfig>(File.ReadAllText(path));
                // A JSON null deserializes to null and is ignored; properties missing from the
                // file keep their initializer defaults.
                if (parsed != null)
                    _current = Normalize(parsed);
            }
            catch
            {
            }
        }

        private static void Save(PluginConfig config)
        {
            try
            {
                string path = FilePath;
                // Creates the CalvaLor folder on first save; CreateDirectory does nothing if it
                // already exists.
                Directory.CreateDirectory(Path.GetDirectoryName(path));
                File.WriteAllText(path, Serialize(config));
            }
            catch
            {
            }
        }
    }
}
