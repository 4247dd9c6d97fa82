/*
 * Loads location data stored as two files with the same base name: a JSON header (.ljh) and a
 * comma-separated table (.lcv). The header is deserialized into LJH_Holder, whose sets each become
 * one DataTable. Each table has a leading "Date Time" column and one double column per header
 * column, with format, sensor and unit codes kept in ExtendedProperties; GPS columns can be
 * dropped. CSV rows from all sets are interleaved in the one file, and each row is sent to its
 * set's table by the id in its first field. Failures come back as a null result with the exception
 * text or a message in the out errors string, never as a thrown exception.
 */
namespace com.PrineRex.Shared.Location
{
    using System;
    using System.Collections;
    using System.Collections.Generic;
    using System.Data;
    using System.Globalization;
    using System.IO;
    using System.Linq;
    using System.Text;

    using com.PrineRex.Shared.Sensors;

    using Newtonsoft.Json;
    using Newtonsoft.Json.Linq;

    /// <summary>
    /// Target of JsonConvert.DeserializeObject for the header. Json.NET matches the properties and
    /// the public sets field by name. When the header has no generator, ReadDataTables fills one in
    /// from a "platform" property or from the device generators.
    /// </summary>
    public class LJH_Holder
    {
        public float version { get; set; }
        public bool simulation { get; set; }
        public string generator { get; set; }
        public string description { get; set; }

        public List<LJH_Set> sets = new List<LJH_Set>();
    }

    /// <summary>
    /// One logged set. setID must equal the first field of that set's CSV rows. The order of
    /// columns must follow the order of the CSV fields after the timestamp.
    /// </summary>
    public class LJH_Set
    {
        public int setID { get; set; }
        public string tag { get; set; }

        public List<LJH_Column> columns = new List<LJH_Column>();
        public List<LJH_Device> devices = new List<LJH_Device>();
    }

    /// <summary>
    /// Device entry of a set. Only generator is read here, when the header's own generator is
    /// missing; the whole set is also serialized into the DeviceInfo property.
    /// </summary>
    public class LJH_Device
    {
        public string serialNumber { get; set; }
        public string stationID { get; set; }
        public string generator { get; set; }
        public string status { get; set; }
        public string battery { get; set; }
    }

    /// <summary>
    /// Column description. code drives Sensors.IsGPS and the decimal places, unitCode the decimal
    /// places and Unit_ property, and serialNumber tells columns apart when names repeat.
    /// </summary>
    public class LJH_Column
    {
        public string serialNumber { get; set; }
        public int code { get; set; }
        public string sensor { get; set; }
        public string unit { get; set; }
        public int unitCode { get; set; }
        public string id { get; set; }
    }

    public class LJHFileLocation
    {
        /// <summary>Extension for the JSON header</summary>
        public const string LOCJSONEXT = ".ljh";

        /// <summary>Extension for the CSV (CD02 - GarreLio Location JSON Header, CD02 - GarreLio Location JSON Table)</summary>
        public const string LOCJSONCSV = ".lcv";

        //--------------------------------------------------------------
        public const string JSONTAGS_DATETIME = "dateTime";
        public const string JSONTAGS_DEVICES = "devices";
        public const string JSONTAGS_COLUMNS = "columns";        
        public const string JSONTAGS_SERIALNUMBER = "serialNumber";
        public const string JSONTAGS_CODE = "code";
        public const string JSONTAGS_SENSOR = "sensor";
        public const string JSONTAGS_UNIT = "unit";
        public const string JSONTAGS_UNITCODE = "unitCode";
        public const string JSONTAGS_ID = "id";

        /// <summary>Safely convert a string to a double value, no FormatException</summary>
        public static double SafeToDouble(string rdg)
        {
            // Null input throws on Trim and falls through the empty catch to the error value.
            // After lowercasing, markers are matched as substrings in this order, so the first hit
            // wins. For example " LOD " becomes "lod" and returns 9.99, and "Overrange" returns
            // -327600.
            try {
                rdg = rdg.Trim().ToLower();

                // N/A
                if (rdg.IndexOf("n/a") >= 0) {
                    return DoubleHelper.ERRORVALUE;
                }

                // LOD
                if (rdg.IndexOf("lod") >= 0) {
                    return 9.99;
                }

                // ---
                if (rdg.IndexOf("---") >= 0) {
                    return DoubleHelper.ERRORVALUE;
                }

                // <Lt10
                if (rdg.IndexOf("lt10") >= 0) {
                    return 9.99;
                }

                // <Lt12
                if (rdg.IndexOf("lt12") >= 0) {
                    return 9.99;
                }
                
                // Overrange
                if (rdg.IndexOf("over") >= 0) {
                    return -327600;
                }

                // Used
                if (rdg.IndexOf("used") >= 0) {
                    return 99888;
                }

                // ZERO
                if (rdg.IndexOf("zero") >= 0) {
                    return DoubleHelper.ERRORVALUE;
                }

                // Increase Precision
                if (rdg.IndexOf('*') > 0) {
                    rdg = rdg.Replace('*', ' ');
                }

                // en-US is fixed so that '.' is always the decimal point whatever the machine
                // culture is. Any unparseable text is caught and turned into ERRORVALUE.
                return double.Parse(rdg, CultureInfo.GetCultureInfo("en-US"));              
            }
            catch {
            }
            return DoubleHelper.ERRORVALUE;
        }

