/*
 * Fetches per-pit tyre data for a car from an HTTP API and turns tyre names into indices of a tyre
 * list that the server also supplies. FetchPitsAsync first gets that list through GetEnumAsync,
 * which caches it statically per URL behind a semaphore. It then resolves the session URL,
 * requests /cars/{car}/pits and maps each tyre name with Code. All requests go through GetAsync,
 * which logs failures and returns null. NameOf reads the same cache to turn a code back into a
 * display name.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Text.Json;
using System.Threading.Tasks;

namespace BrivoVik.CalvaLor
{
    // Client API gomme: enum gomme dall'API (base + /enums/tyres) in cache statica;
    // per auto /cars/{car}/pits con i nomi gomma per pit, mappati sul codice numerico
    // tramite l'enum.
    internal static class TyreApiClient
    {
        /// <summary>
        /// One client is shared by every request. After 20 seconds a request is cancelled, and
        /// GetAsync logs that as an error.
        /// </summary>
        private static readonly HttpClient _http = new HttpClient { Timeout = TimeSpan.FromSeconds(20) };
        /// <summary>
        /// Property matching ignores case, so JSON names that differ from the C# names only in case
        /// still bind.
        /// </summary>
        private static readonly JsonSerializerOptions _json = new JsonSerializerOptions
        { PropertyNameCaseInsensitive = true };

        // ---- risposte API ----

        private sealed class EnumResponse
        {
            /// <summary>
            /// A tyre's position in this list is its numeric code.
            /// </summary>
            public List<string> Tyres { get; set; }
        }

        private sealed class PitsResponse
        {
            public List<PitItem> Pits { get; set; }
        }

        private sealed class PitItem
        {
            public int PitNum { get; set; }
            public int? TyresNum { get; set; }
            public string TyreFl { get; set; }
            public string TyreFr { get; set; }
            public string TyreRl { get; set; }
            public string TyreRr { get; set; }
        }

        // ---- modello esposto al form ----

        internal sealed class TyrePit
        {
            public int PitNumber { get; set; }
            public int? TyresNumber { get; set; }
            // codici 0-based in ordine pneumatici: FL, FR, RL, RR (-1 = gomma non nota)
            public int[] Codes { get; set; }
        }

        // nome gomma dall'indice 0-based dell'enum in cache, senza il prefisso "Used"
        public static string NameOf(int code)
        {
            // A local copy is taken, so the checks and the index read all use the same list even
            // if another call replaces the cache.
            List<string> e = _enum;
            // Returns null before the list is loaded and for out-of-range codes, including the −1
            // used for unknown tyres.
            if (e == null || code < 0 || code >= e.Count) return null;
            string n = e[code];
            // "UsedSoft" becomes "Soft". A name that is exactly "Used" is returned unchanged.
            if (n != null && n.Length > 4
                && n.StartsWith("Used", StringComparison.OrdinalIgnoreCase))
                n = n.Substring(4);
            return n;
        }

        // Enum gomme del server (una GET per URL, poi cache statica). Serializzato:
        // potenziale chiamata simultanea da più callback, la seconda aspetta la prima.
        private static readonly System.Threading.SemaphoreSlim _enumGate =
            new System.Threading.SemaphoreSlim(1);

        private static async Task<List<string>> GetEnumAsync(PluginConfig cfg, Action<string> log)
        {
            string url = SessionAutoDetect.ApiBase(cfg) + "/enums/tyres";
            List<string> cached = _enum;
            // The fast path skips the semaphore once the list is cached. Changing the configured
            // base URL forces a reload.
            if (cached != null && _enumUrl == url) return cached;

            await _enumGate.WaitAsync();
            try
            {
                // Checked again inside the gate, so callers that queued behind a successful load
                // reuse its result instead of sending another GET.
                if (_enum != null && _enumUrl == url) return _enum;
                string body = await GetAsync(url, cfg.TyreApiKey, log);
                if (body == null) return null;
                EnumResponse parsed = JsonSerializer.Deserialize<EnumResponse>(body, _json);
                List<string> list = parsed?.Tyres;
                if (list == null || list.Count == 0)
                {
                    log("ERRORE enum gomme: lista vuota da " + url);
                    return null;
                }
                // The cache is written only on success, so after any failure the next call tries
                // again.
                _enum = list;
                _enumUrl = url;
                log("Enum gomme caricato: " + string.Join(", ", list));
                return _enum;
            }
            catch (Exception ex)
            {
                // This also catches deserialization errors from malformed bodies.
                log("ERRORE enum gomme " + url + ": " + ex.Message);
                return null;
            }
            finally
            {
                // Runs on every exit, including the early returns, so the gate is never left held.
                _enumGate.Release();
            }
        }

        private static List<string> _enum;
        private static string _enumUrl;

        // Tutti i pit dell'auto nella sessione: per pit il nome per pneumatico,
        // mappato sul codice numerico tramite l'enum (-1 = non noto).
        // null su errore/URL vuota.
        public static async Task<List<TyrePit>> FetchPitsAsync(string session, string car, Action<string> log)
        {
            PluginConfig cfg = PluginSettings.Current;
            // Null means nothing was fetched, either because the API is disabled, the URL is empty
            // or there is no session. An empty list means the server reported no pits.
            if (!cfg.TyreApiEnabled || string.IsNullOrEmpty(cfg.TyreApiUrl) || string.IsNullOrEmpty(session)) return null;

            // The list is loaded first because codes depend on it. If it fails, no session or pits
            // request is made.
            List<string> tyreEnum = await GetEnumAsync(cfg, log);
            if (tyreEnum == null) return null;

            // URL della sessione prima di costruire l'URL /cars/{car}
            string sessionUrl = await SessionAutoDetect.SessionUrlAsync(session, log);
            if (sessionUrl == null) return null;
            // Escaping keeps car names containing spaces or slashes inside a single path segment.
            string carName = Uri.EscapeDataString(car);
            string url = sessionUrl + "/cars/" + carName + "/pits";
            string body = await GetAsync(url, cfg.TyreApiKey, log);
            if (body == null) return null;

            PitsResponse parsed;
            try { parsed = JsonSerializer.Deserialize<PitsResponse>(body, _json); }
            catch (JsonException ex)
            {
                log("ERRORE API gomme risposta non JSON " + url + ": " + ex.Message);
                return null;
            }

            List<TyrePit> result = new List<TyrePit>();
            // A body with no pits array yields an empty list, not null.
            if (parsed?.Pits == null) return result;
            foreach (PitItem p in parsed.Pits)
            {
                result.Add(new TyrePit
                {
                    PitNumber = p.PitNum,
                    TyresNumber = p.TyresNum,
                    Codes = new int[]
                    {
                        Code(tyreEnum, p.TyreFl),
                        Code(tyreEnum, p.TyreFr),
                        Code(tyreEnum, p.TyreRl),
                        Code(tyreEnum, p.TyreRr)
                    }
                });
            }
            return result;
        }

        /// <summary>
        /// Linear, case-insensitive search that returns the first matching index. Example: with
        /// ["Soft","Medium"], "medium" gives 1. Null, empty or unlisted names give −1.
        /// </summary>
        private static int Code(List<string> tyreEnum, string name)
        {
            if (string.IsNullOrEmpty(name)) return -1;
            for (int i = 0; i < tyreEnum.Count; i++)
                if (string.Equals(tyreEnum[i], name, StringComparison.OrdinalIgnoreCase)) return i;
            return -1;
        }

        // GET con X-API-KEY opzionale; null su errore.
        internal static async Task<string> GetAsync(string url, string apiKey, Action<string> log)
        {
            try
            {
                using (HttpRequestMessage req = new HttpRequestMessage(HttpMethod.Get, url))
                {
                    // The key is sent only when configured. TryAddWithoutValidation skips
                    // header-format checks on its value.
                    if (!string.IsNullOrEmpty(apiKey)) req.Headers.TryAddWithoutValidation("X-API-KEY", apiKey);
                    using (HttpResponseMessage resp = await _http.SendAsync(req))
                    {
                        // The body is read before the status check. On failure only the status
                        // code and URL are logged.
                        string body = await resp.Content.ReadAsStringAsync();
                        if (!resp.IsSuccessStatusCode)
                        {
                            log("ERRORE API gomme " + (int)resp.StatusCode + " " + url);
                            return null;
                        }
                        return body;
                    }
                }
            }
            catch (Exception ex)
            {
                // Network failures, timeouts and cancellations all end up here as a logged null.
                log("ERRORE API gomme " + url + ": " + ex.Message);
                return null;
            }
        }
    }
}
