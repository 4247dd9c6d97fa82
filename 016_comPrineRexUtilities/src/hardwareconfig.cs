/*
 * Loads hardware settings once, in the constructor, from two optional INI-style text files in the
 * application folder, and exposes them as read-only properties. The first pass reads hardware.ini,
 * or hardware_sm.ini on a matching platform and brand, for ports, sensor ids, battery and device
 * settings. The second pass reads device.ini for the voltage offset and GPIO map version. Each
 * line is split on '=' into a lower-cased key and value, and the value is split again on commas so
 * list keys can add several entries. A missing file leaves the field defaults in place, and for
 * single-valued keys a later line overwrites an earlier one.
 */
using System;
using System.IO;
using System.Collections;
using System.Windows.Forms;

namespace com.PrineRex.Utilities
{
	public class HardwareConfig
	{
		/// <summary>
		/// Auto is the default because it is the enum's zero value. The constructor switches to
		/// Specific once any port has been recorded.
		/// </summary>
		public enum PortMode { Auto, Specific };
		public enum BatteryTypes { LeadAcid, System, NotConnected, AdvancedSenseStandard, AdvancedSensePRO};
		public enum DeviceType { Unknown, PC, WinMobile, AdvancedSense_MARKI, WolfPack_MARKI, AdvancedSense_PRO_BE, WolfPack_MARKII, };
	
		private PortMode _portmode;
		/// <summary>
		/// _ports holds every configured port number as boxed ints. _export is the subset tagged
		/// with "ex", so every entry in it also appears in _ports.
		/// </summary>
		private ArrayList _ports = new ArrayList();
		private ArrayList _ids = new ArrayList();
		private ArrayList _export = new ArrayList();
		private BatteryTypes _BatteryType = BatteryTypes.System;
		private bool _av101;
		private string _serialportdrivers = "";
		private bool _portsharing = true;
		/// <summary>
		/// Left at Unknown, the enum's zero value, when no device key matches.
		/// </summary>
		private DeviceType _device;
		private int _gpiomapvers = 2;
		/// <summary>
		/// These are the defaults used when a key is absent or its value fails to parse. Parse
		/// errors are swallowed and the field keeps this value, and -1 marks a voltage or single
		/// port that was not set.
		/// </summary>
		private double _batteryvoltageoffset = 0;
		private int _addsingleport = -1;
        private int _batteryshutdownpercentoverride = 10;
        private int _batterywarningpercentoverride = 15;
        private double _batterylowvoltage = -1;
        private double _batterycriticalvoltage = -1;

		enum HardwareFileType { Hardware, DeviceSpecific};

