using System.Net.Http;
using System.Text.Json;
using System.Text.Json.Serialization;

namespace BrivoVik.CalvaLor;

/// Stima l'energia (%) a inizio e fine giro dai campioni dell'API energie, con una regressione
/// lineare sul tempo trascorso dall'inizio del giro. Se un giro non ha una regressione propria
/// si usa quella dell'ultimo giro valido della stessa macchina.
internal sealed class SamplesEnergyCalculator
{
    private readonly object _lock = new object();

    // Ultima regressione propria per macchina: la usa il giro successivo che non riesce a
    // calcolarne una (meno di 2 campioni o tempi troppo ravvicinati).
    private readonly Dictionary<string, CarriedRegression> _carried = new();

    /// <summary>
    /// After a reset, a lap without its own regression uses its latest sample until some lap
    /// produces a slope again.
    /// </summary>
    public void Reset() { lock (_lock) { _carried.Clear(); } }

    /// Tempo trascorso dall'API (h:mm:ss.ffffffff) in secondi, parsing indipendente dalla cultura.
    private static bool TryParseElapsed(string? elapsed, out double seconds)
    {
        seconds = 0;
        if (string.IsNullOrEmpty(elapsed))
            return false;

        var parts = elapsed.Trim().Split(':');
        if (parts.Length != 3)
            return false;

        if (!int.TryParse(parts[0], System.Globalization.NumberStyles.None, System.Globalization.CultureInfo.InvariantCulture, out var hours))
            return false;
        if (!int.TryParse(parts[1], System.Globalization.NumberStyles.None, System.Globalization.CultureInfo.InvariantCulture, out var minutes) || minutes > 59)
            return false;
        if (!double.TryParse(parts[2], System.Globalization.NumberStyles.AllowDecimalPoint, System.Globalization.CultureInfo.InvariantCulture, out var sec) || sec >= 60)
            return false;

        // For example, "1:02:03.5" gives 3723.5 s. Hours have no upper limit, and
        // NumberStyles.None rejects signs and spaces inside a part.
        seconds = hours * 3600 + minutes * 60 + sec;
        return true;
    }

    private static string Snippet(string? s) => string.IsNullOrEmpty(s) ? "(vuoto)" : s.Length > 200 ? s[..200] + "..." : s;

    /// Attende di risolvere l'URL sessione e interroga l'endpoint energie; nessun accesso a UI/stato.
    public static async Task<FetchResult> FetchSamplesAsync(HttpClient http, string sessionId, string car, int lap, Action<string> log)
    {
        var sessionUrl = await SessionAutoDetect.SessionUrlAsync(sessionId, log);
        if (sessionUrl is null)
            return new FetchResult { Error = $"ERRORE API energie: sessione {sessionId} senza stagione/evento (controlla Season ID, Event ID e URL base)." };

        // The car is escaped as a path segment and the lap is formatted invariantly, so the URL
        // does not depend on locale.
        var url = $"{sessionUrl}/cars/{Uri.EscapeDataString(car)}/laps/{lap.ToString(System.Globalization.CultureInfo.InvariantCulture)}/energies";
        try
        {
            using var req = new HttpRequestMessage(HttpMethod.Get, url);
            var apiKey = PluginSettings.Current.TyreApiKey;
            if (!string.IsNullOrEmpty(apiKey))
                req.Headers.TryAddWithoutValidation("X-API-KEY", apiKey);
            using var httpResp = await http.SendAsync(req);
            // The body is read before the status check so that error messages can quote it.
            var body = await httpResp.Content.ReadAsStringAsync();
            int status = (int)httpResp.StatusCode;
            if (!httpResp.IsSuccessStatusCode)
                return new FetchResult { StatusCode = status, Error = $"ERRORE API {status} {url} -> {Snippet(body)}" };
            EnergiesResponse? parsed;
            try
            {
                parsed = JsonSerializer.Deserialize<EnergiesResponse>(body, new JsonSerializerOptions { PropertyNameCaseInsensitive = true });
            }
            catch (JsonException)
            {
                return new FetchResult { StatusCode = status, Error = $"ERRORE API risposta non JSON {url} -> {Snippet(body)}" };
            }
            var samples = new List<(double Pct, double Elapsed)>();
            // A JSON null or a missing list yields an empty sample list with a success status.
            foreach (var item in parsed?.Energies ?? [])
            {
                // Samples with an unparsable time are dropped silently, so SamplesReceived counts
                // only parsed samples. Energy arrives as a fraction, e.g. 0.4567 becomes 45.67.
                if (TryParseElapsed(item.ElapsedTime, out var t))
                    samples.Add((Math.Round(item.EnergyPerc * 100.0, 2), t));
            }
            return new FetchResult { Samples = samples, StatusCode = status };
        }
        catch (Exception ex)
        {
            // Centralizzato qui: i chiamanti non devono aspettarsi che l'eccezione esca.
            return new FetchResult { Error = $"ERRORE API {url}: {ex.Message}" };
        }
    }

