/*
 * Exposes the internal properties reader publicly by forwarding a stream to
 * PiConstantsHelpers.GetPropertiesFromFile.
 */
using BeldeVel.DataFileAccess.Core.Interfaces;
using System.IO;

namespace BeldeVel.DataFileAccess.Pi
{
    public static class PiConstantsHelpersExternal
    {
        public static PiFileProperties GetPropertiesFromFile(Stream stream)
        {
            return PiConstantsHelpers.GetPropertiesFromFile(stream);
        }
    }
}
