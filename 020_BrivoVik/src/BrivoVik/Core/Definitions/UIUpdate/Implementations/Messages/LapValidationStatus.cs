namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
{
    public enum LapValidationStatus
    {
        Invalid,
        OK,
        Out,
        Valid,
    }
}
