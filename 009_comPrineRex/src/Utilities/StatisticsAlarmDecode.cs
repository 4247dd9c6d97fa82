/*
 * Parses an XML document whose root children are channel elements, each holding alarm elements,
 * into AlarmChannelNode objects that each carry a list of AlarmNode objects. Callers find a
 * channel by channel number and probe id, then find an alarm by its duration in minutes, which
 * TypeToMin derives from the AlarmType. FormatReadings builds a text report with each channel's
 * parameter and unit, followed by its 15-minute and 8-hour alarm lines. The static GetAlarm reads
 * a threshold straight from the document by probe id and sensor number, without building these
 * objects. The constructors swallow parse failures and leave fields at their defaults.
 */
using System.Xml;
using System.Collections;

namespace  com.PrineRex.Utilities
{
	/// <summary>
	/// Turns settings.xml produced by the 4304 logger into an object that can be queried
    /// Doesn't query the global alarm 
	/// </summary>
    public class AlarmChannelNode
    {
        /// <summary>
        /// These defaults ("" and -1) remain when an attribute is missing or unparsable, because
        /// the constructor discards the exception.
        /// </summary>
        public string parameter = "";
        public string unit = "";
        public int channel = -1;
        public int probeid = -1;

        /// <summary>
        /// Holds one AlarmNode per child element, in document order; lookups return the first
        /// match, so a later duplicate duration is never reached.
        /// </summary>
        public ArrayList _alarmnodes = new ArrayList();

        public AlarmChannelNode(XmlNode x)
        {
            // A missing attribute throws and is caught below; fields parsed before the failure
            // keep their values, later ones keep their defaults, and no alarms are added.
            try
            {
                parameter = x.Attributes["parameter"].Value;
                unit = x.Attributes["unit"].Value;
                channel = int.Parse(x.Attributes["channel"].Value);
                probeid = int.Parse(x.Attributes["probeid"].Value);
                // Each child node becomes an AlarmNode; one without the expected attributes keeps
                // minutes at 0, so it never matches a 15- or 480-minute lookup.
                foreach (XmlNode aln in x.ChildNodes)
                {
                    _alarmnodes.Add(new AlarmNode(aln));
                }
            }
            catch { }
        }

        /// <summary>
        /// Linear search for the first alarm whose minutes equals the duration for the given type;
        /// returns null when none matches.
        /// </summary>
        public AlarmNode GetAlarm(StatisticsAlarmDecode.AlarmType at)
        {
            AlarmNode r = null;

            for (int i = 0; i < _alarmnodes.Count; i++)
            {
                AlarmNode aln = (AlarmNode)_alarmnodes[i];
                if (aln.minutes == StatisticsAlarmDecode.TypeToMin(at))
                {
                    r = aln;
                    break;
                }
            }
            return r;
        }

        //format all of the alarm levels into a string
        public string Format(StatisticsAlarmDecode.AlarmType[] types, string unit)
        {
            string res = "";

            foreach (StatisticsAlarmDecode.AlarmType at in types)
            {
                AlarmNode alarm = GetAlarm(at);
                string s = alarm != null ? alarm.Format(unit) : "";
                // A missing alarm or an unsupported duration yields an empty string and adds
                // nothing, so the result can be empty; each kept line is indented by five spaces
                // and ends with CRLF.
                if (s.Length > 0)
                {
                    res += "     ";
                    res += s;
                    res+="\r\n";
                }
            }

            return res;
        }


    }


    public class AlarmNode
    {
        /// <summary>
        /// Holds the duration from durationmins; stays 0 if parsing fails.
        /// </summary>
        public int minutes;
        public int samplepercent;
        public int count;
        public double data;
        /// <summary>
        /// Keeps the raw inner text so that Format prints the value as written rather than the
        /// parsed double.
        /// </summary>
        protected string datastr = "";

        public AlarmNode(XmlNode x)
        {
            try
            {
                minutes = int.Parse(x.Attributes["durationmins"].Value);
                count = int.Parse(x.Attributes["count"].Value);
                samplepercent = int.Parse(x.Attributes["samplepercent"].Value);
                data = com.PrineRex.Shared.Sensors.DoubleHelper.SafeToWolfCoreDouble(x.InnerText);
                datastr = x.InnerText;
            }
            catch { }
        }

