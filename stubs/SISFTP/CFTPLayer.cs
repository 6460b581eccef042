// Stand-in for the SISFTP transport library: the ITransportLayer interface and its FTP
// implementation CFTPLayer, as 008's CFTPDownload calls them. The FTP work is done by FluentFTP.
//
// OpenConnection takes "key=value" pairs separated by ';': server, username, password,
// directory (the remote folder to read when GetFiles is given none) and move files (true: each
// downloaded file is deleted from the server, so the files are moved rather than copied).
// The server may name a port ("host:port"). A host that the registry value
// HKLM\SOFTWARE\SISFTP\Hosts\<host> names is reached at the address (and port) that value holds
// instead: the setting that points a host fixed in the code (a vendor's server) at this machine.
// GetFiles downloads every file of the remote folder whose name matches the mask (* and ?, any
// letter case) into the local folder.
using System;
using System.Collections.Generic;
using System.IO;
using System.Text.RegularExpressions;
using FluentFTP;

namespace SISFTP
{
    public interface ITransportLayer
    {
        bool OpenConnection(string connectionString);
        bool GetFiles(string directory, string mask, string localPath);
        void CloseConnection();
    }

    public class CFTPLayer : ITransportLayer
    {
        private FtpClient client;
        private string remoteDirectory = "";
        private bool moveFiles;

        public bool OpenConnection(string connectionString)
        {
            var settings = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            foreach (string pair in connectionString.Split(';'))
            {
                int eq = pair.IndexOf('=');
                if (eq > 0) settings[pair.Substring(0, eq).Trim()] = pair.Substring(eq + 1);
            }
            settings.TryGetValue("directory", out remoteDirectory);
            moveFiles = settings.TryGetValue("move files", out string move) && move.Trim().Equals("true", StringComparison.OrdinalIgnoreCase);
            settings.TryGetValue("server", out string server);
            settings.TryGetValue("username", out string user);
            settings.TryGetValue("password", out string password);
            try
            {
                // The key is closed after each read, so a running program sees a changed value.
                using (var hosts = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"SOFTWARE\SISFTP\Hosts"))
                    server = hosts?.GetValue(server ?? "") as string ?? server;
                int colon = (server ?? "").LastIndexOf(':');
                client = new FtpClient(colon > 0 ? server.Substring(0, colon) : server, user ?? "", password ?? "");
                if (colon > 0) client.Port = int.Parse(server.Substring(colon + 1));
                client.Connect();
                return client.IsConnected;
            }
            catch (Exception)
            {
                client?.Dispose();
                client = null;
                return false;
            }
        }

        public bool GetFiles(string directory, string mask, string localPath)
        {
            string folder = string.IsNullOrEmpty(directory) ? remoteDirectory ?? "" : directory;
            var pattern = new Regex("^" + Regex.Escape(string.IsNullOrEmpty(mask) ? "*" : mask).Replace(@"\*", ".*").Replace(@"\?", ".") + "$", RegexOptions.IgnoreCase);
            Directory.CreateDirectory(localPath);
            foreach (FtpListItem item in client.GetListing(folder))
            {
                if (item.Type != FtpObjectType.File || !pattern.IsMatch(item.Name)) continue;
                if (client.DownloadFile(Path.Combine(localPath, item.Name), item.FullName) != FtpStatus.Success)
                    throw new IOException("Could not download " + item.FullName);
                if (moveFiles) client.DeleteFile(item.FullName);
            }
            return true;
        }

        public void CloseConnection()
        {
            if (client == null) return;
            client.Disconnect();
            client.Dispose();
            client = null;
        }
    }
}
