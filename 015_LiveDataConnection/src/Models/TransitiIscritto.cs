/*
 * Pairs an Iscritto with its array of Transito records.
 */
namespace LiveDataConnection.Models
{
    public class TransitiIscritto
    {
        public Iscritto Iscritto { get; set; }
        public Transito[] Transiti { get; set; }
    }
}
