/*
 * Turns one sensor power report, given as XML text, into readable text: a probe header with clock,
 * off time and on time, plus one text block per sensor. Init walks the report's child elements and
 * fills three Hashtables. _sensors holds each block under a "gwserial|socket" key, while
 * _warmupreq and _sensorname hold the remaining warm-up seconds and a label for each gateway
 * serial. Serials, SensorLine, SensorName and WarmUpRequired read those tables back. The probe
 * serial and name must be stored before the sensor loop, because every sensor label is built from
 * them.
 */
using System;
using System.Xml;
using com.PrineRex.Shared.DSII;
using com.PrineRex.Shared.Sensors;
using System.Collections;
using System.Globalization;
using com.PrineRex.Shared;


namespace com.PrineRex.Utilities
{
	/// <summary>
	/// Summary description for DSIIDecode.
	/// </summary>
	public class DSIIDecode
	{
        /// <summary>
        /// Set once any sensor whose expiration date is known is past that date. Nothing resets it
        /// to false.
        /// </summary>
        bool _anyexpired = false;

        public bool HasAnyExpiredSensors
        {
            get
            {
                return _anyexpired;
            }
        }

        /// <summary>
        /// Text block per sensor, keyed "gwserial|socket". Only the first block seen for a key is
        /// kept.
        /// </summary>
        Hashtable _sensors = new Hashtable();
        /// <summary>
        /// Label per gateway serial, built as "&lt;sensor name&gt; in &lt;probe name&gt; &lt;probe
        /// serial&gt;". A later sensor with the same serial overwrites the earlier label.
        /// </summary>
        Hashtable _sensorname = new Hashtable();
        /// <summary>
        /// Remaining warm-up seconds per gateway serial, clamped at zero. The last sensor decoded
        /// with a given serial wins.
        /// </summary>
        Hashtable _warmupreq = new Hashtable();

        string _infoline = "";
        string _probeserial = "";

        string _probename = "";

        /// <summary>
        /// Probe clock from the report's now attribute, converted to local time. It stays MinValue
        /// if that attribute is missing or fails to parse, because Init stops before assigning it.
        /// </summary>
        public DateTime _localprobetime = DateTime.MinValue;
        /// <summary>
        /// Same instant, kept in UTC.
        /// </summary>
        public DateTime _utcprobetime = DateTime.MinValue;

		/// <summary>
		/// LoadXml parses the whole message, so malformed XML throws from the constructor and is
		/// not caught by Init. The root element is what Init decodes.
		/// </summary>
		public DSIIDecode(string Message, long probeuptimesecs, string probeserial, string probename)
		{
			XmlDocument doc = new XmlDocument();
			doc.LoadXml(Message);
			Init(doc.DocumentElement, probeuptimesecs, probeserial, probename);
		}


#region Properties

        public string ProbeSerial
        {
            get
            {
                return _probeserial;
            }
        }

        public string ProbeName
        {
            get
            {
                return _probename;
            }
        }

        /// <summary>
        /// Returns the label stored for a gateway serial, or "?" when no sensor with that serial
        /// was recorded, which includes sensors Init skips by sensor code.
        /// </summary>
        public string SensorName(long ser)
        {
            if (_sensorname.Contains(ser))
            {
                return (string)_sensorname[ser];
            }
            return "?";
        }

        /// <summary>
        /// Returns the remaining warm-up seconds for a gateway serial, or -1 when unknown. The
        /// presence test uses _sensorname, and this matches because Init writes both tables for the
        /// same serial in the same step.
        /// </summary>
        public long WarmUpRequired(long ser)
        {
            if (_sensorname.Contains(ser))
            {
                return (long)_warmupreq[ser];
            }
            return -1;
        }

        /// <summary>
        /// Collects the distinct gateway serials from the _sensors keys by taking the part before
        /// '|'. The socket is dropped, so two sockets on one gateway give a single entry. Order
        /// follows Hashtable enumeration, which is unspecified. With no sensors the result is an
        /// empty array; any parse failure returns null instead.
        /// </summary>
        public long[] Serials
        {
            get
            {
                try
                {
                    ArrayList s = new ArrayList();
                    foreach (string skey in _sensors.Keys)
                    {
                        string[] kseg = skey.Split(new char[] { '|' });
                        if (kseg.Length == 2)
                        {
                            long ser = long.Parse(kseg[0]);
                            if (!s.Contains(ser))
                            {
                                s.Add(ser);
                            }
                        }
                    }
                    long[] sret = new long[s.Count];

                    for (int i = 0; i < s.Count; i++)
                    {
                        sret[i] = (long)s[i];
                    }

                    return sret;
                }
                catch
                {
                }
                return null;
            }
        }

        public string Info
        {
            get
            {
                return _infoline;
            }
        }

