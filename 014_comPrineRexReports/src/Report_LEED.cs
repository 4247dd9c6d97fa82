/*
 * Builds the LEED EQc4 summary section of a report. For each location under the stored data path
 * it writes a heading, test duration notes, a five-column table comparing readings with targets,
 * footnotes and a stock conclusion text. RenderTo reads the outdoor-air location once, turns it
 * into statistics and passes them to RenderLocationTable for every included location; only outdoor
 * CO is taken from them. A prompt dialog asks whether a location is a healthcare facility, which
 * tightens three targets, and the answer can be kept for later locations. Save and Load serialize
 * the storage after an int element code.
 */
using System;
using System.Collections.Specialized;
using System.Data;
using System.Runtime.Serialization.Formatters.Binary;
using com.PrineRex.Utilities;
using com.PrineRex.DocumentInterface;
using com.PrineRex.Shared.Location;
using com.PrineRex.Shared.Sensors;
using com.PrineRex.FileLocation;
using System.Resources;

namespace com.PrineRex.Reports
{
    public class Report_LEED: IReportElement
    {
        private LicenseType			_licensemode;
        /// <summary>
        /// Save serializes this and Load replaces it. RenderTo reads its HeadLine and DataPath, and
        /// DoSubstitutions rewrites its headline field.
        /// </summary>
        private Report_LEED_Storage _storage = new Report_LEED_Storage();

        public LicenseType LicenseMode
        {
            get { return _licensemode;}
            set { _licensemode = value;}
        }

        /// <summary>
        /// Deserializes from the stream's current position and reads no element code, so the stream
        /// must already be past the int that Save writes first. The binder is set before
        /// Deserialize so that type lookup goes through ReportDataBinder.
        /// </summary>
        public void Load(System.IO.FileStream fs)
        {
            BinaryFormatter bf = new BinaryFormatter();
            bf.Binder = new ReportDataBinder();
            _storage = (Report_LEED_Storage)bf.Deserialize( fs );
        }

        /// <summary>
        /// Writes the element code as an int and then the storage object to the same stream. The
        /// writer is not disposed, since disposing it would close fs.
        /// </summary>
        public void Save(System.IO.FileStream fs)
        {
            System.IO.BinaryWriter sw = new System.IO.BinaryWriter( fs );
            sw.Write( (int)ElementCode ); 
            //write the internal storage

            BinaryFormatter bf = new BinaryFormatter();
            bf.Serialize( fs, _storage );
        }

        public ReportElements ElementCode
        {
            get{return (ReportElements.LEED);}
        }

        public IReportData Storage
        {
            get
            {
                return _storage;
            }
        }

        public void RenderTo(IARGDocument doc)
        {
            //Add a pagebreak so that the summary starts on a new page.
            doc.ForcePageBreak();

            // No heading is written for an empty headline. A Static Report_Text renders it, so RTF
            // and plain headline text are handled the way that class handles them.
            if( _storage.HeadLine.Length > 0 )
            {
                Report_Text t = new Report_Text("",_storage.HeadLine,FontType.Heading2, Report_Text_Storage.LinkTypes.Static);
                t.RenderTo(doc);
            }

            StringCollection strcLocations = Site.LocationList( Storage.DataPath );
            int total = strcLocations.Count;
            int count = 0;

            // If there is no outdoor-air location, or its table cannot be read, dt stays null and
            // every CO row later shows Not Tested.
            DataTable dt = null;
            string outdoorpath = Site.FindOutdoorAir( Storage.DataPath ); 
            if( outdoorpath != null )
            {
                DataTable outdoortable = new com.PrineRex.Shared.Location.Location().SafeReadSingleDataTable( outdoorpath );
                if(outdoortable != null)
                {
                    dt = DataRelated.TableStatistics(outdoortable);
                }
            }

            // With NotSet, the first included location shows the prompt. The answer is kept across
            // iterations, but only allHealthCare or noHealthCare stop further prompts. YesThis, or
            // any other answer, brings up a new dialog for the next location.
            HealthCarePrompt.HealthCareStatus healthstatus = HealthCarePrompt.HealthCareStatus.NotSet;

            foreach(string thispath in strcLocations )
            {
                int numpoints;
                DirectoryRelated.GetPath(thispath);
                bool ok = true;
                // Locations whose name starts with "out", in any case, are skipped and get no
                // table.
                if(DirectoryRelated.GetLocationName(thispath).ToLower().IndexOf("out") == 0)
                {
                    ok = false;
                }
                if(ok)
                {
                    // Sets the progress read by PercentComplete. For example, with total 4, the
                    // second included location sets 50.
                    float fper = (float)(++count) / total * 100;
                    _percent = (int)fper;
                    bool ishealthcare = false;
                    if(healthstatus== HealthCarePrompt.HealthCareStatus.allHealthCare)
                    {
                        ishealthcare = true;
                    }
                    else if (healthstatus== HealthCarePrompt.HealthCareStatus.noHealthCare)
                    {
                        ishealthcare = false;
                    }
                    else
                    {
                        HealthCarePrompt p = new HealthCarePrompt( thispath );
                        p.ShowDialog();
                        healthstatus = p.HeathCare;
                        // Only YesThis or allHealthCare mark this location as a healthcare
                        // facility.
                        ishealthcare = (healthstatus == HealthCarePrompt.HealthCareStatus.YesThis) || (healthstatus == HealthCarePrompt.HealthCareStatus.allHealthCare);
                    }
                    // Every location gets the same outdoor statistics.
                    RenderLocationTable( thispath, ref dt, doc, ishealthcare, out numpoints );
                }
            }
        }


