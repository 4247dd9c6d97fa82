/*
 * Merges several location data files onto one time base, or overlays the days of one file, and
 * returns a DataTable whose first column is renamed Time. Every comparison uses time of day only:
 * NormalizeDate moves a value's hour, minute and second onto the date held in _normaldate, which
 * each public method sets from its data before comparing. Each merge resets the row counters that
 * DumpRows, AddRows and ResultsStats read back. MergeFiles_V2 matches rows through FindRow and
 * BinarySearch, while MergeFilesOLD averages each interval through AvgValue.
 */
using System;
using System.Collections;
using System.Data;
using System.Windows.Forms;
using com.PrineRex.Shared;
using com.PrineRex.Shared.Location;
using com.PrineRex.Utilities;

namespace com.PrineRex.FileLocation
{
    public class Composite
    {
        #region Private Data

        /// <summary>
        /// Receives the exceptions caught by the merge methods and the time-stamp mismatch in
        /// FilterAndOverlay.
        /// </summary>
        ErrorLogger _logger;
        // Informational messages generated during merge
        int _dumprows;
        /// <summary>
        /// Count of composite rows written by the last merge.
        /// </summary>
        int _newdatarows;
        /// <summary>
        /// AvgValue raises this when more than one row fell in an interval.
        /// </summary>
        int _averagedvalues;
        /// <summary>
        /// AvgValue raises this when exactly one row fell in an interval.
        /// </summary>
        int _singletons;
        string _timeperiod;
        /// <summary>
        /// Date that NormalizeDate stamps onto every time of day. Its starting value is the
        /// construction time until a merge or overlay replaces it.
        /// </summary>
        DateTime _normaldate = DateTime.Now;

        #endregion
        #region Public Properties

        public int DumpRows
        {
            get { return _dumprows; }
        }

        public int AddRows
        {
            get { return _newdatarows; }
        }

        public string ResultsTimeInfo
        {
            get { return _timeperiod; }
        }

        /// <summary>
        /// The returned text carries only the created and skipped row counts from the last merge.
        /// </summary>
        public string ResultsStats
        {
            get {
                try {
                    double n = _averagedvalues;
                    double d2 = _singletons;
                    double stat2 = n / (n + d2);
                    stat2 *= 100.0;
                    stat2 = Math.Round(stat2, 1);
                    string stat = stat2.ToString() + "%";
                }
                catch {
                }
                return _newdatarows.ToString() + " data rows were created. " + _dumprows.ToString() +
                       " rows were skipped.";
            }
        }

        #endregion
        #region Constructor

        public Composite(ErrorLogger logger)
        {
            _logger = logger;
        }

        #endregion
        #region Private Methods

        /// <summary>
        /// Wraps BinarySearch over the whole table and returns the matched row, or null when
        /// nothing lies within the threshold or the search throws.
        /// </summary>
        private DataRow FindRow(DateTime target, DataTable table, double threshold, bool nodate)
        {
            try {
                int id = BinarySearch(target, 0, table.Rows.Count - 1, table, threshold, nodate);
                if (id >= 0) {
                    return table.Rows[id];
                }
            }
            catch (Exception) {
            }
            return null;
        }

