/*
 * Pairs a Nota with an Iscritto; NoteSessione.Note is an array of these.
 */
namespace LiveDataConnection.Models
{
    public class NotaIscritto
    {
        public Iscritto Iscritto { get; set; }
        public Nota Nota { get; set; }
    }
}
