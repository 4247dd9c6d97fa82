/*
 * Base class for settings stored as values under one subsystem key in the current-user registry.
 * Every read or write opens the key afresh through GetKey, which creates any missing level of the
 * path, and disposes it afterwards. Failures are swallowed, and reads fall back to the caller's
 * default. Helpers layer booleans, doubles, dates and encrypted strings on plain values. The
 * protected Save and Load turn a subsystem's values into a Sub element of an XML document and
 * back.
 */
using System;
using System.Xml;
using Microsoft.Win32;

namespace com.PrineRex.Utilities
{
	/// <summary>
	/// Summary description for WolfRegistry.
	/// </summary>
	public class WolfRegistry 
	{
	
		/// <summary>
		/// Subsystem key names; the logger, probe and path classes pass the same strings as
		/// literals to the constructor.
		/// </summary>
		public const string	key_ui  = "UI";
		public const string	key_debug  = "Debug";
		public const string key_hardware= "Hardware";
		public const string key_logger = "Logger";
		public const string key_probe = "Probe";
		public const string key_icons = "Icons";
		public const string key_analysis = "Analysis";
		public const string key_battery = "Battery";
		public const string key_uev = "UserEnvironmentValues";
		public const string key_calibration = "Calibration";
		public const string key_alarms = "Alarms";
		public const string key_alarmsettings = "AlarmSettings";
		public const string key_os ="OS";
		public const string key_themes = "Themes";
		public const string key_dontshows = "DontShows";
		public const string key_prinerexlive = "PrineRexLive";
		public const string key_loggerpolice = "LoggerPolice";
		public const string key_application = "Application";
		public const string key_tiles = "Tiles";
		public const string key_camera = "Camera";
		public const string key_oem = "OEM";
		public const string key_json = "JSON";
		public const string key_thingspeak = "ThingSpeak";
		public const string key_dsii = "DSII";
		public const string key_wolfflow = "WolfFlow";
		// UI
	
		public const string oemvendorid = "OEMVendorID";
		public const string oemchangeunitsallowed = "OEMchangeunitsallowed";
		public const string oemsensortipsallowed = "OEMsensortipsallowed";
		public const string oemsetalarmsallowed = "OEMsetalarmsallowed";
		public const string oemdisableparamallowed = "OEMdisableparamallowed";
		public const string oempopupmenuallowed = "OEMpopupmenuallowed";

		public const string locked = "locked";
		public const string displaylocked = "displaylocked";
		public const string lockdisplay = "lockdisplay";
		public const string noclampduringstabilization = "noclampduringstabilization";
		public const string bypasszeroclamping = "bypasszeroclamping";
		public const string bypasslodclamping = "bypasslodclampingv2";
		public const string gwlprocessid = "GWL_ProcessID";
		public const string gwllastsync = "LastSync";
		public const string gwlsystemenabled_depreciated= "gwlsystemenabled";
		public const string systemenabled = "systemenabled";
		public const string gwluseremail = "gwluseremail";
		public const string wificardinstalled = "wificardinstalled";
		public const string gwlsyncversion = "gwlsyncversion";
		public const string deviceid = "deviceid";
		public const string devicename = "devicename";
		public const string lastresult = "lastresult";
		public const string flush = "flush";
		public const string ftpfrequencysecs = "ftpfrequencysecs";
		public const string gwlregistered = "GWL_REG";
		public const string gwlliveandremote = "gwlliveandremote";
		public const string gwlloggerstatus = "gwlloggerstatus";
		public const string gwlloggerbattery = "gwlloggerbattery";
		public const string gwltargeturl = "targetURL";
		public const string gwllocationtagmode = "locationtagmode";
		public const string gwlcustomtag = "customtag";
		

		public const string enabled = "Enabled";
		public const string disclaimer = "Disclaimer";	//deprecated
		public const string PID = "PID";
		public const string memory = "memory";
		public const string language = "Language";
		public const string menufontsize = "MenuFontSize";
		
		public const string shortchemnames = "ShortChemNames";
		
		//Debug
		public const string debuglogging = "DebugLogging";
		public const string debugmemory = "DebugMemory";

		public const string fanstate = "FanState";
		public const string wificardstate = "WifiCardState";
		public const string bluetoothcardstate = "BluetoothCardState";
		public const string wifibtpower = "wifibtpower";
		
