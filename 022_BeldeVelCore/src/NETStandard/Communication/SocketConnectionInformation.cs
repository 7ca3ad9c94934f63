namespace BeldeVel.Core.NETStandard.Communication;

/// <summary>
/// Where one connection of a feed goes: host (or URL) and port, with the login and the FTP client
/// choice for the interfaces that need them. A port of -1 means the interface reads none.
/// </summary>
public class SocketConnectionInformation
{
    public SocketConnectionInformation(string aHost, int aPort, bool aUseSsl)
    {
        Host = aHost;
        Port = aPort;
        UseSsl = aUseSsl;
    }

    public SocketConnectionInformation(string aHost, int aPort, string aUserName, string aPassword, bool aUseSsl)
        : this(aHost, aPort, aUseSsl)
    {
        UserName = aUserName;
        Password = aPassword;
    }

    public SocketConnectionInformation(string aHost, int aPort, string aUserName, string aPassword, bool aUseSsl, string aFtpClient)
        : this(aHost, aPort, aUserName, aPassword, aUseSsl)
    {
        FtpClient = aFtpClient;
    }

    public string Host { get; }

    public int Port { get; }

    public string UserName { get; }

    public string Password { get; }

    public bool UseSsl { get; }

    /// <summary>Which FTP client the FTP interface uses ("fluent"/"alternate" or "default"/"old").</summary>
    public string FtpClient { get; }

    /// <summary>
    /// "host:port". Client sockets use it as their ID, so two connections that format the same
    /// count as the same connection.
    /// </summary>
    public override string ToString() => $"{Host}:{Port}";
}
