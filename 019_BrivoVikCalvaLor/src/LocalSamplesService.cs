/*
 * Serves lap values and tyre changes over a small HTTP/1.1 server built directly on TcpListener.
 * Start binds the port, preferring a dual-mode IPv6 socket and falling back to IPv4, then runs
 * AcceptLoop in the background. Each accepted client goes to HandleClientAsync, which reads only
 * the request line, routes it through HandleRequest, writes one response and closes the
 * connection. The data comes from the two lookup delegates given to the constructor, and messages
 * go to the log delegate. Stop clears the listener field and stops the socket, which ends the
 * accept loop.
 */
using System.Globalization;
using System.Net;
using System.Net.Sockets;
using System.Text.Json;
using System.Web;

namespace BrivoVik.CalvaLor;

// Webservice minimale SENZA dipendenze esterne: espone come JSON i valori
// dei giri e i cambi gomme, interrogabile dalla rete locale.
// Solo System.Net.Sockets (TCP), un parser HTTP minimale e System.Text.Json.
//
//   Percorsi:  /sessions/{sessionId}/cars/{car}/laps/{giro}
//              /sessions/{sessionId}/cars/{car}/pits
//              /energy_excel?lap=&car=&session=&type=
//   Esempio:   /sessions/72/cars/66/laps/31  ->  {"First":..,"Last":..,"Max":..,"Min":..}
internal sealed class LocalSamplesService
{
    /// <summary>
    /// Upper bound on the bytes read before the blank line that ends the headers; a longer request
    /// gets no response at all.
    /// </summary>
    private const int MaxHeaderBytes = 16 * 1024;
    /// <summary>
    /// One overall time limit for reading a request's headers, shared across all reads rather than
    /// applied per read.
    /// </summary>
    private const int ReadTimeoutMs = 10000;

    /// <summary>
    /// A null result from either lookup is answered with 404; the lap lookup is awaited, the tyre
    /// lookup is called synchronously.
    /// </summary>
    private readonly Func<string, string, int, Task<LapValues>> _lookup;
    private readonly Func<string, string, List<TyreValues>> _tyreLookup;
    private readonly Action<string> _log;
    private TcpListener _listener;

    public LocalSamplesService(Func<string, string, int, Task<LapValues>> lookup, Func<string, string, List<TyreValues>> tyreLookup, Action<string> log)
    {
        _lookup = lookup;
        _tyreLookup = tyreLookup;
        _log = log;
    }

    public void Start(int port)
    {
        // Calling Start while a listener is active does nothing. Stop clears the field, so Start
        // can bind again afterwards.
        if (_listener != null) return;
        string error = null;
        // Prima IPv6 in dual-mode (accetta anche le connessioni IPv4); se non
        // disponibile, fallback solo IPv4.
        foreach (bool dual in new[] { true, false })
        {
            var listener = new TcpListener(dual ? IPAddress.IPv6Any : IPAddress.Any, port);
            try
            {
                // DualMode has to be set before Start binds the socket, so that IPv4 clients are
                // also accepted on the IPv6 listener.
                if (dual) listener.Server.DualMode = true;
                listener.Start();
            }
            catch (Exception ex)
            {
                error = ex.Message;
                try { listener.Stop(); } catch {}
                continue;
            }
            _listener = listener;
            // The accept loop is not awaited, so Start returns as soon as the listener is bound.
            _ = Task.Run(() => AcceptLoop(listener));
            _log("Webservice attivo su tutte le interfacce, porta " + port
                 + ": http://<ip-di-questo-pc>:" + port
                 + "/sessions/{id}/cars/{car}/laps/{giro} e /energy_excel?lap=&car=&session=&type=");
            return;
        }
        _log("ERRORE avvio webservice sulla porta " + port + ": " + error);
    }

    public void Stop()
    {
        // The field is read and cleared first, so a second Stop finds null and returns without
        // logging again.
        TcpListener listener = _listener;
        _listener = null;
        if (listener == null) return;
        try { listener.Stop(); } catch {}
        _log("Webservice locale fermato.");
    }

    private async Task AcceptLoop(TcpListener listener)
    {
        while (true)
        {
            TcpClient client;
            // Stopping the listener makes the pending accept throw, which is how the loop ends.
            try { client = await listener.AcceptTcpClientAsync(); }
            catch { break; } // listener chiuso per fermata
            // Each client is handled without awaiting, so one slow client does not hold up
            // accepting the next.
            _ = HandleClientAsync(client);
        }
    }

