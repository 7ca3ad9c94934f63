using BeldeVel.DataFileAccess.Core.Interfaces;

namespace BeldeVel.DataFileAccess.Pi;

/// <summary>
/// A channel of a Pi data file: a logged channel (PiChannelProperties) or a Pcode math channel
/// (PiPcodeChannelProperties).
/// </summary>
internal interface IPiChannel : IChannelProperties
{
}
