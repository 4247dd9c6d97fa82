using System;
using System.IO;
using Ionic.Zip;
using com.PrineRex.Utilities;

namespace com.PrineRex.Shared.Location
{
    /// <summary>
    /// Opens a .lcz location archive into a temp folder. UnPack reads the archive as the PC writes
    /// it (location files at its root, encrypted with the data file password kept in the
    /// registry); UnPackADVXM reads the layout of the mobile/XM devices (the location anywhere
    /// in the archive, no password).
    /// </summary>
    public class ZipLocManager
    {
        const string PASSWORDITEM = "LCZPassword";
        const string TEMPSUB = "LCZ";
        static readonly string[] LOCEXTS = { LJHFileLocation.LOCJSONEXT, ".loc", ".lxx" };

        string _path;

        public ZipLocManager(string path)
        {
            _path = path;
        }

        public static void SetCryptoPasswordinRegistry(string password)
        {
            RegistryRelated.WriteRENTALIXRegistryItem(PASSWORDITEM, password ?? "");
        }

        public static string CryptoPassword
        {
            get { return (string)RegistryRelated.GetRENTALIXRegistryItem(PASSWORDITEM, ""); }
        }

        /// <summary>Removes every unpacked archive.</summary>
        public static void CleanUp()
        {
            try { FileRelated.DestroyAll(DirectoryRelated.GetTempFolder(false, TEMPSUB), false); }
            catch { }
        }

        /// <summary>
        /// Unpacks into a new temp folder; subfilename is the location file at the archive's root.
        /// passworderror is set when the archive's password is not the one stored.
        /// </summary>
        public bool UnPack(out string temppath, out string subfilename, out bool passworderror)
        {
            return Extract(CryptoPassword, false, out temppath, out subfilename, out passworderror);
        }

        public bool UnPackADVXM(out string temppath, out string subfilename)
        {
            bool pwerr;
            return Extract(null, true, out temppath, out subfilename, out pwerr);
        }

        bool Extract(string password, bool anywhere, out string temppath, out string subfilename, out bool passworderror)
        {
            temppath = DirectoryRelated.GetTempFolder(false, TEMPSUB + "\\" + Guid.NewGuid().ToString("N"));
            subfilename = null;
            passworderror = false;
            try
            {
                using (ZipFile zip = ZipFile.Read(_path))
                {
                    foreach (ZipEntry e in zip)
                    {
                        if (e.IsDirectory || (!anywhere && e.FileName.Contains("/"))) continue;
                        if (e.UsesEncryption && password == null) return false;
                        if (password != null && password.Length > 0) e.Password = password;
                        e.Extract(temppath, ExtractExistingFileAction.OverwriteSilently);
                    }
                }
                foreach (string ext in LOCEXTS)
                {
                    string[] found = Directory.GetFiles(temppath, "*" + ext, anywhere ? SearchOption.AllDirectories : SearchOption.TopDirectoryOnly);
                    if (found.Length > 0) { subfilename = found[0]; return true; }
                }
            }
            catch (BadPasswordException)
            {
                passworderror = true;
            }
            catch { }
            return false;
        }
    }

    /// <summary>Writes an unpacked archive's folder back into its .lcz (with the stored password) once the location is closed.</summary>
    public class ZipRefreshManager
    {
        string _archive, _file, _temp;

        public ZipRefreshManager(string archive, string file, string temp)
        {
            _archive = archive;
            _file = file;
            _temp = temp;
        }

        /// <summary>The archive's path; its notes are kept beside it under this name.</summary>
        public string ZipPath { get { return _archive; } }

        public bool Repack()
        {
            try
            {
                string tmp = _archive + ".tmp";
                using (ZipFile zip = new ZipFile())
                {
                    string password = ZipLocManager.CryptoPassword;
                    if (password.Length > 0) zip.Password = password;
                    zip.AddDirectory(_temp, "");
                    zip.Save(tmp);
                }
                if (File.Exists(_archive)) File.Delete(_archive);
                File.Move(tmp, _archive);
                return true;
            }
            catch
            {
                return false;
            }
        }
    }
}
