/*
 * Defines the shared shapes used for talking to Bluetooth LE probes: logger command bytes, a
 * two-part probe serial number, JSON-shaped report classes, a per-reading data set, a
 * characteristic descriptor and a list of IDs already seen. BLEDataSet holds probe-level fields
 * (serial, model, status, battery, uptime) alongside per-reading fields (sensor, unit, channel,
 * value), and turns its numeric status codes into display text. Sensor and unit names are resolved
 * by creating lookup objects from the Sensors namespace on each call. BLEFoundIDS funnels every
 * list access through one private lock object, so its methods can be called from different
 * threads.
 */
using System;
using System.Collections.Generic;

namespace com.PrineRex.Shared.BLECore
{
    public class BLE_Consts
    {
        /// <summary>
        /// Logger command bytes span 0xC0 to 0xCF but are declared out of numeric order, so code
        /// must match them by value and not by position.
        /// </summary>
        public const byte BLE_LOGGERCOMMAND_STARTDATASEND = 0xC1;
        public const byte BLE_LOGGERCOMMAND_STOPDATASEND = 0xC2;
        public const byte BLE_LOGGERCOMMAND_QUERYCLOCK = 0xC3;
        public const byte BLE_LOGGERCOMMAND_QUERYFILES = 0xC4;
        public const byte BLE_LOGGERCOMMAND_SETINTERVAL_1 = 0xC5;
        public const byte BLE_LOGGERCOMMAND_SETINTERVAL_5 = 0xC6;
        public const byte BLE_LOGGERCOMMAND_SETINTERVAL_15 = 0xC7;
        public const byte BLE_LOGGERCOMMAND_ERASEALLLOGGERDATA = 0xCE;
        public const byte BLE_LOGGERCOMMAND_SENDNEXTROW = 0xCD;
        public const byte BLE_LOGGERCOMMAND_SENDROW = 0xCC;
        public const byte BLE_LOGGERCOMMAND_PING = 0xCB;
        public const byte BLE_LOGGERCOMMAND_DELETEOLDEST = 0xC0;
        public const byte BLE_LOGGERCOMMAND_SENDCHUNKS = 0xc8;
        public const byte BLE_LOGGERCOMMAND_FORMATSPIFFS = 0xC9;
        public const byte BLE_LOGGERCOMMAND_GETMEMORYINFO = 0xCF;

        public const byte BLE_MORE_ROWS = 0x01;
        public const byte BLE_COMPLETE_ROWS = 0xb0;

        public const int THESETSIZE = 4;
    }
    /// <summary>
    /// Serial numbers have two integer parts, shown as two digits and four digits; -1 in both parts
    /// marks a value that could not be parsed.
    /// </summary>
    public class ProbeSerialNumber
    {
        public int _serial1;
        public int _serial2;

        public ProbeSerialNumber(int s1, int s2){
            _serial1 = s1;
            _serial2 = s2;
        }
        public ProbeSerialNumber(ProbeSerialNumber s)
        {
            this._serial1 = s._serial1;
            this._serial2 = s._serial2;
        }

