/*
 * Maps one lap of a car in a session, keyed by LapID, with its time, positions, flags, stint link
 * and comments.
 */
using System;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace BrivoVik.DAL.Entities
{
    [Table("LapTable")]
    public class LapTable
    {
        [StringLength(36)]
        public string SessionID { get; set; }
        
        [StringLength(20)]
        public string CarID { get; set; }
        
        [StringLength(100)]
        public string DriverID { get; set; }
        
        [Key]
        [StringLength(36)]
        public string LapID { get; set; }
        
        /// <summary>
        /// Laptime is non-nullable, unlike most lap figures here, so every stored lap has a time.
        /// </summary>
        public double Laptime { get; set; }
        public int? TrackStatus { get; set; }
        public bool? Pit { get; set; }
        public int? Position { get; set; }
        public int? PositionInClass { get; set; }
        public double? ElapsedTime { get; set; }
        public int? LapNumber { get; set; }
        public int? NumberOfCarsPassed { get; set; }
        public int? NumberOfCarsPassedBy { get; set; }
        public bool? InLap { get; set; }
        public bool? OutLap { get; set; }
        
        [StringLength(400)]
        public string Comments { get; set; }
        
        /// <summary>
        /// StintID is a Guid here, while Stint.StintID is a string of up to 36 characters, so
        /// matching the two needs a conversion to text.
        /// </summary>
        public Guid StintID { get; set; }
        /// <summary>
        /// EnabledForCalculations and PowerMode are also non-nullable, so a row saved without
        /// setting them stores their type defaults.
        /// </summary>
        public bool EnabledForCalculations { get; set; }
        public int PowerMode { get; set; }
        public double? TimeOfDay { get; set; }
        public bool? TrackLimits { get; set; }
    }
}
