using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Xml;
using Newtonsoft.Json;
using com.PrineRex.Shared.Sensors;
using com.PrineRex.Utilities;

namespace com.PrineRex.Shared.Location
{
    /// <summary>
    /// Reads a location file of any of its formats into a table (column 0 the time, then one
    /// double column per sensor, with Format_/Sensor_/Unit_ extended properties):
    /// - XML log (.loc): XMLLocation;
    /// - .ljh JSON header with its .lcv CSV: LJHFileLocation (ReadDataTable gives every set);
    /// - .lxx data archive (a table written with its schema): LocationSet;
    /// - .lcz archive holding one of the above: ZipLocManager (a wrong password sets ZipPasswordError).
    /// </summary>
    public class Location
    {
        DataTable _table;

        public bool DebugMode { get; set; }
        public bool Error { get; private set; }
        public string ErrorText { get; private set; } = "";
        public bool ZipPasswordError { get; private set; }
        public DateTime StartTime { get; private set; } = DateTime.MinValue;

        public int NumRows { get { return _table == null ? 0 : _table.Rows.Count; } }
        /// <summary>Data columns (the time column not counted).</summary>
        public int NumColumns { get { return _table == null ? 0 : _table.Columns.Count - 1; } }

        public string[] ColumnNames
        {
            get
            {
                string[] names = new string[NumColumns];
                for (int i = 0; i < names.Length; i++) names[i] = _table.Columns[i + 1].ColumnName;
                return names;
            }
        }

        /// <summary>Each data column's sensor code without its probe; 9000 where the file names none.</summary>
        public int[] NormalizedSensor
        {
            get
            {
                int[] codes = new int[NumColumns];
                for (int i = 0; i < codes.Length; i++)
                {
                    int code;
                    object s = _table.ExtendedProperties["Sensor_" + _table.Columns[i + 1].ColumnName];
                    codes[i] = (s != null && int.TryParse(s.ToString(), out code)) ? Sensors.Sensors.NormalizeSensorCode(code) : Sensors.Sensors.UNKNOWNSENSOR;
                }
                return codes;
            }
        }

        public bool Read(string path)
        {
            _table = SafeReadSingleDataTable(path);
            return _table != null;
        }

        /// <summary>The file is closed as soon as it is read, so this keeps the table (NumRows stays valid).</summary>
        public void Close()
        {
        }

        public bool IsEmpty(string path)
        {
            return FileRelated.IsEmptyFile(path);
        }

        /// <summary>The number of readings, counted without building the table where the format allows it.</summary>
        public int PeekNumRows(string path)
        {
            try
            {
                string ext = Path.GetExtension(path).ToLower();
                if (ext == LJHFileLocation.LOCJSONEXT || ext == LJHFileLocation.LOCJSONCSV)
                {
                    int n = 0;
                    foreach (string line in File.ReadLines(Path.ChangeExtension(path, LJHFileLocation.LOCJSONCSV)))
                        if (line.Length > 2) n++;
                    return n;
                }
                if (ext != ".lcz")
                    using (XmlReader r = XmlReader.Create(path))
                        if (r.ReadToFollowing("header") && r.ReadToFollowing("data"))
                        {
                            int n = 0, depth = r.Depth;
                            while (r.Read() && r.Depth > depth)
                                if (r.NodeType == XmlNodeType.Element && r.Depth == depth + 1) n++;
                            return n;
                        }
            }
            catch { }
            DataTable t = SafeReadSingleDataTable(path);
            return t == null ? 0 : t.Rows.Count;
        }

        /// <summary>The location's table (the largest set of a multi-set file), kept as Read keeps it; null with Error/ErrorText set when it can't be read.</summary>
        public DataTable SafeReadSingleDataTable(string path)
        {
            LocationDataSet set = ReadDataTable(path);
            _table = set == null ? null : set.ReturnLargest();
            return _table;
        }

