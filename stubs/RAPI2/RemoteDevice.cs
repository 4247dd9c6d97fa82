// Stand-in for RAPI2 (System.Devices): a plain device stand-in. The connected device is a local folder named by the
// RAPI2_DEVICE_FOLDER environment variable (or the registry value HKCU\Software\RAPI2\DeviceFolder); a device path such
// as \SD Card\GarreLio\x.loc names the file below that folder. With no folder set (or a missing one) no device is connected.
using System.IO;

namespace System.Devices
{
    public class RapiException : Exception
    {
        public RapiException(string message) : base(message) { }
        public RapiException(string message, Exception inner) : base(message, inner) { }
    }

    public class RemoteDeviceManager : IDisposable
    {
        public RemoteDeviceManager()
        {
            Devices = new RemoteDeviceCollection();
        }

        public RemoteDeviceCollection Devices { get; private set; }

        public void Dispose() { }
    }

    public class RemoteDeviceCollection
    {
        public RemoteDevice FirstConnectedDevice
        {
            get
            {
                string folder = Environment.GetEnvironmentVariable("RAPI2_DEVICE_FOLDER");
                if (string.IsNullOrEmpty(folder))
                {
                    try
                    {
                        using (Microsoft.Win32.RegistryKey key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\\RAPI2"))
                            folder = key == null ? null : key.GetValue("DeviceFolder") as string;
                    }
                    catch { folder = null; }
                }
                if (string.IsNullOrEmpty(folder) || !Directory.Exists(folder))
                    return null;
                return new RemoteDevice(folder);
            }
        }
    }

    public class RemoteDevice : IDisposable
    {
        internal RemoteDevice(string folder)
        {
            Folder = Path.GetFullPath(folder);
        }

        /// <summary>The local folder that holds the device's files.</summary>
        public string Folder { get; private set; }

        public string Name { get { return Path.GetFileName(Folder.TrimEnd(Path.DirectorySeparatorChar)); } }

        /// <summary>
        /// Maps a device path (backslashes, rooted at the device) to the local file system. Names match
        /// without regard to case, as on the device.
        /// </summary>
        internal string Local(string devicePath)
        {
            string full = Folder;
            foreach (string part in (devicePath ?? "").Split('\\', '/'))
            {
                if (part.Length == 0 || part == ".") continue;
                if (part == "..") throw new RapiException("Path outside the device: " + devicePath);
                string next = Path.Combine(full, part);
                if (!File.Exists(next) && !Directory.Exists(next) && Directory.Exists(full))
                {
                    foreach (string entry in Directory.GetFileSystemEntries(full))
                    {
                        if (string.Equals(Path.GetFileName(entry), part, StringComparison.OrdinalIgnoreCase))
                        {
                            next = entry;
                            break;
                        }
                    }
                }
                full = next;
            }
            return full;
        }

        public void Dispose() { }
    }
}
