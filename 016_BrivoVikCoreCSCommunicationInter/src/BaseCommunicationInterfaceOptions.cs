/*
 * Holds the settings for a communication interface: extra connection key/value pairs, a connection
 * URL and a Chrome CDP message parser, all settable after construction.
 */
using BrivoVik.Core.Definitions.Communication;
using System.Collections.Generic;
using System.Collections.ObjectModel;

namespace BrivoVik.Core.CS.CommunicationInterfaces;

public class BaseCommunicationInterfaceOptions(ReadOnlyDictionary<string, string> additionalConnectionInformation)
{
    /// <summary>
    /// A null constructor argument becomes an empty read-only dictionary, so a freshly built
    /// instance has no null here.
    /// </summary>
    public ReadOnlyDictionary<string, string> AdditionalConnectionInformation { get; set; } =
        additionalConnectionInformation ??
        new ReadOnlyDictionary<string, string>(new Dictionary<string, string>());

    public string ConnectionUrl { get; set; }
    public IChromeCDPMessageParser CDPMessageParser { get; set; }
}
