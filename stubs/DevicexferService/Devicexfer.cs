// Replacement for the PrineRexLive cloud service devicexfer.svc (see Idevicexfer.cs). It serves the projects in a
// local data folder:
//   users.txt                 one user a line: email;password
//   <email>\projects.txt      one project a line: PID;name
//   <email>\<PID>.zip         the project's files, each named <PID><suffix> (e.g. <PID>.loc)
//   <email>\<PID>.lxx         the project's location file (fetched beside the zip on the legacy FTP region)
//   receipts.txt              written here: one acknowledged PID a line: PID;UTC time
// Replies (the formats LormeMex's VELMELIXTransfer reads):
//   GetFTPOutboundInfo  "" for an unknown user or wrong password, else the FTP details "host[:port];user;password"
//   GetProjectListing   the user's projects whose zip is present, one "PID;name" a line
//   RequestFile         copies <PID>.zip and <PID>.lxx into the FTP server's folder; false when not found
//   PreparePackageFile  -1 for a wrong user or password, 0 for no such project, else the number of packages
//   GetPackage          package 1..n of the project's zip (PackageSize bytes each), null past the end
using System;
using System.Collections.Generic;
using System.IO;
using System.ServiceModel;

namespace DevicexferService
{
    [ServiceBehavior(InstanceContextMode = InstanceContextMode.Single, ConcurrencyMode = ConcurrencyMode.Multiple, UseSynchronizationContext = false)]
    public class Devicexfer : Idevicexfer
    {
        public const int PackageSize = 32768;

        private readonly string _data;
        private readonly string _ftpInfo;
        private readonly string _ftpRoot;
        private readonly Dictionary<string, byte[]> _prepared = new Dictionary<string, byte[]>();

        public Devicexfer(string dataFolder, string ftpInfo, string ftpRoot)
        {
            _data = dataFolder;
            _ftpInfo = ftpInfo;
            _ftpRoot = ftpRoot;
        }

        private bool CheckUser(string useremail, string password)
        {
            string users = Path.Combine(_data, "users.txt");
            if (useremail == null || password == null || !File.Exists(users))
                return false;
            foreach (string line in File.ReadAllLines(users))
            {
                string[] f = line.Split(new char[] { ';' }, 2);
                if (f.Length == 2 && string.Equals(f[0].Trim(), useremail.Trim(), StringComparison.OrdinalIgnoreCase) && f[1] == password)
                    return true;
            }
            return false;
        }

        private string UserFolder(string useremail)
        {
            if (string.IsNullOrEmpty(useremail) || useremail.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0)
                return null;
            string dir = Path.Combine(_data, useremail.Trim());
            return Directory.Exists(dir) ? dir : null;
        }

        private string FindProject(string PID, string ext)
        {
            if (string.IsNullOrEmpty(PID) || PID.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0)
                return null;
            foreach (string dir in Directory.GetDirectories(_data))
            {
                string file = Path.Combine(dir, PID + ext);
                if (File.Exists(file))
                    return file;
            }
            return null;
        }

        public string GetFTPOutboundInfo(string useremail, string password)
        {
            return CheckUser(useremail, password) ? _ftpInfo : "";
        }

        public string GetProjectListing(string useremail)
        {
            string dir = UserFolder(useremail);
            string list = dir == null ? null : Path.Combine(dir, "projects.txt");
            if (list == null || !File.Exists(list))
                return "";
            List<string> lines = new List<string>();
            foreach (string line in File.ReadAllLines(list))
            {
                string[] f = line.Split(new char[] { ';' }, 2);
                if (f.Length == 2 && File.Exists(Path.Combine(dir, f[0].Trim() + ".zip")))
                    lines.Add(f[0].Trim() + ";" + f[1].Trim());
            }
            return string.Join("\r\n", lines.ToArray());
        }

        public bool RequestFile(string PID)
        {
            string zip = FindProject(PID, ".zip");
            if (zip == null || string.IsNullOrEmpty(_ftpRoot))
                return false;
            Directory.CreateDirectory(_ftpRoot);
            File.Copy(zip, Path.Combine(_ftpRoot, PID + ".zip"), true);
            string lxx = Path.ChangeExtension(zip, ".lxx");
            if (File.Exists(lxx))
                File.Copy(lxx, Path.Combine(_ftpRoot, PID + ".lxx"), true);
            return true;
        }

        public void AckFileReceipt(string PID)
        {
            lock (_prepared)
            {
                _prepared.Remove(PID ?? "");
                File.AppendAllText(Path.Combine(_data, "receipts.txt"), PID + ";" + DateTime.UtcNow.ToString("s") + Environment.NewLine);
            }
            if (!string.IsNullOrEmpty(_ftpRoot) && FindProject(PID, ".zip") != null)
            {
                File.Delete(Path.Combine(_ftpRoot, PID + ".zip"));
                File.Delete(Path.Combine(_ftpRoot, PID + ".lxx"));
            }
        }

        public int PreparePackageFile(string useremail, string password, string PID)
        {
            if (!CheckUser(useremail, password))
                return -1;
            string dir = UserFolder(useremail);
            if (dir == null || string.IsNullOrEmpty(PID) || PID.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0)
                return 0;
            string zip = Path.Combine(dir, PID + ".zip");
            if (!File.Exists(zip))
                return 0;
            byte[] bytes = File.ReadAllBytes(zip);
            lock (_prepared)
                _prepared[PID] = bytes;
            return Math.Max(1, (bytes.Length + PackageSize - 1) / PackageSize);
        }

        public byte[] GetPackage(string PID, int packagenumber)
        {
            byte[] bytes;
            lock (_prepared)
            {
                if (PID == null || !_prepared.TryGetValue(PID, out bytes))
                    return null;
            }
            int start = (packagenumber - 1) * PackageSize;
            if (packagenumber < 1 || (start >= bytes.Length && packagenumber > 1))
                return null;
            byte[] part = new byte[Math.Min(PackageSize, bytes.Length - start)];
            Array.Copy(bytes, start, part, 0, part.Length);
            return part;
        }

        /// <summary>
        /// Opens the service at url (http://127.0.0.1:PORT/devicexfer.svc) on basic HTTP binding.
        /// </summary>
        public static ServiceHost Start(string url, string dataFolder, string ftpInfo, string ftpRoot)
        {
            ServiceHost host = new ServiceHost(new Devicexfer(dataFolder, ftpInfo, ftpRoot), new Uri(url));
            BasicHttpBinding binding = new BasicHttpBinding();
            binding.MaxReceivedMessageSize = 4 * PackageSize;
            host.AddServiceEndpoint(typeof(Idevicexfer), binding, "");
            host.Open();
            return host;
        }
    }
}
