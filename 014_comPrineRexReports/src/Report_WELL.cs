/*
 * Builds an indoor air quality summary report section that checks each measured location against
 * fixed WELL v1 limits and then adds outdoor-air statistics, notes and trend charts. RenderTo
 * drives the whole pass: it reads the outdoor file once, calls RenderLocationTable for every
 * non-outdoor location, and finishes with RenderOutdoorChart, which calls RenderGraph. The only
 * persisted state is the storage object holding the headline, written by Save after an element
 * code and read back by Load. _percent is updated during the location loop so PercentComplete can
 * report progress while rendering runs.
 */
using System;
using System.Collections.Specialized;
using System.Data;
using System.Windows.Forms;
using System.Runtime.Serialization.Formatters.Binary;
using System.Drawing;
using System.Drawing.Imaging;
using System.Xml.Serialization;
using System.IO;

using com.PrineRex.FileLocation;
using com.PrineRex.Utilities;

using com.PrineRex.Shared.Location;
using com.PrineRex.DocumentInterface;
using com.PrineRex.Shared.Sensors;
using com.PrineRex.Graph;

namespace com.PrineRex.Reports

{
    /// <summary>
    /// Report element that turns a data folder into per-location compliance tables, a conclusion
    /// text and outdoor charts.
    /// </summary>
    public class Report_WELL : IReportElement
    {
         /// <summary>
         /// Set by callers through LicenseMode; nothing in the rendering path reads it.
         /// </summary>
         LicenseType _licensemode;
         /// <summary>
         /// Progress value updated by RenderTo, in whole percent of all listed locations.
         /// </summary>
         int _percent;

public IReportData Storage
{
	get
	{
		return this._storage;
	}
}
	 /// <summary>
	 /// Replaced wholesale by Load, so any reference taken from Storage before a Load keeps
	 /// pointing at the previous object.
	 /// </summary>
	 Report_WELL_Storage _storage = new Report_WELL_Storage();

        public Report_WELL()
        {

        }
        public LicenseType LicenseMode
        {
            get
            {
                return _licensemode;
            }
            set
            {
                _licensemode = value;
            }
        }

        public ReportElements ElementCode
        {
            get
            {
                return ReportElements.WELL;
            }
        }

        /// <summary>
        /// Expects the stream to be positioned just past the element code that Save writes first,
        /// because the code is not read here.
        /// </summary>
        public void Load(FileStream fs)
        {

            BinaryFormatter f = new BinaryFormatter();
            // The custom binder controls how serialized type names are mapped back to types when
            // the storage object is read.
            f.Binder = new ReportDataBinder();
            _storage = (Report_WELL_Storage)f.Deserialize(fs);
        }


        /// <summary>
        /// Writes the element code as a 4-byte int and then the serialized storage, the layout that
        /// Load and its caller must read back in that order.
        /// </summary>
        public void Save(FileStream fs)
        {
            BinaryWriter g = new BinaryWriter(fs);
            g.Write((int)ElementCode);

            BinaryFormatter f = new BinaryFormatter();
            f.Serialize(fs, this._storage);
        }

