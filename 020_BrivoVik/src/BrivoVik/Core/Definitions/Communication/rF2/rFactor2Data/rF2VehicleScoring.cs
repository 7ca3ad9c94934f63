using System.Runtime.InteropServices;

namespace BrivoVik.Core.Definitions.Communication.rF2.rFactor2Data
{
    /// <summary>
    /// Plain stand-in for a block of the rFactor 2 shared-memory layout: it holds the fields the
    /// program reads, not the simulator's full byte layout.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    public struct rF2VehicleScoring
    {
        public int mID;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 32)]
        public byte[] mDriverName;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 64)]
        public byte[] mVehicleName;
        public short mTotalLaps;
        public sbyte mSector;
        public double mLapDist;
        public double mCurSector1;
        public double mCurSector2;
        public byte mInPits;
        public double mLapStartET;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 32)]
        public byte[] mVehicleClass;
    }
}