    private async Task HandleClientAsync(TcpClient client)
    {
        // The using block closes the connection after one exchange, matching the Connection: close
        // header. On any error the client is dropped without a response, and the log call is
        // wrapped so that a throwing log delegate cannot escape.
        using (client)
        {
            try
            {
                // NoDelay disables Nagle's algorithm, so the small header and body writes are sent
                // without delay.
                client.NoDelay = true;
                NetworkStream stream = client.GetStream();
                var requestLine = await ReadRequestLineAsync(stream);
                if (requestLine == null) return; // header troppo grande/incompleto: scarto
                (int status, string contentType, string body) = await HandleRequest(requestLine);
                await WriteResponseAsync(stream, status, contentType, body);
            }
            catch (Exception ex)
            {
                try { _log("ERRORE webservice locale: " + ex.Message); } catch {}
            }
        }
    }

    // Legge (senza interpretare) fino alla fine degli header HTTP e restituisce
    // solo la request line: di header e body non serve nulla per questa API GET.
    private static async Task<string> ReadRequestLineAsync(NetworkStream stream)
    {
        var buffer = new byte[MaxHeaderBytes];
        int total = 0;
        using var cts = new CancellationTokenSource(ReadTimeoutMs); // anti-client che non chiude mai
        // The whole received prefix is decoded again after each read, so a terminator split across
        // two reads is still found.
        while (total < buffer.Length)
        {
            // When the timeout expires the read is cancelled and throws; HandleClientAsync catches
            // and logs the exception.
            int n = await stream.ReadAsync(buffer.AsMemory(total, buffer.Length - total), cts.Token);
            if (n <= 0) return null; // chiuso senza request completa
            total += n;
            string text = System.Text.Encoding.ASCII.GetString(buffer, 0, total);
            // Both CRLF and bare LF endings are accepted. Example: "GET /a HTTP/1.1\r\nHost:
            // x\r\n\r\n" yields "GET /a HTTP/1.1", because the text before the first newline is
            // kept and its trailing CR is removed.
            if (text.Contains("\r\n\r\n") || text.Contains("\n\n"))
            {
                int end = text.IndexOf('\n');
                return text[..end].TrimEnd('\r');
            }
        }
        return null; // request-line/header oltre MaxHeaderBytes senza terminatore
    }

    // Ritorna (stato HTTP, content-type, body) senza scrivere sullo stream:
    // la scrittura resta in un unico punto.
    private async Task<(int status, string contentType, string body)> HandleRequest(string requestLine)
    {
        // Only the method and target tokens are used. Method and path segments are compared
        // case-insensitively through Is.
        string[] tokens = requestLine.Split(' ');
        if (tokens.Length < 2) return Json(400, new { error = "Richiesta non valida" });
        if (!Is(tokens[0], "GET")) return Json(405, new { error = "Solo GET" });
        string target = tokens[1];
        int qi = target.IndexOf('?');
        string path = qi >= 0 ? target[..qi] : target;
        // Only energy_excel reads the query; a request without '?' gets an empty collection.
        System.Collections.Specialized.NameValueCollection query = System.Web.HttpUtility.ParseQueryString(qi >= 0 ? target[(qi + 1)..] : string.Empty);

        // Slashes at either end are trimmed before splitting, so "/sessions/5/cars/9/laps/2/"
        // still gives six parts.
        string[] parts = path.Trim('/').Split('/');
        // This route always answers 200 with plain text, even when no value is found.
        if (parts.Length == 1 && Is(parts[0], "energy_excel"))
            return (200, "text/plain; charset=utf-8", await HandleExcel(query));
        if (parts.Length == 5 && Is(parts[0], "sessions") && Is(parts[2], "cars") && Is(parts[4], "pits"))
        {
            // Segments are percent-decoded only after splitting, so an encoded slash stays inside
            // its own id.
            string tyreSession = Uri.UnescapeDataString(parts[1]);
            string tyreCar = Uri.UnescapeDataString(parts[3]);
            List<TyreValues> tyres = _tyreLookup(tyreSession, tyreCar);
            if (tyres == null) return Json(404, new { error = "Sessione non attiva nella Dashboard" });
            return Json(200, tyres);
        }
        // Anything that does not match the laps route, including a lap such as "2a" that is not an
        // integer, falls through to a single 404 that shows the expected path.
        if (parts.Length != 6 || !Is(parts[0], "sessions") || !Is(parts[2], "cars") || !Is(parts[4], "laps")
            || !int.TryParse(parts[5], NumberStyles.Integer, CultureInfo.InvariantCulture, out int lap))
            return Json(404, new { error = "Percorso atteso: /sessions/{id}/cars/{car}/laps/{giro}" });

        string session = Uri.UnescapeDataString(parts[1]);
        string car = Uri.UnescapeDataString(parts[3]);
        // A null result becomes 404, while a non-null result whose fields are all null is still
        // answered with 200.
        LapValues values = await _lookup(session, car, lap);
        if (values == null) return Json(404, new { error = "Giro non disponibile per questa sessione/macchina" });
        return Json(200, values);
    }

