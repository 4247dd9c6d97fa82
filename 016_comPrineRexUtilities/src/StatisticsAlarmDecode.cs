/*
 * Parses an alarm-statistics XML document into channel entries, each holding alarm entries keyed
 * by a duration in minutes, and formats them as text. AlarmType values map to 15 or 480 minutes
 * through TypeToMin, and every lookup compares that number with an entry's durationmins.
 * Constructors swallow parse errors, so a bad node still yields an entry with whatever was read
 * before the failure. The static GetAlarm reads the document directly and lets a missing attribute
 * throw.
 */
using System;
using System.Xml;
using com.PrineRex.Shared.Sensors;
using System.Collections;

namespace com.PrineRex.Utilities
{
    public class AlarmChannelNode
    {
        public string parameter = "";
        public string unit = "";
        public int channel = -1;
        public int probeid = -1;
        public ArrayList _alarmnodes = new ArrayList();

        /// <summary>
        /// Attributes are read in order; if one is missing or not a number, earlier fields keep
        /// their values, later ones keep their defaults, and no alarm children are added.
        /// </summary>
        public AlarmChannelNode(XmlNode x)
        {
            try
            {
                parameter = x.Attributes["parameter"].Value;
                unit = x.Attributes["unit"].Value;
                channel = int.Parse(x.Attributes["channel"].Value);
                probeid = int.Parse(x.Attributes["probeid"].Value);
                foreach (XmlNode node in x.ChildNodes)
                {
                    _alarmnodes.Add(new AlarmNode(node));
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Returns the first alarm whose minutes equal the type's duration, or null when none does.
        /// </summary>
        public AlarmNode GetAlarm(StatisticsAlarmDecode.AlarmType at)
        {
            AlarmNode retval = null;

            for(int y = 0; y < _alarmnodes.Count; y++)
            {
                AlarmNode ln = (AlarmNode)_alarmnodes[y];
                if(ln.minutes == StatisticsAlarmDecode.TypeToMin(at))
                {
                    retval = ln;
                    break;
                }
            }
            return retval;

        }

        /// <summary>
        /// Only alarms whose Format gives non-empty text add a line, indented five spaces and ended
        /// with CRLF; the unit comes from the argument, not from the channel's field.
        /// </summary>
        public string Format(StatisticsAlarmDecode.AlarmType[] types, string unit)
        {
            string retval = "";

            foreach (StatisticsAlarmDecode.AlarmType t in types)
            {
                AlarmNode al= this.GetAlarm(t);
                string den = (al != null) ? al.Format(unit) : "";
                if (den.Length > 0)
                {
                    retval += "     ";
                    retval += den;
                    retval += "\r\n";
                }
            }

            return retval;
        }

    }

    public class AlarmNode
    {
        public int minutes;
        public int samplepercent;
        public int count;
        public double data;
        protected string datastr = "";
        /// <summary>
        /// Parsing stops at the first bad attribute; because datastr is set last, any failure
        /// leaves it empty.
        /// </summary>
        public AlarmNode(XmlNode x)
        {
            try
            {
                minutes = int.Parse(x.Attributes["durationmins"].Value);
                count = int.Parse(x.Attributes["count"].Value);
                samplepercent = int.Parse(x.Attributes["samplepercent"].Value);
                data = DoubleHelper.SafeToWolfCoreDouble(x.InnerText);
                datastr = x.InnerText;
            }
            catch
            {
            }
        }
        /// <summary>
        /// Only 15- and 480-minute alarms produce text: minutes 480, datastr "12.5", unit "ppm" and
        /// samplepercent 98 give "TWA (8hour) = 12.5 ppm (98%)". The raw text is shown, not the
        /// parsed double.
        /// </summary>
        public string Format(string unit)
        {
            String alarmdurperiod = "";
            if (minutes == 15)
                alarmdurperiod = "STEL (15min)";
            if (minutes == 480)
                alarmdurperiod = "TWA (8hour)";
            
            if (alarmdurperiod.Length <= 0)
                return "";

            return alarmdurperiod + " = " + datastr + " " + unit + " (" + samplepercent.ToString("N0") + "%)";
        }
    }

    public class StatisticsAlarmDecode
    {
        public ArrayList _channelnodes = new ArrayList();
        public StatisticsAlarmDecode(XmlDocument doc)
        {
            try
            {
                // Every child of the root becomes an entry, because AlarmChannelNode never throws;
                // a null document or a missing root leaves the list empty.
                foreach (XmlNode node in doc.DocumentElement.ChildNodes)
                {
                    _channelnodes.Add(new AlarmChannelNode(node));
                }
            }
            catch
            {
            }
        }

        public static int TypeToMin(AlarmType at)
        {
            // Any value other than the two named types maps to 0.
            int retval = 0;
            if (at == AlarmType._15min)
                retval = 15;

            if (at == AlarmType._8hour)
                retval = 480;

            return retval;
        }

        public int Channels
        {
            get
            {
                return _channelnodes.Count;
            }
        }

        public AlarmChannelNode GetChannelByPosition(int ch, int probeid)
        {
            AlarmChannelNode retval = null;

            for (int y = 0; y < _channelnodes.Count; y++)
            {
                AlarmChannelNode cn = (AlarmChannelNode)_channelnodes[y];
                if ((ch == cn.channel) && (probeid == cn.probeid))
                {
                    retval = cn;
                    break;
                }
            }

            return retval;
        }

        /// <summary>
        /// Matches on the probeid and sensornum attributes, not on channel, and returns the data of
        /// the first alarm with the requested duration. It returns double.MinValue when there is
        /// none. Parse exceptions reach the caller.
        /// </summary>
        public static double GetAlarm(XmlDocument doc,int sensorcode, int probeid,AlarmType at)
        {
            foreach (XmlNode node in doc.DocumentElement.ChildNodes)
            {
                int probeidcur = int.Parse(node.Attributes["probeid"].Value);
                int sensorcdecur = int.Parse(node.Attributes["sensornum"].Value);
                if ((probeidcur == probeid) && (sensorcdecur == sensorcode))
                {
                    foreach (object n in node.ChildNodes)
                    {
                        AlarmNode an = new AlarmNode((XmlNode)n);
                        if(an.minutes == TypeToMin(at))
                        {
                            return an.data;
                        }
                    }
                }
            }
            return double.MinValue;
        }

        public string FormatReadings()
        {
            String retval = "";
            try
            {
                foreach (AlarmChannelNode ac in _channelnodes)
                {
                    retval = retval + ac.parameter + " " + ac.unit + "\r\n";
                    // Each channel yields a "parameter unit" header, then its STEL line, then its
                    // TWA line, then a blank line.
                    string toadd = ac.Format(new StatisticsAlarmDecode.AlarmType[] { StatisticsAlarmDecode.AlarmType._15min, StatisticsAlarmDecode.AlarmType._8hour }, ac.unit);
                    retval += toadd;
                    retval += "\r\n";
                }
            }
            catch
            {
            }
            return retval;
        }

        public enum AlarmType
        {
            /// <summary>
            /// These numbers are not durations; TypeToMin supplies the minutes.
            /// </summary>
            _15min = 1,
            _8hour = 0
        }
    }
}
