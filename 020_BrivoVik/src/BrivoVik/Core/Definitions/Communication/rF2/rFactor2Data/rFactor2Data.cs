using Newtonsoft.Json;
using System.Runtime.InteropServices;

namespace BrivoVik.Core.Definitions.Communication.rF2.rFactor2Data
{
    /// <summary>
    /// Sequential layout with Pack = 4 must match the simulator's shared-memory bytes, so changing
    /// field order, a field type or the Pack value shifts every later offset. This block is 8
    /// bytes.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    public struct rF2MappedBufferVersionBlock
    {
        /// <summary>
        /// Read mVersionUpdateBegin, copy the buffer, then read mVersionUpdateEnd; only a copy
        /// taken while the two values are equal is consistent, otherwise copy again.
        /// </summary>
        [JsonIgnore] // needed for Newtonsoft parsers because it tries to serialize this even though it's not declared
        public uint mVersionUpdateBegin;
        [JsonIgnore] // needed for Newtonsoft parsers because it tries to serialize this even though it's not declared
        public uint mVersionUpdateEnd;   // if this varies between the begin and end values, you should ignore the buffer
    };

    /// <summary>
    /// This 12-byte header (three 4-byte fields) has the same layout as the first three fields of
    /// rF2Rules and rF2Scoring.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    public struct rF2MappedBufferVersionBlockWithSize
    {
        [JsonIgnore] // needed for Newtonsoft parsers because it tries to serialize this even though it's not declared
        public uint mVersionUpdateBegin;
        [JsonIgnore] // needed for Newtonsoft parsers because it tries to serialize this even though it's not declared
        public uint mVersionUpdateEnd;        // if this varies between the begin and end values, you should ignore the buffer
        [JsonIgnore] // needed for Newtonsoft parsers because it tries to serialize this even though it's not declared
        public int mBytesUpdatedHint;           // how many bytes of the structure were written during the last update (0 means unknown, and the whole buffer should be considered changed)
    };

    //===============================================================
    // Plugin-Exposed Variables
    //===============================================================

    // object used for FFB/AFB functionality (not for use as info per se; values subject to change without warning)
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    public struct rF2PhysicsOptions
    {
        /// <summary>
        /// Layout: 24 one-byte fields at offsets 0 to 23, then four floats at 24, 28, 32 and 36,
        /// giving 40 bytes in all.
        /// </summary>
        [JsonIgnore] // needed for Newtonsoft parsers because it tries to serialize this even though it's not declared
        public byte mTractionControl;          // 0 (off) - 3 (high)
        [JsonIgnore] // needed for Newtonsoft parsers because it tries to serialize this even though it's not declared
        public byte mAntiLockBrakes;           // 0 (off) - 2 (high)
        [JsonIgnore] // needed for Newtonsoft parsers because it tries to serialize this even though it's not declared
        public byte mStabilityControl;         // 0 (off) - 2 (high)    [shares setting with IsAidSettingAvailable()]
        [JsonIgnore] // needed for Newtonsoft parsers because it tries to serialize this even though it's not declared
        public byte mAutoShift;                // 0 (off), 1 (upshifts), 2 (full automatic)
        [JsonIgnore] // needed for Newtonsoft parsers because it tries to serialize this even though it's not declared
        public byte mAutoClutch;               // 0 (off), 1 (on)
        /// <summary>
        /// mInvulnerable and mFuelMult are the only members here without [JsonIgnore], so they are
        /// the only ones Newtonsoft writes out for this struct.
        /// </summary>
        public byte mInvulnerable;             // 0 (off), 1 (on)
        [JsonIgnore] // needed for Newtonsoft parsers because it tries to serialize this even though it's not declared
        public byte mOppositeLock;             // 0 (off), 1 (on)
        [JsonIgnore] // needed for Newtonsoft parsers because it tries to serialize this even though it's not declared
        public byte mSteeringHelp;             // 0 (off) - 3 (high)
        [JsonIgnore] // needed for Newtonsoft parsers because it tries to serialize this even though it's not declared
        public byte mBrakingHelp;              // 0 (off) - 2 (high)    [shares setting with IsAidSettingAvailable()]
        [JsonIgnore] // needed for Newtonsoft parsers because it tries to serialize this even though it's not declared
        public byte mSpinRecovery;             // 0 (off), 1 (on)
        [JsonIgnore] // needed for Newtonsoft parsers because it tries to serialize this even though it's not declared
        public byte mAutoPit;                  // 0 (off), 1 (on)
        [JsonIgnore] // needed for Newtonsoft parsers because it tries to serialize this even though it's not declared
        public byte mAutoLift;                 // 0 (off), 1 (on)
        [JsonIgnore] // needed for Newtonsoft parsers because it tries to serialize this even though it's not declared
        public byte mAutoBlip;                 // 0 (off), 1 (on)
        public byte mFuelMult;                 // fuel multiplier (0x-7x)
        [JsonIgnore] // needed for Newtonsoft parsers because it tries to serialize this even though it's not declared
        public byte mTireMult;                 // tire wear multiplier (0x-7x)
        [JsonIgnore] // needed for Newtonsoft parsers because it tries to serialize this even though it's not declared
        public byte mMechFail;                 // mechanical failure setting; 0 (off), 1 (normal), 2 (timescaled)
        [JsonIgnore] // needed for Newtonsoft parsers because it tries to serialize this even though it's not declared
        public byte mAllowPitcrewPush;         // 0 (off), 1 (on)
        [JsonIgnore] // needed for Newtonsoft parsers because it tries to serialize this even though it's not declared
        public byte mRepeatShifts;             // 0 (off), 1 (on)
        [JsonIgnore] // needed for Newtonsoft parsers because it tries to serialize this even though it's not declared
        public byte mHoldClutch;               // 0 (off), 1 (on)
        [JsonIgnore] // needed for Newtonsoft parsers because it tries to serialize this even though it's not declared
        public byte mAutoReverse;              // 0 (off), 1 (on)
        [JsonIgnore] // needed for Newtonsoft parsers because it tries to serialize this even though it's not declared
        public byte mAlternateNeutral;         // 0 (off), 1 (on)
        [JsonIgnore] // needed for Newtonsoft parsers because it tries to serialize this even though it's not declared
        public byte mAIControl;                // 0 (off), 1 (on)
        /// <summary>
        /// The two placeholders take offsets 22 and 23, so the byte block ends at 24.
        /// </summary>
        [JsonIgnore] // needed for Newtonsoft parsers because it tries to serialize this even though it's not declared
        public byte mUnused1;
        [JsonIgnore] // needed for Newtonsoft parsers because it tries to serialize this even though it's not declared
        public byte mUnused2;
        // More Assists!
        [JsonIgnore] // needed for Newtonsoft parsers because it tries to serialize this even though it's not declared
        public float mManualShiftOverrideTime;    // The time to wait before forceful upshifts/downshifts returns to player control (in seconds)
        [JsonIgnore] // needed for Newtonsoft parsers because it tries to serialize this even though it's not declared
        public float mAutoShiftOverrideTime;      // The time to wait before forceful automatic transmission shifts returns to full automatic control (in seconds)
        [JsonIgnore] // needed for Newtonsoft parsers because it tries to serialize this even though it's not declared
        public float mSpeedSensitiveSteering;     // How much the speed sensitive steering helper is affecting the steering (0.0 - 1.0)
        [JsonIgnore] // needed for Newtonsoft parsers because it tries to serialize this even though it's not declared
        public float mSteerRatioSpeed;            // What speed speedSensitiveSteering had max effect (m/s)
    };

