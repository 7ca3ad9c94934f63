/*
 * Implements the communication interface with no real connection. Starting always reports success,
 * stopping does nothing, and the status list starts with one Connected entry. Nothing in this
 * class raises ConnectionStatusChanged.
 */
using BrivoVik.Core.Definitions.Communication;
using System;
using System.Collections.Generic;

namespace BrivoVik.Core.CS.CommunicationInterfaces
{
    public class ChromeCDPInterface : ICommunicationInterface
    {
        private readonly IChromeCDPMessageParser _messageParser;

        public List<CommunicationInterfaceConnectionStatusChangedItem> ConnectionStatus { get; } = [new(eCommunicationInterfaceStatus.Connected, "1", null)];
        public ChromeCDPInterface(IChromeCDPMessageParser messageParser)
        {
            _messageParser = messageParser;
        }
        /// <summary>
        /// The CDP parser is exposed through the general IMessageParser type.
        /// </summary>
        public IMessageParser MessageParser => _messageParser;
        public event EventHandler<CommunicationInterfaceConnectionChangedEventArgs> ConnectionStatusChanged;

        public bool StartInterface()
        {
            return true;
        }
        public void StopInterface()
        {
        }
    }
}
