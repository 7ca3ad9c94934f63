/*
 * Builds an insert and an update for the StintTyre table from a stint Guid and four tyre corners
 * (FL, FR, RL, RR), each with an ID, a type, a new flag and an age. The insert writes all
 * seventeen columns, and the update sets the sixteen tyre columns on the row whose StintID
 * matches. The same seventeen parameters are built twice as two separate lists, so changing one
 * list leaves the other intact.
 */
namespace BrivoVik.Core.Definitions.UIUpdate.Database;

/// <summary>
/// Inherits InsertString and InsertParameters from DbInsertMessage and UpdateString and
/// UpdateParameters from DbInsertUpdateMessage; the constructor only fills those four properties.
/// </summary>
public class DbStintTyreMessage : DbInsertUpdateMessage
{
    public DbStintTyreMessage(Guid aStintID, string aFLTyreId, string aFLTyreType, bool aFLIsNew, int aFLAge,
        string aFRTyreId, string aFRTyreType, bool aFRIsNew, int aFRAge,
        string aRLTyreId, string aRLTyreType, bool aRLIsNew, int aRLAge,
        string aRRTyreId, string aRRTyreType, bool aRRIsNew, int aRRAge) :base("INSERT INTO StintTyre (StintID, FLTyreId, FLTyreType, FLIsNew, FLAge, FRTyreId, FRTyreType, FRIsNew, FRAge, RLTyreId, RLTyreType, RLIsNew, RLAge, RRTyreId, RRTyreType, RRIsNew, RRAge) VALUES (@StintID, @FLTyreId, @FLTyreType, @FLIsNew, @FLAge, @FRTyreId, @FRTyreType, @FRIsNew, @FRAge, @RLTyreId, @RLTyreType, @RLIsNew, @RLAge, @RRTyreId, @RRTyreType, @RRIsNew, @RRAge)", 
            new List<KeyValuePair<string, object>>(){new KeyValuePair<string, object>("@StintID", aStintID.ToString()), 
                new KeyValuePair<string, object>("@FLTyreId", aFLTyreId), new KeyValuePair<string, object>("@FLTyreType", aFLTyreType), new KeyValuePair<string, object>("@FLIsNew", aFLIsNew), new KeyValuePair<string, object>("@FLAge", aFLAge),
                new KeyValuePair<string, object>("@FRTyreId", aFRTyreId), new KeyValuePair<string, object>("@FRTyreType", aFRTyreType), new KeyValuePair<string, object>("@FRIsNew", aFRIsNew), new KeyValuePair<string, object>("@FRAge", aFRAge),
                new KeyValuePair<string, object>("@RLTyreId", aRLTyreId), new KeyValuePair<string, object>("@RLTyreType", aRLTyreType), new KeyValuePair<string, object>("@RLIsNew", aRLIsNew), new KeyValuePair<string, object>("@RLAge", aRLAge),
                new KeyValuePair<string, object>("@RRTyreId", aRRTyreId), new KeyValuePair<string, object>("@RRTyreType", aRRTyreType), new KeyValuePair<string, object>("@RRIsNew", aRRIsNew), new KeyValuePair<string, object>("@RRAge", aRRAge)}, 
            "UPDATE StintTyre SET FLTyreId=@FLTyreId, FLTyreType=@FLTyreType, FLIsNew=@FLIsNew, FLAge=@FLAge, FRTyreId=@FRTyreId, FRTyreType=@FRTyreType, FRIsNew=@FRIsNew, FRAge=@FRAge, RLTyreId=@RLTyreId, RLTyreType=@RLTyreType, RLIsNew=@RLIsNew, RLAge=@RLAge, RRTyreId=@RRTyreId, RRTyreType=@RRTyreType, RRIsNew=@RRIsNew, RRAge=@RRAge WHERE (StintID=@StintID)", 
            new List<KeyValuePair<string, object>>(){new KeyValuePair<string, object>("@StintID", aStintID.ToString()), 
                new KeyValuePair<string, object>("@FLTyreId", aFLTyreId), new KeyValuePair<string, object>("@FLTyreType", aFLTyreType), new KeyValuePair<string, object>("@FLIsNew", aFLIsNew), new KeyValuePair<string, object>("@FLAge", aFLAge),
                new KeyValuePair<string, object>("@FRTyreId", aFRTyreId), new KeyValuePair<string, object>("@FRTyreType", aFRTyreType), new KeyValuePair<string, object>("@FRIsNew", aFRIsNew), new KeyValuePair<string, object>("@FRAge", aFRAge),
                new KeyValuePair<string, object>("@RLTyreId", aRLTyreId), new KeyValuePair<string, object>("@RLTyreType", aRLTyreType), new KeyValuePair<string, object>("@RLIsNew", aRLIsNew), new KeyValuePair<string, object>("@RLAge", aRLAge),
                new KeyValuePair<string, object>("@RRTyreId", aRRTyreId), new KeyValuePair<string, object>("@RRTyreType", aRRTyreType), new KeyValuePair<string, object>("@RRIsNew", aRRIsNew), new KeyValuePair<string, object>("@RRAge", aRRAge)})
    {
        
    }
}