        /// <summary>Every data set of the location; null with Error/ErrorText set when it can't be read.</summary>
        public LocationDataSet ReadDataTable(string path)
        {
            Error = false;
            ErrorText = "";
            ZipPasswordError = false;
            try
            {
                string ext = Path.GetExtension(path).ToLower();
                if (ext == ".lcz")
                {
                    ZipLocManager zip = new ZipLocManager(path);
                    string temp, inner;
                    bool pwerr;
                    if (!zip.UnPack(out temp, out inner, out pwerr) && !(!pwerr && zip.UnPackADVXM(out temp, out inner)))
                    {
                        ZipPasswordError = pwerr;
                        return Fail(pwerr ? "Wrong password for " + path : "No location file in " + path);
                    }
                    return ReadDataTable(inner);
                }
                string errors;
                if (ext == LJHFileLocation.LOCJSONEXT || ext == LJHFileLocation.LOCJSONCSV)
                {
                    DataTable[] tables = LJHFileLocation.ReadDataTables(path, false, out errors);
                    if (tables == null) return Fail(errors.Length > 0 ? errors : "No data in " + path);
                    return Done(new LocationDataSet(tables));
                }
                using (FileStream fs = new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                    return ReadStream(fs, path);
            }
            catch (Exception e)
            {
                return Fail(DebugMode ? e.ToString() : e.Message);
            }
        }

        /// <summary>Reads a location (XML log or data archive) from a stream, e.g. a file on a device.</summary>
        public bool ReadFromStream(Stream s)
        {
            Error = false;
            ErrorText = "";
            try
            {
                LocationDataSet set = ReadStream(s, "");
                _table = set == null ? null : set.ReturnLargest();
            }
            catch (Exception e)
            {
                Fail(e.Message);
            }
            return _table != null;
        }

        LocationDataSet ReadStream(Stream s, string path)
        {
            XmlDocument doc = new XmlDocument();
            doc.Load(s);
            DataTable table;
            string message = "";
            if (doc.DocumentElement["header"] != null)
                table = XMLLocation.ReadDataTable(doc, false, out message);
            else
            {
                // A data archive (.lxx): a table written with its schema.
                table = new DataTable();
                table.ReadXml(new XmlNodeReader(doc));
            }
            if (table == null) return Fail(message);
            return Done(new LocationDataSet(table));
        }

        LocationDataSet Done(LocationDataSet set)
        {
            DataTable t = set.ReturnLargest();
            StartTime = DateTime.MinValue;
            if (t != null && t.Rows.Count > 0 && t.Rows[0][0] is DateTime) StartTime = (DateTime)t.Rows[0][0];
            else if (t != null && t.ExtendedProperties["StartDateTime"] != null)
                StartTime = Parser.AutoDate(t.ExtendedProperties["StartDateTime"].ToString());
            return set;
        }

        LocationDataSet Fail(string text)
        {
            Error = true;
            ErrorText = text;
            return null;
        }

        /// <summary>
        /// The serial number and probe of the device behind a column, from the location's device
        /// information (DeviceInfo, kept by the .ljh reader); false when the table has none for it.
        /// </summary>
        public static bool LookUpProbeSerialNum(DataTable table, string colname, out string probeloc, out long serialnum)
        {
            probeloc = "";
            serialnum = 0;
            try
            {
                if (table == null || table.ExtendedProperties["DeviceInfo"] == null) return false;
                LJH_Set set = JsonConvert.DeserializeObject<LJH_Set>(table.ExtendedProperties["DeviceInfo"].ToString());
                string name = colname.TrimEnd('~');
                foreach (LJH_Column c in set.columns)
                {
                    string plain = c.sensor + " " + c.unit;
                    if (name == plain || name == plain + " (" + c.serialNumber + ")")
                    {
                        string digits = "";
                        foreach (char ch in c.serialNumber ?? "") if (char.IsDigit(ch)) digits += ch;
                        if (digits.Length == 0 || !long.TryParse(digits, out serialnum)) return false;
                        probeloc = c.id ?? "";
                        return true;
                    }
                }
            }
            catch { }
            return false;
        }
    }
}