        /// <summary>Read a data table, backward compatibility for single data table files (Legacy mode, slow will detect 0 point readings)</summary>
        public static DataTable ReadDataTable(string filename, bool datesasdouble, out string errors)
        {
            return ReadDataTable(filename, datesasdouble, false, out errors);
        }

        /// <summary>Read a data table, backward compatibility for single data table files (Legacy mode, slow will detect 0 point readings)</summary>
        public static DataTable ReadDataTable(string filename, bool datesasdouble, bool gpsok, out string errors)
        {
            errors = "";
            try {
                DataTable[] tbs = ReadDataTables(filename, datesasdouble, gpsok, out errors);
                // A null result keeps whatever error text ReadDataTables wrote.
                if (tbs == null || tbs.Length == 0) {
                    return null;
                }

                // Chooses the table with the most rows; ties keep the earliest set. Because max
                // starts at 0 and the test is strict, a file whose tables are all empty leaves
                // indx at -1 and reports "No data was returned in file."
                int indx = -1;
                int max = 0;
                for (int i = 0; i < tbs.Length; i++) {
                    if (tbs[i].Rows.Count > max) {
                        max = tbs[i].Rows.Count;
                        indx = i;
                    }
                }
                
                if (indx >= 0) {
                    return tbs[indx];
                }
                else {
                    errors = "No data was returned in file.";
                }                
            }
            catch (Exception ex) {
                errors = ex.ToString();
            }

            return null;
        }

        /// <summary>Reads the data tables of a file, leaving out GPS columns</summary>
        public static DataTable[] ReadDataTables(string filename, bool datesasdouble, out string errors)
        {
            return ReadDataTables(filename, datesasdouble, false, out errors);
        }

        /// <summary>Reads a data table from a crumb trail, more flexible will handle more than one logged data</summary>
        public static DataTable[] ReadDataTables(string filename, bool datesasdouble, bool gpsok, out string errors)
        {
            errors = "";

            try
            {                
                // Both file names come from ChangeExtension, so the caller may pass either file or
                // a bare base name.
                string csvfn = System.IO.Path.ChangeExtension(filename, LOCJSONCSV);
                // The header is decoded as Windows-1252, while the CSV below uses
                // File.ReadAllText's default detection.
                string jsonraw = File.ReadAllText(System.IO.Path.ChangeExtension(filename, LOCJSONEXT), Encoding.GetEncoding(1252));
                string csvraw = File.ReadAllText(csvfn);
                
                LJH_Holder ljh = JsonConvert.DeserializeObject<LJH_Holder>(jsonraw);

                try {
                    // Fallback generator: take the header's "platform" value, or else join the
                    // distinct device generators with ", ". The duplicate test is a substring
                    // check on the joined text, so a generator contained in an earlier one is not
                    // added again. Any failure here is swallowed and leaves generator unchanged,
                    // which later yields a DataSource of "Unknown".
                    if (ljh.generator == null) {

                        JObject jobj = JObject.Parse(jsonraw);
                        if (jobj["platform"] != null) {                            
                            ljh.generator = jobj["platform"].ToString();
                        }
                        else {
                            string generator = "";
                            foreach (LJH_Set set in ljh.sets) {
                                foreach (LJH_Device d in set.devices) {
                                    if (!generator.Contains(d.generator)) {
                                        if (generator.Length > 0) {
                                            generator += ", ";
                                        }
                                        generator += d.generator;
                                    }
                                }
                            }

                            ljh.generator = generator;
                        }
                    }
                }
                catch {                    
                }

                // The base file name becomes the TableName and DataFileName of every table.
                string name = Path.GetFileNameWithoutExtension(filename);
                return ReadDataTables(ljh, csvraw, name, datesasdouble, gpsok, out errors);
            }
            catch (Exception e) {
                errors = e.ToString();
                return null;
            }
        }