        /// <summary>
        /// Find the row with in a datatable (knowing DateTime column!,SORTED ON DATETIME)
        /// returns -1 if not found
        /// </summary>
        protected int BinarySearch(DateTime target, int start, int end, DataTable table, double threshold,
            bool nodate)
        {
            try {
                // Example with start 0 and end 9: bisect is 4. If the target is later, the next
                // range is 5 to 9, and otherwise it is 0 to 3.
                int range = end - start;
                int bisect = start + range / 2;
                if (bisect < start) bisect = start;
                if (bisect > end) bisect = end;
                // Column 0 must hold DateTime values sorted ascending, after normalization when
                // nodate is set.
                DateTime datacontainer = (DateTime)table.Rows[bisect][0];
                DateTime datac = datacontainer;
                if (nodate) {
                    datac = NormalizeDate(datacontainer);
                }
                // The threshold is in seconds and is strict. With threshold 30, a target of
                // 10:00:00 matches a row at 10:00:20 but not one at 10:00:30.
                if (Math.Abs((target - datac).TotalSeconds) < threshold) {
                    return bisect;
                }
                if (end == start) {
                    return -1;
                }
                // The probed row is left out of the next range, so every row can be reached.
                if (target > datac) {
                    return BinarySearch(target, bisect + 1, end, table, threshold, nodate);
                }
                else {
                    // Math.Max keeps end from dropping below start when bisect equals start, so
                    // the range never becomes inverted.
                    return BinarySearch(target, start, Math.Max(start, bisect - 1), table, threshold, nodate);
                }
            }
            catch {
                // An empty table gives end -1, which makes bisect -1. Rows[-1] throws, so an empty
                // table also returns -1.
                return -1;
            }
        }

        /// <summary>
        /// Return integrated average in a datattable over a given time range
        /// </summary>
        private double AvgValue(DateTime targetMin, DateTime targetMax, DataTable table, string colname)
        {
            // Scans from the first row and averages column colname over the rows whose normalized
            // time lies in the half-open range from targetMin to targetMax.
            int count = 0;
            double summedvalue = 0.0;
            for (int row = 0; row < table.Rows.Count; row++) {
                DateTime date = (DateTime)table.Rows[row][0];
                // Normalizing here lets the range bounds, which are already normalized, be
                // compared with rows from any date.
                date = NormalizeDate(date);
                if ((date >= targetMin) && (date < targetMax)) {
                    // The cast requires a non-null double, so a DBNull cell throws out to the
                    // caller's catch.
                    double value = (double)table.Rows[row][colname];
                    summedvalue += value;
                    count++;
                }
                // Stopping at the first row at or past targetMax relies on the table being in
                // ascending time order.
                if (date >= targetMax) {
                    break;
                }
            }
            if (count > 0) {
                if (count == 1) {
                    _singletons++;
                }
                else {
                    _averagedvalues++;
                }
                // Example: the values 1.0, 2.0 and 4.0 in range give 7 / 3, which rounds to
                // 2.3333.
                return (Math.Round(summedvalue / count, 4));
            }
            else {
                // Double.MinValue is the sentinel the caller tests for "no data in this interval".
                return Double.MinValue;
            }
        }

        /// <summary>
        /// Example: if _normaldate falls on day D, an input of 23:15:07 on any day becomes D at
        /// 23:15:07. Fractions of a second are dropped.
        /// </summary>
        public DateTime NormalizeDate(DateTime datadate)
        {
            DateTime dateNormalized = new DateTime(_normaldate.Year, _normaldate.Month, _normaldate.Day,
                datadate.Hour, datadate.Minute, datadate.Second);
            return dateNormalized;
        }

        #endregion
        #region New Mining Applications methods

