// Stand-in for RAPI2 (System.Devices): directory and file access on the folder-backed device (see RemoteDevice.cs).
using System.IO;
using System.Linq;

namespace System.Devices
{
    public static class RemoteDirectory
    {
        /// <summary>Names of the subfolders of path; null when path is no folder on the device.</summary>
        public static string[] GetDirectories(RemoteDevice device, string path)
        {
            string dir = device.Local(path);
            if (!Directory.Exists(dir)) return null;
            return Directory.GetDirectories(dir).Select(Path.GetFileName).ToArray();
        }

        public static string[] GetFiles(RemoteDevice device, string path)
        {
            return GetFiles(device, path, "*");
        }

        /// <summary>Names of the files in path that match pattern (an empty pattern matches all); null when path is no folder.</summary>
        public static string[] GetFiles(RemoteDevice device, string path, string pattern)
        {
            string dir = device.Local(path);
            if (!Directory.Exists(dir)) return null;
            if (string.IsNullOrEmpty(pattern)) pattern = "*";
            return Directory.GetFiles(dir, pattern).Select(Path.GetFileName).ToArray();
        }

        public static bool Exists(RemoteDevice device, string path)
        {
            return Directory.Exists(device.Local(path));
        }

        public static void CreateDirectory(RemoteDevice device, string path)
        {
            Directory.CreateDirectory(device.Local(path));
        }
    }

    public static class RemoteFile
    {
        public static RemoteFileStream Create(RemoteDevice device, string path)
        {
            try
            {
                return new RemoteFileStream(device.Local(path), FileMode.Create, FileAccess.ReadWrite);
            }
            catch (IOException ex) { throw new RapiException(ex.Message, ex); }
        }

        public static void CopyFileFromDevice(RemoteDevice device, string devicePath, string localPath, bool overwrite)
        {
            try
            {
                File.Copy(device.Local(devicePath), localPath, overwrite);
            }
            catch (IOException ex) { throw new RapiException(ex.Message, ex); }
        }
    }

    public class RemoteFileInfo
    {
        private readonly FileInfo _file;

        public RemoteFileInfo(RemoteDevice device, string path)
        {
            _file = new FileInfo(device.Local(path));
        }

        public long Length
        {
            get
            {
                try { return _file.Length; }
                catch (IOException ex) { throw new RapiException(ex.Message, ex); }
            }
        }

        public DateTime LastWriteTime { get { return _file.LastWriteTime; } }

        public FileAttributes Attributes
        {
            get { return _file.Attributes; }
            set { _file.Attributes = value; }
        }

        public RemoteFileStream OpenRead()
        {
            try
            {
                return new RemoteFileStream(_file.FullName, FileMode.Open, FileAccess.Read);
            }
            catch (IOException ex) { throw new RapiException(ex.Message, ex); }
        }

        public void Delete()
        {
            _file.Delete();
        }
    }

    /// <summary>
    /// Every stream here is an ordinary FileStream on the local file that RemoteDevice.Local maps
    /// the device path to, so reads and writes go to that folder, whereas RAPI2 streams carry the
    /// data to and from the connected Windows CE device.
    /// </summary>
    public class RemoteFileStream : FileStream
    {
        internal RemoteFileStream(string localPath, FileMode mode, FileAccess access)
            : base(localPath, mode, access)
        {
        }
    }
}