        /// <summary>Does quick peek to return the number of sets in a file and allows if (NumSets==1) {Old school throw away extra info}</summary>
        public static int PeekNumSets(string filename)
        {
            try {
                // Reads only the header, with the default encoding, and counts its sets. A missing
                // file or unreadable JSON gives -1.
                return JsonConvert.DeserializeObject<LJH_Holder>(System.IO.File.ReadAllText(System.IO.Path.ChangeExtension(filename, LOCJSONEXT))).sets.Count();
            }
            catch (Exception) {                
            }
            return -1;
        }

        /// <summary>Read a data table from a crumb trail</summary>
        public static DataTable[] ReadDataTables(LJH_Holder ljh, string csvdata, string name, bool datesasdouble, out string errors)
        {
            return ReadDataTables(ljh, csvdata, name, datesasdouble, false, out errors);
        }

        /// <summary>
        /// Two passes. The first pass builds an empty table per set, in header order. The second
        /// pass fills those tables from the CSV text. A width mismatch or any exception discards
        /// every table already built.
        /// </summary>
        public static DataTable[] ReadDataTables(LJH_Holder ljh, string csvdata, string name, bool datesasdouble, bool gpsok, out string errors)
        {
            errors = "";

            try {

                List<DataTable> locationtables = new List<DataTable>();

                // Maps for set ids of tables
                Hashtable locations = new Hashtable();
                Hashtable locationsskip = new Hashtable();

                foreach (LJH_Set set in ljh.sets) {

                    // New list
                    List<int> skips = new List<int>();

                    DataTable dt = new DataTable(name);

                    // With datesasdouble the timestamp is stored as an OLE Automation date, so 1.0
                    // equals one day.
                    if (datesasdouble) {
                        dt.Columns.Add("Date Time", System.Type.GetType("System.Double"));
                    }
                    else {
                        dt.Columns.Add("Date Time", System.Type.GetType("System.DateTime"));
                    }
                    
                    bool isRepeat = false;

                    string colnames = "";
                    dt.ExtendedProperties.Add("Format_DateTime", "dd-MMM-yy hh:mm:ss tt");
                    dt.ExtendedProperties.Add("Format_Date Time", "dd-MMM-yy hh:mm:ss tt");
                    dt.ExtendedProperties.Add("DataFileName", name);

                    dt.ExtendedProperties.Add("DeviceInfo", JsonConvert.SerializeObject(set));

                    // The checks run in order and a later match overrides an earlier one. For
                    // example "dsxm downloader" first becomes DirectSenseXM and then DSXM Download
                    // Tool.
                    string source = "Unknown";
                    try {
                        string genid = ljh.generator.ToString();
                        if (genid.ToLower().Contains("mobile")) {
                            source = "GarreLio Mobile";
                        }

                        if (genid.ToLower().StartsWith("dsii")) {
                            source = "DirectSenseII";
                        }

                        if (genid.ToLower().StartsWith("dsxm")) {
                            source = "DirectSenseXM";
                        }

                        if (genid.ToLower().StartsWith("advanced")) {
                            source = "AdvancedSenseXM";
                        }

                        if (genid.ToLower().Contains("downloader")) {
                            source = "DSXM Download Tool";
                        }
                    } catch {
                    }

                    dt.ExtendedProperties.Add("DataSource", source);
                    if (ljh.description == null || ljh.description.Length == 0) {
                        dt.ExtendedProperties.Add("Description", "GarreLio Location data gathered with " + source);
                    } else {
                        dt.ExtendedProperties.Add("Description", ljh.description.ToString());
                    }                    

                    if (ljh.simulation) {
                        dt.ExtendedProperties.Add("Simulated", "true");
                    }

                    // Find if we need the short column names
                    foreach (LJH_Column column in set.columns) {
                        string param = column.sensor;
                        string unit = column.unit;
                        string name2 = param + " " + unit;
                        if (colnames.Contains(name2)) {
                            isRepeat = true;
                            break;
                        }

                        colnames += " ";
                        colnames += name2;
                    }

                    // cc is the position a column would take in a full row, where 0 is the date.
                    // Skipped GPS positions are therefore indexes into itemArray below.
                    int cc = 1;
                    foreach (LJH_Column column in set.columns) {

                        string serial = column.serialNumber;
                        string param = column.sensor;
                        string unit = column.unit;
                        string name2 = param + " " + unit;
                        int cd = column.code;

                        if (isRepeat) {
                            name2 = param + " " + unit + " (" + serial + ")";
                        }

                        // Appends '~' until the name is unique. This also keeps a sensor column
                        // from clashing with "Date Time", and keeps the Format_/Sensor_/Unit_ keys
                        // unique for ExtendedProperties.Add.
                        while (dt.Columns.Contains(name2)) {
                            name2 += "~";
                        }

                        bool add = true;
                        if (gpsok == false && Sensors.IsGPS(cd)) {
                            add = false;

                            // Add the column to the skip list but only when needed
                            skips.Add(cc);
                        }
                        cc++;

                        if (add) {
                            dt.Columns.Add(name2, System.Type.GetType("System.Double"));

                            // Display format such as "N2" when Sensors.DPsForSensor returns 2
                            // decimal places.
                            string fstr = "N" + Sensors.DPsForSensor(cd, column.unitCode).ToString();
                            dt.ExtendedProperties.Add("Format_" + name2, fstr);
                            dt.ExtendedProperties.Add("Sensor_" + name2, cd.ToString());
                            dt.ExtendedProperties.Add("Unit_" + name2, column.unitCode.ToString());
                        }
                    }

                    locationtables.Add(dt);
                    locations.Add(set.setID, dt);
                    locationsskip.Add(set.setID, skips);
                }

                // Parse csv standard String.SplitStringBySingleChar
                string[] rows = csvdata.Split(new[] { '\r', '\n' }, StringSplitOptions.RemoveEmptyEntries);
                foreach (string csvRow in rows) {      
                    
                    // I modified this to a minimum row width so we don't do areas of zero width (0,\r\n)
                    if (csvRow != null && csvRow.Length > 2) {
                        string[] data = csvRow.Split(',');
                        
                        // An id that is not in the header leaves t and skips null. The next access
                        // throws, and the catch returns null with the exception text.
                        int indx = int.Parse(data[0]);
                        DataTable t = (DataTable)locations[indx];
                        List<int> skips = (List<int>)locationsskip[indx];
                        
                        // width counts the timestamp plus every sensor field. Example: the row
                        // "3,<time>,1.5,2.0,9,4" has width 5. If one of its four sensor columns is
                        // GPS and dropped, 5 - 1 must equal the table's 4 columns (Date Time plus
                        // three).
                        int width = data.Length - 1;

                        // Allow skips for transparent, data excluded gps columns
                        if (gpsok || skips.Count == 0) {
                            if (width != t.Columns.Count) {
                                errors = "Column width mismatch";
                                return null;
                            }
                        }
                        else {
                            if (width - skips.Count() != t.Columns.Count) {
                                errors = "Column width mismatch";
                                return null;
                            }
                        }

                        var itemArray = new object[width];

                        DateTimeOffset DTO;
                        // DateTime.Parse only makes unreadable text throw; its value is replaced.
                        // DTO.DateTime keeps the clock time as written and drops the offset
                        // without converting to local time. Both parses use the current culture.
                        DateTime aa = DateTime.Parse(data[1]);
                        
                        DTO = DateTimeOffset.Parse(data[1]);
                        aa = DTO.DateTime;

                        if (datesasdouble) {
                            itemArray[0] = aa.ToOADate();
                        }
                        else {
                            itemArray[0] = aa;
                        }

                        // This is a hack since the dates in csv maybe shuffled
                        if (!t.ExtendedProperties.Contains("StartDateTime")) {
                            t.ExtendedProperties.Add("StartDateTime", aa.ToString("dd-MMM-yy hh:mm:ss tt"));                            
                        }

                        // Field i of the CSV goes to position i - 1 of the row, so data[2] fills
                        // column 1.
                        for (int i = 2; i < data.Length; i++) {
                            itemArray[i - 1] = SafeToDouble(data[i]);
                        }

                        // Included transparent columns or no skip columns
                        if (gpsok || skips.Count == 0) {
                            t.Rows.Add(itemArray);
                        }
                        else {

                            // Skip transparent columns from display
                            var copyArray = new object[itemArray.Length - skips.Count()];
                            int k = 0;
                            for (int i = 0; i < itemArray.Length; i++) {
                                if (!skips.Contains(i)) {
                                    copyArray[k++] = itemArray[i];
                                }
                            }

                            t.Rows.Add(copyArray);
                        }
                    }
                }

                // The tables are returned in header set order. A header with no sets gives null
                // with an empty errors string.
                if (locationtables.Count > 0) {
                    DataTable[] returns = new DataTable[locationtables.Count];
                    for (int i = 0; i < locationtables.Count; i++) {
                        returns[i] = locationtables[i];
                    }
                    return returns;                    
                }

                return null;
            }
            catch (Exception e) {
                errors = e.ToString();
            }
            return null;
        }
    }
}