        /// <summary>
        /// Merge a list of data files onto a common timebase
        /// Change info: Average the data over the time interval and create ONE data point per interval
        /// instead of using non-averaged data. Remove timeranges if no overlapping data found in range!
        /// Date is forced to be 1900-01-01 (!! except for date range)
        /// </summary>
        public DataTable MergeFilesOLD(string[] files, string colname, string title, TimeSpan span,
            out string errormessage)
        {
            // Counters restart on every call, so the properties describe only the latest merge.
            errormessage = "";
            _dumprows = 0;
            _newdatarows = 0;
            _averagedvalues = 0;
            _singletons = 0;
            try {
                // Assume a fixed interval for now
                // Pick a interval in X minutes
                int numfiles = files.Length;
                DataTable[] tables = new DataTable[numfiles];
                DataTable compositetable = new DataTable(title);
                compositetable.Columns.Add("DateTime", Type.GetType("System.DateTime"));
                for (int i = 0; i < numfiles; i++) {
                    string name = DirectoryRelated.GetLocationName(files[i]);
                    // One double column per file, named from the column name and the file's
                    // location name, in the same order as files.
                    compositetable.Columns.Add(colname + " [" + name + "]", Type.GetType("System.Double"));
                }
                // Find overlapping time range
                DateTime earliststart = DateTime.Now;
                DateTime latestend = DateTime.Now;
                Location readlocation = new Location();
                // The overlap runs from the latest start to the earliest end over all files.
                // Example: file A covers 08:00 to 17:00 and file B covers 09:30 to 16:00, so the
                // overlap is 09:30 to 16:00.
                for (int i = 0; i < numfiles; i++) {
                    tables[i] = readlocation.SafeReadSingleDataTable(files[i]);
                    TimeSpan throwspan;
                    DataRelated.TableDateAndSpan(tables[i], out DateTime datamin, out DateTime datamax,
                        out throwspan);
                    datamin = NormalizeDate(datamin);
                    datamax = NormalizeDate(datamax);
                    if (i == 0) {
                        earliststart = datamin;
                    }
                    if (i == 0) {
                        latestend = datamax;
                    }
                    if (datamax < latestend) {
                        latestend = datamax;
                    }
                    if (datamin > earliststart) {
                        earliststart = datamin;
                    }
                }
                // No overlap exists when one file ends, by time of day, before another begins.
                if (earliststart > latestend) {
                    errormessage = "Could not find an overlapping time.";
                    return null;
                }
                _timeperiod = earliststart.ToShortTimeString() + " to " + latestend.ToShortTimeString();
                // Use normalized date
                for (int unit = 0; unit < numfiles; unit++) {
                    DataRelated.TableDateAndSpan(tables[unit], out DateTime datamin, out DateTime datamax,
                        out TimeSpan sp);
                    _normaldate = datamin;
                    if (unit == 0 || (datamin < _normaldate)) {
                        _normaldate = datamin;
                    }
                }
                // Add extended fields to composite
                foreach (object o in tables[0].ExtendedProperties.Keys) {
                    compositetable.ExtendedProperties.Add(o, tables[0].ExtendedProperties[o]);
                }
                // normalize time using normal Date
                DateTime start = NormalizeDate(earliststart);
                DateTime finish = NormalizeDate(earliststart + span);
                DateTime maxdateavg = NormalizeDate(latestend);
                ArrayList list = new ArrayList();
                bool failedrow = false;
                // Example with a 15-minute span over 09:30 to 10:00: the intervals 09:30 to 09:45
                // and 09:45 to 10:00 are built, then finish reaches 10:15 and the loop stops.
                while (finish <= maxdateavg) {
                    // find matching times in list of tables
                    failedrow = false;
                    double[] values = new double[numfiles];
                    for (int f = 0; f < numfiles; f++) {
                        // if not found leave blank and flag as not added
                        values[f] = AvgValue(start, finish, tables[f], colname);
                        if (values[f] == Double.MinValue) {
                            // A file with no rows in the interval drops the whole interval, which
                            // is counted in _dumprows.
                            failedrow = true;
                        }
                    }
                    // Both bounds advance before the row is written, so each row is stamped with
                    // the end of its interval: 09:45 and 10:00 in the example above.
                    start += span;
                    finish += span;
                    if (!failedrow) {
                        // Add new row to composite table
                        object[] initvalues = new object[compositetable.Columns.Count];
                        for (int i = 0; i < compositetable.Columns.Count; i++) {
                            initvalues[i] = null;
                        }
                        DataRow drnew = compositetable.Rows.Add(initvalues);
                        drnew[0] = start;
                        for (int f = 0; f < numfiles; f++) {
                            drnew[f + 1] = values[f];
                        }
                        _newdatarows++;
                    }
                    else {
                        _dumprows++;
                    }
                }
                // These indexer assignments replace any format values copied from the source
                // table.
                compositetable.ExtendedProperties["Format_DateTime"] = "hh:mm:ss tt";
                compositetable.ExtendedProperties["Format_Time"] = "hh:mm:ss tt";
                compositetable.ExtendedProperties["Format_Date Time"] = "hh:mm:ss tt";
                compositetable.Columns[0].ColumnName = "Time";
                return compositetable;
            }
            catch (Exception ex) {
                _logger.Add("Error creating composite table.", ex, ErrorLogger.ErrorType.Message, "MergeFiles");
                errormessage = "Error merging files " + ex.Message;
                return null;
            }
        }

