/*
 * A Contenitore record: numeric id, Descrizione, Url, whether login is required, and a Google
 * Analytics id string.
 */
namespace LiveDataConnection.Models
{
    public class Contenitore
    {
        public int ContenitoreId { get; set; }
        public string Descrizione { get; set; }
        public string Url { get; set; }
        public bool LoginRichiesto { get; set; }
        public string GoogleAnalyticsId { get; set; }
    }
}
