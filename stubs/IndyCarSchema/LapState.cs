// Stand-in for the IndyCar RIS schema types (IndyCarSchema.dll) that the VALRAVIA RIS SDK hands out; no package registry serves them.
namespace IndyCarSchema.EnumTypes
{
    public enum LapState
    {
        Active,
        Inactive,
        Deleted,
    }
}
