/*
 * Builds a readable status report and summary flags from a probe status document. Init walks each
 * probe element under PROBES and each named child entry inside it. Along the way it appends lines
 * to _infoline, fills one ProbeInfo per probe and updates flags shared by all probes. Power
 * reports found inside a probe are decoded by DSIIDecode and matched back to probes by serial.
 * Some entries read values set by earlier entries of the same probe, so document order matters.
 */
using System;
using System.Xml;
using System.Collections;
using com.PrineRex.Shared.DSII;

namespace com.PrineRex.Utilities
{
	/// <summary>
	/// Summary description for ProbeStatusDecode.
	/// </summary>
	public class ProbeStatusDecode
	{
        /// <summary>
        /// Both flags start true and are cleared by the first probe that reports not ready or a low
        /// battery. Nothing sets them back, so they describe every probe decoded so far.
        /// </summary>
        private bool _allprobesready = true;
        private bool _allprobesbatteryok = true;
        bool _probecalwarning = false;
        /// <summary>
        /// Set by any probe's calibration-warning or simulated flag, and never cleared.
        /// </summary>
        bool _probesimulated = false;
        /// <summary>
        /// A single value shared by all probes. Each poweronseconds entry overwrites it, so a probe
        /// without one passes the previous probe's value to its power report.
        /// </summary>
        long _powerupsecs = 0;
        /// <summary>
        /// Holds the latest warning or error; a later battery, calibration or failure message
        /// replaces an earlier one.
        /// </summary>
        string _message = "";
        int _numprobes = 0;
        /// <summary>
        /// Sum of numselectedchannels over all probes, including probes from earlier Init calls.
        /// </summary>
        int _numselectedchannels = 0;
        string _infoline = "";
        /// <summary>
        /// One ProbeInfo per finished probe element, in document order.
        /// </summary>
        System.Collections.ArrayList _probeinfo = new System.Collections.ArrayList();
        /// <summary>
        /// Decoded power reports in the order found; they are not indexed by probe.
        /// </summary>
        System.Collections.ArrayList _dsiiinfo = new System.Collections.ArrayList();

        /// <summary>
        /// Counts port entries whose type contains "blue"; reset at the start of each Init.
        /// </summary>
        int _bluetoothcount = 0;

		/// <summary>
		/// LoadXml throws on malformed text before Init can catch anything.
		/// </summary>
		public ProbeStatusDecode(string Message)
		{
			XmlDocument doc = new XmlDocument();
			doc.LoadXml(Message);
			Init(doc.DocumentElement);
		}

        public ProbeStatusDecode(XmlNode node)
        {
            Init(node);
        }
	
#region Properties
        public String Status
        {
            get
            {
                return _message;
            }
        }

        public String AllInfo
        {
            get
            {
                return _infoline;
            }
        }

        /// <summary>
        /// True when the PROBES element had any child. A document that fails before the children
        /// are counted leaves it false.
        /// </summary>
        public bool ProbesAttached
        {
            get
            {
                return _numprobes > 0;
            }
        }


        public bool AllProbesReady
        {
            get
            {
                return _allprobesready;
            }
        }

        public bool ProbeCalWarning
        {
            get
            {
                return _probecalwarning;
            }
        }

        public bool AllProbesBatteryOK
        {
            get
            {
                return _allprobesbatteryok;
            }
        }

        public bool AnyProbeSimulated
        {
            get
            {
                return _probesimulated;
            }
        }

        public int NumProbes
        {
            get
            {
                return _numprobes;
            }
        }

        public int NumSelectedChannels
        {
            get
            {
                return _numselectedchannels;
            }
        }
        

        /// <summary>
        /// Returns null, not an empty array, when no probe was decoded. Otherwise it returns a new
        /// array in document order.
        /// </summary>
        public ProbeInfo[] Probes
        {
            get
            {
                if (_probeinfo.Count == 0)
                {
                    return null;
                }
                ProbeInfo[] pi = new ProbeInfo[_probeinfo.Count];
                for (int i = 0; i < _probeinfo.Count; i++)
                {
                    pi[i] = (ProbeInfo)_probeinfo[i];
                }
                return pi;
            }
        }

