using System.Net.Http;
using System.Text.Json;
using System.Text.Json.Serialization;
using System.Text.RegularExpressions;
using BrivoVik.Desktop.Definitions;

namespace BrivoVik.CalvaLor;

/// Risolve le sessioni sull'API WEC (stagione/evento/sessione): ResolveAsync cerca la sessione
/// dal nome HH in tutte le stagioni; SessionUrlAsync produce l'URL base delle chiamate per sessione.
internal static class SessionAutoDetect
{
    // Separatore tra nome evento e nome sessione nel nome completo.
    internal const string Separator = " - ";

    private static readonly JsonSerializerOptions _json = new() { PropertyNameCaseInsensitive = true };
    /// <summary>
    /// One gate serialises every crawl and its cache check for both lookup paths. It is held across
    /// all the network calls.
    /// </summary>
    private static readonly SemaphoreSlim _crawlGate = new(1);
    private static volatile List<FoundSession>? _lastSessions;
    private static DateTime _lastCrawlUtc = DateTime.MinValue;

    // Forme delle risposte API di stagioni, eventi e sessioni.
    private sealed class ApiSeason { public long Id { get; set; } public string? Name { get; set; } }
    private sealed class SeasonsResponse { public List<ApiSeason>? Seasons { get; set; } }
    private sealed class ApiEvent { public long Id { get; set; } public string? Ref { get; set; } public string? Name { get; set; } }
    private sealed class EventsResponse { public List<ApiEvent>? Events { get; set; } }
    internal sealed class ApiSession { public long Id { get; set; } public string? Type { get; set; } public string? Ref { get; set; } public string? Name { get; set; } public string? Date { get; set; } }
    private sealed class SessionsResponse { public List<ApiSession>? Sessions { get; set; } }

    /// Una sessione trovata sull'API, con stagione/evento di appartenenza.
    private sealed class FoundSession
    {
        public long SeasonId { get; set; }
        public string? SeasonName { get; set; }
        public long EventId { get; set; }
        public string? EventName { get; set; }
        public ApiSession Session { get; set; } = null!;
        // Nome completo come HH: "<nome stagione> <nome evento> - <nome sessione>"
        public string FullName => $"{SeasonName} {EventName}{Separator}{Session.Name}";
    }

    // Minuscolo e senza spazi bianchi.
    internal static string Plain(string? s) =>
        string.IsNullOrWhiteSpace(s) ? string.Empty : Regex.Replace(s.ToLowerInvariant(), @"\s+", string.Empty);

    private static string Inv(long v) => v.ToString(System.Globalization.CultureInfo.InvariantCulture);

    private static FoundSession? Find(string id)
    {
        // _lastSessions is only ever replaced whole, so it is read here without the gate.
        var all = _lastSessions;
        // Confronto con l'id sessione in forma invariante.
        var key = (id ?? "").Trim();
        // Ids are compared as invariant decimal text, so "0042" does not match 42.
        return all is null ? null : all.FirstOrDefault(x => Inv(x.Session.Id) == key);
    }

    /// URL base API WEC, senza la parte da "/seasons" in poi.
    internal static string ApiBase(PluginConfig cfg)
    {
        var url = (cfg.TyreApiUrl ?? "").Trim();
        var i = url.IndexOf("/seasons", StringComparison.OrdinalIgnoreCase);
        // For example, ".../v1/Seasons/12/events" becomes ".../v1". The match ignores case, and
        // trailing slashes are removed.
        if (i >= 0) url = url[..i];
        return url.TrimEnd('/');
    }