		public const string lookforBTprobes = "lookforBTprobes";

		public const string autopowerdown = "autopowerdown";

		public const string scan_ds1 = "SCAN_DS1";
		public const string scan_ds2 = "SCAN_DS2";
		public const string scan_av101 = "SCAN_AV101";
		public const string scan_fm801 = "SCAN_FM801";
		public const string scan_pc3016 = "SCAN_PC3016";
		public const string scan_pc4000 = "SCAN_PC4000";
		public const string scan_BLE = "SCAN_BLE";
		public const string scan_asrh2 = "SCAN_ASRH2";
		public const string scan_BLEENABLED = "BLE_ENABLED";
		
		public const string probepowering = "ProbePowering";
		public const string drawpadx = "drawpadx";
		public const string drawpady = "drawpady";

		public const string showfeatureinfoondate = "fshoweatureinfoondate";
		public const string lasttip = "lasttip";
		public const string vcmode = "vcmode";
		public const string batteryrecoverymode = "batteryrecoverymode";
		public const string logbuttonenabled = "logbuttonenabled";

		//UserReadDefaults
		public const string userreadlabel = "UserReadLabel";
		public const string userreadval = "UserReadVal";
		public const string userreadunits = "UserReadUnits";

		public const string temperature = "temperature";
		public const string humidity = "humidity";
		public const string barometric = "barometric";
		public const string hudbackground = "hudbackground";
		public const string livebackground = "livebackground";
		public const string alignment = "alignment";	// 0 is horzontal, 1 is vertical
		public const string bigfonts = "bigfonts";
		public const string showfieldforms = "showfieldforms";
		public const string autonamemode = "autonamemode";
		public const string endpoint = "Endpoint";
		public const string ftplocation = "FTPLocation";
        public const string syncrtc = "syncrtc";//1 =sync: 0= don't

	
		public const int default_probepowering = 1;

		/// <summary>
		/// Values live under HKCU\SOFTWARE\PrineRex\&lt;program key&gt;\&lt;subsystem&gt;. The
		/// program key is GarreLio20XX unless OverrideKey sets another, and each derived settings
		/// class passes its own subsystem name.
		/// </summary>
		protected string		_subsystem = "DefaultSettings";
		protected string		_PROGRAMKEY = "";	//overrides the subname from default (usually Garrelio)


