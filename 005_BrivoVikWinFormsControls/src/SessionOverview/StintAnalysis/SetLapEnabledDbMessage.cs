/*
 * Builds a parameterised UPDATE that stores a lap's enabled flag in LapTable. The flag is written
 * as 1 or 0 to EnabledForCalculations, and the lap is matched by its ID passed as a string.
 */
using System;
using System.Collections.Generic;
using BrivoVik.Core.Definitions.UIUpdate.Database;

namespace BrivoVik.WinFormsControls.SessionOverview.StintAnalysis
{
    public class SetLapEnabledDbMessage : DbUpdateMessage
    {
        public SetLapEnabledDbMessage(Guid aLapID,
                                      bool anIsEnabled) :
            base(
                "UPDATE LapTable SET EnabledForCalculations=@EnabledForCalculations WHERE LapID=@LapID",
                new List<KeyValuePair<string, object>>()
                {
                    new KeyValuePair<string, object>("@EnabledForCalculations", anIsEnabled ? 1 : 0),
                    new KeyValuePair<string, object>("@LapID", aLapID.ToString())
                }
            )
        {
        }
    }
}
