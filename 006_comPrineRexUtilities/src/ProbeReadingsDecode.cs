/*
 * Decodes an XML packet of probe readings, one child element per sensor, into parallel string
 * lists and summary flags. The constructor does all the work in one pass over the document
 * element's children. For each node it records the sensor name and any sensor or error codes, and
 * raises sticky warning flags from the state. When parsereadings is true it also stores the
 * reading, unit, status text, probe label, id, channel and raw XML. It then picks one status
 * message from the flags. The properties only copy the lists into arrays, so index i in each
 * parsed array refers to the same node.
 */
using System;
using System.Text;
using System.Collections;
using System.Xml;

namespace com.PrineRex.Utilities
{
    /// <summary>
    /// Decoder for utiliity loaded string of probe readings.
    /// </summary>
    public class  ProbeReadingsDecode
    {
        /// <summary>
        /// The lists from here to _channels, apart from _attachedsensorslist, are filled only when
        /// parsereadings is true. They always grow together, one entry per node.
        /// </summary>
        ArrayList _friendlyreadings = new ArrayList();
        /// <summary>
        /// Filled for every node regardless of parsereadings, so Sensors and IsSensorInList work on
        /// a status-only decode.
        /// </summary>
        ArrayList _attachedsensorslist = new ArrayList();
        ArrayList _attachedunitslist = new ArrayList();
        ArrayList _attachedreadingslist = new ArrayList();
        ArrayList _attachedstatuslist = new ArrayList();
        ArrayList _attachedprobelist = new ArrayList();
        ArrayList _readinglines = new ArrayList();
        ArrayList _probeidlist = new ArrayList();
        ArrayList _channels = new ArrayList();
        /// <summary>
        /// These hold codes only from nodes with a parsable sensornum or error attribute, so they
        /// can be shorter than the node list and are not aligned with it.
        /// </summary>
        ArrayList _sensorcodes = new ArrayList();
        ArrayList _errorcodes = new ArrayList();
        /// <summary>
        /// Chosen after the loop, or set in the catch. It stays empty when nodes exist and no flag
        /// applies.
        /// </summary>
        string _message = "";
        public string[] Sensors
        {
            get
            {
                // Each property call builds a fresh array from its backing list.
                return StringRelated.ArrayListToStringArray(_attachedsensorslist);
            }
        }

        /// <summary>
        /// These flags are rewritten for every node, so they end up describing only the last node.
        /// Codes added by earlier nodes stay in the lists either way.
        /// </summary>
        bool _hasSensorCodes;
        bool _hasErrorCodes;
        public bool HasSensorCodes
        {
            get
            {
                return _hasSensorCodes;
            }
        }
        public bool HasErrorCodes
        {
            get
            {
                return _hasErrorCodes;
            }
        }
        public int[] SensorCodes
        {
            get
            {
                // Returns null, not an empty array, when the flag is false, even if earlier nodes
                // added codes.
                if (_hasSensorCodes)
                {
                    int[] s = new int[_sensorcodes.Count];
                    for (int i=0;i<_sensorcodes.Count;i++)
                    {
                        s[i] = (int)_sensorcodes[i];
                    }
                    return s;
                }
                return null;
            }
        }
        public int[] ErrorCodes
        {
            get
            {
                if (_hasErrorCodes)
                {
                    int[] s = new int[_errorcodes.Count];
                    for (int i = 0; i < _errorcodes.Count; i++)
                    {
                        s[i] = (int)_errorcodes[i];
                    }
                    return s;
                }
                return null;
            }
        }
        public string[] ProbeIDs
        {
            get
            {
                return StringRelated.ArrayListToStringArray(_probeidlist);
            }
        }
        public string[] Channels
        {
            get
            {
                return StringRelated.ArrayListToStringArray(_channels);
            }
        }
        public string[] Units
        {
            get
            {
                return StringRelated.ArrayListToStringArray(_attachedunitslist);
            }
        }
        public string[] Readings
        {
            get
            {
                return StringRelated.ArrayListToStringArray(_attachedreadingslist);
            }
        }
        public string[] FriendlyReadings
        {
            get
            {
                return StringRelated.ArrayListToStringArray(_friendlyreadings);
            }
        }
        public string[] ReadingData
        {
            get
            {
                return StringRelated.ArrayListToStringArray(_readinglines);
            }
        }
        public string[] Status
        {
            get
            {
                return StringRelated.ArrayListToStringArray(_attachedstatuslist);
            }
        }
        public string[] ProbeInfo
        {
            get
            {
                return StringRelated.ArrayListToStringArray(_attachedprobelist);
            }
        }
        
