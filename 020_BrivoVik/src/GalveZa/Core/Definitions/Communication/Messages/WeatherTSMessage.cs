/*
 * Timing message tagged "WE" that carries a weather sample at a session time and time of day. It
 * holds wind, air, humidity and track temperatures, an optional location, a display flag, and a
 * list of named temperatures along the track line. TrackLineTemperatureItem is one name and value
 * pair from that list. The longer constructor chains to the shorter one and then adds the location
 * and the flag.
 */
using System;
using System.Collections.Generic;
using System.Text.Json.Serialization;

namespace GalveZa.Core.Definitions.Communication.Messages
{
    [TimingMessage("WE")]
	public class WeatherTSMessage : BaseTimingMessage
	{
	    public override string SerializeMessage()
	    {
	        throw new NotImplementedException();
	    }

	    public override bool DeserializeMessage(string[] messageParams)
	    {
	        throw new NotImplementedException();
	    }

        #region PROPERTIES

        [System.Text.Json.Serialization.JsonPropertyName("st")]
        public double SessionTime { get; set; }

        [System.Text.Json.Serialization.JsonPropertyName("tod")]
        public double TimeOfDay { get; set; }

		/// <summary>
		/// The weather values are nullable, so a value that was not set stays null instead of
		/// reading as 0.
		/// </summary>
		[System.Text.Json.Serialization.JsonPropertyName("ws")]
		public double? WindSpeed { get; set; }

		[System.Text.Json.Serialization.JsonPropertyName("wd")]
		public double? WindDirection { get; set; }

		[System.Text.Json.Serialization.JsonPropertyName("at")]
		public double? AirTemperature { get; set; }

		[System.Text.Json.Serialization.JsonPropertyName("ap")]
		public double? AirPressure { get; set; }

		[System.Text.Json.Serialization.JsonPropertyName("h")]
		public double? Humidity { get; set; }

        [System.Text.Json.Serialization.JsonPropertyName("tt")]
        public double? TrackTemperature { get; set; }

        [System.Text.Json.Serialization.JsonPropertyName("loc")]
        public string Location { get; set; }

        /// <summary>
        /// Starts true, so a message from the parameterless or nine-argument constructor is shown
        /// unless the flag is later set false.
        /// </summary>
        [System.Text.Json.Serialization.JsonPropertyName("sid")]
        public bool ShowInWeatherDisplay { get; set; } = true;

        /// <summary>
        /// The list is stored as given, not copied, so changes to the caller's list show up here.
        /// </summary>
        [System.Text.Json.Serialization.JsonPropertyName("tlt")]
        public List<TrackLineTemperatureItem> TrackLineTemperatures { get; set; }

		#endregion PROPERTIES

		#region CONSTRUCTOR

		public WeatherTSMessage()
			: base()
		{
		}

		/// <summary>
		/// Leaves Location null and ShowInWeatherDisplay true. TimeOfDay is assigned last, but the
		/// order of these assignments has no effect.
		/// </summary>
		public WeatherTSMessage(double aSessionTime,
			double aTimeOfDay,
			double? aWindSpeed,
			double? aWindDirection,
			double? anAirTemperature,
			double? anAirPressure,
			double? aHumidity,
            double? trackTemperature,
            List<TrackLineTemperatureItem> trackLineTemperatures)
			:base()
		{
            this.SessionTime = aSessionTime;
            this.WindSpeed = aWindSpeed;
            this.WindDirection = aWindDirection;
            this.AirTemperature = anAirTemperature;
            this.AirPressure = anAirPressure;
            this.Humidity = aHumidity;
            this.TrackTemperature = trackTemperature;
            this.TrackLineTemperatures = trackLineTemperatures;
            this.TimeOfDay = aTimeOfDay;
		}

        public WeatherTSMessage(double aSessionTime,
            double aTimeOfDay,
            double? aWindSpeed,
            double? aWindDirection,
            double? anAirTemperature,
            double? anAirPressure,
            double? aHumidity,
            double? trackTemperature,
            List<TrackLineTemperatureItem> trackLineTemperatures,
            string location,
            bool showInWeatherDisplay) : this(aSessionTime, aTimeOfDay, aWindSpeed, aWindDirection, anAirTemperature, anAirPressure, aHumidity, trackTemperature, trackLineTemperatures)
        {
            this.Location = location;
            this.ShowInWeatherDisplay = showInWeatherDisplay; 
        }
        #endregion CONSTRUCTOR
    }

    public class TrackLineTemperatureItem
    {
        /// <summary>
        /// Leaves Name null and Value 0.
        /// </summary>
        public TrackLineTemperatureItem()
        {
            
        }
        public TrackLineTemperatureItem(string name, double value)
        {
            this.Name = name;
            this.Value = value;
        }
        public string Name { get; set; }

        public double Value { get; set; }
    }
}