        public DataTable MergeFiles_V2(string[] files, string colname, string title, TimeSpan interval,
            double threshold, out string errormessage)
        {
            // Counters restart on every call, so the properties describe only the latest merge.
            errormessage = "";
            _dumprows = 0;
            _newdatarows = 0;
            _averagedvalues = 0;
            _singletons = 0;
            try {
                // Assume a fixed interval for now
                // Pick a interval in X minutes
                int numfiles = files.Length;
                DataTable[] tables = new DataTable[numfiles];
                DataTable compositetable = new DataTable(title);
                compositetable.Columns.Add("DateTime", Type.GetType("System.DateTime"));
                for (int i = 0; i < numfiles; i++) {
                    string name = DirectoryRelated.GetLocationName(files[i]);
                    compositetable.Columns.Add(colname + " [" + name + "]", Type.GetType("System.Double"));
                }
                // Find overlapping time range
                DateTime earliststart = DateTime.Now;
                DateTime latestend = DateTime.Now;
                Location readlocation = new Location();
                for (int i = 0; i < numfiles; i++) {
                    tables[i] = readlocation.SafeReadSingleDataTable(files[i]);
                    TimeSpan throwspan;
                    DataRelated.TableDateAndSpan(tables[i], out DateTime datamin, out DateTime datamax,
                        out throwspan);
                    // The first file's earliest date is fixed before any normalization, so every
                    // file's times of day are laid onto that one date for the overlap and for the
                    // search.
                    if (i == 0) {
                        _normaldate = datamin;
                    }
                    datamin = NormalizeDate(datamin);
                    datamax = NormalizeDate(datamax);
                    if (i == 0) {
                        earliststart = datamin;
                    }
                    if (i == 0) {
                        latestend = datamax;
                    }
                    if (datamax < latestend) {
                        latestend = datamax;
                    }
                    if (datamin > earliststart) {
                        earliststart = datamin;
                    }
                }
                if (earliststart > latestend) {
                    errormessage = "Could not find an overlapping time.";
                    return null;
                }
                _timeperiod = earliststart.ToShortTimeString() + " to " + latestend.ToShortTimeString();
                // Add extended fields to composite
                foreach (object o in tables[0].ExtendedProperties.Keys) {
                    compositetable.ExtendedProperties.Add(o, tables[0].ExtendedProperties[o]);
                }
                // If the sensor key is absent, the indexer yields null and a null PrimarySensor is
                // stored. If the copied properties already hold PrimarySensor, Add throws and the
                // catch skips both keys.
                try {
                    // Designated Composite Graph Stuff (mainly used for alarms right now)
                    string tag = (string)tables[0].ExtendedProperties["Sensor_" + colname];
                    compositetable.ExtendedProperties.Add("PrimarySensor", tag);
                    compositetable.ExtendedProperties.Add("CompositeGraph", true);
                }
                catch {
                }
                // Both ends are inclusive. Example: with a one-minute interval over 10:00 to
                // 10:03, targets are 10:00, 10:01, 10:02 and 10:03.
                for (DateTime time = earliststart; time <= latestend; time += interval) {
                    bool rowfailed = false;
                    double[] values = new double[numfiles];
                    for (int i = 0; i < numfiles; i++) {
                        // Passing true makes BinarySearch normalize each row's time before it
                        // compares with the already-normalized target.
                        DataRow onerow = FindRow(time, tables[i], threshold, true);
                        if (onerow != null) {
                            object o = onerow[colname];
                            if (o != null && o != DBNull.Value) {
                                values[i] = (double)o;
                            }
                            else {
                                rowfailed = true;
                            }
                        }
                        else {
                            // A file with no row within the threshold of this target drops the
                            // whole time step.
                            rowfailed = true;
                        }
                    }
                    if (!rowfailed) {
                        object[] initvalues = new object[compositetable.Columns.Count];
                        for (int i = 0; i < compositetable.Columns.Count; i++) {
                            initvalues[i] = null;
                        }
                        DataRow drnew = compositetable.Rows.Add(initvalues);
                        // The row is stamped with the target time, not with the matched rows' own
                        // times.
                        drnew[0] = time;
                        for (int f = 0; f < numfiles; f++) {
                            drnew[f + 1] = values[f];
                        }
                        _newdatarows++;
                    }
                    else {
                        _dumprows++;
                    }
                }
                compositetable.ExtendedProperties["Format_DateTime"] = "hh:mm:ss tt";
                compositetable.ExtendedProperties["Format_Time"] = "hh:mm:ss tt";
                compositetable.ExtendedProperties["Format_Date Time"] = "hh:mm:ss tt";
                compositetable.Columns[0].ColumnName = "Time";
                return compositetable;
            }
            catch (Exception ex) {
                _logger.Add("Error creating composite table.", ex, ErrorLogger.ErrorType.Message, "MergeFiles");
                errormessage = "Error merging files " + ex.Message;
                return null;
            }
        }