    public static async Task<string?> SessionUrlAsync(string id, Action<string> log)
    {
        var cfg = PluginSettings.Current;
        var baseUrl = ApiBase(cfg);
        if (baseUrl.Length == 0) { log("API WEC: manca l'URL base nelle impostazioni."); return null; }

        id = (id ?? "").Trim();
        // The configured session id skips the lookup only when season and event ids are also set.
        // Those ids are used as typed, only escaped.
        if (id.Length > 0 && id == cfg.SessionID && cfg.SeasonID.Length > 0 && cfg.EventID.Length > 0)
            return baseUrl + "/seasons/" + Uri.EscapeDataString(cfg.SeasonID) + "/events/" + Uri.EscapeDataString(cfg.EventID) + "/sessions/" + Uri.EscapeDataString(id);

        // Il crawl sta nel lock: una chiamata in coda ritrova la cache appena popolata.
        var s = Find(id);
        if (s is null)
        {
            await _crawlGate.WaitAsync();
            try
            {
                // Ricontrollo in lock: un'altra chiamata potrebbe aver appena popolato la cache.
                s = Find(id);
                // On a miss, a crawl runs at most once every 5 minutes. Between crawls, unknown
                // ids fail straight away.
                if (s is null && (DateTime.UtcNow - _lastCrawlUtc).TotalMinutes >= 5)
                {
                    var all = await FetchAllAsync(PluginSettings.Current, log);
                    if (all is not null) _lastSessions = all; // mai azzerare una cache buona: sostituisco solo se arrivato tutto
                    s = Find(id);
                }
            }
            finally { _crawlGate.Release(); }
        }

        if (s is null)
        {
            log($"API: sessione {id} non trovata in nessuna stagione/evento.");
            return null;
        }
        // These are built from cached numeric ids formatted invariantly, so they are not escaped.
        return baseUrl + "/seasons/" + Inv(s.SeasonId) + "/events/" + Inv(s.EventId) + "/sessions/" + Inv(s.Session.Id);
    }

    // Anno della data di sessione API; null se la data non si interpreta.
    private static int? YearOf(ApiSession s) =>
        DateTimeOffset.TryParse(s.Date, System.Globalization.CultureInfo.InvariantCulture,
            System.Globalization.DateTimeStyles.AssumeUniversal, out var d) ? d.UtcDateTime.Year : null;

    private static async Task<T?> GetJsonAsync<T>(string url, PluginConfig cfg, Action<string> log) where T : class
    {
        var body = await TyreApiClient.GetAsync(url, cfg.TyreApiKey, log);
        if (body is null) return null;
        try
        {
            // A parse failure is logged and mapped to null, the same as a missing body.
            return JsonSerializer.Deserialize<T>(body, _json);
        }
        catch (JsonException ex)
        {
            log($"ERRORE API risposta non JSON {url}: {ex.Message}");
            return null;
        }
    }

    // Elenco completo delle sessioni API (stagioni x eventi x sessioni); null se l'elenco stagioni
    // non arriva, così una risposta mancata non sostituisce mai una cache buona.
    private static async Task<List<FoundSession>?> FetchAllAsync(PluginConfig cfg, Action<string> log)
    {
        // The timestamp is set before any request, so a failed or partial crawl still starts the
        // 5-minute and 10-minute waits.
        _lastCrawlUtc = DateTime.UtcNow;
        var baseUrl = ApiBase(cfg);
        if (baseUrl.Length == 0) return null;
        var seasons = (await GetJsonAsync<SeasonsResponse>(baseUrl + "/seasons", cfg, log))?.Seasons;
        // Only a missing season list returns null, so the caller keeps its previous cache.
        if (seasons is null) return null;
        var all = new List<FoundSession>();
        foreach (var season in seasons)
        {
            var eventsUrl = baseUrl + "/seasons/" + Inv(season.Id) + "/events";
            var events = (await GetJsonAsync<EventsResponse>(eventsUrl, cfg, log))?.Events;
            // A failed events or sessions request only skips that branch. The partial list still
            // counts as a result and replaces the cache.
            if (events is null) continue;
            foreach (var ev in events)
            {
                var sessions = (await GetJsonAsync<SessionsResponse>(
                    eventsUrl + "/" + Inv(ev.Id) + "/sessions", cfg, log))?.Sessions;
                if (sessions is null) continue;
                all.AddRange(sessions.Select(s => new FoundSession
                {
                    SeasonId = season.Id,
                    SeasonName = season.Name,
                    EventId = ev.Id,
                    EventName = ev.Name,
                    Session = s
                }));
            }
        }
        return all;
    }

    // Cache interna _lastSessions (ricarico se vecchia piu' di 10 min); null se l'API non risponde.
    private static async Task<List<FoundSession>?> GetAllAsync(PluginConfig cfg, Action<string> log)
    {
        await _crawlGate.WaitAsync();
        try
        {
            var cached = _lastSessions;
            // The cache counts as fresh for 10 minutes. When a refresh fails, the older list is
            // returned and kept.
            if (cached is not null && (DateTime.UtcNow - _lastCrawlUtc).TotalMinutes < 10) return cached;
            var all = await FetchAllAsync(cfg, log);
            if (all is not null) _lastSessions = all;
            return all ?? cached; // nessun azzeramento: resta la cache anche se l'ultimo giro e' fallito
        }
        finally { _crawlGate.Release(); }
    }

