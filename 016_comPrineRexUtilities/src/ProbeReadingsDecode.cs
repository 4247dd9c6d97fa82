/*
 * Decodes an XML readings document, one child element per attached sensor reading, into parallel
 * lists and summary flags for display. The constructor makes a single pass. For each child it
 * records the parameter name, the optional sensor and error codes and the state flags. When
 * parsereadings is true it also records the reading, unit, display status, probe label, id,
 * channel, a combined text line and the raw element XML at matching indices. After the pass it
 * picks one status message from the combined flags. The properties copy these lists out as arrays
 * through StringRelated.ArrayListToStringArray. A failure anywhere leaves whatever was filled so
 * far, plus an error message.
 */
using System;
using System.Collections;
using System.Windows.Forms;
using com.PrineRex.Shared.DSII;
using System.Xml;

namespace com.PrineRex.Utilities
{
    public class ProbeReadingsDecode
    {
        /// <summary>
        /// Every list except _attachedsensorslist, _sensorcodes and _errorcodes is added to only
        /// when parsereadings is true, one entry per child in document order, so the same index in
        /// each refers to the same reading.
        /// </summary>
        private ArrayList _friendlyreadings = new ArrayList();
        /// <summary>
        /// Gets one parameter name per child whether or not parsereadings is set, so Sensors and
        /// IsSensorInList work in both modes.
        /// </summary>
        private ArrayList _attachedsensorslist = new ArrayList();
        private ArrayList _attachedunitslist = new ArrayList();
        private ArrayList _attachedreadingslist = new ArrayList();
        private ArrayList _attachedstatuslist = new ArrayList();
        private ArrayList _attachedprobelist = new ArrayList();
        private ArrayList _readinglines = new ArrayList();
        private ArrayList _probeidlist = new ArrayList();
        private ArrayList _channels = new ArrayList();
        /// <summary>
        /// Codes are added only for children whose attribute parses, so these lists can be shorter
        /// than the sensor list and their indices need not line up with it.
        /// </summary>
        private ArrayList _sensorcodes = new ArrayList();
        private ArrayList _errorcodes = new ArrayList();

        /// <summary>
        /// Reflects only the last child processed: a child without "sensornum" sets it false even
        /// if earlier children added codes, and SensorCodes then returns null.
        /// </summary>
        private bool _hasSensorCodes = false;
        private bool _hasErrorCodes = false;
        /// <summary>
        /// Count of root children, set before any child is parsed, so it stays nonzero even if
        /// decoding fails partway.
        /// </summary>
        private int _numreadings = 0;
        private bool _iserror = false;
        /// <summary>
        /// These flags are combined across children: one child in a given state is enough to set
        /// its flag.
        /// </summary>
        private bool _isstabilizing = false;
        private bool _batterywarning = false;
        private bool _calwarning = false;
        private bool _highhumiditywarning = false;
        private bool _condensationwarning = false;
        private bool _hcho_noco = false;
        private bool _hcho_hico = false;
        private bool _hcho_lorh = false;
        private string _message = "";

        /// <summary>
        /// Returns string array of sensor names
        /// </summary>
        public string[] Sensors
        {
            get
            {
                return StringRelated.ArrayListToStringArray(_attachedsensorslist);
            }
        }

        /// <summary>
        /// True if sensor codes are available
        /// </summary>
        public bool HasSensorCodes
        {
            get { return _hasSensorCodes; }
        }

        /// <summary>
        /// True if error codes are available
        /// </summary>
        public bool HasErrorCodes
        {
            get { return _hasErrorCodes; }
        }

        /// <summary>
        /// Returns the sensor codes
        /// </summary>
        public int[] SensorCodes
        {
            get
            {
                if (_hasSensorCodes)
                {
                    int[] scodes = new int[_sensorcodes.Count];
                    for (int i = 0; i < _sensorcodes.Count; i++)
                    {
                        scodes[i] = (int)_sensorcodes[i];
                    }
                    return scodes;
                }
                return null;
            }
        }

        /// <summary>
        /// Returns the sensor errors
        /// </summary>
        public int[] ErrorCodes
        {
            get
            {
                if (_hasErrorCodes)
                {
                    int[] errors = new int[_errorcodes.Count];
                    for (int i = 0; i < _errorcodes.Count; i++)
                    {
                        errors[i] = (int)_errorcodes[i];
                    }
                    return errors;
                }
                return null;
            }
        }

        /// <summary>
        /// Returns string array of probe ids
        /// </summary>
        public string[] ProbeIDs
        {
            get
            {
                return StringRelated.ArrayListToStringArray(_probeidlist);
            }
        }

        /// <summary>
        /// Returns string array of probe channels.
        /// </summary>
        public string[] Channels
        {
            get
            {
                return StringRelated.ArrayListToStringArray(_channels);
            }
        }

        /// <summary>
        /// Returns string array of unit names
        /// </summary>
        public string[] Units
        {
            get
            {
                return StringRelated.ArrayListToStringArray(_attachedunitslist);
            }
        }

