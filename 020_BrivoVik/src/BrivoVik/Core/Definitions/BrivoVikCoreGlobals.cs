/*
 * Process-wide settings for the core: two marker constants, the software-mode enum, display
 * switches, the unit scheme and a pluggable installation-serial lookup.
 */
using BrivoVik.Core.Definitions.Enums;
using System;

namespace BrivoVik.Core.Definitions
{
	public static class BrivoVikCoreGlobals
	{
        public const string IGNORE_FIELD_STRING = "%^&*&^%";

        public const int IGNORE_FIELD_INTEGER = -999;

        public enum eSoftwareMode
        {
            /// <summary>
            /// Local to ViewMode take the values 0 to 6. The aliases below share 0, so they compare
            /// equal to Local, but ToString may print any of the shared names.
            /// </summary>
            Local,
            Server,
            FullSoftware,
            PRIMARY,
            Remote,
            STANDALONE_SOFTWARE,
            ViewMode,
            // The desktop's local database under the names its callers use.
            Analysis = Local,
            DEVELOPER = Local,
            Normal = Local,
            PC = Local
        }

        /// <summary>
        /// The static flags below are shared by the whole process and start false until something
        /// assigns them.
        /// </summary>
        public static bool ShowLapTimesAsSpeed;

        public static bool ResetLastSectorEveryLap;

        public static eUnitsScheme UnitScheme;

        public static Func<string>? InstallationSerialProvider;

        public static string InstallationSerial
        {
            get
            {
                try
                {
                    // The provider is called on every read. An unset provider, a null result or
                    // any thrown exception all give "", so a caller cannot tell a missing serial
                    // from a failed one.
                    return InstallationSerialProvider?.Invoke() ?? "";
                }
                catch
                {
                    return "";
                }
          
            }
        }

        /// <summary>
        /// A const value is copied into calling assemblies when they are built, so those callers
        /// must be rebuilt after it changes.
        /// </summary>
        public const int DEFAULT_MARKER_SIZE = 3;
    }
}
