// Stand-in for WinSCP .NET assembly (WinSCPnet.dll) class WinSCP.Session, which no package registry serves.
// Only the members the project calls (HHWinSCPFtpClient, SwissTimingMessageParser, FtpInterface through IHHFtpWebDAVClient).
// The FTP work is handed on to FluentFTP; SFTP/SCP/WebDAV/S3 are not served by this stand-in.
using System.IO;
using System.Text.RegularExpressions;
using FluentFTP;

namespace WinSCP
{
    public class Session : IDisposable
    {
        private FtpClient _client;

        public bool Opened { get; private set; }

        public void Open(SessionOptions sessionOptions)
        {
            if (Opened) throw new InvalidOperationException("Session is already opened");
            if (sessionOptions.Protocol != Protocol.Ftp)
                throw new NotSupportedException("The WinSCP stand-in only serves FTP, not " + sessionOptions.Protocol);

            var client = new FtpClient(sessionOptions.HostName, sessionOptions.PortNumber, sessionOptions.UserName ?? "anonymous", sessionOptions.Password ?? "");
            if (sessionOptions.TimeoutInMilliseconds > 0)
            {
                client.ConnectTimeout = sessionOptions.TimeoutInMilliseconds;
                client.ReadTimeout = sessionOptions.TimeoutInMilliseconds;
                client.DataConnectionConnectTimeout = sessionOptions.TimeoutInMilliseconds;
                client.DataConnectionReadTimeout = sessionOptions.TimeoutInMilliseconds;
            }
            client.DataConnectionType = sessionOptions.FtpMode == FtpMode.Active ? FtpDataConnectionType.AutoActive : FtpDataConnectionType.AutoPassive;
            client.EncryptionMode = sessionOptions.FtpSecure == FtpSecure.Implicit ? FtpEncryptionMode.Implicit
                : sessionOptions.FtpSecure == FtpSecure.Explicit ? FtpEncryptionMode.Explicit : FtpEncryptionMode.None;
            client.Connect();
            _client = client;
            Opened = true;
        }

        public void Close()
        {
            if (_client != null)
            {
                try { _client.Disconnect(); } catch (Exception) { }
                _client.Dispose();
                _client = null;
            }
            Opened = false;
        }

        public void Dispose() => Close();

        public bool FileExists(string path)
        {
            CheckOpened();
            return _client.DirectoryExists(path) || _client.FileExists(path);
        }

        public RemoteDirectoryInfo ListDirectory(string path)
        {
            CheckOpened();
            var info = new RemoteDirectoryInfo();
            foreach (var item in _client.GetListing(path))
                info.Files.Add(ToRemoteFileInfo(item));
            return info;
        }

        public IEnumerable<RemoteFileInfo> EnumerateRemoteFiles(string path, string mask, EnumerationOptions options)
        {
            CheckOpened();
            // Only * and ? work as wildcards here, and the match ignores letter case; every other
            // character stands for itself, so WinSCP mask features such as [a-z] sets or
            // exclusions after | are not honored.
            var regex = string.IsNullOrEmpty(mask) ? null
                : new Regex("^" + Regex.Escape(mask).Replace(@"\*", ".*").Replace(@"\?", ".") + "$", RegexOptions.IgnoreCase);
            var result = new List<RemoteFileInfo>();
            Enumerate(path, regex, options, result);
            return result;
        }

        private void Enumerate(string path, Regex regex, EnumerationOptions options, List<RemoteFileInfo> result)
        {
            foreach (var item in _client.GetListing(path))
            {
                var file = ToRemoteFileInfo(item);
                bool matches = regex == null || regex.IsMatch(file.Name);
                if (file.IsDirectory)
                {
                    if (matches && (options & (EnumerationOptions.MatchDirectories | EnumerationOptions.EnumerateDirectories)) != 0)
                        result.Add(file);
                    if ((options & EnumerationOptions.AllDirectories) != 0)
                        Enumerate(file.FullName, regex, options, result);
                }
                else if (matches)
                {
                    result.Add(file);
                }
            }
        }

        /// <summary>
        /// The options argument is ignored and nothing is returned, unlike WinSCP, whose
        /// GetFileToDirectory applies the TransferOptions and returns the transfer's details; a
        /// failed download throws IOException here, not WinSCP's SessionRemoteException.
        /// </summary>
        public void GetFileToDirectory(string remoteFilePath, string localDirectory, bool remove = false, TransferOptions options = null)
        {
            CheckOpened();
            string localPath = Path.Combine(localDirectory, Path.GetFileName(remoteFilePath));
            if (_client.DownloadFile(localPath, remoteFilePath) == FtpStatus.Failed)
                throw new IOException("Download of " + remoteFilePath + " failed");
            if (remove) _client.DeleteFile(remoteFilePath);
        }

        private void CheckOpened()
        {
            if (!Opened) throw new InvalidOperationException("Session is not opened");
        }

        private static RemoteFileInfo ToRemoteFileInfo(FtpListItem item) => new RemoteFileInfo
        {
            Name = item.Name,
            FullName = item.FullName,
            IsDirectory = item.Type == FtpFileSystemObjectType.Directory,
            LastWriteTime = item.Modified
        };
    }
}