    // rF2 Rules
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    public struct rF2Rules
    {
        /// <summary>
        /// The header occupies bytes 0 to 11, so mTrackRules starts at offset 12. Both arrays are
        /// fixed at 128 elements; mActions is left out of JSON, but mParticipants is written with
        /// all 128 entries.
        /// </summary>
        [JsonIgnore] // needed for Newtonsoft parsers because it tries to serialize this even though it's not declared
        public uint mVersionUpdateBegin;
        [JsonIgnore] // needed for Newtonsoft parsers because it tries to serialize this even though it's not declared
        public uint mVersionUpdateEnd;
        [JsonIgnore] // needed for Newtonsoft parsers because it tries to serialize this even though it's not declared
        public int mBytesUpdatedHint;	// how many bytes of the structure were written during the last update (0 means unknown, and the whole buffer should be considered changed)

        // TrackRules
        public rF2TrackRules mTrackRules;

        // CHECKLIST
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 128)]
        [JsonIgnore] // needed for Newtonsoft parsers because it tries to serialize this even though it's not declared
        public rF2TrackRulesAction[] mActions;

        // STANDINGS
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 128)]
        public rF2TrackRulesParticipant[] mParticipants;
    };

    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    public struct rF2Scoring
    {
        /// <summary>
        /// Use the same begin/end version check as rF2MappedBufferVersionBlock before trusting a
        /// copy.
        /// </summary>
        [JsonIgnore] // needed for Newtonsoft parsers because it tries to serialize this even though it's not declared
        public uint mVersionUpdateBegin;
        [JsonIgnore] // needed for Newtonsoft parsers because it tries to serialize this even though it's not declared
        public uint mVersionUpdateEnd;
        [JsonIgnore] // needed for Newtonsoft parsers because it tries to serialize this even though it's not declared
        public int mBytesUpdatedHint;	// how many bytes of the structure were written during the last update (0 means unknown, and the whole buffer should be considered changed)
        /// <summary>
        /// Starts at offset 12, right after the header.
        /// </summary>
        public rF2ScoringInfo mScoringInfo;
        /// <summary>
        /// After marshaling the array always holds 128 entries, so its length says nothing about
        /// how many vehicles are present, and JSON output includes every slot.
        /// </summary>
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 128)]
        public rF2VehicleScoring[] mVehicles;
    }
    /// <summary>
    /// With Pack = 4, mGamePhase is at 0, followed by 3 bytes of padding; mSession is at 4,
    /// mNumScoringVehicles at 8 and mScoringVehicles at 12.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    public struct rF2SessionTransitionCapture
    {
        [JsonIgnore] // needed for Newtonsoft parsers because it tries to serialize this even though it's not declared
        public byte mGamePhase;
        [JsonIgnore] // needed for Newtonsoft parsers because it tries to serialize this even though it's not declared
        public int mSession;
        /// <summary>
        /// The array length is fixed at 128 whatever this count holds.
        /// </summary>
        public int mNumScoringVehicles;
        /// <summary>
        /// Changing SizeConst changes the struct's size and no longer matches the simulator's
        /// layout.
        /// </summary>
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 128)]
        public rF2VehScoringCapture[] mScoringVehicles;
    }
}
