// Stand-in for the VALRAVIA RIS server SDK (VALRAVIA.RIS.Sdk.dll), which no package registry serves.
// ClientDataSet: the client-side copy of one server data set, kept per type as (identifier, object) pairs.
// Synchronizing asks nothing of the server here (the protocol in part 011 carries no data set content),
// so the copy stays empty and its created/modified events are not raised.
using System.Collections.Concurrent;

namespace VALRAVIA.RIS.Sdk
{
    public class ClientDataSet
    {
        private readonly IRisServerSdk _sdk;
        private readonly string _identifier;
        private readonly ConcurrentDictionary<Type, ConcurrentDictionary<string, object>> _objects = new ConcurrentDictionary<Type, ConcurrentDictionary<string, object>>();

        public ClientDataSet(IRisServerSdk sdk, string identifier)
        {
            _sdk = sdk;
            _identifier = identifier;
        }

        public event CustomObjectEventHandler OnCustomObjectCreated;
        public event CustomObjectEventHandler OnCustomObjectModified;

        public Task SynchronizeAsync<T>()
        {
            _objects.GetOrAdd(typeof(T), _ => new ConcurrentDictionary<string, object>());
            return Task.CompletedTask;
        }

        public IEnumerable<Tuple<string, T>> All<T>()
        {
            ConcurrentDictionary<string, object> objects;
            if (!_objects.TryGetValue(typeof(T), out objects)) return Enumerable.Empty<Tuple<string, T>>();
            return objects.Select(x => Tuple.Create(x.Key, (T)x.Value)).ToList();
        }
    }
}
