/*
 * Maps the TrackLoopTable table of named loops per track, each with a start offset, index and
 * type.
 */
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;
using Microsoft.EntityFrameworkCore;

namespace BrivoVik.DAL.Entities
{
    [Table("TrackLoopTable")]
    [PrimaryKey("LoopName","TrackID")]
    public class TrackLoopTable
    {
        [StringLength(100)]
        public string LoopName { get; set; }

        public double LoopStartOffset { get; set; }

        [StringLength(100)]
        public string TrackID { get; set; }

        public int LoopIndex { get; set; }

        public int LoopType { get; set; }
    }
}
