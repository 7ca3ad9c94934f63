/*
 * Maps one pit stop of a car in a session. It links the laps and stints before and after the stop,
 * and holds the stop time and elapsed session time.
 */
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;
using Microsoft.EntityFrameworkCore;

namespace BrivoVik.DAL.Entities
{
    [Table("PitStopTable")]
    [PrimaryKey("CarID", "PitStopIndex", "SessionID")]
    public class PitStopTable
    {
        [StringLength(100)]
        public string CarID { get; set; }

        /// <summary>
        /// DatabaseGenerated None means the caller must assign PitStopIndex. Two stops of one car
        /// in one session need distinct indexes to keep the key unique.
        /// </summary>
        [DatabaseGenerated(DatabaseGeneratedOption.None)]
        public int PitStopIndex { get; set; }

        [StringLength(36)]
        public string SessionID { get; set; }

        [StringLength(36)]
        public string InLapID { get; set; }

        [StringLength(36)]
        public string OutLapID { get; set; }

        [StringLength(36)]
        public string InStintID { get; set; }

        [StringLength(36)]
        public string OutStintID { get; set; }

        public double StopTime { get; set; }
        public double StopSessionElapsedTime { get; set; }
        public bool FuelOnly { get; set; }
    }
}