    /// Precarica l'elenco sessioni API per la ricerca del nome sessione.
    public static async Task PrefetchAsync(Action<string> log)
    {
        // Exceptions are logged and swallowed, so the prefetch never throws to its caller.
        try
        {
            var cfg = PluginSettings.Current;
            // Only a null or empty URL is skipped here. A blank one ends with FetchAllAsync
            // returning null.
            if (string.IsNullOrEmpty(cfg.TyreApiUrl)) return;
            var all = await GetAllAsync(cfg, log);
            if (all is not null) log($"API: precaricate {all.Count} sessioni per la ricerca del nome sessione.");
        }
        catch (Exception ex)
        {
            log($"ERRORE precaricamento sessioni API: {ex.Message}");
        }
    }

    /// Cerca le sessioni API con nome completo uguale a quello di HH (senza spazi, minuscolo),
    /// filtra per anno se HH lo fornisce e restituisce la prima: id, stagione, evento e descrizione.
    public static async Task<(string? Id, string? SeasonId, string? EventId, string? SessionName)> ResolveAsync(string? hhName, string? hhUserName, string? hhType, int? hhYear, Action<string> log)
    {
        var cfg = PluginSettings.Current;
        if (string.IsNullOrEmpty(cfg.TyreApiUrl)) { log("Ricerca sessione: manca l'URL base API WEC nelle impostazioni."); return (null, null, null, null); }
        var all = await GetAllAsync(cfg, log);
        // API irraggiungibile: nessuna identificazione ora.
        if (all is null) return (null, null, null, null);

        // Both the user-given name and the HH name are tried. Blank ones are dropped and
        // duplicates merged.
        var hhPlain = new[] { Plain(hhUserName), Plain(hhName) }.Where(k => k.Length > 0).Distinct().ToList();
        // Whitespace is removed on both sides, so the spaces around Separator do not affect the
        // match. A null season or event name simply vanishes from FullName.
        var equal = all.Where(x => hhPlain.Contains(Plain(x.FullName))).ToList();
        var events = all.Select(x => (x.SeasonId, x.EventId)).Distinct().Count();
        var seasons = all.Select(x => x.SeasonId).Distinct().Count();
        log($"Confronto nomi: copiato '{hhUserName}' su {all.Count} sessioni ({seasons} stagioni, {events} eventi) -> {(equal.Count == 0 ? "nessuno uguale" : string.Join("; ", equal.Select(x => $"uguale a {Inv(x.Session.Id)} '{x.FullName}' (stagione {Inv(x.SeasonId)}, evento {Inv(x.EventId)})"))) }.");
        if (equal.Count == 0) return (null, null, null, null);

        // Controllo anno: se HH fornisce l'anno di partenza, tengo solo le sessioni dello stesso anno.
        if (hhYear is null) log("Controllo anno: HH non manda una data di partenza, controllo saltato.");
        else
        {
            // Sessions whose date does not parse drop out here. The year is taken in UTC, so an
            // offset near the turn of the year can move a session into the neighbouring year.
            var sameYear = equal.Where(x => YearOf(x.Session) == hhYear).ToList();
            log($"Controllo anno: partenza HH {hhYear.Value.ToString(System.Globalization.CultureInfo.InvariantCulture)}, API {string.Join(", ", equal.Select(x => $"{Inv(x.Session.Id)} = {(YearOf(x.Session)?.ToString(System.Globalization.CultureInfo.InvariantCulture) ?? "n/d")}"))} -> {(sameYear.Count == 0 ? "nessuna dello stesso anno" : $"{sameYear.Count} ok")}.");
            equal = sameYear;
            if (equal.Count == 0) return (null, null, null, null);
        }

        // A parita' di nome e anno non c'e' altro criterio: si usa la prima.
        if (equal.Count > 1)
            log("Ricerca sessione: piu' sessioni con lo stesso nome, uso la prima.");
        // The order is crawl order: seasons as the API lists them, then their events, then their
        // sessions.
        var best = equal[0];
        return (Inv(best.Session.Id), Inv(best.SeasonId), Inv(best.EventId), $"{best.FullName} (stagione {Inv(best.SeasonId)}, evento {Inv(best.EventId)})");
    }
}
