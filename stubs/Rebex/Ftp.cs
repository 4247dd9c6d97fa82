// Stand-in for Rebex.Net.Ftp (Rebex FTP, a paid component): the members LormeMex calls, on the FluentFTP client.
// Connect takes "host" or "host:port"; Login opens the session with the given user.
using System;
using System.Net;
using FluentFTP;

namespace Rebex.Net
{
    public class Ftp : IDisposable
    {
        public const int DefaultPort = 21;

        private FtpClient _client;
        private string _host;
        private int _port = DefaultPort;

        public void Connect(string serverName)
        {
            Connect(serverName, DefaultPort);
        }

        public void Connect(string serverName, int serverPort)
        {
            _host = serverName;
            _port = serverPort;
            int colon = serverName.LastIndexOf(':');
            if (colon > 0)
            {
                _host = serverName.Substring(0, colon);
                _port = int.Parse(serverName.Substring(colon + 1));
            }
            // the host must be known now, as it is to Rebex after Connect
            Dns.GetHostAddresses(_host);
            _client = new FtpClient(_host, _port);
        }

        public void Login(string userName, string password)
        {
            if (_client == null)
                throw new InvalidOperationException("Not connected.");
            _client.Credentials = new NetworkCredential(userName, password);
            _client.Connect();
        }

        public long GetFile(string remotePath, string localPath)
        {
            if (_client == null || !_client.IsConnected)
                throw new InvalidOperationException("Not logged in.");
            localPath = Rebex.IO.LocalPath.Normalize(localPath);
            FtpStatus status = _client.DownloadFile(localPath, remotePath, FtpLocalExists.Overwrite);
            if (status != FtpStatus.Success)
                throw new InvalidOperationException("Could not get " + remotePath + ".");
            return new System.IO.FileInfo(localPath).Length;
        }

        public void Disconnect()
        {
            if (_client != null && _client.IsConnected)
                _client.Disconnect();
        }

        public void Dispose()
        {
            if (_client != null)
            {
                _client.Dispose();
                _client = null;
            }
        }
    }
}
