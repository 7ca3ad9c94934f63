// Stand-in for the System.Net.FtpClient library's class System.Net.FtpClient.FtpClient (the "old" FTP client),
// which no package registry serves. Only the members the project calls; the FTP work is handed on to FluentFTP.
using System.IO;

namespace System.Net.FtpClient
{
    public class FtpClient : IDisposable
    {
        private FluentFTP.FtpClient _client;

        public string Host { get; set; }
        public int Port { get; set; }
        public NetworkCredential Credentials { get; set; }
        public int ConnectTimeout { get; set; } = 15000;
        public int ReadTimeout { get; set; } = 15000;
        public int DataConnectionConnectTimeout { get; set; } = 15000;
        public int DataConnectionReadTimeout { get; set; } = 15000;

        public void Connect()
        {
            Disconnect();
            var client = new FluentFTP.FtpClient(Host)
            {
                Port = Port,
                Credentials = Credentials ?? new NetworkCredential("anonymous", "")
            };
            client.ConnectTimeout = ConnectTimeout;
            client.ReadTimeout = ReadTimeout;
            client.DataConnectionConnectTimeout = DataConnectionConnectTimeout;
            client.DataConnectionReadTimeout = DataConnectionReadTimeout;
            client.Connect();
            _client = client;
        }

        public void Disconnect()
        {
            if (_client == null) return;
            try { _client.Disconnect(); } catch (Exception) { }
            _client.Dispose();
            _client = null;
        }

        public void Dispose() => Disconnect();

        /// <summary>The file's content; a download, so the stream has a Length and is read to its end by the caller.</summary>
        public Stream OpenRead(string path)
        {
            var buffer = new MemoryStream();
            if (!_client.Download(buffer, path))
                throw new IOException("Download of " + path + " failed");
            buffer.Position = 0;
            return buffer;
        }

        public FtpListItem[] GetListing() => GetListing(_client.GetWorkingDirectory());

        public FtpListItem[] GetListing(string path) =>
            _client.GetListing(path).Select(i => new FtpListItem { Name = i.Name, FullName = i.FullName, Modified = i.Modified }).ToArray();

        public string[] GetNameListing(string path) => _client.GetNameListing(path);
    }
}
