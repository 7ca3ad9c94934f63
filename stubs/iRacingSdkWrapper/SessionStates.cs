// Stand-in for the iRacing SDK wrapper (iRacingSdkWrapper.dll), which no package registry serves.
namespace iRacingSdkWrapper
{
    public enum SessionStates
    {
        Invalid = 0,
        GetInCar = 1,
        Warmup = 2,
        ParadeLaps = 3,
        Racing = 4,
        Checkered = 5,
        CoolDown = 6,
    }
}