		public HardwareConfig()
		{
			// Both files are read in sequence. Each file's keys are handled only in its own pass,
			// so neither file overrides the other.
			HardwareFileType[] types = new HardwareFileType[]{HardwareFileType.Hardware, HardwareFileType.DeviceSpecific};
			foreach(HardwareFileType hft in types)
			{
				WolfPaths paths = new WolfPaths();
				string FILE = "";
				if(hft == HardwareFileType.Hardware)
				{
					FILE = paths.ApplicationFolder + "hardware.ini";
				}
				if(hft == HardwareFileType.DeviceSpecific)
				{
					FILE = paths.ApplicationFolder + "device.ini";
				}
				// On this platform and brand the hardware pass reads hardware_sm.ini instead of
				// hardware.ini. device.ini is unaffected.
				if(hft == HardwareFileType.Hardware && GarreLioPlatform.Platform == Platform.WinMobile && GarreLioPlatform.Brand == Brand.SmartMedic)
				{
					FILE = paths.ApplicationFolder + "hardware_sm.ini";
				}
				if(File.Exists(FILE))
				{
					string[] lines = FileRelated.ReadTextFile(FILE);
					foreach(string line in lines)
					{
						// Lines beginning with "--" are comments. A line with no '=' or with more
						// than one gives a split length other than 2 and is ignored.
						if(line.StartsWith("--") == false)
						{
							string[] split = line.Split('=');
							if(split.Length == 2)
							{
								string key = split[0].ToLower().Trim();
								// Key and value are both lower-cased, so all matching below is
								// case-insensitive. value_all keeps the whole right-hand side for
								// single-valued keys.
								string value_all = split[1].ToLower().Trim();
								string[] value_split = value_all.Split(',');
								// Every key test runs once per comma-separated value.
								// Single-valued keys that read value_all are therefore just
								// assigned the same result again.
								foreach(string value in value_split)
								{
									if(hft == HardwareFileType.Hardware)
									{
                                        // The key matches by substring, so any key containing
                                        // "ports" qualifies. An "ex" marker in the value is cut
                                        // out: "ex3" becomes 3 and goes into both lists, while "4"
                                        // goes into the port list only. Zero or negative numbers
                                        // are dropped, and a non-numeric value makes Int32.Parse
                                        // throw out of the constructor.
                                        if(key.IndexOf("ports")>=0)
                                        {
                                            int exindex = value.IndexOf("ex");
                                            if(exindex >= 0)
                                            {
                                                int num = Int32.Parse(value.Remove(exindex,2));
                                                if(num > 0)
                                                {
                                                    _ports.Add(num);
                                                    _export.Add(num);
                                                }
                                            }
                                            else
                                            {
                                                int num = Int32.Parse(value);
                                                if(num > 0)
                                                {
                                                    _ports.Add(num);
                                                }
                                            }
                                        }
						                // Named groups expand to fixed id sets: "ds1" adds 1 to 5,
						                // "ds2" adds 13 to 25, "internaldp" or "av101" adds 11,
						                // and "asrh2" adds 9. Anything else must parse as an
						                // integer, so "ids=ds1,11" adds 1, 2, 3, 4, 5 and 11.
						                // Duplicates are kept.
						                if(key.IndexOf("ids")>=0)  
						                {
                                            bool found = false;
                                            if(value.ToUpper().CompareTo("DS1") == 0) 
                                            {
                                                for(int i=1;i<=5;i++) 
                                                {
                                                    _ids.Add(i);
                                                }
                                                found = true;
                                            }
                                            if(value.ToUpper().CompareTo("DS2") == 0) 
                                            {
                                                for(int i=13;i<=25;i++) 
                                                {
                                                    _ids.Add(i);
                                                }
                                                found = true;
                                            }
                                            if(value.ToUpper().CompareTo("INTERNALDP") == 0 || value.ToUpper().CompareTo("AV101") == 0) 
                                            {
                                                _ids.Add(11);
                                                found = true;
                                            }
                                            if(value.ToUpper().CompareTo("ASRH2") == 0) 
                                            {
                                                _ids.Add(9);
                                                found = true;
                                            }
                                            if(found == false)
                                            {
                                                int num = Int32.Parse(value);
                                                _ids.Add(num); 
                                            }
						                }
						                // The tests run in order and a later match wins.
						                // "advancedsensepro" contains "advanced", so it first sets
						                // AdvancedSenseStandard and then AdvancedSensePRO. A value
						                // that matches nothing leaves the previous type.
						                if(key.IndexOf("batterytype")==0)
						                {
							                if(value_all.IndexOf("lead") >= 0)
							                {
                                                _BatteryType = BatteryTypes.LeadAcid;
							                }
							                if(value_all.IndexOf("system") >= 0)
							                {
                                                _BatteryType = BatteryTypes.System;
							                }
							                if(value_all.IndexOf("not") >= 0)
							                {
                                                _BatteryType = BatteryTypes.NotConnected;
							                }
							                if(value_all.IndexOf("advanced") >= 0)
							                {
                                                _BatteryType = BatteryTypes.AdvancedSenseStandard;
							                }
							                if(value_all.IndexOf("advancedsensepro") >= 0)
							                {
                                                _BatteryType = BatteryTypes.AdvancedSensePRO;
							                }
						                }
						                // A non-integer value is ignored and -1 stays.
						                if(key.IndexOf("addsingleport") >= 0)
						                {
							                try{
								                _addsingleport = Int32.Parse(value_all);
							                }
							                catch{}
						                }
						                // Later matches override earlier ones. "advancedsensebe"
						                // first matches "advancedsense" and sets
						                // AdvancedSense_MARKI, then matches "advancedsensebe" and
						                // ends as AdvancedSense_PRO_BE.
						                if(key.IndexOf("device")==0)
						                {
							                if(value_all.IndexOf("pc") == 0 ||
								                value_all.IndexOf("lap") == 0)
							                {
                                                _device = DeviceType.PC;
							                }
							                if(value_all.IndexOf("winmobile") == 0)
							                {
                                                _device = DeviceType.WinMobile;
							                }
							                if(value_all.IndexOf("wolfpack")==0)
							                {
                                                _device = DeviceType.WolfPack_MARKI;
							                }
							                if(value_all.IndexOf("advsense")==0 || value_all.IndexOf("advancedsense")>=0)
							                {
                                                _device = DeviceType.AdvancedSense_MARKI;
							                }
							                if(value_all.IndexOf("advancedsensepro")>=0)
							                {
                                                _device = DeviceType.AdvancedSense_PRO_BE;
							                }
							                if(value_all.IndexOf("advancedsensebe")>=0)
							                {
                                                _device = DeviceType.AdvancedSense_PRO_BE;
							                }
						                }
                                        if (key.IndexOf("batterywarningpercentoverride") == 0)
                                        {
                                            try{
                                                _batterywarningpercentoverride = Int32.Parse(value_all);
                                            }
                                            catch{}
                                        }
                                        if (key.IndexOf("batteryshutdownpercentoverride") == 0)
                                        {
                                            try{
                                                _batteryshutdownpercentoverride = Int32.Parse(value_all);
                                            }
                                            catch{}
                                        }
                                        // Voltages are parsed with Parser.AutoSenseDouble. If
                                        // parsing fails, the -1 default stays.
                                        if (key.IndexOf("batterycriticalvoltage") == 0)
                                        {
                                            try{
                                                _batterycriticalvoltage = Parser.AutoSenseDouble(value_all);
                                            }
                                            catch{}
                                        }
                                        if (key.IndexOf("batterylowvoltage") == 0)
                                        {
                                            try{
                                                _batterylowvoltage = Parser.AutoSenseDouble(value_all);
                                            }
                                            catch{}
                                        }

						                // Either spelling of the key stores the raw lower-cased
						                // value string.
						                if(key.IndexOf("serialportdrivers")==0 || key.IndexOf("serialdrivers")==0)
						                {
							                try{
								                _serialportdrivers = value_all;
							                }
							                catch{}
						                }
						                // Boolean.Parse accepts "true" or "false" in any case. Any
						                // other text leaves port sharing on.
						                if(key.IndexOf("sharecoms")==0)
						                {
							                try{
								                _portsharing = Boolean.Parse(value_all);
							                }
							                catch{}
						                }
					                }
					                // device.ini supplies only these two keys. Hardware keys found
					                // there are ignored, and these keys are ignored in
					                // hardware.ini.
					                if(hft == HardwareFileType.DeviceSpecific)
					                {
						                if(key.IndexOf("batteryvoltageoffset")==0)
						                {
							                try{
								                _batteryvoltageoffset = Parser.AutoSenseDouble(value_all);
							                }
							                catch{}
						                }
						                if(key.IndexOf("gpiomapvers")==0)
						                {
							                try{
								                _gpiomapvers = Int32.Parse(value_all);
							                }
							                catch{}
						                }
					                }
				                }
			                }
		                }
		                // Runs after every line. Once a port has been recorded the mode stays
		                // Specific, and with no ports it remains Auto.
		                if(_ports.Count > 0)
		                {
			                _portmode = PortMode.Specific;
		                }
	                }
                }
            }
        }

