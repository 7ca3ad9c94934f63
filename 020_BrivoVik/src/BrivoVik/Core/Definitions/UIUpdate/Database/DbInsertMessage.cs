/*
 * Carries an insert SQL text plus its named parameters as name–value pairs, both stored exactly as
 * given.
 */
namespace BrivoVik.Core.Definitions.UIUpdate.Database;

public class DbInsertMessage : IUIDbMessage
{
    public DbInsertMessage(string anInsertString, List<KeyValuePair<string, object>> anInsertParameters)
    {
        InsertString = anInsertString;
        InsertParameters = anInsertParameters;
    }

    public string InsertString { get; set; }

    public List<KeyValuePair<string, object>> InsertParameters { get; set; }
}
