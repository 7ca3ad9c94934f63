/*
 * Sends and receives length-prefixed frames over a TCP connection, with optional TLS, and reports
 * progress through StateChanged. Connect runs the blocking connect and handshake on a pool task,
 * then stores the client and stream and starts a background ReadLoop thread on that stream.
 * ReadLoop decodes frames into the _Received queue and raises MessageReceived once per frame, and
 * consumers drain the queue with ReceiveAll. TrySend builds a whole frame and writes it under
 * _SendLock, raising MessageSent only after the write succeeds. Close sets _Closing first, so
 * failures caused by tearing down the stream are not reported as Error or DisconnectedEndPoint.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Net.Security;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using VALRAVIA.Fmsg.Logging;
using VALRAVIA.Fmsg.Protocol;

namespace VALRAVIA.Fmsg.Networking
{
    /// <summary>
    /// An IFmsgStream over TCP, optionally wrapped in TLS. Each frame is: a 4-byte big-endian
    /// length of what follows, a 4-byte big-endian length of the payload type, the payload type in
    /// UTF-8, then the payload bytes. Received frames are kept until ReceiveAll takes them.
    /// </summary>
    public class FmsgStream : IFmsgStream
    {
        /// <summary>
        /// The constructor substitutes a NoOpLogger for null, so this is never null.
        /// </summary>
        private readonly ILogger _Logger;
        /// <summary>
        /// Serialises writes so that frames from concurrent TrySend callers never interleave on the
        /// stream.
        /// </summary>
        private readonly object _SendLock = new object();
        /// <summary>
        /// Filled by the read thread and drained by ReceiveAll on any thread; ConcurrentQueue
        /// allows that without a lock.
        /// </summary>
        private readonly ConcurrentQueue<FmsgMessage> _Received = new ConcurrentQueue<FmsgMessage>();

        private TcpClient _TcpClient;
        private Stream _Stream;
        /// <summary>
        /// Volatile so that the read thread and the connect task see the flag as soon as Close sets
        /// it on another thread.
        /// </summary>
        private volatile bool _Closing;

        public FmsgStream(ILogger logger)
        {
            _Logger = logger ?? new NoOpLogger();
        }

        public event EventHandler<FmsgStreamStateChangedEventArgs> StateChanged;
        public event EventHandler MessageReceived;
        public event EventHandler<FmsgStreamSentEventArgs> MessageSent;

        public void Connect(string networkAddr, int port, bool secureConnection)
        {
            // Connecting is raised synchronously on the caller's thread, while the later Connected
            // or Error comes from the pool task.
            RaiseState(FmsgStreamState.Connecting, string.Empty);
            Task.Run(() =>
            {
                try
                {
                    var tcpClient = new TcpClient();
                    tcpClient.Connect(networkAddr, port);
                    Stream stream = tcpClient.GetStream();
                    if (secureConnection)
                    {
                        var sslStream = new SslStream(stream, false);
                        sslStream.AuthenticateAsClient(networkAddr);
                        stream = sslStream;
                    }
                    // The fields are set only after a TLS handshake has succeeded, so TrySend
                    // returns false until the connection is fully ready.
                    _TcpClient = tcpClient;
                    _Stream = stream;
                    // The read thread receives the stream as its argument rather than reading
                    // _Stream, so Close nulling _Stream does not affect it; disposing the stream
                    // ends the loop through its catch or its end-of-stream path.
                    new Thread(ReadLoop) { IsBackground = true }.Start(stream);
                    RaiseState(FmsgStreamState.Connected, string.Empty);
                }
                catch (Exception ex)
                {
                    _Logger.Debug($"Connect to {networkAddr}:{port} failed: {ex.Message}");
                    // A Disconnect made while the attempt was pending has already reported
                    // Disconnected, so its late failure is not reported as an Error.
                    if (!_Closing)
                    {
                        RaiseState(FmsgStreamState.Error, ex.Message);
                    }
                }
            });
        }

        public void Disconnect()
        {
            // Both states are raised on the caller's thread, and Close sets _Closing before
            // disposing, so the read thread's resulting failure adds no further state.
            RaiseState(FmsgStreamState.Disconnecting, string.Empty);
            Close();
            RaiseState(FmsgStreamState.Disconnected, string.Empty);
        }

        public bool TrySend(FmsgMessage message)
        {
            // Copied to a local so that a concurrent Close nulling _Stream cannot change the
            // stream between the check and the write.
            var stream = _Stream;
            if (stream == null)
            {
                return false;
            }

            try
            {
                var type = Encoding.UTF8.GetBytes(message.PayloadType);
                // A null payload is sent as zero bytes, and the receiver then builds an empty
                // array.
                var payload = message.Payload ?? new byte[0];
                // Example: type "Ab" (2 bytes) and 3 payload bytes give an 8 + 2 + 3 = 13 byte
                // frame whose first field holds 4 + 2 + 3 = 9, the number of bytes after that
                // field.
                var frame = new byte[8 + type.Length + payload.Length];
                WriteInt32(frame, 0, 4 + type.Length + payload.Length);
                WriteInt32(frame, 4, type.Length);
                Buffer.BlockCopy(type, 0, frame, 8, type.Length);
                Buffer.BlockCopy(payload, 0, frame, 8 + type.Length, payload.Length);
                lock (_SendLock)
                {
                    stream.Write(frame, 0, frame.Length);
                    stream.Flush();
                }
            }
            catch (Exception ex)
            {
                _Logger.Warn($"Failed to send {message.PayloadType}: {ex.Message}");
                if (!_Closing)
                {
                    RaiseState(FmsgStreamState.Error, ex.Message);
                }
                return false;
            }

            // Raised outside the lock, only after Flush returned, with the same instance the
            // caller passed in.
            MessageSent?.Invoke(this, new FmsgStreamSentEventArgs(message));
            return true;
        }

        /// <summary>
        /// Takes every message received so far, oldest first.
        /// </summary>
        public IEnumerable<FmsgMessage> ReceiveAll()
        {
            var messages = new List<FmsgMessage>();
            // Stops at the first empty dequeue, so a frame enqueued during the drain may be left
            // for the next call.
            while (_Received.TryDequeue(out var message))
            {
                messages.Add(message);
            }
            return messages;
        }

        /// <summary>
        /// Reads frames until the stream ends. An end by the other side reports
        /// DisconnectedEndPoint, a failure reports Error; neither is reported once Disconnect or
        /// Dispose closed the stream.
        /// </summary>
        private void ReadLoop(object state)
        {
            var stream = (Stream)state;
            try
            {
                var header = new byte[4];
                while (ReadExactly(stream, header, 4))
                {
                    // The first field counts the type-length field, the type and the payload, so a
                    // value under 4 cannot hold the type length and is treated as a broken frame;
                    // a negative length makes this allocation throw, which also ends in Error.
                    var body = new byte[ReadInt32(header, 0)];
                    if (body.Length < 4 || !ReadExactly(stream, body, body.Length))
                    {
                        throw new IOException("Incomplete frame");
                    }
                    var typeLength = ReadInt32(body, 0);
                    // A typeLength that runs past the body makes GetString throw, which ends the
                    // loop with Error.
                    var payloadType = Encoding.UTF8.GetString(body, 4, typeLength);
                    // The payload is the remainder of the body: a 9-byte body with typeLength 2
                    // leaves 9 - 4 - 2 = 3 payload bytes.
                    var payload = new byte[body.Length - 4 - typeLength];
                    Buffer.BlockCopy(body, 4 + typeLength, payload, 0, payload.Length);

                    _Received.Enqueue(new FmsgMessage(payloadType, payload));
                    // Raised on the read thread once per frame, after the enqueue, so the frame is
                    // already queued when handlers run.
                    MessageReceived?.Invoke(this, EventArgs.Empty);
                }

                // Reached when ReadExactly returns false, meaning the peer closed cleanly between
                // frames.
                if (!_Closing)
                {
                    RaiseState(FmsgStreamState.DisconnectedEndPoint, "Connection closed by the end point");
                }
            }
            catch (Exception ex)
            {
                if (!_Closing)
                {
                    RaiseState(FmsgStreamState.Error, ex.Message);
                }
            }
        }

        private static bool ReadExactly(Stream stream, byte[] buffer, int count)
        {
            var offset = 0;
            while (offset < count)
            {
                var read = stream.Read(buffer, offset, count - offset);
                if (read == 0)
                {
                    // End of stream before any byte of the field is a clean close; after some
                    // bytes it is a truncated frame.
                    if (offset == 0)
                    {
                        return false;
                    }
                    throw new IOException("Incomplete frame");
                }
                offset += read;
            }
            return true;
        }

        private static int ReadInt32(byte[] buffer, int offset)
        {
            // Big-endian: bytes 00 00 01 02 give 258, and a first byte of 0x80 or more gives a
            // negative int.
            return (buffer[offset] << 24) | (buffer[offset + 1] << 16) | (buffer[offset + 2] << 8) | buffer[offset + 3];
        }

        private static void WriteInt32(byte[] buffer, int offset, int value)
        {
            // Writes the most significant byte first, the inverse of ReadInt32.
            buffer[offset] = (byte)(value >> 24);
            buffer[offset + 1] = (byte)(value >> 16);
            buffer[offset + 2] = (byte)(value >> 8);
            buffer[offset + 3] = (byte)value;
        }

        private void RaiseState(FmsgStreamState state, string message)
        {
            // Handlers run synchronously on whichever thread raised the state: the caller, the
            // connect task or the read thread.
            StateChanged?.Invoke(this, new FmsgStreamStateChangedEventArgs(state, message));
        }

        private void Close()
        {
            // Set before disposing so that the failures disposal causes on the read thread or in a
            // pending Connect are not reported.
            _Closing = true;
            _Stream?.Dispose();
            _TcpClient?.Close();
            // Nulling _Stream makes every later TrySend return false.
            _Stream = null;
        }

        public void Dispose()
        {
            // Closes like Disconnect but raises neither Disconnecting nor Disconnected.
            Close();
        }
    }
}