        /// <summary>
        /// Expects "prefix-postfix", for example "3-0042", which gives 3 and 42. Any other number
        /// of parts, such as "3-4-5", leaves both parts at -1. A part that fails int.Parse also
        /// leaves both at -1, because the catch resets both parts even when the first has already
        /// parsed. A null string throws inside the try and ends the same way.
        /// </summary>
        public ProbeSerialNumber(string serial)
        {
            _serial1 = -1;
            _serial2 = -1;

            try
            {
                string[] delims = serial.Split('-');
                if (delims == null || delims.Length != 2)
                {
                    return;
                }
                _serial1 = int.Parse(delims[0]);
                _serial2 = int.Parse(delims[1]);
            }
            catch
            {
                _serial1 = -1;
                _serial2 = -1;
            }

        }
        public string Formatted()
        {
            // Zero-pads each part, so (3, 42) becomes "03-0042".
            return _serial1.ToString("00") + "-" + _serial2.ToString("0000");
        }
        /// <summary>
        /// The second part rolls over after 9999 and carries into the first, so 05-9999 becomes
        /// 06-0000.
        /// </summary>
        public void Increment()
        {
            _serial2++;
            if (_serial2 > 9999)
            {
                _serial2 = 0;
                _serial1++;
            }
        }
        /// <summary>
        /// The first part must be 1 to 12 and the second 1 to 9999, so the -1 sentinel left by
        /// failed parsing fails both checks.
        /// </summary>
        public bool IsValid()
        {
            return (_serial1 > 0) && (_serial2 > 0) && _serial1 < 13 && _serial2 <= 9999;
        }
        public override string ToString()
        {
            // Only valid serials are formatted; anything else prints the literal text "Invalid".
            if (IsValid())
            {
                return Formatted();
            }
            else
            {
                return "Invalid";
            }
        }
        /// <summary>
        /// Compares the raw fields, so two unparsed serials (both -1, -1) count as the same. A null
        /// argument throws.
        /// </summary>
        public bool IsSame(ProbeSerialNumber sn)
        {
            return ((sn._serial1 == _serial1) && (sn._serial2 == _serial2));
        }
    }
    /// <summary>
    /// One sensor reading in a report. The field names are used as written, and -1 or an empty
    /// string means unset.
    /// </summary>
    public class BLEJsonSensor
    {
        public string sensor = "";
        public int code = -1;
        public int status = -1;
        public string unit = "";
        public int unitCode = -1;
        public float value = 0.0f;
        public long id = -1;
        public bool auxbutton = false;
    }
    /// <summary>
    /// One device's report, with its readings in data. The ID fields are strings, and comID
    /// defaults to the text "-1".
    /// </summary>
    public class BLEJson
    {
        public float version = 1.0f;
        public string generator = "DirectSenseII";
        public string serialNumber = "";
        public string model = "";
        public string comID = "-1";
        public string stationID = "";
        public string token = "";
        public string battery = "";
        public string status = "";
        public string uptime = "";
        public string timeStamp = "";
        public List<BLEJsonSensor> data = new List<BLEJsonSensor>();
    }

    /// <summary>
    /// Groups the reports of several devices under one source and thread status.
    /// </summary>
    public class BLEMasterJson
    {
        public string dataSource = "";
        public string threadStatus = "";
        public List<BLEJson> devices = new List<BLEJson>();
    }

	/// <summary>
	/// Carries both probe-level state and a single sensor reading; only the probe-level part
	/// survives the copy constructor.
	/// </summary>
	public class BLEDataSet
	{
		public int ProbeSerialPrefix;
		public int Model;
		public int ProbeSerialPostFix;
        public int ProbeStatus = -1;
        public int BatteryStatus = -1;

        /// <summary>
        /// IsExternalPower tests &gt;= POWERSTATUS_CHARGING, so CHARGING and EXTERNAL must stay the
        /// two highest values.
        /// </summary>
        public const int POWERSTATUS_UNKNOWN = 0;   
        public const int POWERSTATUS_OK = 1;
        public const int POWERSTATUS_LOW = 2;
        public const int POWERSTATUS_CRITICAL = 3;
        public const int POWERSTATUS_CHARGING = 4;
        public const int POWERSTATUS_EXTERNAL = 5;
        
        /// <summary>
        /// Probe states run 1 to 21 with no values from 10 to 14; UNKNOWN is 1 here, unlike
        /// POWERSTATUS_UNKNOWN, which is 0.
        /// </summary>
        public const int PROBESTATUS_UNKNOWN = 1;
        public const int PROBESTATUS_READY = 2;
        public const int PROBESTATUS_LOGGING = 3;
        public const int PROBESTATUS_SNAPSHOT = 4;
        public const int PROBESTATUS_SHUTTINGDOWN = 5;
        public const int PROBESTATUS_GENERALERROR = 6;
        public const int PROBESTATUS_STABILIZING = 7;
        public const int PROBESTATUS_CHECKCALIBRATION = 8;
        public const int PROBESTATUS_OK = 9;
        public const int PROBESTATUS_HICO_HCHO = 15;
        public const int PROBESTATUS_NOCO_HCHO = 16;
        public const int PROBESTATUS_PUMP_ERROR = 17;
        public const int PROBESTATUS_LASER_ERROR = 18;
        public const int PROBESTATUS_LORH_HCHO = 19;
        public const int PROBESTATUS_LOWRH_VOC = 20;
        public const int PROBESTATUS_HIRH_VOC = 21;

