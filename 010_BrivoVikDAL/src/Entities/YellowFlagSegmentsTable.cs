/*
 * Maps the YellowFlagSegmentsTable table: each row spans part of a session from a start to an end
 * time and lap, with a location and track status.
 */
using System;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;
using BrivoVik.Core.Definitions.Enums;

namespace BrivoVik.DAL.Entities
{
    [Table("YellowFlagSegmentsTable")]
    public class YellowFlagSegmentsTable
    {
        [Key]
        public Guid ID { get; set; }

        public Guid SessionID { get; set; }

        public double StartTime { get; set; }

        public double EndTime { get; set; }

        [StringLength(25)]
        public string Location { get; set; }

        /// <summary>
        /// EF Core stores this enum as its integer value by default.
        /// </summary>
        public eTrackStatus TrackStatus { get; set; }

        public int StartLap { get; set; }

        public int EndLap { get; set; }
    }
}
