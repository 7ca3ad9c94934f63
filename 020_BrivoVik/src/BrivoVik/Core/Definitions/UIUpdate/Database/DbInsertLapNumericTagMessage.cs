/*
 * Builds a LapNumericTags insert whose ID is a fresh Guid drawn on each construction, so every
 * instance adds a distinct row; both Guids are passed as strings.
 */
namespace BrivoVik.Core.Definitions.UIUpdate.Database;

public class DbInsertLapNumericTagMessage : DbInsertMessage
{
    public DbInsertLapNumericTagMessage(Guid lapId, string lapTagId, double value)
        :base("INSERT INTO LapNumericTags (ID, LapID, TagTypeID, Value) VALUES (@ID, @LapID, @TagTypeID, @Value)",
        new List<KeyValuePair<string, object>>(){new KeyValuePair<string, object>("@ID", Guid.NewGuid().ToString()),
        new KeyValuePair<string, object>("@LapID", lapId.ToString()),
        new KeyValuePair<string, object>("@TagTypeID", lapTagId),
        new KeyValuePair<string, object>("@Value", value)})
    {
        
    }
}
