namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
{
    public enum LapValidationStatus
    {
        Invalid,
        OK,
        // A lap invalidated (track limits) and reinstated, under the names the displays read.
        Out = Invalid,
        Valid = OK,
    }
}
