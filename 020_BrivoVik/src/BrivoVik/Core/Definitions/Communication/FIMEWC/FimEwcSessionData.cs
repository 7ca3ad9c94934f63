/*
 * Plain data shapes for session status, requests, race info, errors and session configuration.
 * They use lowercase snake_case property names with no serializer attributes, so each name is the
 * member name itself. FimEwcSessionData holds a SessionConfig in cfg, which in turn groups the
 * track sector definitions, the pit definitions and the categories. None of these types has logic
 * beyond storing properties.
 */
namespace BrivoVik.Core.Definitions.Communication.FIMEWC;

public class FimEwcSessionData
{
    public int session_id { get; set; }
    public string full_id { get; set; }
    public string folder_name { get; set; }
    public string race_name { get; set; }
    public int elapsed_time { get; set; }
    public int elapsed_lap { get; set; }
    public int remaining_time { get; set; }
    public int remaining_lap { get; set; }
    public string race_flag { get;set; }
    public SessionConfig cfg { get; set; }
    /// <summary>
    /// Nullable, unlike last_update, so an unset value stays null instead of defaulting to 0;
    /// start_epoch below works the same way.
    /// </summary>
    public long? last_cfg_update { get; set; }
    public long last_update { get; set; }
    public long? start_epoch { get; set; }
    public int race_type { get; set; }
}

public class FimEwcRequestObject
{
    public string championship { get; set; }
    public string season { get; set; }
    /// <summary>
    /// The @ only lets the C# keyword event serve as an identifier; the member's name is still
    /// event.
    /// </summary>
    public string @event { get; set; }
    public int session_id { get; set; }
}

public class FimEwcDataRequestObject : FimEwcRequestObject
{
    public int lastLoadedDataId { get; set; }
}

public class RaceInfoObject
{
    public int data_id { get; set; }
    public string folder_name { get; set; }
    public string race_name { get; set; }
    public int elapsed_time { get; set; }
    public int elapsed_lap { get; set; }
    public int remaining_time { get; set; }
    public int remaining_lap { get; set; }
    public string race_flag { get; set; }
    /// <summary>
    /// Typed as object, so whatever value is assigned here is kept without a fixed shape.
    /// </summary>
    public object timestamp { get; set; }
    public string folder_id { get; set; }
    public string race_id { get; set; }
    public int epoch { get; set; }
    public int race_type { get; set; }
    public string yellow_turns { get; set; }
}

#region Configuration classes

public class ErrorObject
{
    public string message { get; set; }
    public string name { get; set; }
    public int status { get; set; }
}

public class TrackInterDefinition
{
    public string name { get; set; }
    public double startLoop { get; set; }
    public double endLoop { get; set; }
    public double distance { get; set; }
}

public class TrackSectorDefinition : TrackInterDefinition
{
    /// <summary>
    /// Adds only type, held as a double, to the name, loop and distance members inherited from
    /// TrackInterDefinition.
    /// </summary>
    public double type { get; set; }
}

public class SessionCategory
{
    public string name { get; set; }
    public string fg { get; set; }
    public string bg { get; set; }
}

public class SessionConfig
{
    /// <summary>
    /// None of these members has an initializer, so each one is null on a new instance until it is
    /// assigned.
    /// </summary>
    public TrackSectorDefinition[] inters { get; set; }
    public TrackInterDefinition pitLane { get; set; }
    public TrackInterDefinition pitOut { get; set; }
    public TrackInterDefinition pitIn { get; set; }
    public SessionCategory[] categories { get; set; }
}

#endregion
