/*
 * Holds a user's car profile with a title, description and default flag, together with the set of
 * CarTableWeb rows that belong to it.
 */
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace BrivoVik.DAL.Entities
{
    public class CarProfileTableWeb
    {
        public CarProfileTableWeb()
        {
            // Starts the car collection empty, so callers can add cars to a new profile without a
            // null check.
            CarTableWebs = new HashSet<CarTableWeb>();
        }

        public int ID { get; set; }
        public string UserID { get; set; }
        public string Title { get; set; }
        public string Description { get; set; }
        public bool Default { get; set; }

        public virtual ICollection<CarTableWeb> CarTableWebs { get; set; }
    }
}
