using System;
using System.Collections;
using System.Drawing;
using System.Globalization;
using com.PrineRex.Utilities;
using com.PrineRex.Shared.Location;

namespace com.PrineRex.Shared.Sensors
{
	/// <summary>A colour the user picked for a sensor (usersensorcolors.xml).</summary>
	public class UserSensorColor
	{
		public int sensor = -1;
		public string sensorname = "";
		public string colorname = "";
		public string colordata = "";
		public Color color = Color.Black;
		public bool isvalid = false;
	}

	/// <summary>The folder that holds sensorcodes.xml, unitcodes.xml and usersensorcolors.xml (setting "Directory:Sensors").</summary>
	public class SensorListPath
	{
		public static string GetPath()
		{
			string path = (string)RegistryRelated.GetRENTALIXRegistryItem("Directory:Sensors", DirectoryRelated.GetAppFolder(false, "SENSORS"));
			if (!path.EndsWith(@"\")) path += @"\";
			return path;
		}
	}

	/// <summary>
	/// Sensor codes, names, aliases and colours, from the sensor list (SensorsList). A code may
	/// carry its probe in the bits above the low 16 (EncodeSensorCode); NormalizeSensorCode drops it.
	/// </summary>
	public class Sensors
	{
		public const int UNKNOWNSENSOR = 9000;
		SensorUnitLookupTable _sensors = new SensorUnitLookupTable();
		ArrayList _akaaliases = new ArrayList();
		ArrayList _akacodes = new ArrayList();
		Hashtable _colorsXML = new Hashtable();
		Hashtable _colorsUSER = new Hashtable();

		public Sensors() : this(new SensorsList(SensorListPath.GetPath())) { }

		public Sensors(SensorsList list)
		{
			list.CloneToSensors(ref _sensors, ref _akaaliases, ref _akacodes, ref _colorsXML, ref _colorsUSER);
		}

		public string[] SensorNames { get { return _sensors.Names; } }
		public int[] SensorCodes { get { return _sensors.Codes; } }

		/// <summary>The sensor's name; "" when the code is not in the list.</summary>
		public string LookupSensorName(int code)
		{
			SensorUnitLookupObject o = _sensors.FindByCode(NormalizeSensorCode(code));
			return o == null ? "" : o.Name;
		}

		/// <summary>The shortest of the sensor's name and its aliases (e.g. "CO2").</summary>
		public string LookupShortSensorName(int code)
		{
			int norm = NormalizeSensorCode(code);
			string name = LookupSensorName(norm);
			for (int i = 0; i < _akacodes.Count; i++)
			{
				string a = ((string)_akaaliases[i]).Trim();
				if (int.Parse((string)_akacodes[i]) == norm && a.Length > 0 && (name.Length == 0 || a.Length < name.Length))
					name = a;
			}
			return name;
		}

		/// <summary>The code of the sensor with this name (any case); -1 when none.</summary>
		public int LookupSensorCode(string name)
		{
			if (name == null) return -1;
			SensorUnitLookupObject o = _sensors.FindByName(name.Trim(), true);
			return o == null ? -1 : o.Code;
		}

		/// <summary>The code of the sensor that has this alias (any case); -1 when none.</summary>
		public int LookupSensorAlias(string alias)
		{
			if (alias == null) return -1;
			for (int i = 0; i < _akaaliases.Count; i++)
				if (string.Compare(((string)_akaaliases[i]).Trim(), alias.Trim(), true) == 0)
					return int.Parse((string)_akacodes[i]);
			return -1;
		}

		/// <summary>The user's colour for the sensor, else the list's; Black when it has none.</summary>
		public Color GetSensorColor(int code, bool listonly)
		{
			int norm = NormalizeSensorCode(code);
			UserSensorColor usc = _colorsUSER[norm] as UserSensorColor;
			if (!listonly && usc != null && usc.isvalid) return usc.color;
			if (_colorsXML[norm] != null) return (Color)_colorsXML[norm];
			return Color.Black;
		}

		/// <summary>The value with the sensor's decimal places (one more when precise is set).</summary>
		public string FormatValBasedOnSensor(double value, int code, bool precise)
		{
			return value.ToString("N" + (DPsForSensor(code, -1) + (precise ? 1 : 0)));
		}

		public static int NormalizeSensorCode(int code)
		{
			return code < 0 ? code : (code & 0xFFFF);
		}

		public static int EncodeSensorCode(int sensorid, int probeid)
		{
			return (probeid << 16) | (sensorid & 0xFFFF);
		}

		/// <summary>A column name without its probe serial "(...)", duplicate marks "~" and extra spaces.</summary>
		public static string NormalizeSensorName(string name)
		{
			if (name == null) return "";
			string n = name.Replace("~", "");
			int p = n.IndexOf(" (");
			if (p > 0 && n.EndsWith(")")) n = n.Substring(0, p);
			return string.Join(" ", n.Split(new char[] { ' ' }, StringSplitOptions.RemoveEmptyEntries));
		}

		/// <summary>Decimal places for a reading of the sensor.</summary>
		public static int DPsForSensor(int code, int unit)
		{
			if (IsCO2(code) || IsParticleCount(code)) return 0;
			if (IsTemperature(code) || IsHCHO(code)) return 1;
			return 2;
		}

		static Sensors _list;
		static string _listpath;
		/// <summary>The sensor's name in the list at SensorListPath (reloaded when the path changes), lower case.</summary>
		static string NameOf(int code)
		{
			try
			{
				string path = SensorListPath.GetPath();
				if (_list == null || _listpath != path) { _list = new Sensors(new SensorsList(path)); _listpath = path; }
				return _list.LookupSensorName(code).ToLower(CultureInfo.InvariantCulture);
			}
			catch { return ""; }
		}

		static bool NameHas(int code, params string[] parts)
		{
			string n = " " + NameOf(code) + " ";
			foreach (string p in parts)
				if (n.Contains(p)) return true;
			return false;
		}

		static bool Is(int code, params int[] codes)
		{
			return Array.IndexOf(codes, NormalizeSensorCode(code)) >= 0;
		}

		public static bool IsCO2(int code) { return NameHas(code, "co2", "carbon dioxide"); }
		public static bool IsCO2Parameter(int code) { return IsCO2(code); }
		public static bool IsTemperature(int code) { return Is(code, 0, 2, 11, 141, 142, 143, 144) || NameHas(code, "temp"); }
		public static bool IsReferenceTemperature(int code) { return IsTemperature(code) && NameHas(code, "ref"); }
		public static bool IsDifferentialTemperature(int code) { return IsTemperature(code) && NameHas(code, "diff", "delta"); }
		public static bool IsAirVelocity(int code) { return Is(code, 5) || NameHas(code, "velocity", "air speed"); }
		public static bool IsBarometricPressure(int code) { return Is(code, 8, 9, 10) || NameHas(code, "barometric"); }
		public static bool IsDifferentialPressure(int code) { return Is(code, 12, 17) || NameHas(code, "differential pressure", "diff pressure"); }
		public static bool IsParticleCount(int code) { return NameHas(code, "particle count", " pc "); }
		public static bool IsParticleMass(int code) { return Is(code, 166, 169) || NameHas(code, "pm1", "pm2", "pm4", "pm10", "particle mass"); }
		public static bool IsHCHO(int code) { return Is(code, 171) || NameHas(code, "hcho", "formaldehyde"); }
		public static bool IsPID(int code) { return NameHas(code, "pid", "voc"); }
		public static bool IsGPS(int code) { return NameHas(code, "gps", "latitude", "longitude", "altitude"); }
		/// <summary>Electrochemical gas sensors.</summary>
		public static bool IsEC(int code)
		{
			return Is(code, 3, 18, 72, 88, 114) || NameHas(code, " co ", " no2 ", " no ", " so2 ", " h2s ", " o3 ", " nh3 ", " hcn ", " cl2 ", " o2 ", "ozone", "carbon monoxide");
		}
	}

	/// <summary>Unit codes and names, from unitcodes.xml in the sensor list folder (elements with num and name).</summary>
	public class Units
	{
		SensorUnitLookupTable _units = new SensorUnitLookupTable();

		public Units() : this(SensorListPath.GetPath()) { }

		public Units(string path)
		{
			try
			{
				System.Xml.XmlDocument doc = new System.Xml.XmlDocument();
				doc.Load(path + "unitcodes.xml");
				foreach (System.Xml.XmlNode n in doc.DocumentElement.ChildNodes)
				{
					System.Xml.XmlElement e = n as System.Xml.XmlElement;
					if (e != null) _units.AddAsStrings(e.GetAttribute("num"), e.GetAttribute("name"));
				}
			}
			catch { }
		}

		public string[] UnitNames { get { return _units.Names; } }

		/// <summary>The unit's name; "" when the code is not in the list.</summary>
		public string LookupUnitName(int code)
		{
			SensorUnitLookupObject o = _units.FindByCode(code);
			return o == null ? "" : o.Name;
		}

		/// <summary>The code of the unit with this name (exact, then any case); -1 when none.</summary>
		public int LookupUnitCode(string name)
		{
			if (name == null) return -1;
			SensorUnitLookupObject o = _units.FindByName(name.Trim(), false) ?? _units.FindByName(name.Trim(), true);
			return o == null ? -1 : o.Code;
		}
	}

	/// <summary>The unit list under the name 002 uses.</summary>
	public class GWL_Units : Units { }

	/// <summary>Reading numbers written by WolfCore (en-US) or by hand, and formatting them.</summary>
	public class DoubleHelper
	{
		/// <summary>The value that marks a reading as missing (N/A, ---, unparsable).</summary>
		public const double ERRORVALUE = -666666.66;

		public static double SafeToWolfCoreDouble(string s)
		{
			if (s == null) return ERRORVALUE;
			return LJHFileLocation.SafeToDouble(s);
		}

		public static double SafeToAutoDouble(string s)
		{
			try { return Parser.AutoSenseDouble(s.Trim()); }
			catch { return ERRORVALUE; }
		}

		public static bool IsValidNumber(double d)
		{
			return !(double.IsNaN(d) || double.IsInfinity(d) || d == ERRORVALUE || d == double.MinValue || d == double.MaxValue);
		}

		public static string FormatGarreLioDouble(double d, string format)
		{
			if (!IsValidNumber(d)) return "N/A";
			return d.ToString(string.IsNullOrEmpty(format) ? "N2" : format);
		}

		public static string FormatGarreLioDouble(double d, string format, int sensor)
		{
			if (Sensors.IsHCHO(sensor)) return FormatHCHODouble(d);
			return FormatGarreLioDouble(d, format);
		}

		/// <summary>HCHO in ppb: readings at or below the 10 ppb detection limit show as "&lt;10".</summary>
		public static string FormatHCHODouble(double d)
		{
			if (!IsValidNumber(d)) return "N/A";
			if (d <= 10) return "<10";
			return d.ToString("N0");
		}
	}
}