        /// <summary>
        /// Heartbeat errors are stored as this offset plus a small error number, so 102 is critical
        /// battery and 105 is no sensors.
        /// </summary>
        public const int PROBESTATUS_HEARTBEATERROROFFSET = 100;
        public const int PROBESTATUS_ERROR_BATTERYCRITICAL = PROBESTATUS_HEARTBEATERROROFFSET + 2;
        public const int PROBESTATUS_ERROR_NORHTEMP = PROBESTATUS_HEARTBEATERROROFFSET + 3;
        public const int PROBESTATUS_ERROR_BADRTC = PROBESTATUS_HEARTBEATERROROFFSET + 4;
        public const int PROBESTATUS_ERROR_NOSENSORS = PROBESTATUS_HEARTBEATERROROFFSET + 5;
        public const int PROBESTATUS_ERROR_BADSENSORVOLTAGE = PROBESTATUS_HEARTBEATERROROFFSET + 6;
        public const int PROBESTATUS_ERROR_FANFAULT = PROBESTATUS_HEARTBEATERROROFFSET + 7;
        public const int PROBESTATUS_ERROR_INTERNALTEMP = PROBESTATUS_HEARTBEATERROROFFSET + 8;
        public const int PROBESTATUS_ERROR_WIFIDISCONNECT = PROBESTATUS_HEARTBEATERROROFFSET + 9;
        public const int PROBESTATUS_ERROR_LOWMEMORY = PROBESTATUS_HEARTBEATERROROFFSET + 10;

        /// <summary>
        /// Unsigned, so an uptime can never be negative.
        /// </summary>
        public ulong ProbeUpTime_Seconds;

        /// <summary>
        /// Per-reading fields; -1 means the field was not filled in.
        /// </summary>
        public long GWSerialNum = -1;
        public int Sensor = -1;
        public int Unit = -1;
        public int Channel = -1;
        public int Status = -1;
        public int Samples = -1;
        public float Value = 0;
        public float STEL = 0;
        public int NumSensors;

        /// <summary>
        /// Any value other than 1 to 5, including 0 and the initial -1, shows as "Unknown".
        /// </summary>
        public string GetBatteryStatus()
        {
            switch (this.BatteryStatus)
            {
                case POWERSTATUS_OK:
                    return "OK";
                case POWERSTATUS_LOW:
                    return "Low";
                case POWERSTATUS_CRITICAL:
                    return "Critical";
                case POWERSTATUS_CHARGING:
                    return "Charging";
                case POWERSTATUS_EXTERNAL:
                    return "External";
                case POWERSTATUS_UNKNOWN:
                default:
                    return "Unknown";
            }
        }
        /// <summary>
        /// Maps a status code to display text. LOGGING and SNAPSHOT give an empty string, so
        /// nothing shows in those states. The bare offset 100 gives "Error", 105 gives "No
        /// Sensors", and codes with no case, such as 1, 20, 21 or 101, give "Unknown".
        /// </summary>
        public string GetProbeStatus()
        {
            switch (this.ProbeStatus)
            {
                case PROBESTATUS_READY:
                    return "Ready";
                case PROBESTATUS_LOGGING:
                    return "";
                case PROBESTATUS_SNAPSHOT:
                    return "";
                case PROBESTATUS_SHUTTINGDOWN:
                    return "Shutting Down";
                case PROBESTATUS_GENERALERROR:
                    return "Error";
                case PROBESTATUS_STABILIZING:
                    return "Stabilizing";
                case PROBESTATUS_CHECKCALIBRATION:
                    return "Check Calibration";
                case PROBESTATUS_OK:
                    return "OK";
                case PROBESTATUS_NOCO_HCHO:
                    return "No CO sensor to detect cross-sensitivity of Formaldehyde readings.";
                case PROBESTATUS_LORH_HCHO:
                    return "Low levels of % RH(< 20 % RH) will negatively impact HCHO Readings.This sensor is NOT recommended for use in environments with < 20 % RH.";
                case PROBESTATUS_HICO_HCHO:
                    return "Warning: High CO levels (>10ppm) will influence Formaldehyde readings.";
                case PROBESTATUS_PUMP_ERROR:
                    return "Particle Counter Pump Error";
                case PROBESTATUS_LASER_ERROR:
                    return "Particle Counter Laser Error";

                case PROBESTATUS_HEARTBEATERROROFFSET:
                    return "Error";
                case PROBESTATUS_ERROR_BATTERYCRITICAL:
                    return "Critical Battery";
                case PROBESTATUS_ERROR_NORHTEMP:
                    return "No RH/Temp Sensor";
                case PROBESTATUS_ERROR_BADRTC:
                    return "Bad RTC Clock";
                case PROBESTATUS_ERROR_NOSENSORS:
                    return "No Sensors";
                case PROBESTATUS_ERROR_BADSENSORVOLTAGE:
                    return "Sensor Fault";
                case PROBESTATUS_ERROR_FANFAULT:
                    return "Fan Fault";
                case PROBESTATUS_ERROR_INTERNALTEMP:
                    return "Internal Temperature Warning";
                case PROBESTATUS_ERROR_WIFIDISCONNECT:
                    return "Unable to connect to Wi-Fi";
                case PROBESTATUS_ERROR_LOWMEMORY:
                    return "Low Memory";
                default:
                    return "Unknown";
            }
        }
        /// <summary>
        /// Uses the same layout as ProbeSerialNumber.Formatted: prefix 7 and postfix 123 give
        /// "07-0123".
        /// </summary>
        public string FormatSerialNumber()
        {
            return ProbeSerialPrefix.ToString("D2") + "-" + ProbeSerialPostFix.ToString("D4");
        }
        /// <summary>
        /// Any model outside 1 to 3 reaches the default label, which shares case 0 and gives
        /// "DSII".
        /// </summary>
        public string ModelString()
        {
            switch (Model)
            {
                default:
                case 0:
                    return "DSII";
                case 1:
                    return "PC";
                case 2:
                    return "WR";
                case 3:
                    return "PM";
            }
        }
        /// <summary>
        /// True for CHARGING (4), EXTERNAL (5) and any higher value.
        /// </summary>
        public bool IsExternalPower
        {
            get
            {
                return this.BatteryStatus >= POWERSTATUS_CHARGING;
            }
        }