        /// <summary>
        /// Concatenates the text blocks of every sensor whose key starts with the given gateway
        /// serial, in Hashtable enumeration order. A CRLF goes between consecutive matching blocks,
        /// and the addnewline flag is cleared on every non-matching key. Returns an empty string
        /// when nothing matches or on any parse error.
        /// </summary>
        public string SensorLine(long gwserial)
        {
            try
            {
                bool addnewline = false;
                string si = "";
                foreach (string skey in _sensors.Keys)
                {
                    string[] kseg = skey.Split(new char[] { '|' });
                    if (kseg.Length == 2)
                    {
                        if (long.Parse(kseg[0]) == gwserial)
                        {
                            if (addnewline)
                            {
                                si += "\r\n";
                            }
                            si += (string)_sensors[skey];
                            addnewline = true;
                        }
                        else
                        {
                            addnewline = false;
                        }
                    }
                }
                return si;
            }
            catch
            {
            }
            return "";
        }
#endregion

#region Methods

        /// <summary>
        /// Fills the header text and sensor tables from the report element. Each call appends to
        /// _infoline and adds to the tables rather than resetting them. A missing attribute or an
        /// unparsable value stops decoding at that point: the catch appends "Error parsing data.",
        /// and everything decoded before the failure stays in place.
        /// </summary>
        public void Init(System.Xml.XmlNode node, long probeuptimesecs, string probeserial, string probename)
        {
            try
            {
                // Stored first because each per-sensor label below reads ProbeName and
                // ProbeSerial.
                _probeserial = probeserial;
                _probename = probename;

                //e.g.
                //port="reload" date="08/25/2008" time="08:01:22" deadBattery="0"challalong="1" timeoff="89" valid="1" now="2008-10-08 18:54:38Z"
                DateTime prtime = DateTime.Parse(node.Attributes["now"].Value, null, DateTimeStyles.AdjustToUniversal);
              
                // The now value was parsed with AdjustToUniversal, so prtime is handled as UTC,
                // and ToLocalTime shifts it to the machine's time zone.
                DateTime dtlocal = prtime.ToLocalTime();


                _infoline += ":Probe Clock: ";
                _infoline += StringRelated.FormatDateTime(dtlocal);
                _infoline += " (Local)\r\n";
                _localprobetime = dtlocal;

                _infoline += ":Probe Clock: ";
                _infoline += StringRelated.FormatDateTime(prtime);
                _infoline += " (UTC)\r\n";

                _utcprobetime = prtime;


                // Off time and the dead-battery flag are read only when valid is above zero.
                // Otherwise a single invalid-data note is appended.
                if (int.Parse(node.Attributes["valid"].Value) > 0)
                {
                    bool deadbattery = int.Parse(node.Attributes["deadBattery"].Value) > 0;
                    long toff = long.Parse(node.Attributes["timeoff"].Value);
                    // Seconds are converted to ticks (10,000,000 per second). For example, timeoff
                    // 90 gives a 90-second span.
                    long newTS = ((toff) * TimeSpan.TicksPerSecond);
                    TimeSpan tspan = new TimeSpan(newTS);
                    _infoline += ":Probe Off Time: ";

                    // A negative timeoff is shown as unknown instead of being formatted as a
                    // negative span.
                    if (toff < 0)
                    {
                        _infoline += "unknown";
                    }
                    else
                    {
                        _infoline += StringRelated.FormatSpan(tspan, true);
                    }

                    _infoline += "\r\n";

                    if (deadbattery)
                    {
                        _infoline += ":Probe Dead Battery was detected.\r\n";
                    }
                }
                else
                {
                    _infoline += ":Probe Power Data Invalid";
                }

                // The on-time line, and the per-sensor stabilization lines further down, appear
                // only when an uptime above zero was supplied.
                if (probeuptimesecs > 0)
                {
                    _infoline += ":Probe On Time: ";

                    long newTSu = ((probeuptimesecs) * TimeSpan.TicksPerSecond);
                    TimeSpan tspanu = new TimeSpan(newTSu);

                    _infoline += StringRelated.FormatSpan(tspanu, true);

                    _infoline += "\r\n";
                }

                //decode sensor info
                Sensors senss = new Sensors();
                // Each child element describes one sensor, and every attribute read below must be
                // present. A missing attribute throws, which ends the loop through the outer
                // catch.
                foreach (XmlNode n in node.ChildNodes)
                {
                    string sinfo = "";
                    long gwserialnum = long.Parse(n.Attributes["gwserialnum"].Value);
                    int powerstatus = int.Parse(n.Attributes["powerstatus"].Value);
                    int sencode = int.Parse(n.Attributes["sensorcode"].Value);
                    long toff = long.Parse(n.Attributes["offseconds"].Value);
                    int socket = int.Parse(n.Attributes["socket"].Value);
                    long warmupreq = long.Parse(n.Attributes["requiredwarmupseconds"].Value);
                    DateTime expirationdate = DateTime.Parse(n.Attributes["expirationdate"].Value);

                    string sname = senss.LookupSensorName(sencode);

                    bool hassensorstabilization = true;
                    // Sensor code 70 is skipped entirely: no text block, label or warm-up entry is
                    // recorded for it.
                    if (70 == sencode)
                    {
                        hassensorstabilization = false;
                    }


                    if (hassensorstabilization)
                    {
                        string resultprefix = "";
                        sinfo += "Sensor: ";
                        sinfo += sname;
                        sinfo += " (";
                        sinfo += gwserialnum.ToString();
                        sinfo += ")\r\n";
                        
                        resultprefix = sname;
                        resultprefix += " in ";
                        resultprefix += ProbeName;
                        resultprefix += " ";
                        resultprefix += ProbeSerial;
                        

                        string psstatus = "Unknown";
                        // Three TypeSensorStatusCode values map to text. Any other power status
                        // stays "Unknown".
                        if (powerstatus == (int)TypeSensorStatusCode.SensorMemoryWiped)
                        {
                            psstatus = "Probe batteries fully dischared";
                        }
                        if (powerstatus == (int)TypeSensorStatusCode.SensorMovedToProbe)
                        {
                            psstatus = "Sensor was moved to this probe";
                        }
                        if (powerstatus == (int)TypeSensorStatusCode.SensorOK)
                        {
                            psstatus = "OK";
                        }
                        sinfo += "Power Status: ";
                        sinfo += psstatus;
                        sinfo += "\r\n";

                        long newTSoff = ((toff) * TimeSpan.TicksPerSecond);
                        TimeSpan tspanoff = new TimeSpan(newTSoff);

                        sinfo += "Sensor Time Off: ";

                        if (toff < 0)
                        {
                            sinfo += "Unknown";
                        }
                        else
                        {
                            sinfo += StringRelated.FormatSpan(tspanoff, true);
                        }
                        sinfo += "\r\n";

                        // The key joins gateway serial and socket; for example, serial 1234 in
                        // socket 2 gives "1234|2". Serials and SensorLine split it on '|' again.
                        string key = gwserialnum.ToString() + "|" + socket.ToString();
                        sinfo += "Required Stabilization Time: ";
                        // Warm-up is shown in the largest fitting unit: 120 gives "120 seconds",
                        // 900 gives 15.0 minutes, and 5400 gives 1.5 hours. N1 uses the current
                        // culture's number format.
                        if (warmupreq < 300)
                        {
                            sinfo += warmupreq.ToString();
                            sinfo += " seconds";
                        }
                        else
                        {
                            if (warmupreq < 3600)
                            {
                                float mins = (float)warmupreq / 60;
                                sinfo += mins.ToString("N1");

                                sinfo += " minutes";
                            }
                            else
                            {
                                float hrs = (float)warmupreq / 3600;
                                sinfo += hrs.ToString("N1");
                                sinfo += " hours ";
                            }
                        }
                        sinfo += "\r\n";

                        if (probeuptimesecs > 0)
                        {
                            // Remaining time is the required warm-up minus probe uptime; 900
                            // required with 600 up leaves 300 seconds. A negative result means the
                            // sensor has already stabilized, while exactly zero still takes the
                            // remaining-time branch and shows a zero span.
                            long temp = warmupreq - (probeuptimesecs);
                            if (temp < 0)
                            {
                                sinfo += "Sensor Stabilized.";
                            }
                            else
                            {
                                long newTSup = ((temp) * TimeSpan.TicksPerSecond);
                                TimeSpan tspanup = new TimeSpan(newTSup);

                                sinfo += "Remaining Stabilization Time: ";

                                sinfo += StringRelated.FormatSpan(tspanup, false);
                            }
                            sinfo += "\r\n";
                        }

                        // Expiration dates in 2016 or earlier are reported as unknown. Later dates
                        // are compared with the current UTC time, and a date already passed sets
                        // _anyexpired.
                        if (expirationdate.Year > 2016)
                        {
                            if (DateTime.UtcNow > expirationdate)
                            {
                                sinfo += "Sensor has Expired\r\n";
                                _anyexpired = true;
                            }
                            else
                            {
                                sinfo += "Sensor Expires: ";
                                sinfo += StringRelated.FormatDate(expirationdate);
                                sinfo += "\r\n";
                            }
                        }
                        else
                        {
                            sinfo += "Sensor Expires: Unknown\r\n";
                        }

                        // The first block per key wins; a repeated gateway/socket pair does not
                        // replace it.
                        if (!_sensors.ContainsKey(key))
                        {
                            _sensors.Add(key, sinfo);
                        }
                        // This value is computed even when uptime is zero, in which case the full
                        // requirement is stored. Negative values are clamped so that a stabilized
                        // sensor reads 0.
                        long temp2 = warmupreq - (probeuptimesecs);
                        if (temp2 < 0)
                        {
                            temp2 = 0;
                        }

                        // Entries keyed by serial are overwritten, so when one gateway has several
                        // sockets, the last one decoded is kept.
                        if (_warmupreq.Contains(gwserialnum))
                        {
                            _warmupreq[gwserialnum] = temp2;
                        }
                        else
                        {
                            _warmupreq.Add(gwserialnum, temp2);
                        }
                        if (_sensorname.Contains(gwserialnum))
                        {
                            _sensorname[gwserialnum] = resultprefix;
                        }
                        else
                        {
                            _sensorname.Add(gwserialnum, resultprefix);
                        }
                    }
                    
                }
            }
            catch
            {
                _infoline += "Error parsing data.";
            }
        }	
		#endregion
	}
}
