/*
 * Builds plain-text log summaries from the .lsx XML file stored beside a log, found by replacing
 * the log's extension with .lsx. BuildDisplayScreen writes sections in a fixed order: log info,
 * equipment, errors, probe errors, probe and battery state at the start, row and timing figures
 * passed in by the caller, then probe and battery state at the end. Each section appears only when
 * its element exists and is readable. ExtractEquipment produces the equipment line alone. Lines
 * end in CR LF, and most sections are followed by a blank line.
 */
#region Using directives

using System;
using System.Text;
using System.Xml;
using System.IO;

#endregion

namespace com.PrineRex.Utilities
{
    public class LoggerInfo
    {
        public LoggerInfo()
        {
        }

        /// <summary>
        /// Returns null if the .lsx cannot be loaded or any unguarded step throws. The row and
        /// timing figures are written only inside the .lsx branch, so without an .lsx they never
        /// appear.
        /// </summary>
        public static StringBuilder BuildDisplayScreen(string filename, int rowcount, int colcount, TimeSpan duration, DateTime lastrowat, string jsondata, string source)
        {
            try
            {
                StringBuilder sb = new StringBuilder();

                string lsxfilename = DirectoryRelated.RemoveExt(filename) + ".lsx";
                if (File.Exists(lsxfilename))
                {
                    XmlDocument doc = new XmlDocument();
                    doc.Load(lsxfilename);


                    XmlNode n = doc.DocumentElement["LOGINFO"];
                    if (n != null)
                    {
                        sb.Append(n.InnerText + "\r\n");
                        sb.Append("\r\n");
                    }

                    // A missing attribute gives a null from Attributes[...], and reading its Value
                    // throws; the catch drops only the equipment line.
                    try
                    {
                        n = doc.DocumentElement["EQUIPMENT"];
                        if (n != null)
                        {
                            string text = string.Format("Equipment: {0} running GarreLio {1} WolfOS {2} Serial Number {3}",
                                n.Attributes["description"].Value,
                                n.Attributes["garrelio"].Value,
                                n.Attributes["wolfos"].Value,
                                n.Attributes["serialnum"].Value);
                            sb.Append(text + "\r\n");
                            sb.Append("\r\n");
                        }
                    }
                    catch
                    {
                    }

                    n = doc.DocumentElement["LOGERRORS"];
                    // An empty LOGERRORS element writes nothing.
                    if (n != null && n.InnerText.Length > 0)
                    {
                        sb.Append("Errors: ");
                        sb.Append(n.InnerText + "\r\n");
                        sb.Append("\r\n");
                    }

                    n = doc.DocumentElement["EXTENDEDPROBEERRORS"];
                    if (n != null)
                    {
                        sb.Append("Probe Errors:\r\n");
                        // Each child with text gives one line, and empty children are skipped. The
                        // heading is written even when every child is empty.
                        foreach (XmlNode node in n.ChildNodes)
                        {
                            if (node.InnerText.Length > 0)
                            {
                                sb.Append(node.InnerText + "\r\n");
                            }
                        }
                        sb.Append("\r\n");
                    }

                    n = doc.DocumentElement["STARTLOG"];
                    if (n != null)
                    {
                        sb.Append("At start of log:\r\n");
                        ProbeStatusDecode decoder = new ProbeStatusDecode(n);
                        foreach (ProbeInfo pi in decoder.Probes)
                        {
                            string exbat = " Battery " + pi.batterypercent.ToString() + "% " + pi.batterystatus;
                            // A probe with id 11 gets no battery text. Example: probe "Temp", id
                            // 3, serial "A12", 80% "OK" gives "  Probe: Temp (ID= 3, Serial # A12)
                            // Battery 80% OK".
                            if (pi.id == 11)
                                exbat = "";

                            string id = " (ID= " + pi.id.ToString() + ")";
                            if (pi.serial.Trim().Length > 0)
                                id = " (ID= " + pi.id.ToString() + ", Serial # " + pi.serial.Trim() + ")";

                            string text = "  Probe: " + pi.name + id + exbat;

                            if (pi.simulated)
                                text += " (SIMULATED)";

                            sb.Append(text + "\r\n");
                        }
                        // If PERCENT, VOLTAGE or STATE is missing, the read throws and only the
                        // battery line is lost. A voltage that parses to zero or less shows "N/A";
                        // a voltage that does not parse is shown as given.
                        XmlNode xnSystemBattery = n["BATTERY"];
                        if (xnSystemBattery != null)
                        {
                            try
                            {
                                string percent = xnSystemBattery["PERCENT"].InnerText.Trim();
                                string voltage = xnSystemBattery["VOLTAGE"].InnerText.Trim();
                                try
                                {
                                    if (Parser.WolfCoreDouble(voltage) <= 0)
                                        voltage = "N/A";
                                }
                                catch
                                {
                                }
                                string state = xnSystemBattery["STATE"].InnerText.Trim();
                                // Example: state "Charging", percent "80" and voltage "0" give "
                                // System Battery : Charging 80%  N/A v".
                                sb.Append("  System Battery : " + state + " " + percent + "%  " + voltage + " v\r\n");
                            }
                            catch
                            {
                            }
                        }
                        sb.Append("\r\n");
                    }

                    // Both counts must be positive. Example: colcount 5 reports 4 parameters.
                    if (colcount > 0 && rowcount > 0)
                    {
                        int temp = colcount - 1; //minus 1 due to the stupid log in the user name at the end of each row appears as a column
                        sb.Append("Number of rows of data collected = " + rowcount.ToString() + "\r\n");
                        sb.Append("Number of parameters logged = " + temp.ToString() + "\r\n");

                        // MinValue and MaxValue both mean that no end time is known.
                        if (lastrowat != DateTime.MinValue && lastrowat != DateTime.MaxValue)
                            sb.Append("Log ended at : " + StringRelated.FormatDateTime(lastrowat) + "\r\n");

                        if (duration.TotalSeconds > 0)
                            sb.Append("Duration = " + StringRelated.FormatSpan(duration, true) + " h:m:s \r\n");

                        sb.Append("\r\n");
                    }

                    n = doc.DocumentElement["ENDLOG"];
                    if (n != null)
                    {
                        sb.Append("At end of log:\r\n");
                        // Probes are listed only when ENDLOG has text. A decoding error skips the
                        // probe lines, but the battery block is still read. End-of-log lines leave
                        // out the serial number.
                        if (n.InnerText.Length > 0)
                        {
                            try
                            {
                                ProbeStatusDecode decoder = new ProbeStatusDecode(n);
                                if (decoder.NumProbes > 0)
                                {
                                    foreach (ProbeInfo pi in decoder.Probes)
                                    {
                                        string exbat = " Battery " + pi.batterypercent.ToString() + "% " + pi.batterystatus;
                                        if (pi.id == 11)
                                            exbat = "";

                                        string id = " (ID= " + pi.id.ToString() + ")";
                                        string text = "  Probe: " + pi.name + id + exbat;

                                        if (pi.simulated)
                                            text += " (SIMULATED)";

                                        sb.Append(text + "\r\n");
                                    }
                                }
                            }
                            catch
                            {
                            }
                        }

                        XmlNode xnSystemBattery = n["BATTERY"];
                        if (xnSystemBattery != null)
                        {
                            try
                            {
                                string percent = xnSystemBattery["PERCENT"].InnerText.Trim();
                                string voltage = xnSystemBattery["VOLTAGE"].InnerText.Trim();
                                try
                                {
                                    if (Parser.WolfCoreDouble(voltage) <= 0)
                                        voltage = "N/A";
                                }
                                catch
                                {
                                }

                                string state = xnSystemBattery["STATE"].InnerText.Trim();
                                sb.Append("  System Battery : " + state + " " + percent + "%  " + voltage + " v\r\n");
                                // The blank line after the end section is written only when the
                                // battery line succeeds.
                                sb.Append("\r\n");
                            }
                            catch
                            {
                            }
                        }
                    }
                }
                //no LSX and no data (or error in reading the data) empty locations
                if (sb.Length == 0)
                {
                    sb.Append("Source: " + source);
                    sb.Append("\r\n\r\n");
                }

                return sb;
            }
            catch
            {
            }
            return null;
        }

        /// <summary>
        /// Returns an empty builder when the .lsx exists without EQUIPMENT. Returns null when there
        /// is no .lsx or reading fails, including a missing attribute.
        /// </summary>
        public static StringBuilder ExtractEquipment(string filename)
        {
            try
            {
                StringBuilder sb = new StringBuilder();

                string lsxfilename = DirectoryRelated.RemoveExt(filename) + ".lsx";
                if (File.Exists(lsxfilename))
                {
                    XmlDocument doc = new XmlDocument();
                    doc.Load(lsxfilename);

                    XmlNode n = doc.DocumentElement["EQUIPMENT"];
                    if (n != null)
                    {
                        string text = string.Format("Equipment: {0} running GarreLio {1} WolfOS {2} Serial Number {3}",
                            n.Attributes["description"].Value,
                            n.Attributes["garrelio"].Value,
                            n.Attributes["wolfos"].Value,
                            n.Attributes["serialnum"].Value);
                        sb.Append(text + "\r\n");
                        sb.Append("\r\n");
                    }
                    return sb;
                }
            }
            catch
            {
            }
            return null;
        }
    }
}