		public WolfRegistry(string subsystem)
		{
			_subsystem = subsystem;
		 
		}
		/// <summary>
		/// Write-only. A non-empty value replaces the default program key in the path that GetKey
		/// builds.
		/// </summary>
		public string OverrideKey
		{
			set{_PROGRAMKEY = value;}
		}
		/// <summary>
		/// Doubles are stored as text. An empty or missing value, or one that Parser.WolfCoreDouble
		/// fails on, gives def, and a missing value is first created as an empty string by the
		/// read. For example, WriteRegistryDouble of 2.5 stores "2.5", which reads back as 2.5.
		/// </summary>
		public double GetRegistryDouble(string name, double def)
		{
			string temp = (string)GetRegistryItem(name, "");
			if(temp.Length >0)
			{
				try
				{
					return Parser.WolfCoreDouble(temp);
				}
				catch
				{return def;}
			}
			return def; // no previous, so return default
		}
		/// <summary>
		/// On a missing value, def is written back so later reads find it. If the key cannot be
		/// opened, or any call throws, def is returned and nothing is written.
		/// </summary>
		public object GetRegistryItem(string name, object def)
		{
			try
			{
				using(RegistryKey	key = GetKey())
				if(key!=null)
				{
					object item = key.GetValue(name);
					if(item==null)
					{
						key.SetValue(name, def);
						return def;
					}
					return item;
				}
				return def;
			}
			catch
			{}
			return def;
		}
		/// <summary>
		/// Stores true as 1 and false as 0 through the object overload, where SetValue keeps an int
		/// as a DWORD.
		/// </summary>
		public void WriteRegistryItem(string name, bool val)
		{
			int writeval = 0;
			if(val)writeval = 1;
			WriteRegistryItem(name, writeval);
		}
		/// <summary>
		/// The default goes in as 1 or 0, and any stored integer above zero means true. The cast
		/// needs a DWORD value.
		/// </summary>
		public bool GetRegistryBool(string name, bool def)
		{
			int val = 0;
			if(def)val = 1;
			return (((int)GetRegistryItem(name,val))>0);
		}
		public void WriteRegistryItem(string name, object val)
		{
			try
			{
				using(RegistryKey	key = GetKey())
				if(key!=null)
				{
					key.SetValue(name, val);
				}	
			}
			catch
			{}
		}
		public void WriteRegistryDouble(string name, double d)
		{
			try
			{
				using(RegistryKey	key = GetKey())
				if(key!=null)
				{
					// Written as a string formatted with Parser._USculture, so the text is the
					// same under any current culture.
					string temp = d.ToString(Parser._USculture);
					key.SetValue(name, temp);
				}	
			}
			catch
			{}
		}
		public void WriteRegistryDate(string name, DateTime d)
		{
			try
			{
				// Stored as an OLE Automation date number, which ReadRegistryDate gets back
				// through GetRegistryDouble.
				WriteRegistryDouble(name, d.ToOADate());
			}
			catch
			{}
		}
		public DateTime ReadRegistryDate(string name, DateTime def)
		{
			try
			{
				// The value -999.9 stands for a missing or unreadable value. It, and any stored
				// number at or below zero, returns def.
				double val = GetRegistryDouble(name, -999.9);
				if(val<=0)return def;
				return DateTime.FromOADate(val);
			}
			catch
			{}
			return def;
		}
		public void WriteEncryptedRegistryItem(string name, string value)
		{
			// Encrypts with SecureData and a fixed key string, then stores the result as a string
			// value.
			string encrypted = SecureData.EncryptData(value,"ENCRYPTION_KEY_PLACEHOLDER");
			WriteRegistryItem(name, encrypted);
		}
		public string GetEncryptedRegistryItem(string name, string def)
		{
			try
			{
				string temp = "";
				string encrypted = (string)GetRegistryItem(name,temp);
				
				// A missing value is created empty and returns def; a decryption failure also
				// returns def.
				if(encrypted.Length==0)return def;
				return SecureData.DecryptData(encrypted,"ENCRYPTION_KEY_PLACEHOLDER");
			}
			catch
			{ return def; }
		}
		/// <summary>
		/// Returns the value names in the subsystem key, not subkey names, or null when the key
		/// cannot be opened.
		/// </summary>
		public string[] GetSubEntries()
		{

			
			using(RegistryKey	key = GetKey())
			if(key!=null)
			{
				return key.GetValueNames();
			}
			return null;
			
		}
		/// <summary>
		/// Returns a writable subsystem key that the caller must dispose, or null on any failure.
		/// It walks SOFTWARE, then the vendor key, then the program key (OverrideKey or the
		/// default), then _subsystem. Each missing level is created and then reopened writable,
		/// because the key CreateSubKey returns is closed at once.
		/// </summary>
		protected RegistryKey GetKey()
		{
			try
			{

				RegistryKey key1  = Registry.CurrentUser.OpenSubKey("SOFTWARE", true);
				RegistryKey key2 = key1.OpenSubKey("PrineRex", true);				
				if(key2 == null)
				{
					key1.CreateSubKey("PrineRex").Close();
					key2 = key1.OpenSubKey("PrineRex", true);
				}

				RegistryKey key3=null;
				if(_PROGRAMKEY.Length>0)
				{
					key3 = key2.OpenSubKey(_PROGRAMKEY, true);
					if(key3==null)
					{
						key2.CreateSubKey(_PROGRAMKEY).Close();
						key3 = key2.OpenSubKey(_PROGRAMKEY, true);	
					}
				}
				else
				{
					key3 = key2.OpenSubKey("GarreLio20XX", true);
					if(key3 == null)
					{
						key2.CreateSubKey("GarreLio20XX").Close();
						key3 = key2.OpenSubKey("GarreLio20XX", true);
					}
				}

				RegistryKey key = key3.OpenSubKey(_subsystem, true);				
				if(key == null)
				{
					key3.CreateSubKey(_subsystem).Close();
					key = key3.OpenSubKey(_subsystem, true);
				}

				
				// Only the intermediate keys are closed; the subsystem key stays open for the
				// caller.
				key3.Close();
				key2.Close();
				key1.Close();
				return key;
			}
			catch
			{
				return null;
			}
		}
		/// <summary>
		/// Removes the whole WolfCore or GarreLio20XX tree under PrineRex, including every
		/// subsystem. Any failure, including a missing key, returns false.
		/// </summary>
		public static bool DestroyRegistry(bool wolfcore)
		{
			try
			{
				RegistryKey key = Registry.CurrentUser.OpenSubKey("SOFTWARE", true);
				key = key.OpenSubKey("PrineRex", true);
				
				if(wolfcore)key.DeleteSubKeyTree("WolfCore");
				else key.DeleteSubKeyTree("GarreLio20XX");
				
				return true;
			}
			catch{};
			return false;
		}
		/// <summary>
		/// Removes every value in the subsystem key but leaves its subkeys. Returns true once the
		/// key opens, even with no values, and false if it cannot be opened or a delete throws.
		/// </summary>
		public bool DeleteAllEntries()
		{
			try
			{
				using(RegistryKey key = GetKey())
				if(key!=null)
				{
					string[] names = key.GetValueNames();
					if(names!=null)
					{
						foreach(string name in names)
							key.DeleteValue(name, false);
						return true;
					}
				}
			}
			catch{};
			return false;
		}
		public bool DeleteEntry(string name)
		{
			try
			{
				using(RegistryKey key = GetKey())
				if(key!=null)
				{
					// DeleteValue is told not to throw on a missing value, so true is returned
					// whenever the key opens, including when name was absent.
					key.DeleteValue(name, false);
					return true;
				}
			}
			catch{};
			return false;
		}
		/// <summary>
		/// Checks only the default GarreLio20XX path and ignores OverrideKey. Unlike GetKey, it
		/// never creates anything.
		/// </summary>
		public bool TestForKey()
		{
			try
			{
				RegistryKey key1  = Registry.CurrentUser.OpenSubKey("SOFTWARE", true);
				RegistryKey key2 = key1.OpenSubKey("PrineRex", true);				
				// The levels are only opened, never created, and a missing SOFTWARE or vendor key
				// throws into the catch.
				RegistryKey key3 = key2.OpenSubKey("GarreLio20XX", true);
				if(key3==null)return false;
				RegistryKey key4 = key3.OpenSubKey(_subsystem, true);					
				if(key4 == null)return false;
				return true;
			}
			catch{return false;}
		}
		