        /// <summary>
        /// Starts on a new page, adds the optional headline, renders one WELL table per indoor
        /// location, and ends with the outdoor section.
        /// </summary>
        public void RenderTo(IARGDocument doc)
        {
            
                doc.ForcePageBreak();
                // An empty headline produces no heading text at all.
                if (_storage.HeadLine.Length > 0)
                {
                    Report_Text txt = new Report_Text("", _storage.HeadLine, FontType.Heading, Report_Text_Storage.LinkTypes.Static);
                    txt.RenderTo(doc);

                }


                // Every location in the data path is counted here, including outdoor ones that the
                // loop below skips.
                StringCollection locations = Site.LocationList(Storage.DataPath);
                int numlocations = locations.Count;

                int count = 0;



                DataTable outdoorstatistics = null;
                DataTable outdoordata = null;
                // A null result means no outdoor file exists; outdoordata then stays null and the
                // outdoor statistics section is skipped later.
                string outdoorfile =  Site.FindOutdoorAir(Storage.DataPath);
                if (outdoorfile != null)
                {
                    Shared.Location.Location lo = new Shared.Location.Location();
                    outdoordata = lo.SafeReadSingleDataTable(outdoorfile);
                    
                    if (outdoordata != null)
                    {
                        
                        outdoorstatistics = DataRelated.TableStatistics(outdoordata);
                        
                    }
                }



                // Each location is rendered in list order; a location whose name starts with
                // "out", in any letter case, is treated as outdoor and skipped.
                foreach (string f in locations)
                {
                    string spath = DirectoryRelated.GetPath(f);
                    bool doit = true;

                    string loc=DirectoryRelated.GetLocationName(f);
                    if (loc.ToLower().IndexOf("out") == 0) doit = false;
                    if (doit)
                    {



                        // Skipped outdoor locations still count in numlocations, so progress may
                        // stop short of 100; with four locations and one outdoor, _percent goes
                        // 25, 50, 75.
                        count++;
                        float fr = ((float)count / numlocations) * 100;
                        _percent = (int)fr;




                        int numpoints = 0;
                        // The point count returned here is not used further by RenderTo.
                        RenderLocationTable(f, ref outdoorstatistics,doc, out numpoints);

                    }
                }


                // Runs even when no outdoor file was found, so the outdoor headings and chart step
                // are always attempted.
                RenderOutdoorChart(ref outdoordata ,outdoorfile, doc);


        }



        /// <summary>
        /// Adds outdoor statistics when data was read, then the outdoor file's text note, then the
        /// outdoor trend graphs on a fresh page.
        /// </summary>
        public void RenderOutdoorChart(ref DataTable outdoordata, string outdoorfile, IARGDocument doc)
        {
            doc.ForcePageBreak();
            string hs = "";
           

                if (outdoordata != null)
                {
                    // Each statistics line is appended with a trailing newline, so the section
                    // body holds one line per statistic.
                    string[] s = DataRelated.Statistics(outdoordata);
                    foreach (string h in s)
                    {
                        hs += h;
                        hs += "\n";
                    }

                    doc.AddSection(hs, "Outdoor Air Statistics ", FontType.SubHeading);
                }

            {
                
                string path = outdoorfile;
                Notes n = new Notes(path);
                string name = StringRelated.SensibleLocationName(path);
                hs = "";
                // The paragraph is added only when a text note exists and is non-empty.
                if (n.HasType(Notes.NoteType.Text))
                {
                    hs = n.GetNoteAsString(Notes.NoteType.Text);
                    if (hs.Length > 0)
                        doc.AddParagraph(hs, FontType.Normal);
                }
            }
            doc.ForcePageBreak();
            doc.AddHeading("Outdoor Air Charts", FontType.SubHeading);

            {
                string path = outdoorfile;
                // RenderGraph swallows its own exceptions, so a missing or unreadable outdoor file
                // leaves only the headings.
                RenderGraph(path, doc);
            }
        }

