/*
 * Exposes a PiChannelEnumerator given at construction as a sequence of nullable doubles. Both
 * GetEnumerator overloads return that same stored instance instead of creating a new one.
 */
using System.Collections;
using System.Collections.Generic;

namespace BeldeVel.DataFileAccess.Pi
{
    class PiChannelDataEnumerable : IEnumerable<double?>
    {
        private PiChannelEnumerator enumerator;

        public PiChannelDataEnumerable(PiChannelEnumerator enumerator)
        {
            this.enumerator = enumerator;
        }

        public IEnumerator<double?> GetEnumerator()
        {
            return enumerator;
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return enumerator;
        }
    }
}
