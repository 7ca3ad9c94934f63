/*
 * Describes one timing loop by name, start offset, index and type, and is serialized through
 * Json.NET.
 */
using Newtonsoft.Json;

namespace BrivoVik.Core.Definitions.DataContainers;

public class LoopInfo
{
    private string myLoopName;
    public TrackDefinition.eLoopType myLoopType;
    /// <summary>
    /// The offset and index stay at -1 unless the four-argument constructor sets them. The fields
    /// are public, so code can also write them directly, bypassing the private property setters.
    /// </summary>
    public double myLoopStartOffset = -1;
    public int myLoopIndex = -1;
    
    /// <summary>
    /// Returns only the name, which is null for an instance built by the parameterless constructor.
    /// </summary>
    public override string ToString()
    {
        return myLoopName;
    }
    
    public LoopInfo(){}

    public LoopInfo(string name)
    {
        myLoopName = name;
    }

    public LoopInfo(string name, double loopStartOffset, int loopIndex, TrackDefinition.eLoopType loopType)
    {
        myLoopName = name;
        myLoopStartOffset = loopStartOffset;
        myLoopIndex = loopIndex;
        myLoopType = loopType;
    }

    /// <summary>
    /// [JsonProperty] lets Json.NET use the private setter when reading JSON, so an instance made
    /// by the parameterless constructor can be filled from serialized values.
    /// </summary>
    [JsonProperty]
    public string Name
    {
        get { return myLoopName; }
        private set { myLoopName = value; }
    }

    [JsonProperty]
    public double LoopStartOffset
    {
        get { return myLoopStartOffset; }
        private set { myLoopStartOffset = value; }
    }
    
    [JsonProperty]
    public int LoopIndex
    {
        get { return myLoopIndex; }
        private set { myLoopIndex = value; }
    }

    [JsonProperty]
    public TrackDefinition.eLoopType LoopType
    {
        get { return myLoopType; }
        private set { myLoopType = value; }
    }
}