    // Valore singolo (first|last|min|max) per Excel (=WEBSERVICE): niente JSON
    // da dover separare, e se il valore non e' disponibile restituisce -99.
    private async Task<string> HandleExcel(System.Collections.Specialized.NameValueCollection q)
    {
        // Missing parameters become empty strings. An empty type defaults to last, and type is
        // lower-cased so MAX also works. The lookup runs only when session and car are non-empty
        // and lap parses as an integer.
        string session = (q["session"] ?? string.Empty).Trim();
        string car = (q["car"] ?? string.Empty).Trim();
        string type = (q["type"] ?? string.Empty).Trim().ToLowerInvariant();
        if (type.Length == 0) type = "last";
        double? value = null;
        if (session.Length > 0 && car.Length > 0
            && int.TryParse(q["lap"], NumberStyles.Integer, CultureInfo.InvariantCulture, out int lap))
        {
            LapValues values = await _lookup(session, car, lap);
            if (values != null)
                value = type switch { "first" => values.First, "last" => values.Last, "min" => values.Min, "max" => values.Max, _ => null };
        }
        // Uses at most two decimals and a dot as separator, so 1.236 becomes "1.24" and 3.0
        // becomes "3"; with no value the result is "-99".
        return value?.ToString("0.##", CultureInfo.InvariantCulture) ?? "-99";
    }

    /// <summary>
    /// Builds the tuple shared by all JSON answers. Serialization uses default options, so property
    /// names keep their C# spelling.
    /// </summary>
    private static (int status, string, string) Json(int status, object body)
        => (status, "application/json; charset=utf-8", JsonSerializer.Serialize(body));

    private static async Task WriteResponseAsync(NetworkStream stream, int status, string contentType, string body)
    {
        byte[] content = System.Text.Encoding.UTF8.GetBytes(body);
        // Only the statuses this class produces get their standard reason phrase; any other code
        // is sent with "Error".
        string reason = status == 200 ? "OK" : status == 400 ? "Bad Request" : status == 404 ? "Not Found" : status == 405 ? "Method Not Allowed" : "Error";
        // Content-Length counts UTF-8 bytes, not characters, so a body with non-ASCII text is
        // measured correctly. The header block ends with the blank line that HTTP requires.
        string head = "HTTP/1.1 " + status.ToString(CultureInfo.InvariantCulture) + " " + reason
                      + "\r\nContent-Type: " + contentType
                      + "\r\nContent-Length: " + content.Length.ToString(CultureInfo.InvariantCulture)
                      + "\r\nAccess-Control-Allow-Origin: *\r\nConnection: close\r\n\r\n";
        byte[] headBytes = System.Text.Encoding.ASCII.GetBytes(head);
        // Head and body are written separately, then flushed before the using block in
        // HandleClientAsync closes the client.
        await stream.WriteAsync(headBytes.AsMemory());
        await stream.WriteAsync(content.AsMemory());
        await stream.FlushAsync();
    }

    private static bool Is(string a, string b) => string.Equals(a, b, StringComparison.OrdinalIgnoreCase);

    // I campi null significano "non disponibile": il JSON li riporta come null
    // cosi' il consumatore distingue N/D da 0.
    internal sealed class LapValues
    {
        public double? First { get; set; }
        public double? Last { get; set; }
        public double? Max { get; set; }
        public double? Min { get; set; }
    }

    // Un cambio gomme per macchina: indice progressivo (pit), quanti valori
    // significativi (num_tyres) e i valori per FL, FR, RL, RR.
    internal sealed class TyreValues
    {
        /// <summary>
        /// These lower-case names become the JSON keys unchanged, because Json serializes with
        /// default options.
        /// </summary>
        public string car { get; set; }
        public int pit { get; set; }
        public int num_tyres { get; set; }
        public int tyre_fl { get; set; }
        public int tyre_fr { get; set; }
        public int tyre_rl { get; set; }
        public int tyre_rr { get; set; }
    }
}
