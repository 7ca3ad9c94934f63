using System.IO;
using System.IO.MemoryMappedFiles;
using System.Runtime.InteropServices;
using BrivoVik.Core.Definitions.Communication.rF2.rFactor2Data;

namespace BrivoVik.Core.Definitions.Communication.rF2;

/// <summary>
/// Reads rFactor 2's scoring data from the shared memory that the game's shared-memory plug-in
/// publishes while the game runs.
/// </summary>
public class rF2SDK
{
    private const string ScoringBufferName = "$rFactor2SMMP_Scoring$";

    /// <summary>
    /// The game's current scoring data, or null when no game runs (no shared memory) or the game was
    /// writing the buffer while it was copied (the caller reads again on its next tick). Only the
    /// scoring buffer is read, so aScoringOnly changes nothing.
    /// </summary>
    public rF2GameData ReadGameData(bool aScoringOnly)
    {
        try
        {
            var size = Marshal.SizeOf(typeof(rF2Scoring));
            var bytes = new byte[size];
            using (var file = MemoryMappedFile.OpenExisting(ScoringBufferName, MemoryMappedFileRights.Read))
            using (var stream = file.CreateViewStream(0, size, MemoryMappedFileAccess.Read))
            {
                stream.Read(bytes, 0, size);
            }

            var handle = GCHandle.Alloc(bytes, GCHandleType.Pinned);
            try
            {
                var scoring = (rF2Scoring)Marshal.PtrToStructure(handle.AddrOfPinnedObject(), typeof(rF2Scoring));
                if (scoring.mVersionUpdateBegin != scoring.mVersionUpdateEnd)
                    return null;
                return new rF2GameData { scoring = scoring };
            }
            finally
            {
                handle.Free();
            }
        }
        catch (Exception ex) when (ex is IOException || ex is PlatformNotSupportedException || ex is UnauthorizedAccessException || ex is NotSupportedException)
        {
            return null;
        }
    }
}