        /// <summary>
        /// same as Filter, but one sensor over several days
        /// x-row is the column
        /// Matches entries from start to finish exactly. No interpolation
        /// Will return a failed entry if missing something
        /// </summary>
        public DataTable FilterAndOverlay(string file, string colname, DateTime starttime, DateTime endtime,
            string title, out int numdays)
        {
            // Stays -1 whenever the method returns null.
            numdays = -1;
            try {
                int a = 0;
                ArrayList listlistvalues = new ArrayList();
                ArrayList listlistdates = new ArrayList();
                ArrayList headernames = new ArrayList();
                Location fileaccess = new Location();
                DataTable source = fileaccess.SafeReadSingleDataTable(file);
                // A false result from TableDateAndSpan ends the call with null, without logging.
                if (!DataRelated.TableDateAndSpan(source, out DateTime firstdate, out DateTime lastdate,
                        out TimeSpan sp)) {
                    return null;
                }
                _normaldate = firstdate;
                TimeSpan delta = lastdate - firstdate;
                // A window whose end is earlier in the day than its start runs over midnight.
                bool overnight = NormalizeDate(endtime) < NormalizeDate(starttime);
                int maxrows = 0;
                bool inrange = false;
                int currentgroup = -1;
                for (int row = 0; row < source.Rows.Count; row++) {
                    DataRow dataline = source.Rows[row];
                    DateTime dateline = (DateTime)source.Rows[row][0];
                    // Both window bounds are inclusive. Example: for a 22:00 to 02:00 window, a
                    // row at 23:30 matches through afterstart and a row at 01:00 through
                    // beforeend.
                    bool afterstart = NormalizeDate(dateline) >= NormalizeDate(starttime);
                    bool beforeend = NormalizeDate(dateline) <= NormalizeDate(endtime);
                    if (overnight ? (afterstart || beforeend) : (afterstart && beforeend)) // time matches target
                    {
                        // Any row outside the window resets inrange, so the next matching row
                        // opens a new group. Normally each group is one day's stretch, and an
                        // overnight run stays a single group.
                        if (!inrange) {
                            currentgroup++;
                        }
                        inrange = true;
                        // In Range, add data
                        if (currentgroup >= listlistvalues.Count) {
                            listlistvalues.Add(new ArrayList());
                            listlistdates.Add(new ArrayList());
                            // A group's header comes from the weekday and date of its first row.
                            headernames.Add(dateline.DayOfWeek + " " + dateline.ToString("dd-MMM-yy"));
                        }
                        ArrayList values = (ArrayList)listlistvalues[currentgroup];
                        ArrayList dates = (ArrayList)listlistdates[currentgroup];
                        // A DBNull cell makes this cast throw, and the catch then logs and returns
                        // null.
                        double value = (double)dataline[colname];
                        values.Add(value);
                        dates.Add(dateline);
                        if (values.Count > maxrows) {
                            maxrows = values.Count;
                        }
                    }
                    else {
                        inrange = false;
                    }
                }
                int countvalid = 0;
                // Only groups as long as the longest one are kept. A day whose stretch is partial
                // is marked null here.
                for (a = 0; a < listlistvalues.Count; a++) {
                    ArrayList test = (ArrayList)listlistvalues[a];
                    if (test.Count != maxrows) {
                        listlistvalues[a] = null;
                    }
                    else {
                        countvalid++;
                    }
                }
                // Removal happens in a second pass so that the values, dates and header lists stay
                // index-aligned. The index advances only when nothing was removed.
                for (a = 0; a < listlistvalues.Count;) {
                    if (listlistvalues[a] == null) {
                        listlistvalues.RemoveAt(a);
                        listlistdates.RemoveAt(a);
                        headernames.RemoveAt(a);
                    }
                    else {
                        a++;
                    }
                }
                DataTable newtable = new DataTable(title);
                newtable.Columns.Add("DateTime", Type.GetType("System.DateTime"));
                for (a = 0; a < listlistvalues.Count; a++) {
                    newtable.Columns.Add(colname + "[ " + headernames[a].ToString() + "]",
                        Type.GetType("System.Double"));
                }
                // Add extended fields to composite
                foreach (object o in source.ExtendedProperties.Keys) {
                    newtable.ExtendedProperties.Add(o, source.ExtendedProperties[o]);
                }

                // Output row n holds the n-th value of every kept group, stamped with the first
                // group's n-th time.
                for (int row = 0; row < maxrows; row++) {
                    object[] values = new object[newtable.Columns.Count];
                    DataRow rownew = newtable.Rows.Add(values);
                    // Get date from first valid day
                    DateTime date = DateTime.MinValue;
                    for (int f = 0; f < listlistvalues.Count; f++) {
                        ArrayList add = (ArrayList)listlistvalues[f];
                        DateTime datenew = (DateTime)((ArrayList)listlistdates[f])[row];
                        double val = (double)add[row];
                        if (f == 0) {
                            date = datenew;
                        }
                        rownew[0] = date;
                        rownew[f + 1] = val;
                        // Any group whose n-th time of day differs from the first group's by more
                        // than 300 seconds ends the call with null.
                        if (Math.Abs((NormalizeDate(datenew) - NormalizeDate(date)).TotalSeconds) > 300) {
                            _logger.Add("Time Stamp mismatch in multi-day table.", ErrorLogger.ErrorType.Message,
                                "Composite");
                            return null;
                        }
                    }
                }

                newtable.ExtendedProperties["Format_Date Time"] = "hh:mm:ss tt";
                newtable.ExtendedProperties["Format_DateTime"] = "hh:mm:ss tt";
                newtable.ExtendedProperties["Format_Time"] = "hh:mm:ss tt";
                newtable.Columns[0].ColumnName = "Time";
                // With no matching rows, this is 0 and the table has only the Time column.
                numdays = listlistvalues.Count;
                return newtable;
            }
            catch (Exception ex) {
                _logger.Add("Error creating composite table.", ex, ErrorLogger.ErrorType.Message, "Composite");
                return null;
            }
        }

        #endregion
    }
}
