/*
 * Options object for reading server history; it holds no settings.
 */
namespace BrivoVik.Core.Definitions.Communication
{
    public class ServerReadHistoryOptions
    {
        public ServerReadHistoryOptions()
        {}
    }
}
