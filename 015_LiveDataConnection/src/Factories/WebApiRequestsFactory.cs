/*
 * Returns a new WebApiRequests on each call, typed as IWebApiRequests so callers depend only on
 * the interface.
 */
using LiveDataConnection.Interfaces;

namespace LiveDataConnection.Factories
{
    public static class WebApiRequestsFactory
    {
        public static IWebApiRequests CreateWebApiRequests()
        {
            return new WebApiRequests();
        }
    }
}
