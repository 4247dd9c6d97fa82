/*
 * Turns the XML summary file that sits beside a log file into readable text. BuildDisplayScreen
 * reads the summary's sections in a fixed order and appends a block for each one present, usually
 * followed by a blank line. It also adds the row, column, end time and duration figures the caller
 * passes in. ExtractEquipment reads only the equipment element. Both find the summary by passing
 * the log filename through DirectoryRelated.RemoveExt and appending ".lsx", and both build lines
 * ending in \r\n.
 */
using System;
using System.Text;
using System.IO;
using System.Xml;
using System.Windows.Forms;

namespace com.PrineRex.Utilities
{
    /// <summary>
    /// Handle the LSX file, which is the human readable file summarizing a log activity.
    /// </summary>
    public class LoggerInfo
    {
        /// <summary>
        /// Ctor
        /// </summary>
        public LoggerInfo()
        {
        }

        /// <summary>
        /// Build display screen in textbox.  Can't be too slow... 
        /// </summary>
        public static StringBuilder BuildDisplayScreen(string filename, int rowcount, int colcount, TimeSpan duration, DateTime lastrowat, string jsondata, string source)
        {
            // An exception that no inner handler catches makes the method return null instead of
            // partial text. Examples are a malformed summary file or a failure decoding the
            // start-of-log probes.
            try
            {
                StringBuilder s = new StringBuilder();
                
                //Changed in 7.41 to use converted file, not original CSV
                string infofile = DirectoryRelated.RemoveExt(filename) + ".lsx";
                // Without the summary file no sections are added, and the text falls back to the
                // source line at the end.
                if (File.Exists(infofile))
                {
                    XmlDocument doc = new XmlDocument();
                    doc.Load(infofile);
                    XmlNode node = doc.DocumentElement["LOGINFO"];
                    if (node != null)
                    {
                        s.Append(node.InnerText + "\r\n");
                        s.Append("\r\n");
                    }
                    //7.80: Add equipment: this sometimes is not in the info file
                    try
                    {
                        // This sits in its own try, so a missing description, garrelio, wolfos or
                        // serialnum attribute drops only the equipment line. The formatted line is
                        // built before anything is appended, so no partial line appears.
                        node = doc.DocumentElement["EQUIPMENT"];
                        if (node != null)
                        {
                            string line = string.Format("Equipment: {0} running GarreLio {1} WolfOS {2} Serial Number {3}",
                                node.Attributes["description"].Value,
                                node.Attributes["garrelio"].Value,
                                node.Attributes["wolfos"].Value,
                                node.Attributes["serialnum"].Value);
                            s.Append(line + "\r\n");
                            s.Append("\r\n");
                        }
                    }
                    catch
                    {

                    }
                    node = doc.DocumentElement["LOGERRORS"];
                    if (node != null)
                    {
                        // A LOGERRORS element with empty text adds nothing, not even the heading.
                        if (node.InnerText.Length > 0)
                        {
                            s.Append("Errors: ");
                            s.Append(node.InnerText + "\r\n");
                            s.Append("\r\n");
                        }
                    }

                    node = doc.DocumentElement["EXTENDEDPROBEERRORS"];
                    if (node != null)
                    {
                        // The heading is written whenever the element exists, even when every
                        // child is empty and no error lines follow.
                        s.Append("Probe Errors:\r\n");
                        foreach (XmlNode n in node.ChildNodes)
                        {
                            if (n.InnerText.Length > 0)
                            {
                                s.Append(n.InnerText + "\r\n");
                            }
                        }
                        s.Append("\r\n");
                    }

                    node = doc.DocumentElement["STARTLOG"];
                    if (node != null)
                    {
                        s.Append("At start of log:\r\n");
                        // Probe entries come from ProbeStatusDecode over the STARTLOG element.
                        // This call is outside any inner try, so a decode failure makes the whole
                        // method return null.
                        ProbeStatusDecode probelist = new ProbeStatusDecode(node);
                        foreach (ProbeInfo p in probelist.Probes)
                        {
                            string battery = " Battery " + p.batterypercent.ToString() + "% " + p.batterystatus;
                            // Probe id 11 gets no battery text. Its ID is still shown.
                            if (p.id == 11)//internal
                            {
                                battery = "";
                            }
                            string popup = " (ID= " + p.id.ToString() + ")";
                            // The serial number is shown only when it is not blank, giving " (ID=
                            // 3, Serial # A12)" instead of " (ID= 3)".
                            if (p.serial.Trim().Length > 0)
                            {
                                popup = " (ID= " + p.id.ToString() + ", Serial # " + p.serial.Trim() + ")";
                            }
                            string probeline = "  Probe: " + p.name + popup + battery;
                            if (p.simulated)
                            {
                                probeline += " (SIMULATED)";
                            }
                            s.Append(probeline + "\r\n");
                        }
                        XmlNode battnode = node["BATTERY"];
                        if (battnode != null)
                        {
                            try
                            {
                                // PERCENT, VOLTAGE and STATE must all be present. If any one is
                                // missing, the whole system battery line is skipped, but the blank
                                // line after the block is still written.
                                string batterypercent = battnode["PERCENT"].InnerText.Trim();
                                string batteryvoltage = battnode["VOLTAGE"].InnerText.Trim();
                                try
                                {
                                    // A voltage that parses to zero or less is shown as "N/A".
                                    // Text that fails to parse is printed as it stands.
                                    if (Parser.WolfCoreDouble(batteryvoltage) <= 0)
                                    {
                                        batteryvoltage = "N/A";
                                    }
                                }
                                catch
                                {
                                }
                                string wolfbatterystate = battnode["STATE"].InnerText.Trim();
                                s.Append("  System Battery : " + wolfbatterystate + " " + batterypercent + "%  " + batteryvoltage + " v\r\n");
                            }
                            catch
                            {
                            }
                        }
                        s.Append("\r\n");
                    }
                    //7.55: add the numrows (exclude header) & duration
                    if (colcount > 0 && rowcount > 0)
                    {
                        // One column is not counted as a parameter, so colcount 5 reports 4
                        // parameters. The block is skipped unless both counts are positive.
                        int numparams = colcount - 1;
                        s.Append("Number of rows of data collected = " + rowcount.ToString() + "\r\n");
                        s.Append("Number of parameters logged = " + numparams.ToString() + "\r\n");
                        // The end time is printed only when it is neither DateTime.MinValue nor
                        // DateTime.MaxValue, so either extreme suppresses the line.
                        if (lastrowat != DateTime.MinValue)
                        {
                            if (lastrowat != DateTime.MaxValue)
                                s.Append("Log ended at : " + StringRelated.FormatDateTime(lastrowat) + "\r\n");
                        }
                        // A zero or negative duration prints no duration line.
                        if (duration.TotalSeconds > 0)
                        {
                            s.Append("Duration = " + StringRelated.FormatSpan(duration, true) + " h:m:s \r\n");
                        }
                        s.Append("\r\n");
                    }
                    node = doc.DocumentElement["ENDLOG"];
                    if (node != null)
                    {
                        s.Append("At end of log:\r\n");
                        // The probe list is attempted only when ENDLOG has text. Its decode errors
                        // are swallowed, so the battery line below is still tried. Unlike the
                        // start block, serial numbers are not shown here.
                        if (node.InnerText.Length > 0)
                        {
                            try
                            {
                                ProbeStatusDecode probelist = new ProbeStatusDecode(node);
                                if (probelist.NumProbes > 0)
                                {
                                    foreach (ProbeInfo p in probelist.Probes)
                                    {
                                        string battery = " Battery " + p.batterypercent.ToString() + "% " + p.batterystatus;
                                        if (p.id == 11)//internal
                                        {
                                            battery = "";
                                        }
                                        string popup = " (ID= " + p.id.ToString() + ")";
                                        string probeline = "  Probe: " + p.name + popup + battery;
                                        if (p.simulated)
                                        {
                                            probeline += " (SIMULATED)";
                                        }
                                        s.Append(probeline + "\r\n");
                                    }
                                }
                            }
                            catch
                            {

                            }
                        }
                        {
                            // Unlike the start block, the blank line here is appended only when
                            // the battery line succeeds.
                            XmlNode battnode = node["BATTERY"];
                            if (battnode != null)
                            {
                                try
                                {
                                    string batterypercent = battnode["PERCENT"].InnerText.Trim();
                                    string batteryvoltage = battnode["VOLTAGE"].InnerText.Trim();
                                    try
                                    {
                                        if (Parser.WolfCoreDouble(batteryvoltage) <= 0)
                                        {
                                            batteryvoltage = "N/A";
                                        }
                                    }
                                    catch
                                    {
                                    }
                                    string wolfbatterystate = battnode["STATE"].InnerText.Trim();
                                    s.Append("  System Battery : " + wolfbatterystate + " " + batterypercent + "%  " + batteryvoltage + " v\r\n");
                                    s.Append("\r\n");
                                }
                                catch
                                {
                                }
                            }
                        }
                    }
                }
                // Empty output, for example when the summary file is missing, is replaced by a
                // single "Source:" line.
                if (s.Length == 0)
                {
                    s.Append("Source: " + source);
                    s.Append("\r\n\r\n");
                }
                return s;
            }
            catch
            {
                return null;
            }
        }

        /// <summary>
        /// Extract the equipment line from the info file.
        /// </summary>
        public static StringBuilder ExtractEquipment(string filename)
        {
            try
            {
                StringBuilder s = new StringBuilder();

                //Changed in 7.41 to use converted file, not original CSV
                string infofile = DirectoryRelated.RemoveExt(filename) + ".lsx";
                // Returns null when the file is missing or any step throws, including a missing
                // equipment attribute. Returns an empty builder when the file exists but has no
                // EQUIPMENT element.
                if (File.Exists(infofile))
                {
                    XmlDocument doc = new XmlDocument();
                    doc.Load(infofile);
                    XmlNode node = doc.DocumentElement["EQUIPMENT"];
                    if (node != null)
                    {
                        string line = string.Format("Equipment: {0} running GarreLio {1} WolfOS {2} Serial Number {3}",
                            node.Attributes["description"].Value,
                            node.Attributes["garrelio"].Value,
                            node.Attributes["wolfos"].Value,
                            node.Attributes["serialnum"].Value);
                        s.Append(line + "\r\n");
                        s.Append("\r\n");
                    }
                    return s;

                }
            }
            catch
            {
            }
            return null;
        }
    }
}