    /// Limita i valori stimati all'intervallo [0, 100].
    internal static double dv(double v) => Math.Max(0, Math.Min(100, v));

    /// Risultato del calcolo di stima del consumo sul giro.
    internal sealed class Result
    {
        public double? First { get; set; }
        public double? Last { get; set; }
        /// <summary>
        /// Min and Max are null when no sample falls inside the window.
        /// </summary>
        public double? Min { get; set; }
        public double? Max { get; set; }
        /// <summary>
        /// These are absolute elapsed seconds. UpperBound is +∞ while the lap is open and no pit-in
        /// applies.
        /// </summary>
        public double LowerBound { get; set; }
        public double UpperBound { get; set; }
        public int SamplesReceived { get; set; }
        public int SamplesInRange { get; set; }
        public string? Note { get; set; }
    }

    /// Regressione dell'ultimo giro valido, riportata ai giri successivi.
    private sealed class CarriedRegression
    {
        public double R;
        public double TBar;
        public double YBar;
    }

    /// Esito della chiamata API energie di un giro completo: campioni o dettaglio dell'errore.
    internal sealed class FetchResult
    {
        public List<(double Pct, double Elapsed)>? Samples { get; set; }
        public int StatusCode { get; set; }
        /// Dettaglio del motivo se i campioni non sono arrivati (null se OK).
        public string? Error { get; set; }
    }

    /// Risposta dell'endpoint energie di un giro.
    private sealed class EnergiesResponse
    {
        public List<EnergyItem>? Energies { get; set; }
    }

    private sealed class EnergyItem
    {
        public double EnergyPerc { get; set; }
        public string? ElapsedTime { get; set; }
    }

