/*
 * Carries a delete SQL text with its named parameters as name–value pairs; the constructor stores
 * both as given, and both stay settable afterwards.
 */
namespace BrivoVik.Core.Definitions.UIUpdate.Database;

public class DbDeleteMessage : IUIDbMessage
{
    

    public DbDeleteMessage(string aDeleteString, List<KeyValuePair<string, object>> aDeleteParameters)
    {
        DeleteString = aDeleteString;
        DeleteParameters = aDeleteParameters;
    }
    public string DeleteString { get; set; }

    public List<KeyValuePair<string,object>> DeleteParameters { get; set; }

    
}
