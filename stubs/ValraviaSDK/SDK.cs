// Stand-in for the Valravia X2 vendor SDK (ValraviaSDK.dll), which no package registry serves.
// SDK: the message queue on which the X2 connection reports back; notifications run on ProcessMessageQueue.
using System.Collections.Concurrent;
using System.Threading;

namespace ValraviaSDK.ValraviaSDKLibrary
{
    public class SDK : IDisposable
    {
        private readonly BlockingCollection<Action> _messages = new BlockingCollection<Action>();

        private readonly string _appName;

        private SDK(string appName)
        {
            _appName = appName;
        }

        public static SDK CreateSDK(string appName) => new SDK(appName);

        public MTA CreateMTA() => new MTA(this);

        internal void Post(Action message)
        {
            if (!_messages.IsAddingCompleted) _messages.Add(message);
        }

        /// <summary>Runs the queued notifications; with wait set, waits up to timeout for the first one.</summary>
        public void ProcessMessageQueue(bool wait, TimeSpan timeout)
        {
            Action message;
            if (!_messages.TryTake(out message, wait ? timeout : TimeSpan.Zero)) return;
            do
            {
                message();
            } while (_messages.TryTake(out message));
        }

        public void Dispose()
        {
            _messages.CompleteAdding();
        }
    }
}