        /// <summary>
        /// Reads one location table, compares its sensor columns with fixed targets, adds a summary
        /// table and a conclusion text; returns early with numpoints 0 when the file cannot be
        /// read.
        /// </summary>
        public void RenderLocationTable(string path, ref DataTable outdoorstatistics, IARGDocument doc, out int numpoints)
        {
            numpoints = 0;
            Shared.Location.Location lo = new Shared.Location.Location();
            DataTable d = lo.SafeReadSingleDataTable(path);
            if (d == null) return;

            numpoints = d.Rows.Count;
            int numcols = d.Columns.Count;

            String name = StringRelated.SensibleLocationName(path);
            doc.AddHeading("WELL Building Standard v1 Summary for " + name, FontType.SubHeading);

            DateTime first;
            DateTime last;
            TimeSpan span;
            DataRelated.TableDateAndSpan(d, out first, out last, out span);
            // Total test time is the span from first to last timestamp and is shown in the short
            // uneven-span format.
            TimeSpan totalspan = last - first;

            // The average values come from statistics over the table truncated to a four-hour
            // span, while the medians below are taken from the full table d.
            DataTable s = DataRelated.TableStatistics(DataRelated.TimeTruncate_LastSpan(d,null, new TimeSpan(4, 0, 0),false));
            doc.AddParagraph("Total time of test " + StringRelated.FormatUnEvenSpan_short(totalspan), FontType.Normal);
            doc.AddParagraphBreak();


            // Hard coded requirements
            double PM10_AVG = 50.0;

            double PM2_5_AVG =15.0;

            double O3_MAX = 51.0;
            double CO_AVG = 9;

            double tvoc_MAX = 500;


            double FORMALDEHYDE_MAX = 27;


            // Starts true and is cleared by any measured value at or above its target; it only
            // affects the conclusion when all six parameters were found.
            bool withintarget = true;

            bool hasco = false;
            bool hasptm10 = false;
            bool hasptm2_5 = false;
            bool hastvoc = false;
            bool hasfrmh = false;
            bool haso3 = false;

            double avg_co = 0;
            double avg_ptm10 = 0;
            double avg_ptm2_5 = 0;
            double avg_frmh = 0;
            double avg_o3 = 0;

            // double.MinValue marks that no median was computed, which suppresses the extra median
            // row for that parameter.
            double cur_co = double.MinValue;
            double cur_ptm10 = double.MinValue;
            double cur_ptm2_5 = double.MinValue;
            double cur_frmh = double.MinValue;
            double cur_o3 = double.MinValue;

            double cur_tvoc = double.MinValue;
            double avg_tvoc = 0;
             string n;

            // Column 0 is skipped; the same index pp is used for both s and d, so the statistics
            // table must keep the column order of the source table.
            for (int pp = 1; pp < s.Columns.Count; pp++)
            {
                string sensor = s.Columns[pp].ColumnName;
                string typ = (string)s.ExtendedProperties["Sensor_" + sensor];
                string unit = (string)s.ExtendedProperties["Unit_" + sensor];

                int UnitCode = -1;
                int SensorCode = -1;
                // If either code fails to parse, the failed one stays -1 and no branch below can
                // match, so the column is ignored.
                try
                {
                    SensorCode = Int32.Parse(typ);
                    UnitCode = Int32.Parse(unit);
                }
                catch { }
                // Branches are checked independently, so when several columns match the same
                // parameter the last one in column order wins.
                if (UnitCode == 4 && SensorCode == 3)
                {
                    cur_co = DataRelated.CalculateMedian(d, pp, out n);
                    hasco = true;
                    avg_co = (double)s.Rows[0][pp];
                }
                if (UnitCode == 51 && SensorCode == 72)
                {
                    cur_o3 = DataRelated.CalculateMedian(d, pp, out n);
                    haso3 = true;
                    avg_o3 = (double)s.Rows[0][pp];
                }
                // For this unit code the average and median are multiplied by 1000 before
                // comparison with O3_MAX, while the unit-51 branch above uses them as read.
                if (UnitCode == 4 && SensorCode == 72)
                {
                    cur_o3 = DataRelated.CalculateMedian(d, pp, out n)*1000;
                    haso3 = true;
                    avg_o3 = (double)s.Rows[0][pp]*1000;
                }
                if (UnitCode == 51 && SensorCode == 171)
                {
                    cur_frmh = DataRelated.CalculateMedian(d, pp, out n);
                    hasfrmh = true;
                    avg_frmh = (double)s.Rows[0][pp];
                }
                // Both unit codes 71 and 23 select the same handling; only the sensor code
                // separates PM10 from PM2.5.
                if (UnitCode == 71 || UnitCode == 23)
                    if (SensorCode == 169)
                    {
                        cur_ptm10 = DataRelated.CalculateMedian(d, pp, out n);
                        hasptm10 = true;
                        avg_ptm10 = (double)s.Rows[0][pp];
                    }
                if (UnitCode == 71 || UnitCode == 23)
                    if (SensorCode == 166)
                    {
                        hasptm2_5 = true;
                        avg_ptm2_5 = (double)s.Rows[0][pp];
                        cur_ptm2_5 = DataRelated.CalculateMedian(d, pp, out n);
                    }
                // This branch has no hastvoc guard, so a unit-23 column overwrites any value set
                // by the converted branch below if it comes later in column order.
                if (UnitCode == 23 && Sensors.IsPID(SensorCode))
                {
                    cur_tvoc = DataRelated.CalculateMedian(d, pp, out n);
                    hastvoc = true;
                    avg_tvoc= (double)s.Rows[0][pp];
                }
                // Used only when no unit-23 reading was found earlier; it sets the average but
                // never cur_tvoc, so no median row is shown for a converted value.
                if (!hastvoc && UnitCode == 51 && Sensors.IsPID(SensorCode))
                {
                    hastvoc = true;

                    // convert ppb to ppm first
                    double ppm = ((double)s.Rows[0][pp]/1000d);
                   
                    // Worked example: an average of 100 gives ppm 0.1 and 1000 × (760 × 56.108 ×
                    // 0.1) / (62.4 × 294.2) ≈ 232.28, below tvoc_MAX of 500.
                    double molar_mass = 56.108; // isobutylene
                    double pressure_mmHg = 760.0;// 29.9 in Hg = 1013 mbar = 760 mmHg
                    double temperature_C=21.0;

                    // ideal gas law, R = 62.4 L mmHg / (mol K)
                    avg_tvoc = 1000d * (pressure_mmHg * molar_mass * ppm / (62.4 * (273.2 + temperature_C)));
                }
            }


            // Five string columns: long name, short label, target text, measured text and verdict;
            // the two header names are one and two spaces so they stay distinct.
            DataTable result = new DataTable("WELL");
            result.Columns.Add("Parameter", System.Type.GetType("System.String"));
            result.Columns.Add(" ", System.Type.GetType("System.String"));
            result.Columns.Add("Target", System.Type.GetType("System.String"));
            result.Columns.Add("Measured", System.Type.GetType("System.String"));
            result.Columns.Add("  ", System.Type.GetType("System.String"));


            string caption = "";

            Units units = new Units();

            DataRow dr = result.NewRow();
            dr[0] = "Total Volatile Organic Compounds";
            dr[1] = "TVOCs";
            dr[2] = "< " + tvoc_MAX.ToString("N0") + " " + units.LookupUnitName(23);
            // Missing parameters show "Not Tested" and "N/A" and never clear withintarget.
            if (hastvoc)
            {
                dr[3] = avg_tvoc.ToString("N2") + " " + units.LookupUnitName(23) + " (avg)"; ;

                // The comparison is strict, so a value equal to the limit is reported as exceeding
                // it; a CO average of exactly 9.00 gives "Exceeds Target".
                if (avg_tvoc < tvoc_MAX)
                {
                   
                    dr[4] = "Within Target";
                }
                else
                {
                    
                    dr[4] = "Exceeds Target";
                    withintarget = false;
                }
            }
            else
            {
                dr[3] = "Not Tested";
                dr[4] = "N/A";
            }

            result.Rows.Add(dr);
            // The median row fills only the measured column and leaves the others blank so it
            // reads as a continuation of the row above.
            if (hastvoc && cur_tvoc!=double.MinValue)
            {
                 dr = result.NewRow();
                dr[0] = "";
                dr[1] = "";
                dr[2] = "";
                dr[4] = "";
                dr[3] = cur_tvoc.ToString("N2") + " " + units.LookupUnitName(23) +" (median)";
                result.Rows.Add(dr);
                
            }
            

             dr = result.NewRow();
            dr[0] = "Carbon Monoxide";
            dr[1] = "CO";
            dr[2] = "<9 ppm";

            if (hasco)
            {
                dr[3] = avg_co.ToString("N2") + " " + units.LookupUnitName(4) + " (avg)"; 

                if (avg_co < CO_AVG)
                {
                    
                    dr[4] = "Within Target";
                }
                else
                {
                   
                    dr[4] = "Exceeds Target";
                    withintarget = false;
                }
            }
            else
            {
                dr[3] = "Not Tested";
                dr[4] = "N/A";
            }
            result.Rows.Add(dr);
            if (hasco && cur_co!=double.MinValue)
            {
                 dr = result.NewRow();
                dr[0] = "";
                dr[1] = "";
                dr[2] = "";
                dr[4] = "";
                dr[3] = cur_co.ToString("N2") + " " + units.LookupUnitName(4) + " (median)";
                result.Rows.Add(dr);
                
            }

             dr = result.NewRow();
            dr[0] = "Ozone";
            dr[1] = "O3";
            dr[2] = "<" + O3_MAX.ToString("N0") + " " + units.LookupUnitName(51);


            // Ozone averages are printed without decimals while the median row below uses two.
            if (haso3)
            {
                dr[3] = avg_o3.ToString("N0") + " " + units.LookupUnitName(51) +" (avg)";





                if (avg_o3 < O3_MAX)
                {
                    
                    dr[4] = "Within Target";
                }
                else
                {
                    
                    dr[4] = "Exceeds Target";
                    withintarget = false;
                }
                
            }
            else
            {
                dr[3] = "Not Tested";
                dr[4] = "N/A";
            }
            result.Rows.Add(dr);
            if (haso3 && cur_o3!=double.MinValue)
            {
                 dr = result.NewRow();
                dr[0] = "";
                dr[1] = "";
                dr[2] = "";
                dr[4] = "";
                dr[3] = cur_o3.ToString("N2") + " "+ units.LookupUnitName(51)+" (median)";
                result.Rows.Add(dr);
                
            }

             dr = result.NewRow();
            dr[0] = "Particulates";
             dr[1] = "PM10";
             dr[2] = "<" + PM10_AVG.ToString("N0") + " " + units.LookupUnitName(23);

           
            if (hasptm10)
            {
               dr[3] = avg_ptm10.ToString("N2") + " " + units.LookupUnitName(23) + " (avg)"; 

                if (avg_ptm10 < PM10_AVG)
                {
             
                    dr[4] = "Within Target";
                }
                else
                { 
                    dr[4] = "Exceeds Target";
                    withintarget = false;
                }
                
            }
            else
            {
                dr[3] = "Not Tested";
                dr[4] = "N/A";
            }
            result.Rows.Add(dr);
            if (hasptm10 && cur_ptm10!=double.MinValue)
            {
                 dr = result.NewRow();
                dr[0] = "";
                dr[1] = "";
                dr[2] = "";
                dr[4] = "";
                dr[3] = cur_ptm10.ToString("N2") + " "+units.LookupUnitName(23)+" (median)";
                result.Rows.Add(dr);
                
            }
             // The blank long name makes PM2.5 appear under the Particulates row above.
             dr = result.NewRow();
             dr[0] = "";
            dr[1] = "PM2.5";
            dr[2] = "<" + PM2_5_AVG.ToString("N0") + " " + units.LookupUnitName(23);
           

            if (hasptm2_5)
            {
                dr[3] = avg_ptm2_5.ToString("N2") + " " + units.LookupUnitName(23) + " (avg)";




                if (avg_ptm2_5 < PM2_5_AVG)
                {
                    
                    dr[4] = "Within Target";
                }
                else
                {
                    
                    dr[4] = "Exceeds Target";
                    withintarget = false;
                }
            }
            else
            {
                dr[3] = "Not Tested";
                dr[4] = "N/A";
            }
            result.Rows.Add(dr);

            if (hasptm2_5 && cur_ptm2_5!=double.MinValue)
            {
                 dr = result.NewRow();
                dr[0] = "";
                dr[1] = "";
                dr[2] = "";
                dr[4] = "";
                dr[3] = cur_ptm2_5.ToString("N2")+ " "+ units.LookupUnitName(23)+" (median)";
                result.Rows.Add(dr);
                
            }
             dr = result.NewRow();
             dr[0] = "Formaldehyde";
             dr[1] = "HCHO";
             dr[2] = "<" + FORMALDEHYDE_MAX.ToString() + " " + units.LookupUnitName(51);
             
            if (hasfrmh)
            {
                dr[3] = avg_frmh.ToString("N0") + " " + units.LookupUnitName(51) +" (avg)";





                if (avg_frmh < FORMALDEHYDE_MAX)
                {
                   
                    dr[4] = "Within Target";
                }
                else
                {
                   
                    dr[4] = "Exceeds Target";
                    withintarget = false;
                }
            }
            else
            {
                dr[3] = "Not Tested";
                dr[4] = "N/A";
            }
            result.Rows.Add(dr);
            if (hasfrmh && cur_frmh!=double.MinValue)
            {
                 dr = result.NewRow();
                dr[0] = "";
                dr[1] = "";
                dr[2] = "";
                dr[4] = "";
                dr[3] = cur_frmh.ToString("N0") + " "+ units.LookupUnitName(51)+" (median)";
                result.Rows.Add(dr);
                
            }
             // Radon is always listed as not tested and is not part of the conclusion check.
             dr=result.NewRow();
             dr[0] = "Radon";
            dr[1] = "Radon";
            dr[2] = "<4 pCi/L";
            dr[3] = "Not Tested";
            dr[4] = "N/A";
            result.Rows.Add(dr);

            float[] widths = { 2f, .75f, 1.5f, 1.5f, 1.5f ,1.5f  };
            
            // The widths array holds relative column widths passed to the document's table layout.
            doc.AddTable(result, widths, caption);
            doc.AddParagraphBreak();

            // conclusion

            string rtx = "Unknown conclusions.";

            // Non-short-circuit & over all six flags: the pass/fail texts are chosen only when
            // every parameter was found, otherwise the missing-parameters text is used.
            if ((hasco & haso3 & hastvoc & hasptm10 & hasptm2_5 & hasfrmh))
            {
                if (withintarget)
                {
                    // The conclusion text is loaded from RTF files under the text manager root and
                    // inserted as an RTF section.
                    rtx = TextManager.GetTextData(TextManager.RootPath+"WELL\\Auto\\WELL Within Target.rtf");
                }
                else
                {
                    rtx = TextManager.GetTextData(TextManager.RootPath+ "WELL\\Auto\\WELL Exceeds Target.rtf");
                }
            }
            else
            {
                rtx = TextManager.GetTextData(TextManager.RootPath + "WELL\\Auto\\WELL Missing Parameters.rtf");
             }
            doc.AddSectionRTF(rtx, "", FontType.Normal);
            doc.AddParagraphBreak();

        }

