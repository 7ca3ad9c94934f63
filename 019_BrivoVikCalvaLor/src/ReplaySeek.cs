/*
 * Moves a replay to a given session time. It uses reflection to reach a non-public
 * DataDistribution property on the workbook's Main object and calls the public
 * SeekSessionTime(double) method on that property's value. The reflection lookup runs only once,
 * and its outcome is cached in static fields even when it fails. Every failure returns false with
 * a message in error instead of throwing.
 */
using System;
using System.Reflection;

namespace BrivoVik.CalvaLor
{
    /// <summary>
    /// Sposta il replay alla posizione richiesta via API interna di BrivoVik:
    /// Main.DataDistribution.SeekSessionTime(double) — se il provider supporta il seek.
    /// </summary>
    internal static class ReplaySeek
    {
        private static bool _resolved;
        private static PropertyInfo _dataDistributionProperty;
        private static MethodInfo _seekMethod;

        public static bool TrySeek(object workbookObj, double sessionTimeSeconds, out string error)
        {
            error = null;

            try
            {
                var workbook = workbookObj as BrivoVik.Desktop.Workbook;
                if (workbook == null)
                {
                    error = "Riferimento al workbook non disponibile (il worksheet non l'ha ricevuto alla creazione).";
                    return false;
                }

                BrivoVik.Desktop.Main main = workbook.Main;
                if (main == null)
                {
                    error = "Main non disponibile su questo workbook.";
                    return false;
                }

                // After the first attempt _resolved is true even if the lookup failed, so a
                // missing member is not searched for again in this process.
                if (!_resolved)
                {
                    _dataDistributionProperty = typeof(BrivoVik.Desktop.Main).GetProperty(
                        "DataDistribution", BindingFlags.NonPublic | BindingFlags.Instance);

                    Type serviceType = _dataDistributionProperty == null
                        ? null
                        : _dataDistributionProperty.PropertyType;

                    // Asks for the exact overload with one double parameter; a method with the
                    // same name but a different signature is not matched.
                    _seekMethod = serviceType == null
                        ? null
                        : serviceType.GetMethod(
                            "SeekSessionTime",
                            BindingFlags.Public | BindingFlags.Instance,
                            null,
                            new Type[] { typeof(double) },
                            null);

                    _resolved = true;
                }

                if (_dataDistributionProperty == null || _seekMethod == null)
                {
                    error = "API interna di BrivoVik non trovata (versione non compatibile).";
                    return false;
                }

                object service = _dataDistributionProperty.GetValue(main);
                if (service == null)
                {
                    error = "Nessuna sessione attiva.";
                    return false;
                }

                object ok = _seekMethod.Invoke(service, new object[] { sessionTimeSeconds });
                // A null or non-bool return value counts as failure, as does false; all three
                // produce the not-a-replay message.
                bool success = ok is bool && (bool)ok;
                if (!success)
                    error = "Il protocollo attivo non è un replay.";

                return success;
            }
            catch (Exception ex)
            {
                // An exception thrown inside SeekSessionTime arrives wrapped in a
                // TargetInvocationException, so error then holds the wrapper's message rather than
                // the inner one.
                error = ex.Message;
                return false;
            }
        }
    }
}
