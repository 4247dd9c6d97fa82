/*
 * Builds a comparative statistics table for one logged data table. The user picks a daily start
 * time and duration; the form then finds each calendar day whose window lies fully inside the data
 * and, for every parameter column, computes that window's min, max, average and median. Init fills
 * the combo boxes and restores earlier choices from the registry, and buttonGO_Click reads the
 * choices, saves them back and calls ProduceResults. ProduceResults fills Results, ParameterTables
 * and the SequencesStart/SequencesEnd windows, which the static DoAutoStats reads after the modal
 * dialog returns OK to open graph windows and hand Results to MainForm.AddLocation. When no table
 * is passed in, buttonSelect_Click loads one from a location file together with its Notes.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.ComponentModel;
using System.Data;
using System.Windows.Forms;

using com.PrineRex.FileLocation;
using com.PrineRex.Utilities;

namespace com.PrineRex.RENTALIX
{
    public partial class AutoStats : Form
    {
        /// <summary>
        /// Table being evaluated: either the one passed to the constructor or one loaded by
        /// buttonSelect_Click. ProduceResults replaces it with a truncated copy, so InputTable
        /// returns that copy after a successful run.
        /// </summary>
        private DataTable _inputtable = null;
        private Notes _notes = null;

        /// <summary>
        /// Title used for graph windows and the result location. If the table name contains the
        /// portable location file phrase (compared in lower case), the LCZ_PATH extended property
        /// is used instead, and that property must then exist or ToString throws.
        /// </summary>
        static string TableName(DataTable table)
        {
            string label = table.TableName;
            if (label.ToLower().Contains("PrineRex Portable Location File".ToLower()))
            {
                label = table.ExtendedProperties["LCZ_PATH"].ToString();

            }
            return label;
        }

        /// <summary>
        /// Set only after ProduceResults succeeds. Because UpdateTime parses the start on a fixed
        /// reference date, only their time of day carries meaning.
        /// </summary>
        public DateTime StartDate = DateTime.MinValue;
        public DateTime EndDate = DateTime.MaxValue;
        /// <summary>
        /// One start/end pair per evaluated day, in the same order as the date columns of Results;
        /// DoAutoStats uses them to cut trend-graph windows.
        /// </summary>
        public List<DateTime> SequencesStart = new List<DateTime>();
        public List<DateTime> SequencesEnd = new List<DateTime>();
        /// <summary>
        /// Chosen in buttonGO_Click from the text of the graph combo box; DoAutoStats reads it
        /// through ChartType.
        /// </summary>
        public enum GenerateChartType
        {
            None,
            Bar,
            Step,
            Standard,
        }
        private GenerateChartType _generatecharttype = GenerateChartType.None;

        public DataTable InputTable
        {
            get
            {
                return _inputtable;
            }
        }
        public Notes Notes
        {
            get
            {
                return _notes;
            }
            set
            {
                _notes = value;
            }
        }
        public GenerateChartType ChartType
        {
            get { return _generatecharttype; }
        }

        /// <summary>
        /// Without a table the Select button stays enabled, and the user must load a file before GO
        /// will run.
        /// </summary>
        public AutoStats()
        {
            Init(null);
        }

        public AutoStats(DataTable inputtable)
        {
            Init(inputtable);
        }

        /// <summary>
        /// InitializeComponent must run before any control is touched. The combo boxes must be
        /// filled before their saved selections are restored, and _update is set only at the end.
        /// </summary>
        private void Init(DataTable inputtable)
        {
            //
            // Required for Windows Form Designer support
            //
            _inputtable = inputtable;
            InitializeComponent();
            // Restores the last day limit with a default of 7. Only 7, 14 and 21 check a radio
            // button; any other stored value leaves all three unchecked, and buttonGO_Click then
            // falls back to 21.
            int registrylimit = (int)RegistryRelated.GetRENTALIXRegistryItem("AutoStatLimit", 7);
            if (registrylimit == 7) { radioButtonLastWeek.Checked = true; }
            if (registrylimit == 14) { radioButtonLast2Weeks.Checked = true; }
            if (registrylimit == 21) { radioButton3Weeks.Checked = true; }
            labelSelected.Text = "Please select a location file by using the SELECT button.";
            // A supplied table fixes the source, so selecting another file is blocked.
            if (inputtable != null)
            {
                labelSelected.Text = inputtable.TableName;
                buttonSelect.Enabled = false; //location file already has been selected
            }

            labelInstructions.Text = "Select a time range to evaluate. A table with statistics for the select time range will be produced for each day which contains data for the FULL range.";


            // Makes 48 half-hour start times from "00:00" to "23:30". Durations use the same
            // steps, but the zero case is left out, giving 47 entries from "0 hrs 30 mins" to "23
            // hrs 30 mins".
            for (int i = 0; i < 24; ++i)
            {
                for (int j = 0; j < 60; j += 30)
                {
                    string interval = string.Format("{0}:{1}", i.ToString("D2"), j.ToString("D2"));
                    comboBoxStart.Items.Add(interval);
                    if ((i == 0) && (j == 0))
                    {
                    }
                    else
                    {
                        // D1 prints minutes as "0" or "30", so the text matches the "8 hrs 0 mins"
                        // registry default and the parsing in UpdateTime.
                        interval = string.Format("{0} hrs {1} mins", i.ToString("D1"), j.ToString("D1"));
                        comboBoxDuration.Items.Add(interval);
                    }
                }
            }
            // Restores the last start and duration by item text, defaulting to 09:00 and eight
            // hours. These assignments fire SelectedIndexChanged while _update is still false.
            comboBoxStart.SelectedItem = (string)RegistryRelated.GetRENTALIXRegistryItem("AUTOSTATS:StartTime", "09:00");
            comboBoxDuration.SelectedItem = (string)RegistryRelated.GetRENTALIXRegistryItem("AUTOSTATS:Duration", "8 hrs 0 mins");

            comboBoxGraphs.Items.Add("None");
            comboBoxGraphs.Items.Add("Bar Chart");
            comboBoxGraphs.Items.Add("Step Chart");
            comboBoxGraphs.Items.Add("Standard Trend Graph");
            // Restores the graph type by its display text; buttonGO_Click saves the same text
            // back.
            comboBoxGraphs.SelectedItem = (string)RegistryRelated.GetRENTALIXRegistryItem("AUTOSTATS:GraphType", "Bar Chart");

            // Enables label refresh only now that both combo boxes hold selections. UpdateLabel
            // reads both selections, so earlier events are ignored.
            _update = true;
            UpdateLabel();
        }

        private void DisplayError(string s)
        {
            MessageBox.Show(s, "Statistics", MessageBoxButtons.OK, MessageBoxIcon.Stop);
        }

        /// <summary>
        /// Runs the evaluation. On success it sets DialogResult to OK, which closes the modal
        /// dialog for DoAutoStats; on a failed run it sets Cancel. Any exception shows a general
        /// error and leaves the dialog open.
        /// </summary>
        private void buttonGO_Click(object sender, EventArgs e)
        {
            try
            {
                if (_inputtable == null)
                {
                    DisplayError("Please choose a location file using the SELECT button.");
                    return;
                }

                RegistryRelated.WriteRENTALIXRegistryItem("AUTOSTATS:GraphType", comboBoxGraphs.SelectedItem.ToString());
                _generatecharttype = GenerateChartType.None;
                // Maps the item text to a chart type by substring: "Bar Chart" gives Bar, "Step
                // Chart" gives Step, and "Standard Trend Graph" gives Standard. "None" matches
                // none of these and stays None.
                if (comboBoxGraphs.SelectedItem.ToString().ToLower().Contains("bar")) _generatecharttype = GenerateChartType.Bar;
                if (comboBoxGraphs.SelectedItem.ToString().ToLower().Contains("step")) _generatecharttype = GenerateChartType.Step;
                if (comboBoxGraphs.SelectedItem.ToString().ToLower().Contains("trend")) _generatecharttype = GenerateChartType.Standard;



                DateTime starttime;
                TimeSpan durationtime;
                string timelabel;
                // Passing true saves the start and duration to the registry as well as parsing
                // them.
                UpdateTime(out starttime, out durationtime, out timelabel, true);

                // 21 is the fallback when no radio button is checked. The checks then give one of
                // 7, 14 or 21, which is stored for the next Init.
                int limitdays = 21;
                if (radioButtonLast2Weeks.Checked) limitdays = 14;
                if (radioButtonLastWeek.Checked) limitdays = 7;
                if (radioButton3Weeks.Checked) limitdays = 21;
                RegistryRelated.WriteRENTALIXRegistryItem("AutoStatLimit", limitdays);


                if (ProduceResults(starttime, durationtime, timelabel, limitdays))
                {
                    DateTime enddate = starttime + durationtime;
                    StartDate = starttime;
                    EndDate = enddate;
                    // The reference date is 1 January, so a window that runs past midnight changes
                    // DayOfYear. For example, 22:00 plus 8 hrs ends at 06:00 the next day, and the
                    // one-time note is shown unless it has already been dismissed.
                    if (starttime.DayOfYear != enddate.DayOfYear)
                    {
                        OneTimeBox box = new OneTimeBox("Comparative Stats", "NOTE: Your selected time range spans two days. The date displayed in the results is the date where the time range STARTS.", "COMPSTATSDATES");
                        if(OneTimeBox.ShowBox("COMPSTATSDATES")) box.ShowDialog();
                    }
                    this.DialogResult = DialogResult.OK;
                }
                else
                {
                    this.DialogResult = DialogResult.Cancel;
                }
            }
            catch
            {
                DisplayError("A general error occurred.");
            }
        }

        /// <summary>
        /// Result grid built by ProduceResults. It has Parameter and Stat text columns plus one
        /// double column per evaluated day, and four rows per parameter.
        /// </summary>
        protected DataTable _table = null;
        public DataTable Results
        {
            get
            {
                return _table;
            }
        }

        //One table of daily statistics per parameter, in column order
        private List<DataTable> _ParameterTables = new List<DataTable>();
        public List<DataTable> ParameterTables
        {
            get { return _ParameterTables; }
        }

        /// <summary>
        /// Fills _table, _ParameterTables and the Sequences lists. It returns false after showing
        /// an error when the table has no usable span, no full day, a sub-table fails or stats
        /// cannot be computed. It only adds to _ParameterTables and never clears it.
        /// </summary>
        private bool ProduceResults(DateTime starttime, TimeSpan span, string timelabel, int limitdays)
        {
            _table = new DataTable(_inputtable.TableName);
            //Truncate the table down so that it's not so long to deal with the next operation
            TimeSpan truncatespan = new TimeSpan(limitdays, 11, 0, 0);
            // The span is limitdays days plus 11 hours; for example, a 7-day limit gives 7 days 11
            // hours. All later steps, and the InputTable property, work on the returned table.
            _inputtable = DataRelated.TimeTruncate_LastSpan(_inputtable, null, truncatespan, false);



            DateTime begindate, enddate;
            TimeSpan totalspan;
            // Builds the span text for the third row of each block: 8 h 30 min gives "(8hr:30mn)"
            // and 8 h 0 min gives "(8hr)". Hours never exceed 23 because the longest duration is
            // 23 hrs 30 mins.
            string spanstring = string.Format("({0}hr:{1}mn)", span.Hours.ToString(), span.Minutes.ToString());
            if (span.Minutes == 0) spanstring = string.Format("({0}hr)", span.Hours.ToString());
            List<DateTime> datelist = new List<DateTime>();
            if (!DataRelated.TableDateAndSpan(_inputtable, out begindate, out enddate, out totalspan))
            {
                return false;
            }

            // Starts on the first data day at the chosen time and steps one day at a time while
            // the window still ends before the last timestamp. Example: data from day 1 10:15 to
            // day 4 14:00 with a 09:00 start and 8 hrs. Day 1 is skipped because 09:00 comes
            // before 10:15, days 2 and 3 are kept, and day 4 stops the loop because 17:00 is not
            // before 14:00.
            for (DateTime currentday = new DateTime(begindate.Year, begindate.Month, begindate.Day, starttime.Hour, starttime.Minute, 0); (currentday + span) < enddate; currentday = currentday.AddDays(1))
            {
                if ((currentday >= begindate) && ((currentday + span) < enddate))
                {
                    //add the day to the date list
                    DateTime date = new DateTime(currentday.Year, currentday.Month, currentday.Day);
                    datelist.Add(date);
                }
            }

            if (datelist.Count == 0)
            {
                DisplayError("The selected location file does not contain at least one full day of data for the selected time range.");
                return false;
            }


            // Each date column is labelled with StringRelated.FormatDate. The same label is used
            // later to address cells, so both places must format the date identically.
            _table.Columns.Add("Parameter", System.Type.GetType("System.String"));
            _table.Columns.Add("Stat", System.Type.GetType("System.String"));
            for (int i = 0; i < datelist.Count; ++i)
            {
                string label = StringRelated.FormatDate(datelist[i]);
                _table.Columns.Add(label, System.Type.GetType("System.Double"));
            }

            int n = 0;
            // Holds zero-based parameter indices that leave out column 0, the time column. Input
            // column i maps to i-1, so three data columns give {0,1,2}.
            int[] columnnumbers = new int[_inputtable.Columns.Count - 1]; //just parameter columns
            for (int i = 1; i < _inputtable.Columns.Count; ++i) //don't do the time column
            {
                columnnumbers[n++] = i - 1;

                string parametername = _inputtable.Columns[i].ColumnName;               
                    
                // One table per parameter with a row per date. The zero placeholders are
                // overwritten in the day loop, and rows are indexed by the same position i as
                // datelist.
                DataTable parametertable = new DataTable(parametername);
                parametertable.Columns.Add("Date", System.Type.GetType("System.DateTime"));
                parametertable.Columns.Add("Min", System.Type.GetType("System.Double"));
                parametertable.Columns.Add("Max", System.Type.GetType("System.Double"));
                parametertable.Columns.Add("Avg", System.Type.GetType("System.Double"));
                parametertable.Columns.Add("Median", System.Type.GetType("System.Double"));

                for (int j = 0; j < datelist.Count; ++j)
                {
                    DataRow parameterrow = parametertable.NewRow();
                    parameterrow["Date"] = datelist[j];
                    parameterrow["Min"] = 0.0;
                    parameterrow["Max"] = 0.0;
                    parameterrow["Avg"] = 0.0;
                    parameterrow["Median"] = 0.0;
                    parametertable.Rows.Add(parameterrow);
                }

                _ParameterTables.Add(parametertable);

                // Adds a four-row block for each parameter, holding Min, Max, Avg and Median. The
                // Parameter column of the first three rows shows the name, the time label and the
                // span text. Block j starts at row j*4, so with two parameters the second
                // parameter's Max sits in row 5.
                for (int j = 0; j < 4; ++j)
                {
                    DataRow row = _table.NewRow();
                    if (j == 0) row["Parameter"] = parametername;
                    if (j == 1) row["Parameter"] = timelabel;
                    if (j == 2) row["Parameter"] = spanstring;
                    if (j == 0) row["Stat"] = "Min";
                    if (j == 1) row["Stat"] = "Max";
                    if (j == 2) row["Stat"] = "Avg";
                    if(j == 3) row["Stat"] = "Median";
                    for (int k = 0; k < datelist.Count; ++k)
                    {
                        string label = StringRelated.FormatDate(datelist[k]);
                        // The day loop overwrites every date cell with a rounded statistic or NaN.
                        row[label] = double.MinValue;
                    }
                    _table.Rows.Add(row);
                }
            }

            
            // Cleared so that the windows match this run's datelist one to one.
            SequencesEnd.Clear();
            SequencesStart.Clear();
            bool dataerrorforday = false;
            //Now go through the list of days and produce the min max avg values for them
            for (int i = 0; i < datelist.Count; ++i)
            {
                 // Rebuilds the same window that qualified the day in the date loop.
                 DateTime seqstart = new DateTime(datelist[i].Year, datelist[i].Month, datelist[i].Day, starttime.Hour, starttime.Minute, 0);
                 DateTime seqend = seqstart + span;
                SequencesStart.Add(seqstart);
                SequencesEnd.Add(seqend);
                string label = StringRelated.FormatDate(datelist[i]);
                

                // Cuts the input down to the parameter columns over this day's window; the
                // statistics below read column columnnumbers[j] + 1 of the result.
                DataTable subtable = DataRelated.TimeTruncateDataTable(_inputtable, columnnumbers, seqstart, seqend);
                if (subtable == null)
                {
                    DisplayError("Could not generate sub tables.");
                    return false;
                }

                //Only do this for days with more then 2 points
                if (subtable.Rows.Count > 2)
                {
                    // j matches both the row block in _table and the entry in _ParameterTables,
                    // because both were added in column order.
                    for (int j = 0; j < columnnumbers.Count(); ++j)
                    {
                        string columnname = subtable.Columns[columnnumbers[j] + 1].ColumnName;
                        double min, max, avg;
                        if (DataRelated.TableMinMax(subtable, columnnumbers[j] + 1, out min, out max, out avg))
                        {
                            double median;
                            string whichkind;
                            median = DataRelated.CalculateMedian(subtable, columnnumbers[j] + 1, out whichkind);
                            // First row of this parameter's block; the Max, Avg and Median rows
                            // follow at offsets 1, 2 and 3.
                            int ourindex = j * 4;



                            string format = "f2";
                            // A missing Format_ property yields null, and ToLower then throws. The
                            // catch leaves format null, so the next line restores "f2".
                            try
                            {
                                format = (string)_inputtable.ExtendedProperties["Format_" + columnname];
                                format = format.ToLower(); //ignore case
                            }
                            catch
                            {
                            }
                            if (format == null) format = "f2";

                            // Turns the column format into decimal places. n0/f0 give 0, n1/f1
                            // give 1, n3/f3 give 3, and anything else, including "n2"/"f2", gives
                            // 2. For example, "N1" is lowered to "n1", so 3.14159 is stored as
                            // 3.1.
                            int places = 2;
                            if (format.CompareTo("n0") == 0) places = 0;
                            if (format.CompareTo("n1") == 0) places = 1;
                            if (format.CompareTo("n2") == 0) places = 2;
                            if (format.CompareTo("n3") == 0) places = 3;
                            if (format.CompareTo("f0") == 0) places = 0;
                            if (format.CompareTo("f1") == 0) places = 1;
                            if (format.CompareTo("f2") == 0) places = 2;
                            if (format.CompareTo("f3") == 0) places = 3;

                            _table.Rows[ourindex][label] = Math.Round(min, places);
                            _table.Rows[ourindex + 1][label] = Math.Round(max, places);
                            _table.Rows[ourindex + 2][label] = Math.Round(avg, places);
                            _table.Rows[ourindex + 3][label] = Math.Round(median, places);
                 

                            // The per-parameter tables keep the unrounded values for the graphs.
                            DataTable parametertable = _ParameterTables[j];
                            parametertable.Rows[i]["Min"] = min;
                            parametertable.Rows[i]["Max"] = max;
                            parametertable.Rows[i]["Avg"] = avg;
                            parametertable.Rows[i]["Median"] = median;
                        }
                        else
                        {
                            DisplayError("Could not calculate stats.");
                            return false;
                        }
                    }
                }
                else
                {
                    // Too few points gives NaN for every parameter on this day and raises the flag
                    // for a single warning after the loop.
                    for (int j = 0; j < columnnumbers.Count(); ++j)
                    {
                        int ourindex = j * 4;
                        _table.Rows[ourindex][label] = double.NaN;
                        _table.Rows[ourindex+1][label] = double.NaN;
                        _table.Rows[ourindex+2][label] = double.NaN;
                        _table.Rows[ourindex+3][label] = double.NaN;

                        DataTable parametertable = _ParameterTables[j];
                        parametertable.Rows[i]["Min"] = double.NaN;
                        parametertable.Rows[i]["Max"] = double.NaN;
                        parametertable.Rows[i]["Avg"] = double.NaN;
                        parametertable.Rows[i]["Median"] = double.NaN;

                        dataerrorforday = true;
                    }
                }
            }

            // Shown once per run, however many days lacked data.
            if(dataerrorforday == true) System.Windows.Forms.MessageBox.Show("One or more days in data are missing or do not have enough data to generate results. The missing day(s) will show NaN (Not a Number) in the results.", "Missing Data", System.Windows.Forms.MessageBoxButtons.OK, MessageBoxIcon.Exclamation);

            return true;
        }

        //Parse the time choices into suitable times to use
        protected void UpdateTime(out DateTime starttime, out TimeSpan durationtime, out string label, bool savereg)
        {
            // Both combo boxes must have a selection, or ToString on the null SelectedItem throws.
            string valuestring = comboBoxStart.SelectedItem.ToString();
            string durationstring = comboBoxDuration.SelectedItem.ToString();
            // The fixed reference date makes only the time of day matter, and it is also what
            // buttonGO_Click uses to detect a window crossing midnight.
            starttime = DateTime.Parse("1-Jan-2001 " + valuestring);
            // Turns "8 hrs 30 mins" into "8:30 " and "8 hrs 0 mins" into "8:0 ". TimeSpan.Parse
            // ignores the trailing space and reads these as 8:30 and 8:00.
            string modifydurationstring = durationstring.Replace(" hrs ", ":");
            modifydurationstring = modifydurationstring.Replace("mins", " ");
            durationtime = TimeSpan.Parse(modifydurationstring);
            DateTime enddt = starttime + durationtime;

            label = starttime.ToShortTimeString() + " - " + enddt.ToShortTimeString();
            // The label is already assigned, so callers still get output values. This return skips
            // only the registry save.
            if (durationtime.TotalMinutes <= 0)
            {
                DisplayError("Please enter a valid time range!");
                return;
            }

            // Only the GO path saves the selections; browsing the combo boxes through UpdateLabel
            // does not.
            if (savereg == true)
            {
                RegistryRelated.WriteRENTALIXRegistryItem("AUTOSTATS:StartTime", comboBoxStart.SelectedItem.ToString());
                RegistryRelated.WriteRENTALIXRegistryItem("AUTOSTATS:Duration", comboBoxDuration.SelectedItem.ToString());
            }

        }

        /// <summary>
        /// Stays false until Init has filled and selected both combo boxes, so the change handlers
        /// skip UpdateLabel during set-up.
        /// </summary>
        private bool _update = false;
        private void comboBoxStart_SelectedIndexChanged(object sender, EventArgs e)
        {
            if (_update) UpdateLabel();
        }

        private void comboBoxDuration_SelectedIndexChanged(object sender, EventArgs e)
        {
            if (_update) UpdateLabel();
        }

        /// <summary>
        /// Shows the chosen window in the current culture's short time format, for example "Time
        /// range to examine: 9:00 AM - 5:00 PM", without saving anything.
        /// </summary>
        private void UpdateLabel()
        {
            DateTime starttime;
            TimeSpan durationtime;
            string label;
            UpdateTime(out starttime, out durationtime, out label, false);
            labelTimeTranslation.Text = "Time range to examine: " + label;
        }

        private void buttonSelect_Click(object sender, EventArgs e)
        {
            string path = System.Environment.GetFolderPath(Environment.SpecialFolder.Personal);
            path += "\\GarreLio";
            // Opens in the stored LastPath folder. When none is stored, it uses a GarreLio folder
            // under the user's documents folder.
            string lastpath = (string)RegistryRelated.GetRENTALIXRegistryItem("LastPath", path);



            OpenFileDialog dlg = new OpenFileDialog();
            // The first filter entry accepts .loc, .lxx and .lcz files even though its text names
            // only *.loc.
            dlg.Filter = "Location Files (*.loc)|*.loc;*.lxx;*.lcz|Result Files (*.htm)|*.htm";
            dlg.FilterIndex = 0;
            dlg.InitialDirectory = lastpath;
            if (dlg.ShowDialog() == DialogResult.OK)
            {
                string filename = dlg.FileName;
                com.PrineRex.Shared.Location.Location loc = new com.PrineRex.Shared.Location.Location();
                // Replaces the table and notes only when the dialog returns OK; cancelling leaves
                // the earlier choice in place.
                _inputtable = loc.SafeReadSingleDataTable(filename);
                _notes = new Notes(filename);
                labelSelected.Text = StringRelated.SensibleSiteAndLocationName(filename);
            }

        }

        /// <summary>
        /// Entry point for the feature. It shows the dialog modally with an optional table, then
        /// opens the chosen graphs as MDI children and adds Results as a new location. Any
        /// exception is reported in a single message box.
        /// </summary>
        public static void DoAutoStats(MainForm main, DataTable table, Notes notes, ErrorLogger logger, Form MdiParent)
        {
            try
            {
                AutoStats autostats = new AutoStats(table);
                if (autostats.ShowDialog() == DialogResult.OK)
                {
                    // Falls back to the dialog's notes and table only when the caller passed null,
                    // which is the case where the user picked a file in the dialog.
                    if (notes == null) notes = autostats.Notes;
                    if (table == null) table = autostats.InputTable;

                    if (autostats.ChartType != AutoStats.GenerateChartType.None)
                    {
                        string type = "";
                        if (autostats.ChartType == AutoStats.GenerateChartType.Bar) type = "bar";
                        if (autostats.ChartType == AutoStats.GenerateChartType.Step) type = "steps";
                        // Bar and Step open one StatsGraph per parameter table. Each table's name
                        // is its parameter name, which also forms the window title.
                        if (autostats.ChartType == AutoStats.GenerateChartType.Bar || autostats.ChartType == AutoStats.GenerateChartType.Step)
                        {
                            if (autostats.ParameterTables.Count > 0)
                            {
                                foreach (DataTable dt in autostats.ParameterTables)
                                {
                                    if (dt != null)
                                    {
                                        Graph.StatsGraph sgraph = new Graph.StatsGraph(logger, dt, type, dt.TableName, "Comparative Stats "+TableName(dt), notes, RenderModeType.null_and_infinity_are_mising_values) { MdiParent = MdiParent };
                                        sgraph.Show();
                                        // Cascades the MDI children after each new graph unless
                                        // the new window opened maximized.
                                        if (sgraph.WindowState != FormWindowState.Maximized)
                                        {
                                            MdiParent.LayoutMdi(MdiLayout.Cascade);
                                        }
                                    }
                                }
                            }
                        }
                        // Trend graphs open one window per parameter per evaluated day; for
                        // example, 3 parameters over 5 days give 15 windows. Each window is cut
                        // from the table to that single column and that day's window.
                        if (autostats.ChartType == AutoStats.GenerateChartType.Standard)
                        {
                            for (int i = 1; i < table.Columns.Count; ++i)
                            {
                                for (int j = 0; j < autostats.SequencesStart.Count; ++j)
                                {
                                    int[] array = new int[1];
                                    array[0] = i - 1;
                                    DataTable XYSubTable = com.PrineRex.Utilities.DataRelated.TimeTruncateDataTable(table, array, autostats.SequencesStart[j], autostats.SequencesEnd[j]);
                                    string label = TableName(table) + " " + table.Columns[i].ColumnName + " " + com.PrineRex.Utilities.StringRelated.FormatDate(autostats.SequencesStart[j]);
                                    Graph.XYGraph xygraph = new Graph.XYGraph(logger, XYSubTable, new int[1], new int[0], label, notes, RenderModeType.null_and_infinity_are_mising_values) { MdiParent = MdiParent };
                                    xygraph.Show();
                                    if (xygraph.WindowState != FormWindowState.Maximized)
                                    {
                                        MdiParent.LayoutMdi(MdiLayout.Cascade);
                                    }
                                }
                            }
                        }
                    }
                    // Runs for every chart type, including None, so the statistics table is always
                    // added after OK.
                    main.AddLocation(autostats.Results, "Comparative Stats for " + TableName(table));
                }
            }
            catch (Exception)
            {
                MessageBox.Show("Error producing statisics chart.", "GarreLioPC", MessageBoxButtons.OK, MessageBoxIcon.Hand);
            }
        }
    }
}
