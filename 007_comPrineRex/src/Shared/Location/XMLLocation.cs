/*
 * Merges and reads location XML documents whose root carries name and site attributes, whose
 * header holds pid, startdatetime, deviceid, an optional description and a columns list, and whose
 * data element holds rows with ar, e and optional dt attributes and comma-separated readings as
 * text. MergeXMLFiles appends a supplementary document's rows to a source document, and when rows
 * may overlap it sorts them by elapsed time, drops duplicates and renumbers them. The readers load
 * input through AutoLoadXML and build DataTables whose ExtendedProperties repeat the header
 * metadata and split each sensor code into a sensor and a probe number. Each reader picks one
 * timestamp method from the first data row: either the row's dt attribute, or startdatetime plus e
 * seconds. TimeWeightedAverage depends on the 15-minute segment table built by
 * TimeWeightedAverageTable, and GetFileInfo reads back the properties that ReadDataTable writes.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Xml;
using System.Data;
using System.Data.Common;
using com.PrineRex.Utilities;
using System.Windows.Forms;
using Newtonsoft.Json;
using static System.Net.Mime.MediaTypeNames;
using com.PrineRex.Shared.Sensors;


namespace com.PrineRex.Shared.Location
{
    /// <summary>
    /// Only static helpers do work here; the instance constructor has no body, so creating an
    /// instance gives access to nothing beyond the static members.
    /// </summary>
    public class XMLLocation
    {
        public XMLLocation()
        {
        }

        /// <summary>
        /// The readers choose a value once from the first data row and then apply it to every later
        /// row in the same pass.
        /// </summary>
        public enum TimeStampMethod { Unknown, UseDateTimeAttribute, CalculateFromElapsed };

        /// <summary>
        /// Orders data-row nodes by their integer "e" attribute so MergeXMLFiles can sort merged
        /// rows into ascending elapsed time.
        /// </summary>
        public class RowNodeSorter : IComparer
        {
            public RowNodeSorter()
            {
            }

            /// <summary>
            /// With a = y and b = x, -1 comes back when x's e is smaller, so the order is
            /// ascending; e.g. e=30 against e=90 gives -1. A missing "e" attribute or a non-integer
            /// value throws, and ArrayList.Sort passes that exception on to the caller.
            /// </summary>
            int IComparer.Compare(object x, object y)
            {
                System.Xml.XmlNode a = (System.Xml.XmlNode)y;
                System.Xml.XmlNode b = (System.Xml.XmlNode)x;
                int val1 = int.Parse(a.Attributes["e"].Value);
                int val2 = int.Parse(b.Attributes["e"].Value);
                if (val2 < val1)
                    return (-1);
                if (val2 > val1)
                    return (1);
                return (0);
            }
        }

        /// <summary>
        /// Element and attribute names from the location XML. Some methods below use literals such
        /// as "header", "data", "e" and "name" instead of these constants, so changing a constant
        /// does not change those lookups.
        /// </summary>
        public const string xtag_name = "name";
        public const string xtag_site = "site";
        public const string xtag_location = "location";
        public const string xtag_header = "header";
        public const string xtag_data = "data";
        public const string xtag_columns = "columns";
        public const string xtag_column = "column";
        public const string xtag_rows = "rows";
        public const string xtag_label = "label";
        public const string xtag_count = "count";
        public const string xtag_pos = "pos";
        public const string xtag_width = "width";
        public const string xtag_dec = "dec";
        public const string xtag_unit = "unit";
        public const string xtag_sensor = "sensor";
        public const string xtag_deviceid = "deviceid";
        public const string xtag_crc32hex = "crc32hex";
        public const string xtag_startdatetime = "startdatetime";
        public const string xtag_pid = "pid";
        public const string xtag_fileversion = "fileversion";
        public const string xtag_description = "description";

        /// <summary>
        /// Per-row attribute names: dt is an optional absolute timestamp, ar is the absolute row
        /// index used by the merge, and e is the elapsed time in seconds from the header's
        /// startdatetime.
        /// </summary>
        public const string xtag_abbv_datetime_optional = "dt";
        public const string xtag_abbv_absrow = "ar";
        public const string xtag_abbv_row = "r";
        public const string xtag_abbv_elapsed = "e";

        /// <summary>
        /// Appends every data row from suppxmldata to srcxmldata. On success it writes the merged
        /// XML back through the ref parameter and saves to savexmlpath only when commit is true. It
        /// returns false with a message on a PID mismatch, a start-time mismatch or any exception;
        /// in those cases srcxmldata is left untouched and nothing is saved.
        /// </summary>
        public static bool MergeXMLFiles(ref string srcxmldata, string suppxmldata, string savexmlpath, bool commit, out string message, out string shortlocname, out string sitename)
        {
            message = ""; shortlocname = ""; sitename = "";
            XmlDocument srcx = new XmlDocument();
            XmlDocument suppx = new XmlDocument();
            bool overlap = false;
            try
            {
                srcx.LoadXml(srcxmldata);
                suppx.LoadXml(suppxmldata);

                #region HEADERS
                // Both documents must have a header element carrying a pid attribute; a missing
                // one throws, and the catch below turns that into a failed merge.
                XmlNode srcheader = srcx.DocumentElement["header"];
                XmlNode suppheader = suppx.DocumentElement["header"];
                // PIDs are compared after lowercasing, so "AB12" and "ab12" count as the same
                // file.
                if (suppheader.Attributes[xtag_pid].Value.ToLower().CompareTo(srcheader.Attributes[xtag_pid].Value.ToLower()) != 0)
                {
                    message = "File PID mismatch.";
                    return false;
                }
                // The name and site outputs come from the source document only and are set before
                // the start-time check, so they can be filled in even when the method returns
                // false.
                shortlocname = srcx.DocumentElement.Attributes[xtag_name].Value;
                sitename = srcx.DocumentElement.Attributes[xtag_site].Value;

                DateTime src_starttime = Parser.AutoDate(srcheader.Attributes[xtag_startdatetime].Value);
                #endregion

                #region DATA ROWS
                XmlNode srcdata = srcx.DocumentElement["data"];
                // Reads the source's last row index and the supplement's first row index; an empty
                // data element makes LastChild or FirstChild null and sends control to the catch.
                int lastsrcrow = int.Parse(srcdata.LastChild.Attributes[xtag_abbv_absrow].Value);

                XmlNode suppdata = suppx.DocumentElement["data"];
                int firstsuppdata = int.Parse(suppdata.FirstChild.Attributes[xtag_abbv_absrow].Value);

                DateTime supp_starttime = Parser.AutoDate(suppheader.Attributes[xtag_startdatetime].Value);

                // Rows only line up in time when both files count elapsed seconds from the same
                // start, so any difference rejects the merge.
                if (src_starttime != supp_starttime)
                {
                    message = "Start Date/Time mismatch";
                    return false;
                }

                // A commit always goes through the sort, de-duplicate and renumber pass below,
                // even when the row indexes do not overlap.
                if (commit) overlap = true;

                int prev = lastsrcrow;

                // For example, source rows ending at ar=120 and a supplement starting at ar=100
                // overlap, which forces re-sorting.
                if (firstsuppdata <= lastsrcrow)
                {
                    overlap = true;
                }
                foreach(XmlNode r in suppdata.ChildNodes)
                {
                    // ImportNode makes a deep copy owned by srcx; a node from suppx cannot be
                    // appended to srcx directly.
                    System.Xml.XmlNode imp = srcx.ImportNode(r, true);
                    srcdata.AppendChild(imp);
                    int absr = int.Parse(r.Attributes[xtag_abbv_absrow].Value);
                    // An ar value lower than the one before it shows the supplement is out of
                    // order in itself, and that also triggers the re-sort.
                    if (absr < prev)
                        overlap = true;
                    prev = absr;
                }
                int newrows = srcdata.ChildNodes.Count;
                // Writes the combined child count into the existing "rows" attribute; if the data
                // element has no such attribute, this throws and the merge fails.
                srcdata.Attributes[xtag_rows].Value = newrows.ToString();

                #region AUTOCHECK NUMBER OF ROWS
                bool shortset = false;
                // Sets fewer than 500 merged rows to keep per-row dt timestamps below; larger sets
                // have dt removed.
                if (newrows < 500) shortset = true;
                #endregion

                // Without overlap the appended rows keep their original ar and dt values, and the
                // file is not re-sorted.
                if(overlap)
                {
                    ArrayList filteredrows = new ArrayList();
                    foreach(XmlNode r in srcdata.ChildNodes)
                    {
                        filteredrows.Add(r);
                    }


                    // ArrayList.Sort is not stable, so when rows share an e value, the one that
                    // stays after de-duplication is not set by file order.
                    filteredrows.Sort(new RowNodeSorter());

                    // De-duplication only runs when there are more than 10 rows; with 10 or fewer,
                    // rows that share an elapsed time are all kept.
                    if (filteredrows.Count > 10)
                    {
                        int f_index = 1;
                        // Compares each row with the one before it and removes the later one when
                        // e matches. The index does not advance after a removal, so runs of equal
                        // rows collapse; e.g. e = 0, 60, 60, 60, 120 becomes 0, 60, 120.
                        do
                        {
                            System.Xml.XmlNode refnode = (System.Xml.XmlNode)filteredrows[f_index - 1];
                            System.Xml.XmlNode currnode = (System.Xml.XmlNode)filteredrows[f_index];
                            long refreltime = long.Parse(refnode.Attributes["e"].Value);
                            long currreltime = long.Parse(currnode.Attributes["e"].Value);
                            if(refreltime == currreltime)
                            {
                                filteredrows.RemoveAt(f_index);
                                continue;
                            }
                            else
                            {
                                f_index++;
                            }
                        }
                        while (f_index < filteredrows.Count);
                    }

                    // XmlElement.RemoveAll also removes the data element's attributes, which is
                    // why the rows attribute is created again after the loop.
                    srcdata.RemoveAll();
                    XmlNode newchild = null;
                    for (int i = 0; i < filteredrows.Count; i++)
                    {
                        newchild = srcdata.AppendChild((System.Xml.XmlNode)filteredrows[i]);
                        long relsecs = long.Parse(newchild.Attributes["e"].Value);
                        // Multiplying by 10,000,000 turns seconds into 100-ns ticks; e.g. e=90
                        // gives 900,000,000 ticks, which is 1 minute 30 seconds after the start.
                        TimeSpan ts = new TimeSpan(relsecs * 10 * 1000000);
                        DateTime dt = src_starttime + ts;
                        // Small sets get a fresh dt written as a 12-hour time with an AM/PM
                        // marker; any existing dt is overwritten so it matches the recomputed
                        // time.
                        if (shortset)
                        {
                            if (newchild.Attributes[xtag_abbv_datetime_optional] == null)
                            {
                                System.Xml.XmlAttribute dtatt = srcx.CreateAttribute(xtag_abbv_datetime_optional);
                                dtatt.Value = dt.ToString("dd-MMM-yy hh:mm:ss tt");
                                newchild.Attributes.Append(dtatt);
                            }
                            else
                            {
                                newchild.Attributes[xtag_abbv_datetime_optional].Value = dt.ToString("dd-MMM-yy hh:mm:ss tt");
                            }
                        }
                        else
                        {
                            // Large sets lose dt altogether, so readers fall back to computing
                            // times from e.
                            newchild.Attributes.RemoveNamedItem(XMLLocation.xtag_abbv_datetime_optional);
                        }

                        // Row indexes are renumbered from 0 in sorted order, so after the merge ar
                        // values run 0, 1, 2, … with no gaps.
                        newchild.Attributes[xtag_abbv_absrow].Value = i.ToString();
                    }
                    // Puts the rows attribute back with the count after de-duplication, which can
                    // be lower than the value written earlier.
                    System.Xml.XmlAttribute rowsatt = srcx.CreateAttribute(xtag_rows);
                    rowsatt.Value = filteredrows.Count.ToString();
                    srcdata.Attributes.Append(rowsatt);

                }

                #endregion

                // The merged text goes back to the caller whether or not it is saved.
                srcxmldata = srcx.OuterXml;
                if (commit)
                {
                    srcx.Save(savexmlpath);
                }
                return true;
            }
            catch(Exception exc)
            {
                // Any parse, attribute or save failure ends up here; srcxmldata has not been
                // reassigned at this point.
                message = "Unable to merge XML: " + exc.Message;
                return false;
            }
            finally
            {
                srcx = null;
                suppx = null;
            }
        }

        /// <summary>
        /// Treats a string that contains both '&lt;' and '&gt;' as XML text; any other string is
        /// taken as a file path.
        /// </summary>
        public static System.Xml.XmlDocument AutoLoadXML(string x)
        {
            System.Xml.XmlDocument d = new XmlDocument();
            if (x.IndexOf("<") >= 0 && x.IndexOf(">") >= 0)
            {
                //xml data
                d.LoadXml(x);
            }
            else
            {
                //file path
                try
                {
                    // The result of Load and any exception it throws are both ignored, because the
                    // next line parses the file again.
                    d.Load(x);
                }
                catch
                {
                }
                // LoadXml replaces whatever Load produced, so the document always comes from this
                // text, and a failure here goes back to the caller.
                d.LoadXml(FileUtils.ReadTextFromFile(x));
            }
            return d;
        }

        /// <summary>
        /// Loads the XML text or path and reads it into a table. If loading throws, the result is
        /// null and message stays empty; errors inside the table building are reported through
        /// message by the overload.
        /// </summary>
        public static DataTable ReadDataTable(string xmldata, bool datesasdouble, out string message)
        {
            message = "";
            try
            {
                return ReadDataTable(AutoLoadXML(xmldata), datesasdouble, out message);
            }
            catch
            {
                return null;
            }
        }

        /// <summary>
        /// Builds a table with a "Date Time" column followed by one double column per header
        /// column, and fills one row per data row. Rows that fail are counted in the "RowErrors"
        /// property and skipped. Failures outside the row loop return null, with the exception
        /// message, the inner exception text and the source joined into message without separators.
        /// </summary>
        public static DataTable ReadDataTable(System.Xml.XmlDocument srcx, bool datesasdouble, out string message)
        {
            message = "";
            try
            {
                System.Xml.XmlNode locationnode = srcx.DocumentElement;
                System.Xml.XmlNode headernode = srcx.DocumentElement["header"];

                // Parser.AutoDate reads the header start time that elapsed-second rows are offset
                // from.
                DateTime startDateTime = Parser.AutoDate(headernode.Attributes[xtag_startdatetime].Value);


                #region LOCATION INFO
                // The table is named after the root's name attribute, and that value is also
                // stored as DataFileName.
                DataTable filetable = new DataTable(locationnode.Attributes["name"].Value);
                if (datesasdouble)
                {
                    // With datesasdouble, timestamps are stored as OLE Automation dates (days
                    // since 30 Dec 1899) instead of DateTime values.
                    filetable.Columns.Add("Date Time", Type.GetType("System.Double"));
                }
                else
                {
                    filetable.Columns.Add("Date Time", Type.GetType("System.DateTime"));
                }
                // The second key matches the "Format_" + column-name pattern used for the sensor
                // columns, since the first column is called "Date Time".
                filetable.ExtendedProperties.Add("Format_DateTime", "dd-MMM-yy hh:mm:ss tt");
                filetable.ExtendedProperties.Add("Format_Date Time", "dd-MMM-yy hh:mm:ss tt");
                filetable.ExtendedProperties.Add("StartDateTime", startDateTime.ToString("dd-MMM-yy hh:mm:ss tt"));
                filetable.ExtendedProperties.Add("DataFileName", locationnode.Attributes["name"].Value);
                filetable.ExtendedProperties.Add("DataPath", locationnode.Attributes["site"].Value);
                filetable.ExtendedProperties.Add("DeviceID", headernode.Attributes["deviceid"].Value);
                filetable.ExtendedProperties.Add("PID", headernode.Attributes["pid"].Value);

                // The description attribute is optional; reading a missing one throws
                // NullReferenceException, and that is caught here to give an empty string.
                string descripstr = "";
                try
                {
                    descripstr = headernode.Attributes["description"].Value;
                }
                catch { descripstr = ""; }
                filetable.ExtendedProperties.Add("Description", descripstr);


                // Each header column becomes a table column in the same order as the
                // comma-separated values in each row, so value i is stored in table column i+1.
                foreach (XmlNode col in headernode["columns"].ChildNodes)
                {
                    string unitabbv = col.Attributes["unit"].Value;
                    string sensor = col.Attributes["sensor"].Value;
                    string dec = col.Attributes["dec"].Value;
                    string width = col.Attributes["width"].Value;

                    //units are 2500 per 
                    int actsensor = int.Parse(sensor);
                    // Sensor codes of 2500 and above pack a probe number into the code; e.g. 5003
                    // gives sensor 3 on probe 2, while 42 gives sensor 42 on probe 1.
                    int probenum = 1;

                    int testsenor = int.Parse(sensor);
                    if (testsenor >= 2500)
                    {
                        actsensor = testsenor % 2500;
                        probenum = testsenor / 2500;
                    }
  
                    // Column names have the form "label (probe)"; two header columns with the same
                    // label and probe throw DuplicateNameException and make the whole read return
                    // null.
                    string colname = col.Attributes["label"].Value + " (" + probenum.ToString() + ")";
                    filetable.Columns.Add(colname, Type.GetType("System.Double"));
                    // Builds a fixed-point format string from the dec attribute; e.g. dec " 2 "
                    // becomes "f2".
                    string fmt = "f";
                    fmt += dec.Trim();
                    string fmtname = "Format_" + colname;
                    filetable.ExtendedProperties.Add(fmtname, fmt);

                    fmtname = "Sensor_" + colname;
                    filetable.ExtendedProperties.Add(fmtname, actsensor.ToString());
                    fmtname = "ProbeID_" + colname;
                    filetable.ExtendedProperties.Add(fmtname, probenum.ToString());

                    fmtname = "Unit_" + colname;
                    filetable.ExtendedProperties.Add(fmtname, unitabbv);
                }
                #endregion

                int errorcount = 0;


                // Set on the first data row and not reconsidered afterwards.
                TimeStampMethod timer = TimeStampMethod.Unknown;
                DateTime lastdatetime = DateTime.MinValue;


                foreach (XmlNode r in srcx.DocumentElement["data"].ChildNodes)
                {
                    try
                    {
                        // If the first row has dt, every row is expected to have it; a later row
                        // without dt throws and is counted as an error instead of falling back to
                        // e.
                        if(timer == TimeStampMethod.Unknown)
                        {
                            if(r.Attributes[xtag_abbv_datetime_optional] != null)
                            {
                                timer = TimeStampMethod.UseDateTimeAttribute;
                            }
                            else
                            {
                                timer = TimeStampMethod.CalculateFromElapsed;
                            }
                        }


                        DataRow dr = filetable.NewRow();
                        DateTime readingdate;
                        if (timer == TimeStampMethod.UseDateTimeAttribute)
                        {
                            // Dates are read with Parser.AutoDate here, while GetAverages and
                            // GetLastRow use DateTime.Parse for the same attribute.
                            readingdate = com.PrineRex.Utilities.Parser.AutoDate(r.Attributes[xtag_abbv_datetime_optional].Value);
                        }
                        else
                        {
                            long reltime = long.Parse(r.Attributes["e"].Value);
                            // 10,000,000 ticks per second; e.g. e=3600 puts the reading one hour
                            // after startDateTime.
                            TimeSpan ts = new TimeSpan(reltime * 10000000);
                            readingdate = startDateTime + ts;
                        }

                        // Values are split on commas only; the count of pieces decides how many
                        // columns are filled.
                        string[] data = r.InnerText.Split(new char[] { ',' });

                        if (datesasdouble)
                        {
                            dr[0] = readingdate.ToOADate();
                        }
                        else
                        {
                            dr[0] = readingdate;
                        }

                        // Set before the values are parsed, so a row that later fails still moves
                        // EndDateTime to its time.
                        lastdatetime = readingdate;

                        // More values than header columns makes dr[i + 1] throw, and the row is
                        // dropped; fewer values leave the remaining cells DBNull.
                        for (int i = 0; i < data.Length; i++)
                        {
                            //parse value as double
                            double d = DoubleHelper.SafeToWolfCoreDouble(data[i]);
                            dr[i + 1] = d;
                        }
                        filetable.Rows.Add(dr);
                    }
                    catch
                    {
                        // Exceptions from a single row are only counted; the loop continues with
                        // the next row.
                        errorcount++;
                    }
                }

                filetable.ExtendedProperties.Add("RowErrors", errorcount.ToString());
                // EndDateTime is the time of the last row processed in document order, not the
                // largest time; with no usable rows it is DateTime.MinValue formatted as text.
                filetable.ExtendedProperties.Add("EndDateTime", lastdatetime.ToString("dd-MMM-yy hh:mm:ss tt"));

                return filetable;
            }
            catch (Exception exc)
            {
                message = exc.Message;
                if(exc.InnerException != null)
                {
                    message += exc.InnerException.ToString();
                }
                message += exc.Source;
            }
            return null;
        }

        /// <summary>
        /// Holds one 15-minute segment's bounds and per-column sums, counts and averages, all
        /// indexed the same way as the sensor columns. The lists are references, so the struct
        /// copies that foreach produces still update the same lists, but the DateTime fields cannot
        /// be changed through those copies.
        /// </summary>
        struct SegmentAverages
        {
            public DateTime segmentstart;
            public DateTime segmentend;
            public List<double> sums;
            public List<int> counts;
            public List<double> avg;
        }

        /// <summary>
        /// Splits the window into 15-minute segments and returns one row per segment with each
        /// sensor column's mean. Columns 0–3 hold the segment number, start, end and the largest
        /// sample count, and sensor columns start at index 4. Segments with no samples for a column
        /// get double.MinValue. Exceptions outside the row loop return null with the message set.
        /// </summary>
        private static DataTable TimeWeightedAverageTable(string x, DateTime windowstart, DateTime windowend, out string message)
        {

            DateTime lastrowtime = DateTime.MinValue;

            message = "";
            try
            {
                System.Xml.XmlDocument srcx = AutoLoadXML(x);
                System.Xml.XmlNode locationnode = srcx.DocumentElement;
                System.Xml.XmlNode headernode = srcx.DocumentElement["header"];

                DateTime startDateTime = Parser.AutoDate(headernode.Attributes[xtag_startdatetime].Value);


                #region LOCATION INFO
                DataTable filetable = new DataTable(locationnode.Attributes["name"].Value);

                filetable.Columns.Add("Segment Number", Type.GetType("System.Int32"));
                filetable.Columns.Add("Segment Start", Type.GetType("System.DateTime"));
                filetable.Columns.Add("Segment End", Type.GetType("System.DateTime"));

                filetable.Columns.Add("Avg Count", Type.GetType("System.Int32"));

                filetable.ExtendedProperties.Add("StartDateTime", startDateTime.ToString("dd-MMM-yy hh:mm:ss tt"));

                filetable.ExtendedProperties.Add("DataFileName", locationnode.Attributes["name"].Value);
                filetable.ExtendedProperties.Add("DataPath", locationnode.Attributes["site"].Value);
                filetable.ExtendedProperties.Add("DeviceID", headernode.Attributes["deviceid"].Value);
                filetable.ExtendedProperties.Add("PID", headernode.Attributes["pid"].Value);
                string descripstr = "";
                try
                {
                    descripstr = headernode.Attributes["description"].Value;
                }
                catch { descripstr = ""; }
                filetable.ExtendedProperties.Add("Description", descripstr);


                List<SegmentAverages> segmentlist = new List<SegmentAverages>();
                // The segment length is fixed at 15 minutes; TimeWeightedAverage divides the
                // window by the same 15.
                TimeSpan segmentsize = new TimeSpan(0, 15, 0);


                DateTime segmentstart = windowstart;
                bool isfirstsegment = true;
                // A do-while creates at least one segment, even when windowend is not after
                // windowstart.
                do
                {
                    SegmentAverages sa;
                    sa.segmentstart = segmentstart;
                    
                    if(isfirstsegment)
                    {
                        // Segments include their end and exclude their start, so the first start
                        // is pulled back 15 seconds so that a reading exactly at windowstart still
                        // counts; e.g. 08:00–08:45 gives (07:59:45, 08:15], (08:15, 08:30] and
                        // (08:30, 08:45].
                        sa.segmentstart -= new TimeSpan(0, 0, 15);
                        isfirstsegment = false;
                    }
                    // The end is computed from the unshifted start, so every segment ends on a
                    // 15-minute step from windowstart; a window of 08:00–08:50 gets a fourth
                    // segment ending at 09:00.
                    sa.segmentend = segmentstart + segmentsize;
                    sa.avg = new List<double>();
                    sa.counts = new List<int>();
                    sa.sums = new List<double>();
                    segmentstart += segmentsize;

                    segmentlist.Add(sa);
                } while (segmentstart < windowend);

                // One zero entry per header column is added to every segment before any rows are
                // read, so list index i lines up with table column 4 + i.
                foreach (XmlNode col in headernode["columns"].ChildNodes)
                {
                    //set blank values here so our merging of avgs and sums works later
                    foreach(SegmentAverages s in segmentlist)
                    {
                        s.sums.Add(0.0);
                        s.counts.Add(0);
                        s.avg.Add(0.0);
                    }


                    string unitabbv = col.Attributes["unit"].Value;
                    string sensor = col.Attributes["sensor"].Value;
                    string dec = col.Attributes["dec"].Value;
                    string width = col.Attributes["width"].Value;

                    //units are 2500 per 
                    int actsensor = int.Parse(sensor);
                    int probenum = 1;

                    int testsenor = int.Parse(sensor);
                    if (testsenor >= 2500)
                    {
                        actsensor = testsenor % 2500;
                        probenum = testsenor / 2500;
                    }

                    string colname = col.Attributes["label"].Value + " (" + probenum.ToString() + ")";
                    filetable.Columns.Add(colname, Type.GetType("System.Double"));
                    string fmt = "f";
                    fmt += dec.Trim();
                    string fmtname = "Format_" + colname;
                    filetable.ExtendedProperties.Add(fmtname, fmt);

                    fmtname = "Sensor_" + colname;
                    filetable.ExtendedProperties.Add(fmtname, actsensor.ToString());

                    fmtname = "ProbeID_" + colname;
                    filetable.ExtendedProperties.Add(fmtname, probenum.ToString());

                    fmtname = "Unit_" + colname;
                    filetable.ExtendedProperties.Add(fmtname, unitabbv);



                }

                #endregion

                // The first data row decides between dt and elapsed seconds for the whole pass, as
                // in ReadDataTable.
                TimeStampMethod timer = TimeStampMethod.Unknown;
                foreach (XmlNode r in srcx.DocumentElement["data"].ChildNodes)
                {
                    try
                    {
                        if (timer == TimeStampMethod.Unknown)
                        {
                            if (r.Attributes[xtag_abbv_datetime_optional] != null)
                            {
                                timer = TimeStampMethod.UseDateTimeAttribute;
                            }
                            else
                            {
                                timer = TimeStampMethod.CalculateFromElapsed;
                            }
                        }

                        DataRow dr = filetable.NewRow();
                        DateTime readingdate;
                        if (timer == TimeStampMethod.UseDateTimeAttribute)
                        {
                            readingdate = Parser.AutoDate(r.Attributes[xtag_abbv_datetime_optional].Value);
                        }
                        else
                        {
                            long reltime = long.Parse(r.Attributes["e"].Value);
                            TimeSpan ts = new TimeSpan(reltime * 10000000);
                            readingdate = startDateTime + ts;
                        }

                        foreach (SegmentAverages s in segmentlist)
                        {
                            // The segments do not overlap, so a reading adds to at most one
                            // segment; readings outside all segments are ignored.
                            if(readingdate > s.segmentstart && readingdate <= s.segmentend)
                            {
                                //within our window we want to record our value and its time.
                                string[] data = r.InnerText.Split(new char[] { ',' });
                                // Records the last in-window reading in document order, which
                                // becomes EndDateTime.
                                lastrowtime = readingdate;
                                // More values than header columns throws partway through the loop;
                                // the values before that point stay in the sums, and the exception
                                // is swallowed below.
                                for (int i = 0; i < data.Length; i++)
                                {
                                    double d = DoubleHelper.SafeToWolfCoreDouble(data[i]);
                                    s.sums[i] += d;
                                    s.counts[i] += 1;
                                }
                            }
                        }

                        
                    }
                    catch
                    {
                        
                    }
                }
                filetable.ExtendedProperties.Add("EndDateTime", lastrowtime.ToString("dd-MMM-yy hh:mm:ss tt"));

                // Segment numbers start at 0, which TimeWeightedAverage compares against its count
                // of whole segments.
                int avgindex = 0;
                foreach (SegmentAverages s in segmentlist)
                {
                    DataRow dr = filetable.NewRow();
                    dr[0] = avgindex++;
                    dr[1] = s.segmentstart;
                    dr[2] = s.segmentend;
                    int maxsamples = 0;
                    // Columns.Count - 4 is the number of sensor columns, matching the length of
                    // each segment's lists.
                    for (int i = 0;  i < filetable.Columns.Count - 4; i++)
                    {
                        try
                        {
                            // For example, a column with sums 60.0 over 4 samples stores 15.0 and
                            // can raise the segment's Avg Count to 4.
                            if(s.counts[i] > 0)
                            {
                                s.avg[i] = s.sums[i] / s.counts[i];
                                if(s.counts[i] > maxsamples)
                                {
                                    maxsamples = s.counts[i];
                                }
                            }
                            else
                            {
                                // double.MinValue marks a column with no samples in the segment;
                                // TimeWeightedAverage treats this marker as a zero contribution.
                                s.avg[i] = double.MinValue;
                            }
                        }
                        catch
                        {
                            s.avg[i] = double.MinValue;
                        }
                        dr[4 + i] = s.avg[i];
                    }
                    // Avg Count is the largest sample count across all sensor columns, not the
                    // count for any one column.
                    dr[3] = maxsamples;
                    filetable.Rows.Add(dr);
                }
                return filetable;
            }
            catch (Exception exc)
            {
                message = exc.Message;
            }
            return null;
        }

        /// <summary>
        /// Averages one sensor column over the 15-minute segments of the window, returning
        /// double.MinValue with a message on failure. target is matched as a case-insensitive
        /// substring of the column name, so an empty target matches the first sensor column.
        /// </summary>
        public static double TimeWeightedAverage(string x, string target, DateTime windowstart, DateTime windowend, out string message)
        {
            message = "";
            try
            {
                // Any message from building the table is replaced by the text below when no table
                // is produced.
                DataTable dt = TimeWeightedAverageTable(x, windowstart, windowend, out message);
                target = target.ToLower().Trim();
                if (dt == null || dt.Rows.Count == 0)
                {
                    message = "Unable to produce table.";
                    return double.MinValue;
                }

                TimeSpan twmwindow = windowend - windowstart;

                int numsegments = 0;

                double modsum = 0;

                // The cast applies to TotalMinutes before the integer division, so only whole
                // segments count; e.g. a 50-minute window gives 3 and a 10-minute window gives 0.
                int maxavgcount = (int)twmwindow.TotalMinutes / 15;


                bool foundtarget = false;

                foreach (DataRow dr in dt.Rows)
                {
                    int count = (int)dr["Avg Count"];
                    int segnum = (int)dr["Segment Number"];
                    double value = double.MinValue;
                    // Takes the first sensor column whose lowercased name contains target; with
                    // columns "Temp (1)" and "Temp (2)", the target "temp" always picks probe 1.
                    for (int i = 4; i < dt.Columns.Count; i++)
                    {
                        if(dt.Columns[i].ColumnName.ToLower().IndexOf(target) >= 0)
                        {
                            foundtarget = true;
                            value = (double)dr[i];
                            break;
                        }
                    }
                    // A segment adds its mean only when Avg Count is above 1 and the target column
                    // has data; segments numbered at or beyond maxavgcount are left out of the sum
                    // and the divisor.
                    if (count > 1 && value != double.MinValue)
                    {
                        if (segnum < maxavgcount)
                        {
                            modsum += value;
                            numsegments += 1;
                        }
                    }
                    else
                    {
                        // A counted segment without enough data still adds to the divisor with a
                        // value of zero, which pulls the result down; e.g. means 10, 12, (one
                        // sample) and 14 over four segments give (10+12+0+14)/4 = 9.
                        if (segnum < maxavgcount)
                        {
                            modsum += 0;
                            numsegments += 1;
                        }
                        else
                        {
                            modsum += 0;
                        }
                    }
                }

                // This check comes after the loop, so a missing column returns this error even
                // though every segment was counted as zero.
                if(!foundtarget)
                {
                    message = "Unable to find target column!";
                    return double.MinValue;
                }

                // Happens when the window is shorter than 15 minutes, because maxavgcount is then
                // 0.
                if (numsegments == 0)
                {
                    message = "Insufficient data";
                    return double.MinValue;
                }
                return modsum / numsegments;
            }
            catch (Exception exc)
            {
                message = exc.Message;
            }
            return double.MinValue;
        }

        /// <summary>
        /// Returns a table with exactly one row holding each sensor column's mean over readings
        /// with windowstart ≤ time ≤ windowend, or double.MinValue for columns with no readings.
        /// lastrowtime gets the latest in-window time and datacount the largest per-column sample
        /// count. Exceptions outside the row loop return null with message set.
        /// </summary>
        public static DataTable GetAverages(string x, DateTime windowstart, DateTime windowend, out DateTime lastrowtime, out string message, out int datacount)
        {
            lastrowtime = DateTime.MinValue;

            message = "";
            datacount = 0;
            try
            {
                System.Xml.XmlDocument srcx = AutoLoadXML(x);
                System.Xml.XmlNode locationnode = srcx.DocumentElement;
                System.Xml.XmlNode headernode = srcx.DocumentElement["header"];

                DateTime startDateTime = Parser.AutoDate(headernode.Attributes[xtag_startdatetime].Value);


                #region LOCATION INFO
                DataTable filetable = new DataTable(locationnode.Attributes["name"].Value);

                filetable.ExtendedProperties.Add("StartDateTime", startDateTime.ToString("dd-MMM-yy hh:mm:ss tt"));

                filetable.ExtendedProperties.Add("DataFileName", locationnode.Attributes["name"].Value);
                filetable.ExtendedProperties.Add("DataPath", locationnode.Attributes["site"].Value);
                filetable.ExtendedProperties.Add("DeviceID", headernode.Attributes["deviceid"].Value);
                filetable.ExtendedProperties.Add("PID", headernode.Attributes["pid"].Value);
                string descripstr = "";
                try
                {
                    descripstr = headernode.Attributes["description"].Value;
                }
                catch { descripstr = ""; }
                filetable.ExtendedProperties.Add("Description", descripstr);


                // Running sums and counts, one entry per header column, in the same order as the
                // row values and the table columns.
                List<double> sumavghlder = new List<double>();
                List<int> counthlder = new List<int>();
                foreach (XmlNode col in headernode["columns"].ChildNodes)
                {
                    sumavghlder.Add(0.0);
                    counthlder.Add(0);


                    string unitabbv = col.Attributes["unit"].Value;
                    string sensor = col.Attributes["sensor"].Value;
                    string dec = col.Attributes["dec"].Value;
                    string width = col.Attributes["width"].Value;

                    //units are 2500 per 
                    int actsensor = int.Parse(sensor);
                    int probenum = 1;

                    int testsenor = int.Parse(sensor);
                    if (testsenor >= 2500)
                    {
                        actsensor = testsenor % 2500;
                        probenum = testsenor / 2500;
                    }

                    // Column names use the "label (probe)" form, the same as ReadDataTable.
                    string colname = col.Attributes["label"].Value + " (" + probenum.ToString() + ")";
                    filetable.Columns.Add(colname, Type.GetType("System.Double"));
                    string fmt = "f";
                    fmt += dec.Trim();
                    string fmtname = "Format_" + colname;
                    filetable.ExtendedProperties.Add(fmtname, fmt);

                    fmtname = "Sensor_" + colname;
                    filetable.ExtendedProperties.Add(fmtname, actsensor.ToString());

                    fmtname = "ProbeID_" + colname;
                    filetable.ExtendedProperties.Add(fmtname, probenum.ToString());

                    fmtname = "Unit_" + colname;
                    filetable.ExtendedProperties.Add(fmtname, unitabbv);
                }

                #endregion

                TimeStampMethod timer = TimeStampMethod.Unknown;
                foreach (XmlNode r in srcx.DocumentElement["data"].ChildNodes)
                {
                    try
                    {
                        if (timer == TimeStampMethod.Unknown)
                        {
                            if (r.Attributes[xtag_abbv_datetime_optional] != null)
                            {
                                timer = TimeStampMethod.UseDateTimeAttribute;
                            }
                            else
                            {
                                timer = TimeStampMethod.CalculateFromElapsed;
                            }
                        }

                        DateTime readingdate;
                        if (timer == TimeStampMethod.UseDateTimeAttribute)
                        {
                            // Reads dt with DateTime.Parse, so how the text is interpreted depends
                            // on the current culture.
                            readingdate = DateTime.Parse(r.Attributes[xtag_abbv_datetime_optional].Value);
                        }
                        else
                        {
                            long reltime = long.Parse(r.Attributes["e"].Value);
                            TimeSpan ts = new TimeSpan(reltime * 10000000);
                            readingdate = startDateTime + ts;
                        }
                        //if our reading is in window record our data
                        if(readingdate >= windowstart && readingdate <= windowend)
                        {
                            // Both ends of the window are inclusive here, unlike the segments in
                            // TimeWeightedAverageTable.
                            string[] stringvalues = r.InnerText.Split(new char[] { ',' });

                            //record the last row used in the average
                            if (readingdate > lastrowtime)
                            {
                                // Keeps the largest in-window time rather than the last one in
                                // document order.
                                lastrowtime = readingdate;
                            }
                            // Extra values beyond the header columns throw and are swallowed;
                            // values before them have already been added to the sums.
                            for (int i = 0; i < stringvalues.Length; i++)
                            {
                                double d = DoubleHelper.SafeToWolfCoreDouble(stringvalues[i]);
                                sumavghlder[i] += d;
                                counthlder[i]++;
                            }
                        }


                    }
                    catch
                    {
                    }
                }

                filetable.ExtendedProperties.Add("EndDateTime", lastrowtime.ToString("dd-MMM-yy hh:mm:ss tt"));

                
                DataRow dr = filetable.NewRow();
                // There are no timestamp columns here, so table column i maps straight to list
                // index i.
                for (int i = 0; i < filetable.Columns.Count; i++)
                {
                    try
                    {
                        if(counthlder[i] > 0)
                        {
                            dr[i] = sumavghlder[i] / counthlder[i];
                            if(counthlder[i] > datacount)
                            {
                                datacount = counthlder[i];
                            }
                            // A per-column sample count is stored as "Counts_<column name>" only
                            // for columns that had readings.
                            filetable.ExtendedProperties.Add("Counts_" + filetable.Columns[i].ColumnName, counthlder[i].ToString());
                        }
                        else
                        {
                            dr[i] = double.MinValue;
                        }
                    }
                    catch
                    {
                        dr[i] = double.MinValue;
                    }
                }
                filetable.Rows.Add(dr);
                return filetable;
            }
            catch (Exception exc)
            {
                message = exc.Message;
            }
            return null;
        }

        /// <summary>
        /// Returns a table with the same layout as ReadDataTable but filled from the last data row
        /// only; an empty data element gives a table with no rows and RowErrors 0.
        /// </summary>
        public static DataTable GetLastRow(string x, bool datesasdouble, out string message)
        {
            message = "";
            try
            {
                System.Xml.XmlDocument srcx = AutoLoadXML(x);
                System.Xml.XmlNode locationnode = srcx.DocumentElement;
                System.Xml.XmlNode headernode = srcx.DocumentElement["header"];

                // The start time is read with DateTime.Parse here, not Parser.AutoDate as in the
                // other readers.
                DateTime startDateTime = DateTime.Parse(headernode.Attributes[xtag_startdatetime].Value);


                #region LOCATION INFO
                DataTable filetable = new DataTable(locationnode.Attributes["name"].Value);

                if (datesasdouble)
                {
                    filetable.Columns.Add("Date Time", Type.GetType("System.Double"));
                }
                else
                {
                    filetable.Columns.Add("Date Time", Type.GetType("System.DateTime"));
                }



                filetable.ExtendedProperties.Add("Format_DateTime", "dd-MMM-yy hh:mm:ss tt");
                filetable.ExtendedProperties.Add("Format_Date Time", "dd-MMM-yy hh:mm:ss tt");




                filetable.ExtendedProperties.Add("StartDateTime", startDateTime.ToString("dd-MMM-yy hh:mm:ss tt"));

                filetable.ExtendedProperties.Add("DataFileName", locationnode.Attributes["name"].Value);
                filetable.ExtendedProperties.Add("DataPath", locationnode.Attributes["site"].Value);
                filetable.ExtendedProperties.Add("DeviceID", headernode.Attributes["deviceid"].Value);
                filetable.ExtendedProperties.Add("PID", headernode.Attributes["pid"].Value);
                string descripstr = "";
                try
                {
                    descripstr = headernode.Attributes["description"].Value;
                }
                catch { descripstr = ""; }
                filetable.ExtendedProperties.Add("Description", descripstr);


                foreach (XmlNode col in headernode["columns"].ChildNodes)
                {
                    string colname = col.Attributes["label"].Value;
                    string unitabbv = col.Attributes["unit"].Value;
                    string sensor = col.Attributes["sensor"].Value;
                    string dec = col.Attributes["dec"].Value;
                    string width = col.Attributes["width"].Value;

                    //units are 2500 per 
                    int actsensor = int.Parse(sensor);
                    int probenum = 1;

                    int testsenor = int.Parse(sensor);
                    if (testsenor >= 2500)
                    {
                        actsensor = testsenor % 2500;
                        probenum = testsenor / 2500;
                    }

                    // Column names here have no space before the parenthesis, e.g. "Temp(1)"
                    // instead of "Temp (1)", so names and property keys do not match those from
                    // the other readers.
                    colname = colname + "(" + probenum.ToString() + ")";
                    string fmt = "f";
                    fmt += dec.Trim();
                    string fmtname = "Format_" + colname;
                    filetable.ExtendedProperties.Add(fmtname, fmt);

                    fmtname = "Sensor_" + colname;
                    filetable.ExtendedProperties.Add(fmtname, actsensor.ToString());

                    fmtname = "ProbeID_" + colname;
                    filetable.ExtendedProperties.Add(fmtname, probenum.ToString());

                    fmtname = "Unit_" + colname;
                    filetable.ExtendedProperties.Add(fmtname, unitabbv);

                    // The column is added after its properties, so a repeated label and probe
                    // fails first on the duplicate ExtendedProperties key and the whole call
                    // returns null.
                    filetable.Columns.Add(colname, Type.GetType("System.Double"));
                }

                #endregion

                int errorcount = 0;


                TimeStampMethod timer = TimeStampMethod.Unknown;
                DateTime lastdatetime = DateTime.MinValue;

                // The timestamp method is decided from this single row alone.
                XmlNode r = srcx.DocumentElement["data"].LastChild;
                if (r != null)
                {
                    try
                    {
                        if (timer == TimeStampMethod.Unknown)
                        {
                            if (r.Attributes[xtag_abbv_datetime_optional] != null)
                            {
                                timer = TimeStampMethod.UseDateTimeAttribute;
                            }
                            else
                            {
                                timer = TimeStampMethod.CalculateFromElapsed;
                            }
                        }
                        DataRow dr = filetable.NewRow();
                        DateTime readingdate;
                        if (timer == TimeStampMethod.UseDateTimeAttribute)
                        {
                            readingdate = DateTime.Parse(r.Attributes[xtag_abbv_datetime_optional].Value);
                        }
                        else
                        {
                            long reltime = long.Parse(r.Attributes["e"].Value);
                            TimeSpan ts = new TimeSpan(reltime * 10000000);
                            readingdate = startDateTime + ts;
                        }
                        string[] data = r.InnerText.Split(new char[] { ',' });

                        if (datesasdouble)
                        {
                            dr[0] = readingdate.ToOADate();
                        }
                        else
                        {
                            dr[0] = readingdate;
                        }

                        lastdatetime = readingdate;

                        for (int i = 0; i < data.Length; i++)
                        {
                            //parse value as double
                            double d = DoubleHelper.SafeToAutoDouble(data[i]);
                            // Values are converted with DoubleHelper.SafeToAutoDouble, while the
                            // other readers use SafeToWolfCoreDouble.
                            dr[i + 1] = d;
                        }
                        filetable.Rows.Add(dr);
                    }
                    catch
                    {
                        errorcount++;
                    }
                }

                filetable.ExtendedProperties.Add("RowErrors", errorcount.ToString());
                filetable.ExtendedProperties.Add("EndDateTime", lastdatetime.ToString("dd-MMM-yy hh:mm:ss tt"));

                return filetable;
            }
            catch (Exception exc)
            {
                message = exc.Message;
                if (exc.InnerException != null)
                {
                    message += exc.InnerException.ToString();
                }
                message += exc.Source;
            }
            return null;
        }
        /// <summary>
        /// Reads a file's metadata by running the full ReadDataTable and copying its
        /// ExtendedProperties into the outputs. It returns false if ReadDataTable returns null or
        /// any read fails, and outputs already set before the failure keep their values.
        /// </summary>
        public static bool GetFileInfo(string x, out string shortname, out string sitename, out DateTime start, out DateTime end, out int numrows, out string DeviceID, out string description)
        {
            DeviceID = "";
            numrows = 0;
            start = DateTime.MinValue;
            end = DateTime.MinValue;

            shortname = "";
            sitename = "";
            description = "";
            try
            {
                string retmessage = "";
                // ReadDataTable's message is discarded; a null table makes the next line throw,
                // and the method returns false.
                System.Data.DataTable dtx = ReadDataTable(x, false, out retmessage);

                // Counts only rows that parsed; rows that failed are excluded.
                numrows = dtx.Rows.Count;

                if (dtx.ExtendedProperties.Contains("DeviceID"))
                {
                    DeviceID = dtx.ExtendedProperties["DeviceID"].ToString();
                }
                if (dtx.ExtendedProperties.Contains("DataFileName"))
                {
                    shortname = dtx.ExtendedProperties["DataFileName"].ToString();
                }
                if (dtx.ExtendedProperties.Contains("DataPath"))
                {
                    sitename = dtx.ExtendedProperties["DataPath"].ToString();
                }
                if (dtx.ExtendedProperties.Contains("StartDateTime"))
                {
                    // The start and end times come back from strings formatted to whole seconds,
                    // so any sub-second part is lost, and a string that cannot be parsed makes the
                    // method return false.
                    start = DateTime.Parse(dtx.ExtendedProperties["StartDateTime"].ToString());
                }
                if (dtx.ExtendedProperties.Contains("EndDateTime"))
                {
                    end = DateTime.Parse(dtx.ExtendedProperties["EndDateTime"].ToString());
                }
                if (dtx.ExtendedProperties.Contains("Description"))
                {
                    description = dtx.ExtendedProperties["Description"].ToString();
                }
                return true;
            }
            catch
            {
                return false;
            }
        }
    }
}
