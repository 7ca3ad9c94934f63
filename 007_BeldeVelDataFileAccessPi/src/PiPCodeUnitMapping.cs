namespace BeldeVel.DataFileAccess.Pi
{
    /// <summary>
    /// Contains the default sensor for a particular unit (speedo, Tacho, etc)
    /// </summary>
    class PiPCodeUnitMapping
    {
        /// <summary>
        /// Both names are stored exactly as passed, with no null or empty check. They are readonly,
        /// so the pair is fixed once the object is constructed.
        /// </summary>
        private readonly string piUnitName;
        private readonly string hHUnitName;

        /// <param name="piUnitName">The name of the DAS Unit. Should not change. A PitCommander DAS unit</param>
        /// <param name="hHUnitName">The core unit name</param>
        public PiPCodeUnitMapping(string piUnitName, string hHUnitName)
        {
            this.piUnitName = piUnitName;
            this.hHUnitName = hHUnitName;
        }

        private string GetPiUnitName()
        {
            return piUnitName;
        }

        private string GetCoreUnitName()
        {
            return hHUnitName;
        }
    }
}
