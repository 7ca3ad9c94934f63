/*
 * Returns a new WebSignalRConnector, typed as IWebSignalRConnector, on every call; no instance is
 * shared or cached.
 */
using LiveDataConnection.Interfaces;

namespace LiveDataConnection.Factories
{
    public static class WebSignalRConnectorFactory
    {
        public static IWebSignalRConnector CreateWebSignalRConnector()
        {
            return new WebSignalRConnector();
        }
    }
}
