/*
 * Event-argument types for talking to timing servers: a finished replay, a server error tagged
 * with a socket ID, outgoing text or byte payloads, batches of timing messages and a newly made
 * socket connection. Two extension methods read a parser's protocol ID from its
 * TSMessageParserAttribute, and the instance version delegates to the type version.
 */
using GalveZa.Core.Definitions.Communication.Messages;
using System;
using System.Collections.Generic;
using System.Reflection;

namespace BrivoVik.Core.Definitions.Communication
{
    public class ReplayFinishedEventArgs : EventArgs
    {
        public ReplayFinishedEventArgs(string aReplayName)
        {
            this.ReplayName = aReplayName;
        }

        public string ReplayName { get; set; }
    }

    public class ErrorReceivedFromTSServerEventArgs : EventArgs
    {
        public ErrorReceivedFromTSServerEventArgs(string aMessage, string aSocketID)
        {
            this.MessageFromServer = aMessage;
            this.SocketID = aSocketID;
        }

        public string MessageFromServer { get; set; }
        public string SocketID { get; set; }
    }

    /// <summary>
    /// The single-message constructors wrap the text in a one-element array, while the array
    /// constructor keeps the caller's array as is.
    /// </summary>
    public class SendDataToServerEventArgs : EventArgs
    {
        public SendDataToServerEventArgs(string aMessage)
        {
            this.MessagesContent = new[] { aMessage };
        }

        public SendDataToServerEventArgs(string aMessage, int socketIndex)
        {
            this.SocketIndex = socketIndex;
            this.MessagesContent = new[] { aMessage };
        }
        public SendDataToServerEventArgs(string[] aMessagesContent)
        {
            this.MessagesContent = aMessagesContent;
        }

        public string[] MessagesContent { get; set; }
        /// <summary>
        /// Stays -1 unless the constructor that takes a socket index sets it.
        /// </summary>
        public int SocketIndex { get; set; } = -1;
    }

    public class SendByteArrayDataToServerEventArgs : EventArgs
    {
        public SendByteArrayDataToServerEventArgs(byte[] aMessage)
        {
            // A single byte array becomes a new one-element list, while the list constructor keeps
            // the caller's list.
            this.MessagesContent = new List<byte[]> { aMessage };
        }

        public SendByteArrayDataToServerEventArgs(List<byte[]> aMessagesContent)
        {
            this.MessagesContent = aMessagesContent;
        }

        public List<byte[]> MessagesContent { get; set; }
    }

    public class SubmitBaseTimingMessageEventArgs : EventArgs
    {
        public SubmitBaseTimingMessageEventArgs(List<BaseTimingMessage> aTimingMessages)
        {
            this.TimingMessages = aTimingMessages;
        }

        public List<BaseTimingMessage> TimingMessages { get; set; }
    }

    /// <summary>
    /// Unlike the other argument types here, this class and the next one do not derive from
    /// EventArgs.
    /// </summary>
    public class HandleSocketConnectionMadeArgs
    {
        public HandleSocketConnectionMadeArgs(string socketId)
        {
            this.SocketId = socketId;
        }

        public string SocketId { get; }
    }

    public class RequestSendTimingDataEventArgs
    {
        public RequestSendTimingDataEventArgs(List<BaseTimingMessage> messages)
        {
            this.Messages = messages;
        }

        public List<BaseTimingMessage> Messages { get; set; }
    }

    public static class MessageParserExtensions
    {
        public static Guid GetProtocolId(this Type parserType)
        {
            // The as-cast with the null-conditional means a type without the attribute yields
            // Guid.Empty instead of throwing.
            return (parserType.GetCustomAttribute(typeof(TSMessageParserAttribute)) as TSMessageParserAttribute)?.ID ?? Guid.Empty;
        }

        public static Guid GetProtocolId(this IMessageParser parser)
        {
            // Uses the runtime type of the instance rather than the declared type; a null parser
            // throws NullReferenceException at GetType.
            return GetProtocolId(parser.GetType());
        }
    }
}
