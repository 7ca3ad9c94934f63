/*
 * Keeps one ReportHistory per trimmed session id, plus a shared reference car name, all behind one
 * lock. GetHistory creates a history the first time an id is asked for. The two events let other
 * code react: ReferenceCarChanged fires from the property setter, while HistoryChanged fires only
 * when someone calls NotifyHistoryChanged, since this class never raises it on its own.
 */
using System;
using System.Collections.Generic;

namespace BrivoVik.CalvaLor
{
    internal static class PluginDataStore
    {
        private static readonly object _sync = new object();
        /// <summary>
        /// Keys are compared ordinally after trimming, so " S1" and "S1" share a history but "s1"
        /// and "S1" do not.
        /// </summary>
        private static readonly Dictionary<string, ReportHistory> _bySession = new Dictionary<string, ReportHistory>(StringComparer.Ordinal);
        private static string _referenceCar = string.Empty;

        public static event Action<string, string> HistoryChanged;
        public static event Action ReferenceCarChanged;

        public static string ReferenceCar
        {
            get { lock (_sync) { return _referenceCar; } }
            set
            {
                string v = (value ?? string.Empty).Trim();
                lock (_sync)
                {
                    // A value equal to the current one after trimming returns early, so assigning
                    // the same name twice raises the event only once.
                    if (_referenceCar == v)
                        return;
                    _referenceCar = v;
                }

                // The event is raised outside the lock, so handlers can read ReferenceCar without
                // deadlocking.
                ReferenceCarChanged?.Invoke();
            }
        }

        public static ReportHistory GetHistory(string sessionId)
        {
            // Null and blank ids both map to the empty-string key, so they share one history.
            string key = (sessionId ?? string.Empty).Trim();

            lock (_sync)
            {
                if (!_bySession.TryGetValue(key, out ReportHistory history))
                {
                    history = new ReportHistory();
                    _bySession[key] = history;
                }

                return history;
            }
        }

        public static void NotifyHistoryChanged(string sessionId, string car)
        {
            HistoryChanged?.Invoke((sessionId ?? string.Empty).Trim(), car);
        }

        public static void ClearAll()
        {
            lock (_sync)
            {
                // Callers that still hold a ReportHistory keep their reference, but the next
                // GetHistory for that id returns a fresh, empty one.
                _bySession.Clear();
            }
        }
    }
}