    /// Calcola la stima del consumo (campione iniziale, finale, min/max) per il giro di una macchina.
    public Result Compute(string car, List<(double Pct, double Elapsed)> samples,
        double lapStart, double? lapEnd, double? pitOut, double? pitIn,
        bool isOutLap, bool isInLap)
    {
        var lowerBound = lapStart;
        var upperBound = lapEnd ?? double.PositiveInfinity;
        var windowFromPit = false;
        var windowToPitIn = false;
        // The pit-out narrows the window only when it lies strictly inside the lap. On an open
        // lap, any time after lapStart qualifies.
        if (isOutLap && pitOut is double p1 && p1 > lapStart && p1 < upperBound)
        {
            lowerBound = p1;
            windowFromPit = true;
        }

        // The pit-in may equal the lap end but must lie after the lower bound, which may already
        // be the pit-out.
        if (isInLap && pitIn is double p2 && p2 > lowerBound && p2 <= upperBound)
        {
            upperBound = p2;
            windowToPitIn = true;
        }

        var inRange = samples.Where(s => s.Elapsed >= lowerBound - 1e-6 && s.Elapsed <= upperBound + 1e-6).ToList();

        var result = new Result
        {
            Min = inRange.Count > 0 ? inRange.Min(s => s.Pct) : (double?)null,
            Max = inRange.Count > 0 ? inRange.Max(s => s.Pct) : (double?)null,
            LowerBound = lowerBound,
            UpperBound = upperBound,
            SamplesReceived = samples.Count,
            SamplesInRange = inRange.Count
        };

        // Suffisso della nota: finestra usata e stato del giro.
        var suffix = (windowFromPit ? " [finestra da pit-out]" : "")
                     + (windowToPitIn ? " [finestra fino al pit-in]" : "");
        if (isInLap && !windowToPitIn)
            suffix += " [giro di IN senza pit-in valido]";
        if (isOutLap && !windowFromPit)
            suffix += " [giro di OUT senza pit-out valido]";
        if (lapEnd is null)
            suffix += " [giro non ancora chiuso: valori provvisori]";

        // I tempi vengono riferiti all'inizio del giro.
        var all = samples.Select(s => (T: s.Elapsed - lapStart, Pct: s.Pct + 0.5)).ToList();
        var tStart = lowerBound - lapStart;
        var hasUpperBound = !double.IsPositiveInfinity(upperBound);
        // The upper cut applies only with a pit-in window. Otherwise every sample from tStart on
        // enters the fit.
        var curve = all.Where(c =>
            c.T >= tStart - 0.001 && (!windowToPitIn || c.T <= upperBound - lapStart + 0.001)).ToList();

        // This looks at all samples, not just the window, so the chosen value may come from before
        // lapStart.
        if (curve.Count == 0 && lapEnd is null && windowFromPit)
        {
            // Giro aperto senza campioni dopo il pit-out: ultimo campione fino al pit-out.
            var prev = samples.Where(s => s.Elapsed <= lowerBound + 1e-6)
                .OrderByDescending(s => s.Elapsed).ToList();
            if (prev.Count > 0)
            {
                var v = dv(prev[0].Pct + 0.5);
                result.First = v;
                result.Last = v;
                result.Note = "Ultimo campione prima del pit-out" + suffix;
                return result;
            }
        }

        if (curve.Count == 0)
        {
            result.Note = (isOutLap ? "Giro di pit-out senza campioni propri: nessuna stima" : "Nessun campione nella finestra del giro") + suffix;
            return result;
        }

        // For an open lap the right end is the latest sample's time.
        var maxT = hasUpperBound ? upperBound - lapStart : curve.Max(c => c.T);

        // Regressione lineare di pct + 0.5 sul tempo trascorso dall'inizio del giro.
        var n = curve.Count;
        var tBar = curve.Average(c => c.T);
        var yBar = curve.Average(c => c.Pct);
        var sumXY = curve.Sum(c => c.T * c.Pct);
        var sumXX = curve.Sum(c => c.T * c.T);
        var end = curve.OrderByDescending(c => c.T).First();
        var denom = sumXX - n * tBar * tBar;
        // A slope needs at least 2 samples and denom (n times the variance of T) above 1 s². T = 0
        // and 1 gives 1 - 2·0.25 = 0.5, so there is no slope. T = 0 and 2 gives 4 - 2·1 = 2.
        // Samples (10 s, 80) and (50 s, 76) give tBar 30, yBar 78 and r = (4600 - 4680) / 800 =
        // -0.1.
        var r = n >= 2 && denom > 1 ? (sumXY - n * tBar * yBar) / denom : (double?)null;

        // Con una regressione propria la salvo per i giri successivi, altrimenti leggo quella salvata.
        CarriedRegression? carried = null;
        // The map is shared by every car, so it is only touched under _lock. Every call with its
        // own slope overwrites the car's entry, including provisional calls on an open lap.
        lock (_lock)
        {
            if (r.HasValue)
                _carried[car] = new CarriedRegression { R = r.Value, TBar = tBar, YBar = yBar };
            else
                _carried.TryGetValue(car, out carried);
        }

        if (r.HasValue)
        {
            // With that line and a 90 s lap starting at tStart 0, Last = 78 - 0.1·60 = 72 and
            // First = 78 - 0.1·(-30) = 81. Each end is clamped on its own.
            result.Last = dv(yBar + r.Value * (maxT - tBar));
            result.First = dv(yBar + r.Value * (tStart - tBar));
            result.Note = $"Regressione propria (n={n})" + suffix;
        }
        else if (carried is not null)
        {
            // The stored line is evaluated at this lap's relative times, while its TBar and YBar
            // come from the lap that produced it.
            result.Last = dv(carried.YBar + carried.R * (maxT - carried.TBar));
            result.First = dv(carried.YBar + carried.R * (tStart - carried.TBar));
            result.Note = "Regressione riportata dal giro precedente valido" + suffix;
        }
        else
        {
            // Nessuna regressione disponibile: uso l'ultimo campione.
            result.Last = dv(end.Pct);
            result.First = dv(end.Pct);
            result.Note = "Nessuna regressione disponibile: uso l'ultimo campione" + suffix;
        }
        return result;
    }
}
