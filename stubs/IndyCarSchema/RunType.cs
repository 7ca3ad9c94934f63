// Stand-in for the IndyCar RIS schema enums (IndyCarSchema.dll) that the VALRAVIA RIS SDK hands out; no package registry serves them.
namespace IndyCarSchema.EnumTypes
{
    public enum RunType
    {
        Practice,
        RoadCourseQualifying,
        OvalQualifying,
        Race,
    }
}