        //format the alarm, this will only support the stel, and twa...
        public string Format(string unit)
        {
            string s = "";
            if (minutes == 15)
            {
                s = "STEL (15min)";
            }

            if (minutes == 480)
            {
                s = "TWA (8hour)";
            }

            // Only 15 and 480 minutes produce output; for example, 15 minutes, datastr "50", unit
            // "ppm" and samplepercent 90 give "STEL (15min) = 50 ppm (90%)".
            if (s.Length <= 0) return "";
            return s + " = " + datastr + " " + unit + " (" + samplepercent.ToString("N0") + "%)";
        }
    }


	public class StatisticsAlarmDecode
	{
        public enum AlarmType
        {
            _8hour,
            _15min
        }

        /// <summary>
        /// Holds one AlarmChannelNode per child of the document root, in order.
        /// </summary>
        public ArrayList _channelnodes = new ArrayList();

        public StatisticsAlarmDecode(XmlDocument doc)
        {
            try
            {
                foreach (XmlNode chld in doc.DocumentElement.ChildNodes)
                {
                    _channelnodes.Add(new AlarmChannelNode(chld));
                }
            }
            catch { }
        }


        /// <summary>
        /// Any other enum value yields 0, which matches alarms whose duration failed to parse.
        /// </summary>
        public static int TypeToMin(AlarmType at)
        {
            int r = 0;
            if (at == AlarmType._15min) r = 15;
            if (at == AlarmType._8hour) r = 8 * 60;
            return r;
        }

        public int Channels
        {
            get
            {
                return _channelnodes.Count;
            }
        }

        /// <summary>
        /// Returns the first channel whose channel and probeid both match, or null; unparsed
        /// channels hold -1, so a query of (-1, -1) can match them.
        /// </summary>
        public AlarmChannelNode GetChannelByPosition(int ch, int probeid)
        {
            AlarmChannelNode r = null;

            for (int i = 0; i < _channelnodes.Count; i++)
            {
                AlarmChannelNode acn = (AlarmChannelNode)_channelnodes[i];

                if (ch == acn.channel && probeid == acn.probeid)
                {
                    r = acn;
                    break;
                }
            }

            return r;
        }

        //return a particular alarm threshold .. double.MinValue if unknown
        //note that the sensors are tracked independently, there is no longer an equivalence between 1 and the global alarm
        //the GUI may normalize these if the particular sensor model can have only 1 alarm parameteter
        public static double GetAlarm(XmlDocument doc, int sensorcode, int probeid, AlarmType at)
        {
            // Unlike the constructors, this has no try block, so a child that lacks probeid or
            // sensornum throws to the caller; it also matches on sensornum rather than the channel
            // attribute.
            foreach (XmlNode chld in doc.DocumentElement.ChildNodes)
            {
                int aczprobeid = int.Parse(chld.Attributes["probeid"].Value);
                int ac = int.Parse(chld.Attributes["sensornum"].Value);

                if (aczprobeid == probeid)
                {
                    if (ac == sensorcode)
                    {
                        foreach (XmlNode an in chld.ChildNodes)
                        {
                            AlarmNode acn = new AlarmNode(an);
                            if (acn.minutes == TypeToMin(at))
                            {
                                // Returns the first matching alarm's value; if no channel or
                                // duration matches, the loop ends and double.MinValue is returned.
                                return acn.data;
                            }
                        }
                    }
                }
            }
            
            return double.MinValue;
        }

        public string FormatReadings()
        {
            string s = "";

            // If an exception occurs mid-loop, the text built so far is returned.
            try
            {
                foreach (AlarmChannelNode an in this._channelnodes)
                {
                    s += an.parameter + " " + an.unit + "\r\n";
                    // Lists the STEL line before the TWA line; a blank line then separates
                    // channels.
                    string arm = an.Format(new AlarmType[] { AlarmType._15min, AlarmType._8hour }, an.unit);
                    s+=arm;
                    s += "\r\n";
                }
            }
            catch { }
            return s;
        }
    }


}
