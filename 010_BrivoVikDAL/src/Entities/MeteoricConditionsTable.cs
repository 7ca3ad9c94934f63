/*
 * Records one weather measurement at a given time and source. It can be tied to a session by a
 * Guid and a session time, and carries comments of up to 200 characters.
 */
using System;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace BrivoVik.DAL.Entities
{
    [Table("MeteoricConditionsTable")]
    internal class MeteoricConditionsTable
    {
        /// <summary>
        /// ID is marked as generated on insert, so a new row need not set it before saving.
        /// </summary>
        [Key]
        [DatabaseGenerated(DatabaseGeneratedOption.Identity)]
        public Guid ID { get; set; }

        public DateTime TimeOfMeasurement { get; set; }
        public int MeasurementSource { get; set; }
        /// <summary>
        /// SessionID is a nullable Guid here, while the other tables keep session IDs as strings.
        /// </summary>
        public Guid? SessionID { get; set; }
        public double? SessionTime { get; set; }
        public double? WindSpeed { get; set; }
        public double? WindDirection { get; set; }
        public double? TrackTemperature { get; set; }
        public double? AirTemperature { get; set; }
        public double? AirPressure { get; set; }
        public double? Humidity { get; set; }
        public double? PrecipitationLevel { get; set; }
        public double? PrecipitationRate { get; set; }
        public double? AmbientTyreTemperature { get; set; }

        [StringLength(200)]
        public string Comments { get; set; }
    }
}
