/*
 * Route paths for the HTTP API calls, kept as constants so callers share one spelling; SignalR
 * holds the /livetiming hub path rather than an /api route.
 */
namespace LiveDataConnection.EndPoints
{
    public class ApiEndpoints
    {
        public const string LoginClientEsterno = "/api/user/loginClientEsterno";
        public const string Contenitore = "/api/contenitore";
        public const string Manifestazione = "/api/manifestazione";
        public const string Sessione = "/api/sessione";
        public const string Iscritti = "/api/iscritto";
        public const string Risultati = "/api/risultato";
        public const string Transiti = "/api/transito";
        public const string Meteo = "/api/meteo";
        public const string Note = "/api/nota";
        public const string SignalR = "/livetiming";
    }
}
