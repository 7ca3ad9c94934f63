/*
 * Extends the insert message with an update SQL text and its own parameter list, so one message
 * carries both statements.
 */
namespace BrivoVik.Core.Definitions.UIUpdate.Database;

public class DbInsertUpdateMessage : DbInsertMessage
{
    public DbInsertUpdateMessage(string anInsertString, List<KeyValuePair<string, object>> anInsertParameters, string anUpdateString, List<KeyValuePair<string, object>> anUpdateParameters) : base(anInsertString, anInsertParameters)
    {
        UpdateString = anUpdateString;
        UpdateParameters = anUpdateParameters;
    }

    public string UpdateString { get; set; }
    public List<KeyValuePair<string, object>> UpdateParameters { get; set; }
}
