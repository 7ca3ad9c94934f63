/*
 * Wrapper holding a single SessionConfig in cfg.
 */
namespace BrivoVik.Core.Definitions.Communication.FIMEWC;

public class SessionConfigResponse
{
    public SessionConfig cfg { get; set; }
}
