/*
 * Holds diagram rows keyed by diagram_id; without a Table attribute, its table name comes from EF
 * Core conventions or model configuration.
 */
using System.ComponentModel.DataAnnotations;

namespace BrivoVik.DAL.Entities
{
    public class sysdiagram
    {
        [Required, StringLength(128)]
        public string name { get; set; }
        
        public int principal_id { get; set; }
        
        [Key]
        public int diagram_id { get; set; }
        
        public int? version { get; set; }
        
        public byte[] definition { get; set; }
    }
}
