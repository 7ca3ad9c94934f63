/*
 * Stores one GPS sample for a car in a session, with position, speed and receive time, and can tie
 * the sample to a lap through LapID.
 */
using System;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace BrivoVik.DAL.Entities
{
    [Table("CarTrackGpsPoints")]
    public class CarTrackGpsPoint
    {
        [Key]
        [StringLength(36)]
        public string ID { get; set; }
        public string CarId { get; set; }
        public string SessionId { get; set; }
        [StringLength(36)]
        public string LapID { get; set; }
        /// <summary>
        /// The value-typed fields are non-nullable columns. CarId, SessionId, GPSType and OtherData
        /// have no length limit and may be null.
        /// </summary>
        public DateTime ReceivedTime { get; set; }
        public double Latitude { get; set; }
        public double Longitude { get; set; }
        public double Speed { get; set; }
        public string GPSType { get; set; }
        public string OtherData { get; set; }
        public int Validity { get; set; }
    }
}