		/// <summary>
		/// Appends one Sub element, named after the subsystem, to the document root, holding an
		/// Item element per entry with the value as its text. So {"A":"1"} under subsystem Probe
		/// gives &lt;Sub name="Probe"&gt;&lt;Item name="A"&gt;1&lt;/Item&gt;&lt;/Sub&gt;. The
		/// document must already have a root; otherwise the exception is swallowed and nothing is
		/// added.
		/// </summary>
		protected void Save(XmlDocument doc, System.Collections.Specialized.NameValueCollection nvc)
		{
			try
			{
				XmlElement sub = doc.CreateElement("Sub");	// create the sub element
				XmlAttribute subname = doc.CreateAttribute("name");
				subname.Value = _subsystem;
				sub.Attributes.Append(subname);
				foreach(string key in nvc.AllKeys)
				{
					XmlElement reg = doc.CreateElement("Item");	// create the sub element
					XmlAttribute name = doc.CreateAttribute("name");
					name.Value = key;
					reg.Attributes.Append(name);
					reg.InnerText = nvc[key];
					sub.AppendChild(reg);
				}
				doc.DocumentElement.AppendChild(sub);
			}
			catch{}	
		}
		protected System.Collections.Specialized.NameValueCollection Load( XmlDocument doc)
		{
			try
			{
				System.Collections.Specialized.NameValueCollection nvc = new System.Collections.Specialized.NameValueCollection();
				XmlNodeList nodes = doc.DocumentElement.ChildNodes;
				foreach(XmlNode sub in nodes)
				{
					// The name comparison ignores case, and every matching Sub contributes its
					// items. Any child without a name attribute throws, and the method returns
					// null.
					if(sub.Attributes["name"].Value.ToLower().CompareTo(_subsystem.ToLower())==0)
					{
						foreach(XmlNode reg in sub)
						{
							string name = reg.Attributes["name"].Value;
							string val = reg.InnerText;
							// NameValueCollection.Add joins a repeated name into a comma-separated
							// value, so duplicate items produce text like 1,2 that the callers'
							// int.Parse rejects.
							nvc.Add(name, val);
						
						}
					}
				}
				return nvc;
			}
			catch{}
			return null;
		}
		
	}
}
