/*
 * A named speed trap with its index, serialized through Json.NET. The private setters are marked
 * [JsonProperty] so the serializer can still fill them.
 */
using Newtonsoft.Json;

namespace BrivoVik.Core.Definitions.DataContainers;

public class SpeedTrapInfo
{
    private string mySpeedTrapName;
    private int mySpeedTrapIndex;

    [JsonProperty]
    public string SpeedTrapName
    {
        get { return mySpeedTrapName; }
        private set { mySpeedTrapName = value; }
    }
    
    [JsonProperty]
    public int SpeedTrapIndex
    {
        get { return mySpeedTrapIndex; }
        private set { mySpeedTrapIndex = value; }
    }

    /// <summary>
    /// This is the only constructor, so Json.NET calls it when deserializing and matches its
    /// parameters to the properties by name.
    /// </summary>
    public SpeedTrapInfo(string speedTrapName, int speedTrapIndex)
    {
        mySpeedTrapName = speedTrapName;
        mySpeedTrapIndex = speedTrapIndex;
    }
}