        /// <summary>
        /// Pairs each probe with the power report whose ProbeSerial equals that probe's serial,
        /// using ordinal string comparison. A probe with no match gets null, and if several reports
        /// share a serial, the last one in _dsiiinfo is used. Returns null when no probes were
        /// decoded.
        /// </summary>
        public DSIIDecode[] DSIIDecode
        {
            get
            {
                if (_probeinfo.Count == 0)
                {
                    return null;
                }
                DSIIDecode[] di = new DSIIDecode[_probeinfo.Count];
                for (int i = 0; i < _probeinfo.Count; i++)
                {
                    di[i] = null;
                    for (int j = 0; j < _dsiiinfo.Count; j++)
                    {
                        DSIIDecode dii = (DSIIDecode)_dsiiinfo[j];
                        if (dii.ProbeSerial == this.Probes[i].serial)
                        {
                            di[i] = dii;
                        }
                    }
                }
                return di;
            }
        }

        public int BlueToothCount
        {
            get
            {
                return _bluetoothcount;
            }
        }

        #endregion

        #region Methods

        /// <summary>
        /// Decodes the probe list. It replaces _infoline but adds to the lists, flags and channel
        /// total left by any earlier call. A failure anywhere stops decoding and sets Status to a
        /// generic error; examples are a missing PROBES element, an entry without a name attribute,
        /// or an unparsable boolean or integer. Lines and finished probes produced before the
        /// failure are kept.
        /// </summary>
        public void Init(System.Xml.XmlNode node)
        {
            _bluetoothcount = 0;
            try
            {
                //decode device info
                XmlNode probenode = node["PROBES"];
                // Every child of PROBES is counted as a probe before any of them is decoded.
                _numprobes = probenode.ChildNodes.Count;
                _infoline = "";
                foreach (XmlNode n in probenode.ChildNodes)
                {
                    string probename = "";
                    ProbeInfo pi = new ProbeInfo();
                    foreach (XmlNode c in n.ChildNodes)
                    {
                        string currentname = c.Attributes["name"].Value;
                        // Numeric form of the entry's text, or -1 when it is not an integer. The
                        // battery percent range check and the calibration version test use it.
                        int ntemp = -1;
                        try
                        {
                            ntemp = int.Parse(c.InnerText);
                        }
                        catch 
                        {
                            ntemp = -1;
                        }

                        if (Utilities.Parser.StringsAreEqual_IgnoreCase(currentname, "type"))
                        {
                            // The probe name heads this probe's section and is reused in the
                            // low-battery message. A battery entry that comes before the type
                            // entry therefore produces a message with an empty name.
                            probename = c.InnerText;
                            pi.name = probename;
                            _infoline += probename;
                            _infoline += ":\r\n";
                        }
                        if (Utilities.Parser.StringsAreEqual_IgnoreCase(currentname, "batteryok"))
                        {
                            // bool.Parse throws on anything other than true/false text, which ends
                            // the whole Init.
                            if (!bool.Parse(c.InnerText))
                            {
                                _message = "Probe " + probename + " battery is low.";
                                _infoline += ":Battery Low\r\n";
                                _allprobesbatteryok = false;
                                pi.batteryok = false;
                            }
                            else
                            {
                                pi.batteryok = true;
                            }
                        }
                        if (Utilities.Parser.StringsAreEqual_IgnoreCase(currentname, "batterystatus"))
                        {
                            _infoline += ":Battery Status: ";
                            _infoline += c.InnerText;
                            _infoline += "\r\n";
                            pi.batterystatus = c.InnerText;
                        }
                        if (Utilities.Parser.StringsAreEqual_IgnoreCase(currentname, "powersupplystatus"))
                        {
                            _infoline += ":Power Supply: ";
                            // The code maps 0 to Battery and 1 to External. Any other number, or
                            // non-numeric text, shows Unknown.
                            string powertype = "Unknown";
                            try
                            {
                                int x = int.Parse(c.InnerText);
                                
                                
                                if (x == 0)
                                {
                                    powertype = "Battery";
                                }
                                if (x == 1)
                                {
                                    powertype = "External";
                                }
                            }
                            catch 
                            {
                            }
                            _infoline += powertype;
                            _infoline += "\r\n";
                        }
                        if (Utilities.Parser.StringsAreEqual_IgnoreCase(currentname, "batterypercent"))
                        {
                            // Uses the battery status from an earlier entry of this probe; when it
                            // reads "usb power", the percent is shown as "---". Values outside 0
                            // to 100, and text that is not an integer, add no line and leave
                            // batterypercent unset.
                            string bstatus = pi.batterystatus;
                            if (ntemp >= 0 && ntemp <= 100)
                            {
                                _infoline += ":Battery Percent= ";
                                if (Utilities.Parser.StringsAreEqual_IgnoreCase(bstatus, "usb power"))
                                {
                                    _infoline += "---";
                                }
                                else
                                {
                                    _infoline += c.InnerText;
                                }
                                _infoline += "%\r\n";
                                try
                                {
                                    pi.batterypercent = int.Parse(c.InnerText);
                                }
                                catch
                                {
                                }
                            }
                        }
                        // Empty descriptions add no line.
                        if (Utilities.Parser.StringsAreEqual_IgnoreCase(currentname, "description") && c.InnerText.Length > 0)
                        {
                            _infoline += ":Description= ";
                            _infoline += c.InnerText;
                            _infoline += "\r\n";
                        }
                        if (Utilities.Parser.StringsAreEqual_IgnoreCase(currentname, "modelnumber")) 
                        {
                            try
                            {
                                pi.probemodelnum = int.Parse(c.InnerText);
                            }
                            catch
                            {
                            }
                        }
                        if (Utilities.Parser.StringsAreEqual_IgnoreCase(currentname, "FirmwareVersion") && c.InnerText.Length > 0)
                        {
                            double dresult = 0.0;
                            // TryParse uses the current culture. Text that fails to parse, or
                            // parses to zero or less (for example "0.0"), is shown as N/A.
                            if (!double.TryParse(c.InnerText, out dresult))
                            {
                                dresult = 0.0;
                            }
                            if (dresult > 0)
                            {
                                _infoline += ":Firmware Version= ";
                                _infoline += c.InnerText;
                                _infoline += "\r\n";
                            }
                            else
                            {
                                _infoline += ":Firmware Version= N/A\r\n";
                            }
                        }
                        // Serials that contain "00-000" or are shorter than six characters are
                        // neither shown nor stored. pi.serial is then not set from this entry, so
                        // the power-report match for this probe cannot use it.
                        if (Utilities.Parser.StringsAreEqual_IgnoreCase(currentname, "serialnumber") && c.InnerText.IndexOf("00-000") < 0 && c.InnerText.Length >= 6)
                        {
                            _infoline += ":Serial Number= ";
                            _infoline += c.InnerText;
                            _infoline += "\r\n";
                            pi.serial = c.InnerText;
                        }
                        if (Utilities.Parser.StringsAreEqual_IgnoreCase(currentname, "probeversion") && c.InnerText.Length > 0)
                        {
                            _infoline += ":Probe Version= ";
                            _infoline += c.InnerText;
                            _infoline += "\r\n";
                        }
                        // Shown only when the text parsed as a non-negative integer.
                        if (Utilities.Parser.StringsAreEqual_IgnoreCase(currentname, "calversion") && ntemp >= 0)
                        {
                            _infoline += ":Calibration Version= ";
                            _infoline += c.InnerText;
                            _infoline += "\r\n";
                        }
                        if (Utilities.Parser.StringsAreEqual_IgnoreCase(currentname, "poweronseconds"))
                        {
                            _infoline += ":Power Up Time= ";
                            _infoline += c.InnerText;
                            _infoline += " seconds\r\n";
                            try
                            {
                                // Stored for a power report decoded later in this probe or, if
                                // this probe has none, in later probes.
                                _powerupsecs = long.Parse(c.InnerText);
                            }
                            catch
                            {
                            }
                        }
                        // Any probe reporting false clears _allprobesready for the whole document.
                        if (Utilities.Parser.StringsAreEqual_IgnoreCase(currentname, "probeready"))
                        {
                            if (!bool.Parse(c.InnerText))
                            {
                                _allprobesready = false;
                                _infoline += ":Probe Not Ready\r\n";
                                pi.ready = false;
                            }
                            else
                            {
                                _infoline += ":Probe Ready\r\n";
                                pi.ready = true;
                            }
                        }

                        if (Utilities.Parser.StringsAreEqual_IgnoreCase(currentname, "probecalwarning"))
                        {
                            // A warning also replaces Status with the calibration message.
                            if (bool.Parse(c.InnerText))
                            {
                                _infoline += ":Calibration Warning (Check Probe Cal)\r\n";
                                _probecalwarning = true;
                                _message = "Check probe calibration";
                            }
                        }

                        if (Utilities.Parser.StringsAreEqual_IgnoreCase(currentname, "probeid"))
                        {
                            // int.Parse throws on non-numeric text, which aborts the whole Init
                            // through the outer catch.
                            int id = int.Parse(c.InnerText);
                            _infoline += ":Probe ID ";
                            _infoline += id.ToString();
                            _infoline += "\r\n";
                            pi.id = id;
                        }

                        if (Parser.StringsAreEqual_IgnoreCase(currentname, "probesimulated"))
                        {
                            if (bool.Parse(c.InnerText))
                            {
                                _infoline += ":Probe Simulated ";
                                _infoline += "\r\n";
                                _probesimulated = true;
                                pi.simulated = true;
                            }
                        }

                        if (Parser.StringsAreEqual_IgnoreCase(currentname, "numselectedchannels"))
                        {
                            int nc = int.Parse(c.InnerText);
                            _numselectedchannels += nc;
                        }

                        if (currentname.ToLower().CompareTo("sensorlist") == 0)
                        {
                            _infoline += ":Sensors= " + c.InnerText + "\r\n";
                        }

                        if (Utilities.Parser.StringsAreEqual_IgnoreCase(currentname, "additional"))
                        {
                            _infoline += ":Additional Info= " + c.InnerText + "\r\n";
                        }

                        if (Parser.StringsAreEqual_IgnoreCase(currentname, "dsiipower") || Parser.StringsAreEqual_IgnoreCase(currentname, "smartsensors"))
                        {
                            // The power report is the entry's inner XML, decoded with the serial,
                            // name and power-up seconds gathered so far, and its header text is
                            // added to this probe's section. Inner XML that is not a single
                            // well-formed element makes the DSIIDecode constructor throw, which
                            // ends this Init.
                            DSIIDecode dii = new DSIIDecode(c.InnerXml, _powerupsecs, pi.serial, pi.name);
                            _dsiiinfo.Add(dii);
                            _infoline += dii.Info;
                        }

                        if(Parser.StringsAreEqual_IgnoreCase(currentname, "dsiistatus"))
                        {
                            string xml = c.InnerXml;
                            // Any failure while decoding the status block is ignored. Lines
                            // appended before the failing property remain in the text.
                            try
                            {
                                Shared.DSII.DSIIStatusDecode dd = new Shared.DSII.DSIIStatusDecode(xml);
                                _infoline += ":Battery Status: ";
                                _infoline += dd.BatteryPowerStatusText;
                                _infoline += " \r\n";
                                _infoline += ":Fan Speed: ";
                                _infoline += dd.FanRPM.ToString();
                                _infoline += " RPM\r\n";
                                _infoline += ":Probe Internal Temp: ";
                                _infoline += dd.InternalTemp1.ToString("N0");
                                _infoline += " C\r\n";
                                _infoline += ":Sensor Power: ";
                                _infoline += dd.SensorVolts.ToString();
                                _infoline += " V\r\n";
                                _infoline += ":Last Power Off Reason: ";
                                _infoline += dd.PowerOffReasonText;
                                _infoline += "\r\n";
                            }
                            catch
                            {
                            }
                        }
                        if (currentname.ToLower().CompareTo("lastwarmup") == 0)
                        {
                            string wstatus = c.InnerText;
                            try
                            {
                                DateTime dt = Utilities.Parser.AutoDate(c.InnerText);
                                // Dates in 1990 or earlier show Unknown. A warm-up more than five
                                // hours before the local clock gets an elapsed-time suffix
                                // appended to the original text; a more recent one is shown as
                                // given.
                                if (dt.Year <= 1990)
                                {
                                    wstatus = "Unknown";
                                }
                                else
                                {
                                    TimeSpan del = DateTime.Now - dt;
                                    if (del.TotalHours > 5)
                                    {
                                        wstatus += " - ";
                                        wstatus += StringRelated.FormatSpan(del, true);
                                        wstatus += " ago.";
                                    }
                                }
                            }
                            catch //if an invalid date is displayed
                            {
                                wstatus = "Unknown";
                            }
                            _infoline += ":LastWarmup= " + wstatus + "\r\n";
                        }
                        
                        if (Parser.StringsAreEqual_IgnoreCase(currentname, "error"))
                        {
                            // Negative codes add no line. DSII probe ids get translated text,
                            // while other probes get the raw number. The probe id must already be
                            // known from an earlier entry of this probe.
                            int error = int.Parse(c.InnerText);
                            if (error >= 0)
                            {

                                if (DSIIConstants.IsDSIIProbeID(pi.id))
                                {
                                    string e = DSIIStatusDecode.ProbeErrorCodeTranslate(error);
                                    _infoline += ":Error Message=" + e;
                                    _infoline += "\r\n";
                                }
                                else
                                {
                                    _infoline += ":Error Code=" + error.ToString();
                                    _infoline += "\r\n";
                                }
                            }
                        }

                        // Port name and type are shown only for probe ids in this set: DSII ids,
                        // the Eagle-to-Falcon model range, Aurora, and 12.
                        if (DSIIConstants.IsDSIIProbeID(pi.id) || 
                            (pi.id >= (int)ProbeModel.Eagle && pi.id <= (int)ProbeModel.Falcon) || 
                            (pi.id == (int)ProbeModel.Aurora || pi.id == 12))
                        {
                            if (Parser.StringsAreEqual_IgnoreCase(currentname, "portname"))
                            {
                                _infoline += ":Port= ";
                                _infoline += c.InnerText;
                                _infoline += "\r\n";
                            }
                            if (Parser.StringsAreEqual_IgnoreCase(currentname, "porttype"))
                            {
                                _infoline += ":Port Type= ";
                                _infoline += c.InnerText;
                                // "blue" is matched case-insensitively anywhere in the port type,
                                // and a match counts toward BlueToothCount.
                                if (c.InnerText.ToLower().IndexOf("blue") >= 0)
                                {
                                    _bluetoothcount++;
                                }
                                _infoline += "\r\n";
                            }
                        }
                    }
                    // The probe is recorded even if some of its entries were missing.
                    _probeinfo.Add(pi);
                    _infoline += "\r\n";
                }
                // With no probes, the resource message replaces both Status and the whole report
                // text.
                if (_numprobes == 0)
                {
                    _message = GlobalResources.Resource.Lookup(International.GenericMessage.NoProbes);
                    _infoline = _message;
                }
            }
            catch(Exception)
            {
                // Text and probes decoded before the failure are kept; only Status changes.
                _message = "Error decoding probe status.";
            }
        }	
		#endregion
	}
}