        public string Name
        {
            get
            {
                return "Data: WELL Building Standard v1, for Air Quality Screening";
            }
        }

        public string Description
        {
            get
            {
                return "WELL Building Standard v1, for Air Quality Screening Summary Info will be inserted in your report.";
            }
        }





        /// <summary>
        /// Substitutions are applied by reference to the stored headline field, so the stored value
        /// itself is changed.
        /// </summary>
        public void DoSubstitutions(Substitutions subs, SubstitutionMode mode)
        {
            subs.Process(ref _storage.headline, mode);

        }

        /// <summary>
        /// Read-only view of the progress RenderTo sets during the location loop.
        /// </summary>
        public int PercentComplete
        {
            get
            {
                return _percent;
            }
        }

        /// <summary>
        /// Draws one trend chart per table part for the given file, exports each to a temporary
        /// bitmap and inserts it; any exception ends the method silently.
        /// </summary>
        public void RenderGraph(string path, IARGDocument doc)
        {
            try
            {

                // With maxgraphs at 0, single holds 0 and multiple stays empty, so each chart is
                // built from the single-series setting.
                int maxgraphs = 0;

                Shared.Location.Location l = new Shared.Location.Location();

                DataTable d = l.SafeReadSingleDataTable(path);

                Notes n = new Notes(path);
                string name = StringRelated.SensibleLocationName(path);

                ErrorLogger e = new ErrorLogger(false);

                Configuration config = new Configuration(null);
                bool oldmarker = config.GRAPHOPTIONS.Show_Markers;
                bool old3d = config.GRAPHOPTIONS.Three_Dimensional_Effect;
                com.PrineRex.Utilities.GraphOptions.LegendMode oldshowlegend = config.GRAPHOPTIONS.ShowLegend;

                // These graph options are set on a fresh configuration object so the exported
                // charts have no markers, a 3D effect and no legend.
                config.GRAPHOPTIONS.Show_Markers = false;
                config.GRAPHOPTIONS.Three_Dimensional_Effect = true;
                config.GRAPHOPTIONS.ShowLegend = com.PrineRex.Utilities.GraphOptions.LegendMode.Never;

                int number_graphed = 0;


                if (d != null)
                {
                    // Fewer than two rows produce no chart at all.
                    if (d.Rows.Count >= 2)
                    {

                        DataTable[] parts = DataRelated.SplitTable(d, 1, 2);
                        foreach (DataTable p in parts)
                        {
                            DataTable split;

                            // Each part is cleaned of NA data before charting, and all later
                            // column counts refer to the cleaned table.
                            split = DataRelated.CleanUp_NA_Data(p, false);

                            int[] single = new int[1];
                            if (maxgraphs >= 0)
                                single[0] = maxgraphs;
                            // Column count is the cleaned table's columns minus two, clamped to
                            // 0..9; it sizes multiple only when maxgraphs is negative.
                            int colcount = split.Columns.Count - 2;
                            if (colcount < 0) colcount = 0;
                            if (colcount > 9) colcount = 9;

                            int[] multiple = new int[0];

                            if (maxgraphs < 0)
                            {
                                multiple = new int[colcount];
                                for (int i = 0; i < colcount; i++)
                                {
                                    multiple[i] = i + 1;
                                }
                            }


                            string title = "";

                            // A table with fewer than two columns leaves the title empty instead
                            // of failing.
                            try
                            {
                                title = split.Columns[1].ColumnName.ToString();

                            }
                            catch { }

                            // The counter is incremented before the test, so every chart after the
                            // first starts on a new page.
                            if (++number_graphed > 1)
                            {
                                doc.ForcePageBreak();
                            }

                            doc.AddHeading("Outdoor Trend Graph for " + name, FontType.SubHeading);
                            doc.AddHeading(title, FontType.SubHeading);

                            XYGraph lg = new XYGraph(e, split, single, multiple, name, n, RenderModeType.FromARG);
                            lg.Show();
                            lg.Chart.Dock = DockStyle.None;
                            lg.Chart.Size = GraphSize.TrendChartSize;

                            // Widens the chart for the legend: eight series add 50 × 8 − 5 = 395
                            // to the standard trend width.
                            if (multiple.Length > 6)
                            {
                                Size increase = GraphSize.TrendChartSize;
                                //for legend
                                increase.Width += (50 * multiple.Length) - 5;
                                lg.Chart.Size = increase;
                            }

                            lg.DoAddEvents();
                            lg.AutoScaleAxes();
                            string description;
                            lg.AutoAddAlarms(null, out description);

                            // Each bitmap gets a new GUID name under the application data temp
                            // folder, so repeated charts never overwrite one another.
                            string temppath = System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\\temp\\";
                            Directory.CreateDirectory(temppath);
                            temppath += "out_";
                            temppath += Guid.NewGuid().ToString();
                            temppath += ".bmp";

                            // The chart is exported before the graph window is closed, because the
                            // export reads from the live chart.
                            lg.Chart.Export(SoftwareFX.ChartFX.Wrapper.FileFormat.Bitmap, temppath);
                            lg.IgnoreChanges();

                            lg.Close();
                            doc.AddImage(temppath, true, GraphSize.GraphScaling);

                            // The alarm description from AutoAddAlarms is added in italics only
                            // when it is non-null and non-empty.
                            if (description != null)
                                if (description.Length > 0)
                                    doc.AddParagraph(description, FontType.Italic);
                            doc.AddParagraphBreak();
                        }
                    }
                }
            }
            catch (Exception) { }
        }
    }
}