		public PortMode Mode
		{
			get
			{
				return _portmode;
			}
		}

		/// <summary>
		/// Returns null rather than an empty array when the mode is Auto or no ports were read, so
		/// callers must test for null.
		/// </summary>
		public int[] PortList
		{
			get
			{
				if(_portmode == PortMode.Auto)
				{
					return null;
				}
				if(_ports.Count == 0)
				{
					return null;
				}
				int[] ports = new int[_ports.Count];
				for(int i=0;i<_ports.Count;i++)
				{
					ports[i] = (int)_ports[i];
				}

				return ports;
			}
		}

		/// <summary>
		/// Returns null when no ids were read, unlike ExPortList.
		/// </summary>
		public int[] IDList
		{
			get
			{
				if(_ids.Count == 0)
				{
					return null;
				}
				int[] ids = new int[_ids.Count];
				for(int i=0;i<_ids.Count;i++)
				{
					ids[i] = (int)_ids[i];
				}
				return ids;
			}
		}

		/// <summary>
		/// Always returns an array, which is empty when no port carried the "ex" tag.
		/// </summary>
		public int[] ExPortList
		{
			get
			{
				int[] exports = new int[_export.Count];
				for(int i=0;i<_export.Count;i++)
				{
					exports[i] = (int)_export[i];
				}
				return exports;
			}
		}

		/// <summary>
		/// Scans the external ports in order and returns false when none are configured.
		/// </summary>
		public bool IsAnExteralPort(int p)
		{
			if(_export == null)
			{
				return false;
			}
			if(_export.Count == 0)
			{
				return false;
			}
			foreach(int ep in _export)
			{
				if(p == ep)
				{
					return true;
				}
			}
			return false;
		}

		/// <summary>
		/// Derived from the id list, not stored. It is true when id 11 was added by "internaldp",
		/// "av101" or a literal 11.
		/// </summary>
		public bool AV101
		{
			get
			{
				return _ids.Contains(11);
			}
		}
		public BatteryTypes BatteryType
		{
			get
			{
				return _BatteryType;
			}
		}
		public DeviceType Device
		{
			get
			{
				return _device;
			}
		}
		public double BatteryVoltageOffset
		{
			get
			{
				return _batteryvoltageoffset;
			}
		}
		public string SerialPortDrivers
		{
			get
			{
				return _serialportdrivers;
			}
		}
		public bool PortSharing
		{
			get
			{
				return _portsharing;
			}
		}

		public int GPIOMapVers
		{
			get
			{
				return _gpiomapvers;
			}

		}

		public int AddSinglePort
		{
			get
			{
				return _addsingleport;
			}
		}

        /// <summary>
        /// Percent thresholds default to 10 for shutdown and 15 for warning unless hardware.ini
        /// overrides them.
        /// </summary>
        public int BatteryShutDownPercentOverride
        {
            get
            {
                return _batteryshutdownpercentoverride;
            }
        }
        public int BatteryWarningPercentOverride
        {
            get
            {
                return _batterywarningpercentoverride;
            }
        }
        public double BatteryCriticalVoltage
        {
            get
            {
                return _batterycriticalvoltage;
            }
        }
        public double BatteryLowVoltage
        {
            get
            {
                return _batterylowvoltage;
            }
        }

	}
}