        /// <summary>
        /// Writes one location's section. When the location's table cannot be read it returns with
        /// numpoints 0 and writes nothing; otherwise numpoints is the row count. The statistics use
        /// only the last four hours of data, while the stated test time is maxd minus mind from
        /// TableDateAndSpan.
        /// </summary>
        public void RenderLocationTable(string path, ref DataTable outdoorstatistics, IARGDocument doc, bool ishealthcarefacility, out int numpoints)
        {
            numpoints = 0;
            DataTable rawdata = new com.PrineRex.Shared.Location.Location().SafeReadSingleDataTable( path );
            if(rawdata == null){return;}

            numpoints = rawdata.Rows.Count;

            string name = StringRelated.SensibleLocationName(path);
            doc.AddHeading( "LEED EQc4 Summary for " + name, FontType.Heading4 );

            DateTime mind,maxd;
            TimeSpan maxt;
            DataRelated.TableDateAndSpan(rawdata,out mind,out maxd,out maxt);
            TimeSpan t = maxd - mind;

            //calculate for just the last four hours...
            DataTable stats = DataRelated.TableStatistics(DataRelated.TimeTruncate_LastSpan(rawdata,null,new System.TimeSpan(4,0,0),false));
            // A span of exactly 4 hours gets neither the note nor the warning. A 5 hour span gets
            // the note, and a 3 hour span gets the warning.
            if(t.TotalHours > 4)
            {
                doc.AddParagraph( "Total time of test " + StringRelated.FormatUnEvenSpan_short(t) + ". NOTE: Only last 4 hours are used to calculate results." , FontType.BodyText );
            }
            else
            {
                doc.AddParagraph( "Total time of test " + StringRelated.FormatUnEvenSpan_short(t), FontType.BodyText );
            }
            if(t.TotalHours < 4)
            {
                doc.AddParagraph( "Warning: The minimum time period for testing was not met." , FontType.BodyText );
            }
            doc.AddParagraphBreak();

            // Default targets. The healthcare branch lowers PM10 to 20, TVOC to 200 and HCHO to
            // 16.3.
            double pm10 = 50;
            double pm25 = 15;
            double o3 = 0.075;
            double co = 9;
            double timstvoc = 500;
            double hcho = 27;
            if(ishealthcarefacility)
            {
                pm10 = 20;
                timstvoc=200;
                hcho=16.3;
            }

            //find outdoor levels
            bool timshaveo3 = false;
            bool timshaveco = false;
            bool timshavetvoc = false;
            bool timshavehcho = false;
            bool timshavepm25 = false;
            bool timshavepm10 = false;
            bool timshaveoutdoorco = false;

            double val_timsco = 0;
            double val_timsoutdoorco = 0;
            double val_timstvoc = 0;
            double val_timshcho = 0;
            double val_timspm25 = 0;
            double val_timspm10 = 0;
            double val_timso3 = 0; 

            if(outdoorstatistics!=null)
            {
                // Column 0 is skipped. Each other column's sensor and unit ids come from the
                // table's ExtendedProperties, keyed by "Sensor_" or "Unit_" plus the column name.
                // If the sensor id fails to parse, sid stays -1 and the column matches nothing.
                // For outdoor air only the CO sensor is read, whatever its unit.
                for (int i = 1; i < outdoorstatistics.Columns.Count; i++)
                {
                    string ColumnName = outdoorstatistics.Columns[i].ColumnName;
                    string sensid = (string)outdoorstatistics.ExtendedProperties["Sensor_" + ColumnName];
                    string unitid = (string)outdoorstatistics.ExtendedProperties["Unit_" + ColumnName];
                    int sid = -1;
                    try
                    {                            
                        sid = int.Parse(sensid);
                        int uid = int.Parse(unitid);
                    } catch{}

                    //carbon monoxide
                    if (sid == 3)
                    {
                        // The value comes from row 0 of the statistics table. A later CO column
                        // overwrites an earlier one.
                        val_timsoutdoorco = ((double)outdoorstatistics.Rows[0][i]);
                        timshaveoutdoorco = true;
                    }
                }
            }
            // Uses the same id lookup as the outdoor loop, but here both ids matter. If either id
            // fails to parse, uid stays -1 and no parameter matches. When several columns match
            // one parameter, the last one wins, except for the converted PID reading below.
            for (int i = 1; i < stats.Columns.Count; i++)
            {
                string ColumnName = stats.Columns[i].ColumnName;
                string sensid = (string)stats.ExtendedProperties["Sensor_" + ColumnName];
                string unitid = (string)stats.ExtendedProperties["Unit_" + ColumnName];
                int sid = -1;
                int uid = -1;
                try
                {                            
                    sid = int.Parse(sensid);
                    uid = int.Parse(unitid);
                } catch{}

                //carbon monoxide - ppm
                if ((uid == 4) && (sid == 3))
                {
                    timshaveco = true;
                    val_timsco = ((double)stats.Rows[0][i]);
                }
                //ozone - ppm
                if ((uid == 4) && (sid == 72))
                {
                    timshaveo3 = true;
                    val_timso3 = ((double)stats.Rows[0][i]);
                }
                //PM10
                if (((uid == 71) || (uid == 23)) && (sid == 169))
                {
                    timshavepm10 = true;
                    val_timspm10 = ((double)stats.Rows[0][i]);
                }
                //PM2.5
                if (((uid == 71) || (uid == 23)) && (sid == 166))
                {
                    timshavepm25 = true;
                    val_timspm25 = ((double)stats.Rows[0][i]);
                }
                //TVOC from a PID
                if ((uid == 23) && ( Sensors.IsPID(sid) ))
                {
                    timshavetvoc = true;
                    val_timstvoc = ((double)stats.Rows[0][i]);
                }
                //PID reading converted to tvoc
                if (!timshavetvoc && (uid == 51) && (Sensors.IsPID(sid)))
                {
                    timshavetvoc = true;
                    
                    double VOC = (double)(stats.Rows[0][i]) / 1000; //convert from ppb
                    double molmass = 56.108; //Derived from the formula "C4H8"-mol-1
                    double stdpress = 760d; //standard pressure in Torr
                    double temperature = 21; //degrees centigrade 70 deg Fahrenheit
                    val_timstvoc = 1000 * (stdpress * molmass * VOC / (62.4*(273.2 + temperature)));
                }
                //Formaldehyde
                if ((uid == 51) && (sid == 171))
                {
                    timshavehcho = true;
                    val_timshcho = ((double)stats.Rows[0][i]);
                }
            }

            // Turns false when any tested row exceeds its target. Untested rows leave it
            // unchanged.
            bool checkok = true;
            DataTable dataTable = new DataTable("LEED");
            dataTable.Columns.Add("Parameter", System.Type.GetType("System.String"));
            dataTable.Columns.Add(" ", System.Type.GetType("System.String"));
            dataTable.Columns.Add("Target", System.Type.GetType("System.String"));
            dataTable.Columns.Add("Measured Value", System.Type.GetType("System.String"));
            dataTable.Columns.Add("  ", System.Type.GetType("System.String"));

            string bs = "";
            Units u = new Units();
            string inconcltext = "";
            //Total Volatile Organic Compounds
            {
                DataRow dr1 = dataTable.NewRow();
                dr1[0] = "Total Volatile Organic Compounds";
                dr1[1] = "TVOCs";
                // The target and the measured value both use the unit name looked up for id 23.
                dr1[2] = "< " + timstvoc.ToString("N0") + " " + u.LookupUnitName(23);
                if( timshavetvoc )
                {
                    dr1[3] = val_timstvoc.ToString("N2") + " " + u.LookupUnitName(23);
                    // A value equal to the target counts as exceeding it, because the comparison
                    // is strict.
                    if(val_timstvoc < timstvoc)
                    {
                        dr1[4] = "Within Target";
                    }
                    else
                    {
                        dr1[4] = "Exceeds Target";
                        checkok = false;
                    }
                    // Flags values at or just below the target. With target 500, a value of 495 is
                    // flagged because 495 + 9.9 = 504.9 >= 500, while 480 gives 489.6 and adds
                    // nothing. The notes gather into one footnote after the table.
                    if((val_timstvoc <= timstvoc) && ((val_timstvoc + 0.02*val_timstvoc) >= timstvoc))
                    {
                        inconcltext += "TVOC's are within 2%. ";
                    }
                }
                else
                {
                    dr1[3] = "Not Tested";
                    dr1[4] = "N/A";
                }
                dataTable.Rows.Add( dr1 );
            }

            //Carbon Monoxide
            {
                DataRow dr1 = dataTable.NewRow();
                dr1[0] = "Carbon Monoxide";
                dr1[1] = "CO";
                // This target text is fixed, while the check below uses co and the outdoor CO
                // value.
                dr1[2] = "<9 ppm and <2 ppm above outdoor levels";
                // Without outdoor CO the row shows Not Tested, even when indoor CO was measured.
                // For example, outdoor 1.5 with indoor 3.2 is within target (3.2 < 9 and 3.2 <
                // 3.5), while indoor 4 exceeds it.
                if( timshaveco && timshaveoutdoorco)
                {
                    dr1[3] = val_timsco.ToString("N2") + " " + u.LookupUnitName(4);
                    if((val_timsco < co) && (val_timsco < (val_timsoutdoorco + 2)))
                    {
                        dr1[4] = "Within Target";
                    }
                    else
                    {
                        if(timshaveoutdoorco == false)
                        {
                            dr1[4] = "Exceeds Target*";
                            checkok = false;
                        }
                        else
                        {
                            dr1[4] = "Exceeds Target";
                            checkok = false;
                        }

                    }
                    // The near-target note compares only with co, not with the limit based on
                    // outdoor CO.
                    if((val_timsco <= co) && ((val_timsco + 0.02*val_timsco)>=co))
                    {
                        inconcltext += "CO is within 2%. ";
                    }
                }
                else
                {
                    dr1[3] = "Not Tested";
                    dr1[4] = "N/A";
                }
                dataTable.Rows.Add( dr1 );
            }
            
            //Ozone
            {
                DataRow dr1 = dataTable.NewRow();
                dr1[0] = "Ozone";
                dr1[1] = "O3";
                // Ozone uses three decimals for both target and value, so 0.075 is not rounded
                // away.
                dr1[2] = "<" + o3.ToString("N3") + " " + u.LookupUnitName(4);
                if( timshaveo3)
                {
                    dr1[3] = val_timso3.ToString("N3") + " " + u.LookupUnitName(4);
                    if(val_timso3 < o3 )
                    {
                        dr1[4] = "Within Target";
                    }
                    else
                    {
                        dr1[4] = "Exceeds Target";
                        checkok = false;
                    }
                    if((val_timso3 <= o3) && ((val_timso3 + 0.02*val_timso3) >= o3))
                    {
                        inconcltext += "O3 is within 2%. ";
                    }
                }
                else
                {
                    dr1[3] = "Not Tested";
                    dr1[4] = "N/A";
                }
                dataTable.Rows.Add( dr1 );
            }

            //Particulates
            {
                DataRow dr1 = dataTable.NewRow();
                dr1[0] = "Particulates";
                dr1[1] = "PM10";
                dr1[2] = "<" + pm10.ToString("N0") + " " + u.LookupUnitName(23);
                if( timshavepm10 )
                {
                    dr1[3] = val_timspm10.ToString("N2") + " " + u.LookupUnitName(23);
                    if( val_timspm10 < pm10)
                    {
                        dr1[4] = "Within Target";
                    }
                    else
                    {
                        dr1[4] = "Exceeds Target";
                        checkok = false;
                    }
                    if((val_timspm10 <= pm10) && ((val_timspm10 + 0.02*val_timspm10)>=pm10))
                    {
                        inconcltext += "PM10 is within 2%. ";
                    }
                }
                else
                {
                    dr1[3] = "Not Tested";
                    dr1[4] = "N/A";
                }
                dataTable.Rows.Add( dr1 );
            }
            {
                DataRow dr1 = dataTable.NewRow();
                // The parameter text is empty, so the PM2.5 row reads as part of the Particulates
                // row above it.
                dr1[0] = "";
                dr1[1] = "PM2.5";
                dr1[2] =  "<" + pm25.ToString("N0") + " " + u.LookupUnitName(23);
                if( timshavepm25 )
                {
                    dr1[3] = val_timspm25.ToString("N2") + " " + u.LookupUnitName(23);
                    if( val_timspm25 < pm25 )
                    { 
                        dr1[4] = "Within Target";
                    }
                    else
                    {
                        dr1[4] = "Exceeds Target";
                        checkok = false;
                    }
                    if((val_timspm25 <= pm25) && ((val_timspm25 + 0.02*val_timspm25)>=pm25))
                    {
                        inconcltext += "PM2.5 is within 2%. ";
                    }
                }
                else
                {
                    dr1[3] = "Not Tested";
                    dr1[4] = "N/A";
                }
                dataTable.Rows.Add( dr1 );
            }

            //Formaldehyde
            {
                DataRow dr1 = dataTable.NewRow();
                dr1[0] = "Formaldehyde";
                dr1[1] = "HCHO";
                // The target is printed without formatting, so 27 or 16.3 appear as given, while
                // the measured value is rounded to a whole number.
                dr1[2] = "<" + hcho.ToString() + " " + u.LookupUnitName(51);
                if(timshavehcho)
                {
                    dr1[3] = val_timshcho.ToString("N0") + " " + u.LookupUnitName(51);
                    if(val_timshcho < hcho)
                    {
                        dr1[4] = "Within Target";
                    }
                    else
                    {
                        dr1[4] = "Exceeds Target";
                        checkok = false;
                    }
                    if((val_timshcho <= hcho) && (val_timshcho + 0.02*val_timshcho > hcho))
                    {
                        inconcltext += "HCHO is within 2%. ";
                    }
                }
                else
                {
                    dr1[3] = "Not Tested";
                    dr1[4] = "N/A";
                }
                dataTable.Rows.Add( dr1 );
            }
            
            float[] widths = new float[] {2f,0.75f,1.5f,1.5f,1.5f,1.5f};
            doc.AddTable(dataTable,widths,bs);

            // The asterisk note appears whenever outdoor CO is missing, the same condition that
            // makes the CO row Not Tested.
            if(!timshaveoutdoorco)
            {
                doc.AddParagraph("* CO level for Outdoor Air was not found.", FontType.BodyText);
            }

            if(inconcltext.Length > 0)
            {
                doc.AddParagraph("** " + inconcltext + " Additional testing is recommended.",FontType.BodyText);
            }
            doc.AddParagraphBreak();

            string sectionRTF = "Unknown conclusions.";
            // Which conclusion file is chosen depends on CO, outdoor CO, HCHO, PM10 and TVOC all
            // being present. Ozone and PM2.5 are not required, but when tested they still affect
            // checkok and so the file choice.
            if (timshaveco && timshavehcho && timshavepm10 && timshavetvoc && timshaveoutdoorco)
            {
                //All the criteria are there.

                if(checkok)
                {
                    // The texts are read from the LEED\Auto folder under TextManager.RootPath.
                    // Every branch replaces "Unknown conclusions." with the result of one of the
                    // three reads.
                    sectionRTF = TextManager.GetTextData(TextManager.RootPath + "LEED\\Auto\\Leed Within Target.rtf");
                }
                else
                {
                    sectionRTF = TextManager.GetTextData(TextManager.RootPath + "LEED\\Auto\\Leed Exceeds Target.rtf");
                }

            }
            else
            {
                sectionRTF = TextManager.GetTextData(TextManager.RootPath + "LEED\\Auto\\Leed Missing Parameters.rtf");
            }
            doc.AddSectionRTF(sectionRTF, "", FontType.BodyText);
            doc.AddParagraphBreak();
        }

        public string Name
        {
            get { return "Data: LEED EQc4 Summary"; }
        }

        public string Description
        {
            get { return "LEED EQc4 Summary Info will be inserted in your report."; }
        }

        public void DoSubstitutions(Substitutions subs, SubstitutionMode mode)
        {
            // Only the headline gets substitutions; the table text is built at render time.
            subs.Process( ref this._storage.headline, mode );
        }

        public int PercentComplete
        {
            // RenderTo updates this as locations are processed; it stays 0 until then.
            get{ return(_percent);}
        }
        private int _percent = 0;
    }
}
