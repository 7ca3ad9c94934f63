// Stand-in for the IndyCar RIS schema enums (IndyCarSchema.dll) that the VALRAVIA RIS SDK hands out; no package registry serves them.
namespace IndyCarSchema.EnumTypes
{
    public enum FlagState
    {
        Green,
        Yellow,
        Red,
        FCY_VSC,
        FCY_VSC_End,
        Green_FCY_Start,
        FCY_VSC_2Lap,
    }
}
