/*
 * Carries an update SQL text with its named parameters as name–value pairs, stored as given and
 * settable afterwards.
 */
namespace BrivoVik.Core.Definitions.UIUpdate.Database;

public class DbUpdateMessage : IUIDbMessage
{
    

    public DbUpdateMessage(string anUpdateString, List<KeyValuePair<string, object>> anUpdateParameters)
    {
        UpdateString = anUpdateString;
        UpdateParameters = anUpdateParameters;
    }
    public string UpdateString { get; set; }

    public List<KeyValuePair<string,object>> UpdateParameters { get; set; }
    
}
