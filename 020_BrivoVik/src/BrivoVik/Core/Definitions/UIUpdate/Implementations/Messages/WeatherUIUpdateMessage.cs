/*
 * Carries one weather reading for a target control: its eMeteoricConditionsMeasurementSource,
 * session and day times, optional wind, air, humidity and track-temperature values, a list of
 * TrackLineTemperatureItem entries, a location and a ShowInWeatherDisplay flag. The full
 * constructor always uses base ID "All" and passes Guid.Empty as sender.
 */
using BrivoVik.Core.Definitions.Enums;
using GalveZa.Core.Definitions.Communication.Messages;

namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;

public class WeatherUIUpdateMessage : BaseUIUpdateMessage
{
    public eMeteoricConditionsMeasurementSource MeasurementSource { get; set; }
    public double SessionTime { get; set; }
    public double DayTime { get; set; }
    /// <summary>
    /// Nullable readings let a source omit any value; a null is carried through construction and
    /// Clone unchanged rather than replaced by a default.
    /// </summary>
    public double? WindSpeed { get; set; }
    public double? WindDirection { get; set; }
    public double? AirTemperature { get; set; }
    public double? AirPressure { get; set; }
    public double? Humidity { get; set; }
    public double? TrackTemperature { get; set; }
    public string Location { get; set; }


    public bool ShowInWeatherDisplay { get; set; }
    
    public List<TrackLineTemperatureItem> TrackLineTemperatures { get; set; }

    public WeatherUIUpdateMessage() : base("")
    {
    }

    public WeatherUIUpdateMessage(Guid aTargetControlID, eMeteoricConditionsMeasurementSource aMeasurementSource,
        double aSessionTime, double aDayTime,
        double? aWindSpeed, double? aWindDirection, double? anAirTemperature, double? anAirPressure, double? aHumidity, double? trackTemperature, List<TrackLineTemperatureItem> trackLineTemperatures, string aLocation,
        bool showInWeatherDisplay) :
        base("All", aTargetControlID, Guid.Empty)
    {
        MeasurementSource = aMeasurementSource;
        SessionTime = aSessionTime;
        DayTime = aDayTime;
        WindSpeed = aWindSpeed;
        WindDirection = aWindDirection;
        AirTemperature = anAirTemperature;
        AirPressure = anAirPressure;
        Humidity = aHumidity;
        TrackTemperature = trackTemperature;
        TrackLineTemperatures = trackLineTemperatures;
        Location = aLocation;
        ShowInWeatherDisplay = showInWeatherDisplay;
    }


    /// <summary>
    /// Clone passes TargetControlID and the same TrackLineTemperatures list, so both messages share
    /// that list.
    /// </summary>
    public override Interfaces.IUIUpdateMessage Clone()
    {
        return new WeatherUIUpdateMessage(TargetControlID, MeasurementSource, SessionTime, DayTime, WindSpeed,
            WindDirection, AirTemperature, AirPressure, Humidity, TrackTemperature, TrackLineTemperatures, Location,
            ShowInWeatherDisplay);
    }
}