        /// <summary>
        /// Returns string array of sensor readings without units.
        /// </summary>
        public string[] Readings
        {
            get
            {
                return StringRelated.ArrayListToStringArray(_attachedreadingslist);
            }
        }

        /// <summary>
        /// Returns all readings in a nice Param - Reading - Unit - string.
        /// </summary>
        public string[] FriendlyReadings
        {
            get
            {
                return StringRelated.ArrayListToStringArray(_friendlyreadings);
            }
        }

        /// <summary>
        /// Returns the raw XML reading data.
        /// </summary>
        public string[] ReadingData
        {
            get { return StringRelated.ArrayListToStringArray(_readinglines); }
        }

        /// <summary>
        /// Returns the theoretical state of the probe.
        /// </summary>
        public string[] Status
        {
            get
            {
                return StringRelated.ArrayListToStringArray(_attachedstatuslist);
            }
        }

        /// <summary>
        /// Probe labels built by the constructor: the probe name alone, or the name with the id in
        /// parentheses.
        /// </summary>
        public string[] ProbeInfo
        {
            get
            {
                return StringRelated.ArrayListToStringArray(_attachedprobelist);
            }
        }

        public bool IsSensorInList(string name)
        {
            // Case-insensitive comparison against every recorded parameter name; a null name
            // throws from ToLower.
            for (int i = 0; i < _attachedsensorslist.Count; i++)
            {
                if (((string)_attachedsensorslist[i]).ToLower().CompareTo(name.ToLower()) == 0)
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Returns true if probes are attached.
        /// </summary>
        public bool ProbesAttached
        {
            get
            {
                // True whenever the root had any child, even if parsing those children failed.
                return (_numreadings > 0);
            }
        }

        /// <summary>
        /// Returns true if any probe attached is a DSII probe
        /// </summary>
        public bool DSIIProbeAttached
        {
            get
            {
                // _probeidlist is filled only when parsereadings is true, so this returns false
                // after decoding without readings.
                if (_probeidlist == null || _probeidlist.Count == 0)
                {
                    return false;
                }

                foreach (string id in _probeidlist)
                {
                    // Each id goes through int.Parse, so a non-numeric probeid attribute throws to
                    // the caller here rather than during decoding.
                    if (DSIIConstants.IsDSIIProbeID(int.Parse(id)))
                    {
                        return true;
                    }
                }

                return false;
            }
        }

        public bool IsError
        {
            get { return _iserror; }
        }

        public bool ProbesStabilizing
        {
            get { return _isstabilizing; }
        }

        public bool BatteryWarning
        {
            get { return _batterywarning; }
        }

        public bool CalWarning
        {
            get { return _calwarning; }
        }

        public bool HighHumidityWarning
        {
            get { return _highhumiditywarning; }
        }

        public bool CondensationWarning
        {
            get { return _condensationwarning; }
        }

        public bool HCHO_NoCO
        {
            get { return _hcho_noco; }
        }

        public bool HCHO_HICO
        {
            get { return _hcho_hico; }
        }

        public bool HCHO_LORH
        {
            get { return _hcho_lorh; }
        }

        /// <summary>
        /// Returns error or other status message.
        /// </summary>
        public string StatusMessage
        {
            get { return _message; }
        }

        /// <summary>
        /// Takes raw readings string and decodes it.
        /// </summary>
        /// <param name="x">Raw readings string.</param>
        public ProbeReadingsDecode(string x, bool parsereadings)
        {
            try
            {
                _iserror = false;
                _isstabilizing = false;
                _batterywarning = false;
                _calwarning = false;
                _highhumiditywarning = false;
                _condensationwarning = false;
                _hcho_hico = _hcho_noco = _hcho_lorh = false;

                XmlDocument xmldoc = new XmlDocument();
                xmldoc.LoadXml(x);
                // only one node (root), so reference it

                XmlNode node = xmldoc.DocumentElement;

                _numreadings = node.ChildNodes.Count;

                _attachedsensorslist.Clear();

                foreach (XmlNode child in node)
                {
                    bool iserror = false;
                    bool isstabilizing = false;
                    bool batterywarning = false;
                    bool calwarning = false;
                    bool highhumiditywarning = false;
                    bool condensationwarning = false;
                    bool no_co2 = false;
                    bool hico = false;
                    bool rh_high = false;

                    // get all the basic attributes
                    string param = child.Attributes["parameter"].Value;
                    _attachedsensorslist.Add(param);

                    string unit = child.Attributes["unit"].Value;
                    string reading = child.InnerText.ToString().Trim();
                    string ch = child.Attributes["channel"].Value;
                    string id = child.Attributes["probeid"].Value;
                    string state = child.Attributes["state"].Value;
                    // All six attributes must be present; a missing one throws from .Value, which
                    // ends the loop and jumps to the outer catch with the lists as filled so far.
                    string probename = child.Attributes["probename"].Value;

                    int num = -1;
                    try
                    {
                        // Optional attribute: a missing or non-integer "sensornum" is caught here
                        // and only clears the flag.
                        num = int.Parse(child.Attributes["sensornum"].Value);
                        _sensorcodes.Add(num);
                        _hasSensorCodes = true;
                    }

                    catch
                    {
                        _hasSensorCodes = false;
                    }

                    try
                    {
                        int x_err = int.Parse(child.Attributes["error"].Value);
                        _errorcodes.Add(x_err);
                        _hasErrorCodes = true;
                    }
                    catch
                    {
                        _hasErrorCodes = false;
                    }


                    // State matching is exact apart from case, so each child's state sets at most
                    // one local flag, and an unrecognized state sets none.
                    if (state.ToLower().CompareTo("error") == 0)
                    {
                        iserror = true;
                        _iserror = true;
                    }

                    if (state.ToLower().CompareTo("stabilizing") == 0)
                    {
                        isstabilizing = true;
                        _isstabilizing = true;
                    }

                    if (state.ToLower().CompareTo("calwarning") == 0)
                    {
                        calwarning = true;
                        _calwarning = true;
                    }

                    if (state.ToLower().CompareTo("lowbattery") == 0)
                    {
                        batterywarning = true;
                        _batterywarning = true;
                    }

                    if (state.ToLower().CompareTo("highhumidity") == 0)
                    {
                        highhumiditywarning = true;
                        _highhumiditywarning = true;
                    }

                    if (state.ToLower().CompareTo("condensation") == 0)
                    {
                        condensationwarning = true;
                        _condensationwarning = true;
                    }

                    if (state.ToLower().CompareTo("hcho_hico") == 0)
                    {
                        hico = true;
                        _hcho_hico = true;
                    }

                    if (state.ToLower().CompareTo("hcho_noco") == 0)
                    {
                        no_co2 = true;
                        _hcho_noco = true;
                    }

                    if (state.ToLower().CompareTo("hcho_lorh") == 0)
                    {
                        rh_high = true;
                        _hcho_lorh = true;
                    }

                    if (state.ToLower().CompareTo("error") == 0)
                    {
                        iserror = true;
                        _iserror = true;
                    }

                    // Without parsereadings only the flags, codes and sensor names are gathered.
                    if (parsereadings)
                    {
                        _attachedreadingslist.Add(reading);
                        _attachedunitslist.Add(unit);

                        // Maps the recognized state to display text; with at most one flag set, at
                        // most one replacement happens, and an unrecognized state such as "ok" is
                        // stored as the raw attribute text.
                        if (iserror)
                        {
                            state = "Error";
                        }

                        if (isstabilizing)
                        {
                            state = "Stabilizing";
                        }

                        if (batterywarning)
                        {
                            state = "Low Battery";
                        }

                        if (calwarning)
                        {
                            state = "Calibration Warning";
                        }
                        if (highhumiditywarning)
                        {
                            state = "High Humidity Warning";
                        }
                        if (condensationwarning)
                        {
                            state = "Condensation Warning";
                        }

                        if (hico)
                        {
                            state = "High CO may effect HCHO";
                        }

                        if (no_co2)
                        {
                            state = "No CO to check HCHO cross-sensitivity";
                        }

                        if (rh_high)
                        {
                            state = "Low %RH may effect HCHO";
                        }
                        
                        _attachedstatuslist.Add(state);

                        // Probe id "0" (after trimming) shows the probe name alone; otherwise the
                        // id is appended, so name "Probe" with id "12" becomes "Probe(12)".
                        if (id.Trim().CompareTo("0") == 0)
                        {
                            _attachedprobelist.Add(probename);
                        }
                        else
                        {
                            _attachedprobelist.Add(probename + "(" + id + ")");
                        }

                        _probeidlist.Add(id);
                        _channels.Add(ch);


                        // For example, parameter "Temperature", reading "21.5" and unit "C" give
                        // "Temperature 21.5 C".
                        _friendlyreadings.Add(param + " " + reading + " " + unit);
                        // OuterXml keeps the whole element, attributes included, and this is what
                        // ReadingData returns.
                        _readinglines.Add(child.OuterXml);
                    }
                }

                // Later assignments overwrite earlier ones, so the calibration warning outranks
                // low battery, which outranks no probes, which outranks stabilizing. With one
                // stabilizing child and one low-battery child, the battery message wins.
                if (_isstabilizing)
                {
                    _message = GlobalResources.Resource.Lookup(International.GenericMessage.ProbesStabilizing);
                }

                if (_numreadings == 0)
                {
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

                // The generic error text is used only when no other message was chosen, so an
                // error alongside a calibration warning reports the calibration message.
                if (_iserror && (_message.Length == 0))
                {
                    // generic error
                    _message = "Probe Error";
                }

            }
            catch
            {
                // Replaces any message; the flags and lists keep what the loop set before the
                // exception.
                _message = "Error decoding probe status.";
            }
        }


    }


}