        /// <summary>
        /// Builds a new lookup object on each call, so each name costs one table construction.
        /// </summary>
        public string SensorName()
        {
            com.PrineRex.Shared.Sensors.Sensors s = new com.PrineRex.Shared.Sensors.Sensors();
            string name = s.LookupShortSensorName(this.Sensor);
            return name;
        }

        public string UnitName()
        {
            com.PrineRex.Shared.Sensors.GWL_Units u = new Sensors.GWL_Units();
            return u.LookupUnitName(Unit);
        }

		public BLEDataSet()
		{
		}

        /// <summary>
        /// Copies only the probe-level fields. GWSerialNum, Sensor, Unit, Channel, Status, Samples,
        /// Value and STEL keep their defaults (-1 or 0). A null source gives a set with every field
        /// at its default.
        /// </summary>
        public BLEDataSet(BLEDataSet src)
        {
            if (src != null)
            {
                this.ProbeSerialPrefix = src.ProbeSerialPrefix;
                this.Model = src.Model;
                this.ProbeSerialPostFix = src.ProbeSerialPostFix;
                this.ProbeStatus = src.ProbeStatus;
                this.BatteryStatus = src.BatteryStatus;
                this.ProbeUpTime_Seconds = src.ProbeUpTime_Seconds;
                this.NumSensors = src.NumSensors;
            }
        }
    }

    /// <summary>
    /// Pairs a characteristic role with the service, characteristic and descriptor ID strings used
    /// to reach it.
    /// </summary>
    public class BLECharacteristic
    {
        public enum Characteristics
        {
            None,
            ProbeStatus,
            Channel,
            SensorStructure,
            SensorValues,
            SensorSTELs,
            CommandExecute,
            CommandResponse,
            LoggerControl,
            LoggerData
            
        }

        public Characteristics Type { get; set; }
        public string DescriptorID { get; set; }
        public string ServiceID { get; set; }
        public string CharacteristicID { get; set; }
        public string Description { get; set; }
    }

    public class BLEFoundIDS
    {
        object _lock = new object();
        List<string> _found = new List<string>();
        
        /// <summary>
        /// Searches the list linearly using culture-sensitive string comparison; a null id matches
        /// nothing, because CompareTo(null) is nonzero.
        /// </summary>
        public bool IsFound(string id)
        {
            lock (_lock)
            {
                foreach (string s in _found)
                    if (s.CompareTo(id) == 0)
                        return true;
            }
            return false;
        }
        /// <summary>
        /// Does not check for duplicates, so the same ID can be stored more than once.
        /// </summary>
        public void AddID(string id)
        {
            lock (_lock)
            {
                _found.Add(id);
            }
        }
        public void RemoveID(string id)
        {
            // Null or empty IDs return before the lock is taken.
            if (id == null || id.Length == 0)
                return;
           
            lock (_lock)
            {
                // Keeps the last matching index, so when an ID is stored twice one call removes
                // only its later copy, and IsFound stays true.
                int index = -1;
                for (int i = 0; i < _found.Count; i++)
                    if (_found[i].CompareTo(id) == 0)
                        index = i;

                if (index >= 0)
                    _found.RemoveAt(index);
            }
        }
    }
}