        /// <summary>
        /// Generic check, e.g. if param of interest are attached.
        /// </summary>
        /// <param name="name"></param>
        /// <returns></returns>
        public bool IsSensorInList(string name)
        {
            for (int i=0;i<_attachedsensorslist.Count;i++)
            {
                // An exact match that ignores case, so "temperature" matches "Temperature".
                if(((string)_attachedsensorslist[i]).ToLower().CompareTo(name.ToLower())==0)
                {
                    return true;
                }
            }
            return false;
        }
        
        /// <summary>
        /// The number of children of the document element. It is set before any node is parsed, so
        /// it stays correct when a later node fails.
        /// </summary>
        int _numreadings;
        bool _iserror = false;
        bool _isstabilizing = false;
        bool _batterywarning = false;
        bool _calwarning = false;
        bool _highhumiditywarning = false;
        bool _condensationwarning = false;
        bool _hcho_noco = false;
        bool _hcho_hico = false;
        bool _hcho_lorh = false;
        /// <summary>
        /// Really name-changed accessor
        /// </summary>
        public bool ProbesAttached
        {
            get
            {
                return _numreadings > 0;
            }
        }
        /// <summary>
        /// Check for DSII activity, possibly to gray out some things
        /// </summary>
        public bool DSIIProbeAttached
        {
            get
            {
                // Ids are stored only when parsereadings was true, so a status-only decode always
                // reports false here.
                if (_probeidlist == null || _probeidlist.Count == 0)
                {
                    return false;
                }
                foreach (object o in _probeidlist)
                {
                    // Every stored id must be an integer string. A non-numeric id makes this
                    // getter throw.
                    if (com.PrineRex.Shared.DSII.DSIIConstants.IsDSIIProbeID(Int32.Parse((string)o)))
                    {
                        return true;
                    }
                }
                return false;
            }
        }
        public bool IsError
        {
            get
            {
                return _iserror;
            }
        }
        public bool ProbesStabilizing
        {
            get
            {
                return _isstabilizing;
            }
        }
        public bool BatteryWarning
        {
            get
            {
                return _batterywarning;
            }
        }
        public bool CalWarning
        {
            get
            {
                return _calwarning;
            }
        }
        public bool HighHumidityWarning
        {
            get
            {
                return _highhumiditywarning;
            }
        }
        public bool CondensationWarning
        {
            get
            {
                return _condensationwarning;
            }
        }
        public bool HCHO_NoCO
        {
            get
            {
                return _hcho_noco;
            }
        }
        public bool HCHO_HICO
        {
            get
            {
                return _hcho_hico;
            }
        }
        public bool HCHO_LORH
        {
            get
            {
                return _hcho_lorh;
            }
        }

        /// <summary>
        /// Get the status message
        /// </summary>
        public string StatusMessage
        {
            get
            {
                return _message;
            }
        }
       
