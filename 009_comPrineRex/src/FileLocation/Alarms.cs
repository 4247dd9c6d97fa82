/*
 * Keeps alarm group tables as XML files ending in .tbl inside one directory, which the constructor
 * resolves once. GetAlarmGroupNames lists the groups by stripping path and extension from each
 * file, and MakeFullName turns a group name back into the path that Load and Save take. Load
 * reports failure by returning null, while Save rethrows.
 */
using System;
using System.Data;
using System.IO;
using System.Xml;
using com.PrineRex.Utilities;

namespace com.PrineRex.FileLocation
{
    public class Alarms
    {
        string _alarmpath = "";
        public Alarms()
        {
            // Open in user document directory
            _alarmpath =
                Environment.GetFolderPath(Environment.SpecialFolder.Personal);
            // The trailing backslash lets MakeFullName append a group name directly.
            _alarmpath += "\\PrineRex\\Advanced Report Generator\\Alarms\\";

            // override with registry value
            _alarmpath = (string)RegistryRelated.GetRENTALIXRegistryItem("Directory:Alarms", _alarmpath);
        }

        public string[] GetAlarmGroupNames()
        {
            try {
                // GetFiles throws if the directory is missing, and the catch turns that into null,
                // so callers get null both for a missing directory and for an empty one.
                string[] files = Directory.GetFiles(_alarmpath, "*.tbl");
                if (files.Length > 0) {
                    string[] groups = new string[files.Length];
                    for (int i = 0; i < files.Length; i++) {
                        string Name = DirectoryRelated.RemovePath(files[i]);
                        Name = DirectoryRelated.RemoveExt(Name);
                        groups[i] = Name;
                    }

                    return groups;
                }
                else
                    return null;
            }
            catch {
                return null;
            }
        }

        public string MakeFullName(string input)
        {
            return _alarmpath + input + ".tbl";
        }

        public DataTable Load(string path)
        {
            try {
                FileStream fs = new FileStream(path, FileMode.Open);
                XmlReaderSettings settings = new XmlReaderSettings();
                // With DTDs prohibited, a file that declares one makes Create or ReadXml throw,
                // and Load returns null.
                settings.DtdProcessing = DtdProcessing.Prohibit;
                settings.XmlResolver = null;
                XmlReader reader = XmlReader.Create(fs, settings);
                DataTable dt = new DataTable();
                dt.ReadXml(reader);
                reader.Close();
                fs.Close();

                return dt;
            }
            catch (Exception) {
                return null;
            }
        }

        public void Save(DataTable table, string path)
        {
            FileStream fs = null;
            try {
                fs = new FileStream(path, FileMode.Create);
                // WriteSchema stores the column definitions with the rows, so ReadXml in Load can
                // rebuild typed columns into an empty DataTable.
                table.WriteXml(fs, XmlWriteMode.WriteSchema);
                fs.Close();
            }
            catch (Exception) {
                if (fs != null)
                    fs.Close();
                // The stream is closed first, then the caller still sees the original exception.
                throw;
            }
        }
    }
}
