/*
 * Loads a list of timed event labels into a two-column table and into text lines, and writes the
 * table back. Load is called by the constructor and first tries a binary record format. On any
 * exception it falls back to LoadJSON, which marks the table with a FileFormat property of JSON.
 * Save checks that marker to choose JSON or binary output, so a file is written back in the format
 * it was read from.
 */
using System;
using System.Data;
using System.Collections.Specialized;
using System.IO;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using com.PrineRex.Shared.Location;
using com.PrineRex.Utilities;

namespace com.PrineRex.FileLocation
{
    public class Events
    {
        /// <summary>
        /// Holds lines as "formatted time label" after a binary load, but only the label after a
        /// JSON load.
        /// </summary>
        string[] _textlines;

        public string[] Lines
        {
            get { return _textlines; }
        }

        string _filename = "";
        /// <summary>
        /// The columns are added without a type, so they hold strings, and the save methods parse
        /// dr[0] back into a DateTime.
        /// </summary>
        DataTable _table = new DataTable("Events");

        public Events(string filename)
        {
            _filename = filename;
            Load();
        }

        public DataTable Table
        {
            set { _table = value; }
            get { return _table; }
        }

        public bool SaveJSON()
        {
            try {
                jEvents events = new jEvents();
                foreach (DataRow dr in _table.Rows) {
                    // The cell text is parsed with the current culture, so it must round-trip from
                    // how the DateTime was stored.
                    DateTime date = DateTime.Parse(dr[0].ToString());
                    string label = (string)dr[1];
                    jEventTag ev = new jEventTag();
                    // Times are stored in UTC, and LoadJSON converts them back to local time.
                    ev.DateTime = date.ToUniversalTime();
                    ev.Label = label;
                    events.Events.Add(ev);
                }

                FileInfo fi = new FileInfo(_filename);
                // FileInfo.Delete does not throw when the file is absent.
                fi.Delete();
                return
                    FileRelated.WriteTextFile(_filename, JsonConvert.SerializeObject(events),
                        false);
            }
            catch (Exception) {
                return false;
            }
        }

        public bool Save()
        {
            if (_table.ExtendedProperties.ContainsKey("FileFormat")) {
                if (_table.ExtendedProperties["FileFormat"].ToString().ToUpper().StartsWith("JSON")) {
                    return SaveJSON();
                }
            }

            try {
                if (File.Exists(_filename)) {
                    File.Delete(_filename);
                }
                FileStream fs = File.OpenWrite(_filename);
                BinaryWriter br = new BinaryWriter(fs);
                foreach (DataRow dr in _table.Rows) {
                    // Save always writes records with tag 100, the older layout that carries a
                    // 16-bit length and UTF-8 characters.
                    byte type = 100;
                    br.Write(type);
                    DateTime date = DateTime.Parse(dr[0].ToString());
                    FileUtils.WriteTime(br, date);
                    char[] data = ((string)dr[1]).ToCharArray();
                    // A label longer than short.MaxValue characters would overflow this length.
                    short len = (short)data.Length;
                    br.Write(len);
                    br.Write(data, 0, data.Length);
                }

                fs.Close();
                return true;
            }
            catch {
                return false;
            }
        }

        public bool Load()
        {
            _table = new DataTable("Events");
            _table.TableName = "Events: " + StringRelated.SensibleLocationName(_filename);
            _table.Columns.Add("Date/Time");
            _table.Columns.Add("Event");
            StringCollection sc = new StringCollection();
            FileStream fs = null;
            try {
                fs = File.OpenRead(_filename);
                BinaryReader br = new BinaryReader(fs);
                object[] valuearray = new object[2];
                while (fs.Position < fs.Length) {
                    byte type = br.ReadByte();
                    // Any other tag throws, and that sends the whole file through LoadJSON
                    // instead.
                    if ((type != 100) && (type != 101)) {
                        throw new FileLoadException("Unknown tag", _filename);
                    }
                    bool newtype = (type == 101);
                    DateTime date = FileUtils.ReadTime(br, newtype);
                    int len = 0;
                    string data = "";
                    if (newtype) {
                        byte b1 = br.ReadByte();
                        byte b2 = br.ReadByte();
                        // Tag 101 stores the length big-endian. Example: bytes 0x01 and 0x02 give
                        // 258, followed by one byte per character.
                        len = b1 * 256 + b2;
                        for (int i = 0; i < len; i++) {
                            byte b = br.ReadByte();
                            data += ((char)b + "");
                        }
                    }
                    else {
                        len = br.ReadInt16();
                        data = new string(br.ReadChars(len));
                    }
                    valuearray[0] = date;
                    valuearray[1] = data;
                    string addstring = StringRelated.FormatDateTime(date) + " " + data;
                    sc.Add(addstring);
                    _table.Rows.Add(valuearray);
                }

                br.Close();
                _textlines = new string[sc.Count];
                for (int i = 0; i < sc.Count; i++) {
                    _textlines[i] = sc[i];
                }

                return true;
            }
            catch (Exception) {
                if (fs != null) {
                    fs.Close();
                }
                // Rows already added from a binary file that then fails are discarded, because
                // LoadJSON rebuilds the table.
                return LoadJSON();
            }
        }

        public bool LoadJSON()
        {
            try {
                // If parsing then fails, the table keeps its columns and the JSON marker without
                // rows, so a later Save writes JSON.
                _table = new DataTable("Events");
                StringCollection sc = new StringCollection();
                _table.TableName = "Events: " + StringRelated.SensibleLocationName(_filename);
                _table.ExtendedProperties.Add("FileFormat", "JSON");
                _table.Columns.Add("Date/Time");
                _table.Columns.Add("Event");
                string json = FileRelated.ReadAllTextFromFile(_filename);
                JObject jo = JObject.Parse(json);
                JToken jt = jo["Events"];
                foreach (JToken jt2 in jt.Children()) {
                    JObject jo2 = (JObject)jt2;
                    DateTime stored = (DateTime)jo2["DateTime"];
                    DateTime udate = stored.ToLocalTime();
                    string label = (string)jo2["Label"];
                    sc.Add(label);
                    object[] valuearray = new object[2];
                    valuearray[0] = udate;
                    valuearray[1] = label;
                    _table.Rows.Add(valuearray);
                }

                _textlines = new string[sc.Count];
                for (int i = 0; i < sc.Count; i++) {
                    _textlines[i] = sc[i];
                }

                return true;
            }
            catch (Exception) {
                return false;
            }
        }
    }
}
