/*
 * Loads a list of VOC compounds into four parallel lists holding names, display text, correction
 * factors and sensor numbers. The constructor first calls LoadListOnline. That method fetches the
 * list from SensorTipsCloud when the registry's last-update date is missing or at least 30 days
 * old and the service is online, and caches it as XML in a temp file; otherwise it reads that
 * cached XML. Only if this returns false is the CSV file at path parsed instead. Both paths finish
 * by writing a sensor-number-to-name table to the registry. The properties build fresh typed
 * arrays from the lists and return null when nothing was loaded.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Text;
using System.Xml.Serialization;
using System.IO;

using com.PrineRex.SensorTipsWeb;


namespace com.PrineRex.Utilities
{
    /// <summary>
    /// Covers the reading of a CSV file containing VOC compounds for WolfCore
    /// </summary>
    public class TVOCCompoundList
    { 
        /// <summary>
        /// These four lists are parallel: index i in each describes the same compound. Every load
        /// path adds one item to each list per compound, and UpdateWolfCoreRegistryTable relies on
        /// _sensnum and _shortnames lining up.
        /// </summary>
        ArrayList _shortnames = new ArrayList();
        ArrayList _details = new ArrayList();
        ArrayList _data = new ArrayList();
        ArrayList _sensnum = new ArrayList();

        public string[] ShortName
        {
            get
            {
                // Returns null rather than an empty array when nothing loaded, so callers must
                // check for null.
                if (_shortnames.Count == 0) return null;
                string[] arr = new string[_shortnames.Count];
                for (int i = 0; i < _shortnames.Count; i++)
                {
                    arr[i] = (string)_shortnames[i];
                }
                return arr;
            }
        }

        public string[] Detail
        {
            get
            {
                if (_details.Count == 0) return null;
                string[] arr = new string[_details.Count];
                for (int i = 0; i < _details.Count; i++)
                {
                    arr[i] = (string)_details[i];
                }
                return arr;
            }
        }

        public double[] Data
        {
            get
            {
                if (_data.Count == 0) return null;
                double[] arr = new double[_data.Count];
                for (int i = 0; i < _data.Count; i++)
                {
                    // Holds 0 for any compound with no usable correction factor.
                    arr[i] = (double)_data[i]; // This is the TVOC conversion factor
                }
                return arr;
            }
        }

        public int[] SensorNum
        {
            get
            {
                if (_sensnum.Count == 0) return null; 
                int[] arr = new int[_sensnum.Count];
                for (int i = 0; i < _sensnum.Count; i++)
                {
                    // In both load paths these numbers are offset by 1000.
                    arr[i] = (int)_sensnum[i];
                }
                return arr;
            }
        }



        /// <summary>
        /// Reads one field starting at pos and leaves pos just past the comma that ended it. Double
        /// quotes toggle quoting and are dropped, and commas inside quotes are kept. It returns
        /// true when a comma ends the field, even an empty one, but at end of line only if
        /// characters were read. So `5,"a,b",c` yields "5", "a,b", "c" and then false.
        /// </summary>
        bool GetNextField(ref int pos, string line, out string field)
        {
            field = "";
            int size = line.Length;
            bool inquotes = false;
            while (pos < size)
            {
                char ch = line[pos++];
                if (ch == '"')
                {
                    inquotes = !inquotes;
                }
                else if ((!inquotes) && (ch == ','))
                {
                    return true;
                }
                else
                {
                    field += ch;
                }
            }
            return field.Length > 0;
        }

        /// <summary>
        /// Builds pairs of sensor number and name, joined by "|", such as "1000~A|1001~B", from the
        /// parallel lists.
        /// </summary>
        protected void UpdateWolfCoreRegistryTable()
        {
            StringBuilder sb = new StringBuilder();
            for (int i = 0; i < _sensnum.Count; i++)
            {
                if (i != 0) sb.Append("|");
                sb.Append(_sensnum[i]);
                sb.Append("~");
                sb.Append(_shortnames[i]);
            }
            RegistryRelated.WriteRegistryItem(
                "Software\\PrineRex\\WolfCore\\Probe",
                "VOCLOOKUP",
                sb.ToString());
        }



        /// <summary>
        /// Minimum days between online refreshes.
        /// </summary>
        const int VOC_TIME_DELAY = 30;

        protected bool LoadListOnline()
        {
            try
            {
                // More than 100 names already loaded counts as success without reloading.
                if (_shortnames.Count > 100)
                    return true;

                bool tryonline = true;

                WolfRegistry rr = new WolfRegistry("Probe");
                // Date of the last successful load; if absent it reads as MinValue, which leaves
                // tryonline true.
                DateTime lastwork = rr.ReadRegistryDate("VOCUpdate",DateTime.MinValue);
                if (lastwork != DateTime.MinValue)
                {
                    if ((DateTime.Now - lastwork).TotalDays < VOC_TIME_DELAY)
                        tryonline = false;
                }
                
                List<jVOC> vocs = null;

                if (tryonline && SensorTipsManager.IsOnline())
                {
                    vocs = SensorTipsCloud.GetVOCList();
                    string vocxml = DirectoryRelated.MakeTempFile("VOCLIST.xml", "VOC", false);

                    FileInfo fi = new FileInfo(vocxml);
                    // The cache is deleted only when the fetch returned a list, so a failed fetch
                    // keeps the previous file for the fallback below. Deleting also matters
                    // because File.OpenWrite does not truncate an existing longer file.
                    if (vocs != null && fi.Exists) fi.Delete();

                    if (vocs != null)
                    try
                    {
                        Stream outstream = File.OpenWrite(vocxml);
                        XmlSerializer x = new XmlSerializer(typeof(List<jVOC>));
                        x.Serialize(outstream, vocs);
                        outstream.Flush();
                        outstream.Close();
                        outstream.Dispose();
                    }
                    catch (Exception)
                    {
                    }
                }

                // No fresh list, so the cached XML is used. A missing or unreadable file returns
                // false, which sends the constructor to the CSV file.
                if (vocs == null)
                {
                    string vocxml = DirectoryRelated.MakeTempFile("VOCLIST.xml", "VOC", false);
                    FileInfo fi = new FileInfo(vocxml);
                    if (!fi.Exists)
                        return false;

                    try
                    {
                        XmlSerializer x = new XmlSerializer(typeof(List<jVOC>));
                        FileStream fs = File.Open(vocxml, FileMode.Open);
                        vocs = (List<jVOC>)x.Deserialize(fs);
                        fs.Flush();
                        fs.Close();
                        fs.Dispose();
                    }
                    catch
                    {
                        return false;
                    }
                }

                // Cleared only once a list is in hand, so a failed load leaves the earlier
                // contents untouched.
                _shortnames.Clear();
                _details.Clear();
                _data.Clear();
                _sensnum.Clear();

                string linelead = "\r\n";
                string doublelinelead = "\r\n";
                // Sensor numbers follow list order, so the first compound gets 1000, the second
                // 1001, and so on.
                int sensNum = 1000;
                foreach (jVOC v in vocs)
                {
                    _shortnames.Add(v.Name);
                    string detail = "Chemical Formula: " + v.ChemicalSymbol + linelead;

                    if ((v.AltNames != null) && (v.AltNames.Length > 0))
                    {
                        detail += "Alternate name(s): ";
                        detail += v.AltNames;
                        detail += linelead;
                        detail += doublelinelead;
                    }

                    // A NaN or zero factor is stored as 0.0 and left out of the text. Otherwise it
                    // is shown with three decimals, so 0.5 appears as "0.500".
                    if (!double.IsNaN(v.CorrectionFactor) && v.CorrectionFactor != 0)
                    {
                        string vv = v.CorrectionFactor.ToString("N3");
                        detail += "Calibration Correction Factor: ";
                        detail += vv;
                        detail += linelead;
                        _data.Add(v.CorrectionFactor);
                    }
                    else
                    {
                        _data.Add(0.0);
                    }

                    if (!double.IsNaN(v.OSHApel) && v.OSHApel != 0)
                    {
                        detail += "OSHA PEL: ";
                        detail += v.OSHApel.ToString();
                        detail += " ppm";
                        detail += linelead;
                    }

                    if ((v.Sources != null) && (v.Sources.Length > 0))
                    {
                        detail += linelead;
                        detail += v.Sources;
                        detail += linelead;
                    }

                    _details.Add(detail);
                    _sensnum.Add(sensNum++);
                }
                // The date is stamped only after a full build, which restarts the 30-day wait.
                rr.WriteRegistryDate("VOCUpdate", DateTime.Now);
                UpdateWolfCoreRegistryTable();
                return true;
            }
            catch
            {
            }
            return false;
        }


        public TVOCCompoundList(string path)
        {
            try
            {
                // The online or cached list wins; the CSV file is read only when that load returns
                // false.
                if (LoadListOnline())
                    return;


                string[] lines = FileRelated.ReadTextFile(path, Encoding.Default);
                foreach (string line in lines)
                {
                    ArrayList parts = new ArrayList();
                    int buildpos = 0;
                    string buildstr = "";
                    // Lines with fewer than two fields, such as blank lines, are skipped by the
                    // check below.
                    while (GetNextField(ref buildpos, line, out buildstr))
                        parts.Add(buildstr);
                    if (parts.Count > 1)
                    {
                        string altname = "";
                        string chem = "";
                        string rest = "";
                        string osha = "";
                        string reg = "";
                        string citation = "";
                        double convdata = 0;

                        // Column layout: 0 sensor number, 1 name, 2 alternate names, 3 formula, 4
                        // correction factor, 5 description, 6 OSHA PEL, 7 citation. A non-numeric
                        // first column makes int.Parse throw into the outer catch. In that case
                        // later lines are not read and the registry table is not written.
                        int sensnum = int.Parse((string)parts[0]);
                        string longname = (string)parts[1];
                        if (parts.Count > 2) altname = (string)parts[2];
                        if (parts.Count > 3) chem = (string)parts[3];
                        if (parts.Count > 4) reg = (string)parts[4];
                        if (parts.Count > 5) rest = (string)parts[5];
                        if (parts.Count > 6) osha = (string)parts[6];
                        if (parts.Count > 7) citation = (string)parts[7];

                        char[] charsErr = { 'T', '>', '<', '~' };

                        // A factor containing T, >, < or ~ is treated as not a plain number and
                        // stored as 0, so "<0.1" gives 0.
                        if (reg.IndexOfAny(charsErr) >= 0)
                            convdata = 0;
                        else if (reg.Length > 0)
                            convdata = Parser.WolfCoreDouble(reg);

                        string detail;
                        string linelead = "\r\n";
                        string doublelinelead = "";
                        detail = "Chemical Formula: " + chem + linelead;
                        if (altname.Length > 0)
                        {
                            detail += "Alternate name(s): ";
                            detail += altname;
                            detail += linelead;
                            detail += doublelinelead;
                        }
                        if (convdata != 0)
                        {
                            // This path shows two decimals, while the online path shows three.
                            string conv = convdata.ToString("N2");
                            detail += "Calibration Correction Factor: ";
                            detail += conv;
                            detail += linelead;
                        }

                        if (osha.Length > 0)
                        {
                            detail += "OSHA PEL: ";
                            detail += osha;
                            detail += linelead;
                        }

                        if (rest.Length > 0)
                        {
                            detail += linelead;
                            detail += rest;
                            detail += linelead;
                        }

                        if (citation.Length > 0)
                        {
                            detail += linelead;
                            detail += "Website:" + doublelinelead;
                            detail += citation;
                            detail += linelead;
                        }

                        // Rows whose sensor number is zero or negative are dropped. Others are
                        // stored with 1000 added, so 5 becomes 1005, matching the numbering range
                        // of the online path.
                        if (sensnum > 0)
                        {
                            _shortnames.Add(longname);
                            _details.Add(detail);
                            _data.Add(convdata);
                            _sensnum.Add(sensnum + 1000);
                        }
                    }
                }
                // Writes the table only after every line has parsed.
                UpdateWolfCoreRegistryTable();
            }
            catch
            { }
        }
    }
}
