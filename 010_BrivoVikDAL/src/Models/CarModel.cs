/*
 * Carries a car's display data and also acts as an equality comparer that treats two cars as equal
 * when their Number strings match.
 */
using System;
namespace BrivoVik.DAL.Models
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Text;

    public class CarModel : IEqualityComparer<CarModel>
    {
        public int ID { get; set; }

        public string Number { get; set; }

        public int CarProfileID { get; set; }

        public string Category { get; set; }

        public string Team { get; set; }

        public string Manufacturer { get; set; }

        public string Color { get; set; }

        public string ReportName { get; set; }

        public string CarImage { get; set; }

        public bool Equals(CarModel x, CarModel y)
        {
            // Compares Number with ordinal string equality; passing a null car throws
            // NullReferenceException when Number is read.
            if (x.Number == y.Number)
                return true;
            else
                return false;
        }

        public int GetHashCode(CarModel obj)
        {
            int hashProductName = 0;
            var bytes = Encoding.ASCII.GetBytes(obj.Number);
            // Sums the ASCII bytes of at most the first four characters, so "12" gives 49 + 50 =
            // 99. Equal numbers always get equal hashes, as Equals requires.
            for (int i = 0; i < Math.Min(bytes.Length, 4); i++)
            {
                hashProductName+= bytes[i];
            }

            return hashProductName;

        }
    }
}