        /// <summary>
        /// Decoder of the data packet from the utility
        /// </summary>
        /// <param name="x">data packet</param>
        public ProbeReadingsDecode(string x, bool parsereadings)
        {
            try
            {
                XmlDocument doc = new XmlDocument();
                doc.LoadXml(x);
                // Uses the document element as the root, so a leading XML declaration or
                // comment is skipped.
                XmlNode firstnode = doc.DocumentElement;
                _numreadings = firstnode.ChildNodes.Count;
                _attachedsensorslist.Clear();
                // Iterates every child node. A non-element child such as a comment has no
                // attributes, so reading them throws and decoding ends in the outer catch.
                foreach (XmlNode n in firstnode)
                {
                    bool errorflag = false;
                    bool stabilizingflag = false;
                    bool batteryflag = false;
                    bool calflag = false;
                    bool highhumidityflag = false;
                    bool condensationflag = false;
                    bool noco = false;
                    bool hico = false;
                    bool lorh = false;
                    // The required attributes are parameter, unit, channel, probeid, state and
                    // probename. A missing one throws and ends decoding in the outer catch, after
                    // this node's sensor name has already been added.
                    string param = n.Attributes["parameter"].Value;
                    _attachedsensorslist.Add(param);
                    string unit = n.Attributes["unit"].Value;
                    string reading = n.InnerText.ToString().Trim();
                    string channel = n.Attributes["channel"].Value;
                    string probeid = n.Attributes["probeid"].Value;
                    string ps = n.Attributes["state"].Value;
                    string probename = n.Attributes["probename"].Value;
                    int sensornum = -1;
                    try
                    {
                        // sensornum and error are optional. A missing or non-numeric value only
                        // clears the matching flag and adds no code.
                        sensornum = Int32.Parse(n.Attributes["sensornum"].Value);
                        this._sensorcodes.Add(sensornum);
                        _hasSensorCodes = true;
                    }
                    catch
                    {
                        _hasSensorCodes=false;
                    }
                    try
                    {
                        int code = Int32.Parse(n.Attributes["error"].Value);
                        this._errorcodes.Add(code);
                        _hasErrorCodes = true;
                    }
                    catch
                    {
                        _hasErrorCodes=false;
                    }

                    // Each state is compared ignoring case. The local flag drives this node's
                    // status text, while the field stays set once any node reports that state.
                    if (ps.ToLower().CompareTo("error")==0)
                    {
                        errorflag=true;
                        _iserror=true;
                    }
                    if (ps.ToLower().CompareTo("stabilizing")==0)
                    {
                        stabilizingflag=true;
                        _isstabilizing=true;
                    }
                    if (ps.ToLower().CompareTo("calwarning")==0)
                    {
                        calflag=true;
                        _calwarning = true;
                    }
                    if (ps.ToLower().CompareTo("lowbattery")==0)
                    {
                        batteryflag=true;
                        _batterywarning = true;
                    }
                    if (ps.ToLower().CompareTo("highhumidity")==0)
                    {
                        highhumidityflag=true;
                        _highhumiditywarning = true;
                    }
                    if (ps.ToLower().CompareTo("condensation") == 0)
                    {
                        condensationflag = true;
                        _condensationwarning = true;
                    }
                    if (ps.ToLower().CompareTo("hcho_hico") == 0)
                    {
                        hico = true;
                        _hcho_hico=true;
                    }
                    if (ps.ToLower().CompareTo("hcho_noco") == 0)
                    {
                        noco = true;
                        _hcho_noco = true;
                    }
                    if (ps.ToLower().CompareTo("hcho_lorh") == 0)
                    {
                        lorh = true;
                        _hcho_lorh = true;
                    }
                    if (ps.ToLower().CompareTo("error")==0)
                    {
                        errorflag=true;
                        _iserror=true;
                    }
                    if (parsereadings)
                    {
                        _attachedreadingslist.Add(reading);
                        _attachedunitslist.Add(unit);
                        // A state matches at most one literal, so only one of these replacements
                        // fires. Any other state, such as "ok", is stored exactly as received.
                        if (errorflag)
                        {
                            ps = "Error";

                        }
                        if (stabilizingflag)
                        {
                            ps = "Stabilizing";
                        }
                        if (batteryflag)
                        {
                            ps = "Low Battery";
                        }
                        if (calflag)
                        {
                            ps = "Calibration Warning";
                        }
                        if (highhumidityflag)
                        {
                            ps = "High Humidity Warning";
                        }
                        if (condensationflag)
                        {
                            ps = "Condensation Warning";
                        }
                        if (hico)
                        {
                            ps = "High CO may effect HCHO";
                        }
                        if (noco)
                        {
                            ps = "No CO to check HCHO cross-sensitivity";
                        }
                        
                        if (lorh)
                        {
                            ps = "Low %RH may effect HCHO";
                       }
                        _attachedstatuslist.Add(ps);
                        // An id of "0", ignoring surrounding spaces, is listed by name alone. Any
                        // other id is appended in brackets, giving for example "name(7)".
                        if (probeid.Trim().CompareTo("0") == 0)
                        {
                            _attachedprobelist.Add(probename);
                        }
                        else
                        {
                            _attachedprobelist.Add(probename + "(" + probeid + ")");
                        }
                        _probeidlist.Add(probeid);
                        _channels.Add(channel);
                        // Parameter "CO2", reading "450" and unit "ppm" give "CO2 450 ppm".
                        _friendlyreadings.Add(param + " " + reading + " " + unit);
                        // Keeps the node's complete XML text alongside the decoded fields.
                        _readinglines.Add(n.OuterXml);
                    }
                }
                // Later assignments overwrite earlier ones. The calibration warning beats low
                // battery, which beats no probes, which beats stabilizing, so a stabilizing probe
                // with a low battery reports the battery text.
                if (_isstabilizing)
                {
                    _message = GlobalResources.Resource.Lookup(International.GenericMessage.ProbesStabilizing);
                }
                if (_numreadings == 0)
                {
                    // The text comes from the shared International instance, so it depends on the
                    // loaded message table and may be an "!Error:" string.
                    _message = GlobalResources.Resource.Lookup(International.GenericMessage.NoProbes);
                }
                if (_batterywarning)
                {
                    _message = "Probe batteries are low.";
                }
                if (_calwarning)
                {
                    _message = "Probe calibration may need to be adjusted. See Reading Menu for more info.";
                }
                //Sometimes error but don't get the error string
                if (_iserror && _message.Length == 0)
                {
                    _message = "Probe Error";
                }
            }
            catch
            {
                // Any failure, including malformed XML, replaces whatever message was chosen.
                // Lists and flags keep the entries added before the failure.
                _message = "Error decoding probe status.";
            }
        }

    }
}
