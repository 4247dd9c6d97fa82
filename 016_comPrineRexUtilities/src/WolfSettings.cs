/*
 * Keeps per-user settings in the Windows registry, one subkey per subsystem, and can copy the
 * logger and probe settings to and from an XML file. WolfRegistry reopens, and if needed creates,
 * its subsystem key on every read or write. When a value is read that does not yet exist, the
 * default is written back, so reading also creates entries. WolfLoggerSettings and
 * WolfProbeSettings put typed properties over their subsystems and write them as name/value Item
 * elements under a Sub element. WolfSettings creates the XML root element and runs logger before
 * probe on both save and load. LocationSelectionInfo classifies one path as a site or a location.
 */
using System;
using System.Collections.Specialized;
using System.Xml;
using Microsoft.Win32;
using System.IO;
using System.Windows.Forms;

namespace com.PrineRex.Utilities
{
    /// <summary>
    /// Holds a single path; its kind is worked out from the path on each read and is never stored.
    /// </summary>
    public class LocationSelectionInfo
    {
        public LocationSelectionInfo()
        {
        }
        private String _path = "";
        public String Path
        {
            get { return _path; }
            set { _path = value; }
        }

        public enum SelectionType : int
        {
            Site, Location, None
        }
        /// <summary>
        /// A ".loc" found anywhere after the first character, ignoring case, means Location. For
        /// example, "C:\Site1\Room.loc" is a Location, "C:\Site1" is a Site and "" is None. A path
        /// that begins with ".loc" has index 0 and therefore counts as a Site.
        /// </summary>
        public SelectionType Type
        {
            get
            {
                if (_path.ToLower().IndexOf(".loc") > 0)
                    return SelectionType.Location;
                return (_path.Length > 0) ? SelectionType.Site : SelectionType.None;
            }
        }
        
        /// <summary>
        /// Compares paths with case ignored; because Type comes from the path, equal paths always
        /// have equal types. lsi must not be null, or the Type read throws.
        /// </summary>
        public Boolean IsEqual(LocationSelectionInfo lsi)
        {
            if (this.Type == lsi.Type && this.Path.ToLower().CompareTo(lsi.Path.ToLower()) == 0)
                return true;
            return false;
        }
        /// <summary>
        /// Only a Site yields a note path: a backslash is added if missing, then "site_note.loc".
        /// For example, "C:\Sites\A" gives "C:\Sites\A\site_note.loc". A Location or an empty path
        /// gives "". The result itself ends in .loc, so putting it in a LocationSelectionInfo makes
        /// it a Location.
        /// </summary>
        public String GetSiteNote()
        {
            if (Type == SelectionType.Site)
            {
                String path = Path;
                if (path.EndsWith("\\") == false)
                    path += "\\";

                path += "site_note.loc";
                return path;
            }
            return "";
        }
    }
    /// <summary>
    /// Values live under HKCU\SOFTWARE\PrineRex\&lt;program key&gt;\&lt;subsystem&gt;. The program
    /// key is OverrideKey when it is set, otherwise GarreLio20XX.
    /// </summary>
    public class WolfRegistry
    {
        /// <summary>
        /// The key_ constants are subsystem subkey names passed to the constructor. The constants
        /// after them are value names within a subsystem key.
        /// </summary>
        public const String key_ui = "UI";
        public const String key_debug = "Debug";
        public const String key_hardware = "Hardware";
        public const String key_logger = "Logger";
        public const String key_probe = "Probe";
        public const String key_icons = "Icons";
        public const String key_analysis = "Analysis";
        public const String key_battery = "Battery";
        public const String key_uev = "UserEnvironmentValues";
        public const String key_calibration = "Calibration";
        public const String key_alarms = "Alarms";
        public const String key_alarmsettings = "AlarmSettings";
        public const String key_os = "OS";
        public const String key_themes = "Themes";
        public const String key_dontshows = "DontShows";
        public const String key_prinerexlive = "PrineRexLive";
        public const String key_loggerpolice = "LoggerPolice";
        public const String key_application = "Application";
        public const String key_tiles = "Tiles";
        public const String key_camera = "Camera";
        public const String key_oem = "OEM";
        public const String key_json = "JSON";
        public const String key_thingspeak = "ThingSpeak";
        public const String key_dsii = "DSII";
        public const String key_wolfflow = "WolfFlow";

        public const String oemvendorid = "OEMVendorID";
        public const String oemchangeunitsallowed = "OEMchangeunitsallowed";
        public const String oemsensortipsallowed = "OEMsensortipsallowed";
        public const String oemsetalarmsallowed = "OEMsetalarmsallowed";
        public const String oemdisableparamallowed = "OEMdisableparamallowed";
        public const String oempopupmenuallowed = "OEMpopupmenuallowed";
        public const String locked = "locked";
        public const String displaylocked = "displaylocked";
        public const String lockdisplay = "lockdisplay";
        public const String noclampduringstabilization = "noclampduringstabilization";
        public const String bypasszeroclamping = "bypasszeroclamping";
        /// <summary>
        /// The stored value name is "bypasslodclampingv2", not the constant's own name, so code
        /// that uses the constant reads and writes that spelling.
        /// </summary>
        public const String bypasslodclamping = "bypasslodclampingv2";

        public const String gwlprocessid = "GWL_ProcessID";
        public const String gwllastsync = "LastSync";
        public const String gwlsystemenabled_depreciated = "gwlsystemenabled";
        public const String systemenabled = "systemenabled";
        public const String gwluseremail = "gwluseremail";
        public const String wificardinstalled = "wificardinstalled";
        public const String gwlsyncversion = "gwlsyncversion";
        public const String deviceid = "deviceid";
        public const String devicename = "devicename";
        public const String lastresult = "lastresult";
        public const String flush = "flush";
        public const String ftpfrequencysecs = "ftpfrequencysecs";

        public const String gwlregistered = "GWL_REG";
        public const String gwlliveandremote = "gwlliveandremote";
        public const String gwlloggerstatus = "gwlloggerstatus";
        public const String gwlloggerbattery = "gwlloggerbattery";
        public const String gwltargeturl = "targetURL";
        public const String gwllocationtagmode = "locationtagmode";
        public const String gwlcustomtag = "customtag";

        public const String enabled = "Enabled";
        public const String disclaimer = "Disclaimer";
        public const String PID = "PID";
        public const String memory = "memory";
        public const String language = "Language";
        public const String menufontsize = "MenuFontSize";
        public const String shortchemnames = "ShortChemNames";
        public const String debuglogging = "DebugLogging";
        public const String debugmemory = "DebugMemory";
        public const String fanstate = "FanState";
        public const String wificardstate = "WifiCardState";
        public const String bluetoothcardstate = "BluetoothCardState";
        public const String wifibtpower = "wifibtpower";
        public const String lookforBTprobes = "lookforBTprobes";
        public const String autopowerdown = "autopowerdown";
        public const String scan_ds1 = "SCAN_DS1";
        public const String scan_ds2 = "SCAN_DS2";
        public const String scan_av101 = "SCAN_AV101";
        public const String scan_fm801 = "SCAN_FM801";
        public const String scan_pc3016 = "SCAN_PC3016";
        public const String scan_pc4000 = "SCAN_PC4000";
        public const String scan_BLE = "SCAN_BLE";
        public const String scan_asrh2 = "SCAN_ASRH2";
        public const String scan_BLEENABLED = "BLE_ENABLED";
        public const String probepowering = "ProbePowering";


        public const String drawpadx = "drawpadx";
        public const String drawpady = "drawpady";
        /// <summary>
        /// The stored name is spelled as shown and differs from the constant's name; the string
        /// must stay as it is to match values already written.
        /// </summary>
        public const String showfeatureinfoondate = "fshoweatureinfoondate";
        public const String lasttip = "lasttip";
        public const String vcmode = "vcmode";

        public const String batteryrecoverymode = "batteryrecoverymode";
        public const String logbuttonenabled = "logbuttonenabled";

        public const String userreadlabel = "UserReadLabel";
        public const String userreadval = "UserReadVal";
        public const String userreadunits = "UserReadUnits";

        public const String temperature = "temperature";
        public const String humidity = "humidity";
        public const String barometric = "barometric";

        public const String hudbackground = "hudbackground";
        public const String livebackground = "livebackground";

        public const String alignment = "alignment";
        public const String bigfonts = "bigfonts";
        public const String showfieldforms = "showfieldforms";

        public const String autonamemode = "autonamemode";

        public const String endpoint = "Endpoint";
        public const String ftplocation = "FTPLocation";
        public const String syncrtc = "syncrtc";

        public const int default_probepowering = 1;

        /// <summary>
        /// The constructor always replaces this initializer, so the last level of every key path
        /// comes from the subsystem argument.
        /// </summary>
        protected String _subsystem = "DefaultSettings";
        /// <summary>
        /// Empty means GetKey uses the GarreLio20XX program key.
        /// </summary>
        protected String _PROGRAMKEY = "";
        public WolfRegistry(String subsystem)
        {
            _subsystem = subsystem;
        }
        /// <summary>
        /// Write-only. It changes the key for every later instance read and write through GetKey,
        /// so set it before the first access. Setting it to "" brings back the default.
        /// </summary>
        public String OverrideKey
        {
            set { _PROGRAMKEY = value; }
        }
        /// <summary>
        /// Reads with "" as the default, so a missing value is created as an empty string and def
        /// is returned. A stored "12.5" is parsed by Parser.WolfCoreDouble to 12.5. Text that
        /// cannot be parsed also returns def.
        /// </summary>
        public double GetRegistryDouble(String name, double def)
        {
            String s = Convert.ToString(GetRegistryItem(name,""));
            double ret = 0;
            if (s.Length > 0)
            {
                try
                {
                    ret = Parser.WolfCoreDouble(s);
                }
                catch
                {
                    ret = def;
                }
            }
            else
                return def;
            return ret;
        }
        /// <summary>
        /// When the value is absent, def is stored and returned, so the first read of every
        /// property creates its entry. If GetKey fails, def is returned. The object keeps its
        /// registry kind: integers written as int come back as int. Callers that cast the result
        /// need the stored kind to match, or their cast throws.
        /// </summary>
        public Object GetRegistryItem(String name, Object def)
        {
            try
            {
                // The using statement wraps the whole if statement, so the key is disposed after
                // the value has been read or written.
                using (RegistryKey key = GetKey())
                if (key != null)
                {
                    Object s = key.GetValue(name);
                    if (s == null)
                    {
                        key.SetValue(name, def);
                        return def;
                    }
                    else
                        return s;

                }
                else
                    return def;
            }
            catch
            {
                return def;
            }
        }
        /// <summary>
        /// Booleans are stored as 1 or 0 so that GetRegistryBool and the integer-cast property
        /// getters can read them.
        /// </summary>
        public void WriteRegistryItem(String name, Boolean val)
        {
            int n = 0;
            if (val)
                n = 1;
            WriteRegistryItem(name, n);
        }
        /// <summary>
        /// The default is turned into 1 or 0 before it is stored. Any stored integer above zero is
        /// true, and zero or a negative value is false. A value stored as text makes the cast
        /// throw, and that exception is not caught here.
        /// </summary>
        public bool GetRegistryBool(String name, bool def)
        {
            int n = 0;
            if (def)
                n = 1;
            return (int)GetRegistryItem(name, n) > 0;
        }

        /// <summary>
        /// SetValue takes the registry kind from the runtime type, for example an int becomes a
        /// DWORD and a string stays a string. Failures, including a null val, are ignored without a
        /// trace.
        /// </summary>
        public void WriteRegistryItem(String name, Object val)
        {
            try
            {
                using (RegistryKey key = GetKey())
                if (key != null)
                {
                    key.SetValue(name, val);
                }
            }
            catch
            {
            }
        }
        
        /// <summary>
        /// Doubles are stored as text formatted with Parser._USculture, and the read side parses
        /// them with Parser.WolfCoreDouble, so both ends must keep agreeing on the format.
        /// </summary>
        public void WriteRegistryDouble(String name, double d)
        {
            try
            {
                using (RegistryKey key = GetKey())
                if (key != null)
                {
                    String s = d.ToString(Parser._USculture);
                    key.SetValue(name, s);
                }
            }
            catch
            {
            }
        }
        /// <summary>
        /// The date is stored as an OLE Automation day count, a double that goes through the same
        /// text path as any other double.
        /// </summary>
        public void WriteRegistryDate(String name, DateTime d)
        {
            try
            {
                WriteRegistryDouble(name, d.ToOADate());
            }
            catch
            {
            }
        }
        public DateTime ReadRegistryDate(String name, DateTime def)
        {
            try
            {
                // -999.9 is a sentinel for a missing or unparsable value. Every result at or below
                // zero returns def, so dates at or before the OLE Automation origin can't be read
                // back. A number outside the OLE Automation range makes FromOADate throw, and the
                // catch returns def.
                double d = GetRegistryDouble(name, -999.9);
                if (d <= 0)
                    return def;
                return DateTime.FromOADate(d);
            }
            catch
            {
            }
            return def;

        }

        public void WriteEncryptedRegistryItem(String name, String value)
        {
            // The same key string is passed here and in GetEncryptedRegistryItem; changing one
            // without the other makes stored values unreadable, and they then come back as def.
            String encrypted = SecureData.EncryptData(value, "REGISTRY_ENCRYPTION_KEY_PLACEHOLDER");
            WriteRegistryItem(name, encrypted);

        }
        /// <summary>
        /// A missing value is created as "" and returns def. A value stored as something other than
        /// a string fails the cast, and a decryption failure also returns def.
        /// </summary>
        public String GetEncryptedRegistryItem(String name, String def)
        {
            try
            {
                String deftemp = "";
                String encrypted = (String)GetRegistryItem(name, deftemp);
                if (encrypted.Length == 0)
                    return def;
                String decrypted = SecureData.DecryptData(encrypted, "REGISTRY_ENCRYPTION_KEY_PLACEHOLDER");
                return decrypted;


            }
            catch
            {
                return def;
            }
        }

        /// <summary>
        /// Returns the names of the values in the subsystem key, not its subkeys. The result is
        /// null when the key can't be opened. Because GetKey creates the key, a new subsystem
        /// returns an empty list rather than null.
        /// </summary>
        public String[] GetSubEntries()
        {
            using (RegistryKey key = GetKey())
            if (key != null)
            {
                return key.GetValueNames();
            }
            return null;

        }
        /// <summary>
        /// Opens each level with write access and creates PrineRex, the program key and the
        /// subsystem key when they are missing. Any exception, such as a missing SOFTWARE key or no
        /// write access, returns null. The caller owns the returned key and must dispose it, as
        /// every caller here does with using.
        /// </summary>
        protected RegistryKey GetKey()
        {
            try
            {
                RegistryKey SOFTWARE = Registry.CurrentUser.OpenSubKey("SOFTWARE", true);
                RegistryKey GW = SOFTWARE.OpenSubKey("PrineRex", true);
                if (GW == null)
                {
                    // The handle returned by CreateSubKey is closed at once, and the key is opened
                    // again by OpenSubKey with write access.
                    SOFTWARE.CreateSubKey("PrineRex").Close();
                    GW = SOFTWARE.OpenSubKey("PrineRex", true);
                }
                RegistryKey PC = null;
                if (_PROGRAMKEY.Length > 0)
                {
                    PC = GW.OpenSubKey(_PROGRAMKEY, true);

                    if (PC == null)
                    {
                        GW.CreateSubKey(_PROGRAMKEY).Close();
                        PC = GW.OpenSubKey(_PROGRAMKEY, true);

                    }
                }
                else
                {
                    PC = GW.OpenSubKey("GarreLio20XX", true);

                    if (PC == null)
                    {
                        GW.CreateSubKey("GarreLio20XX").Close();
                        PC = GW.OpenSubKey("GarreLio20XX", true);

                    }
                }
                RegistryKey SUB = PC.OpenSubKey(_subsystem, true);
                if (SUB == null)
                {
                    PC.CreateSubKey(_subsystem).Close();
                    SUB = PC.OpenSubKey(_subsystem, true);
                }
                // Closing the parent keys does not affect SUB, which stays open for the caller.
                PC.Close();
                GW.Close();
                SOFTWARE.Close();
                return SUB;
            }
            catch
            {
                return null;
            }
        }
        /// <summary>
        /// Deletes a whole program tree. The choice is between WolfCore and GarreLio20XX only;
        /// OverrideKey plays no part here.
        /// </summary>
        public static bool DestroyRegistry(Boolean wolfcore)
        {
            try
            {
                RegistryKey SOFTWARE = Registry.CurrentUser.OpenSubKey("SOFTWARE", true);
                RegistryKey GW = SOFTWARE.OpenSubKey("PrineRex", true);
                if (wolfcore)
                {
                    // DeleteSubKeyTree throws when the tree does not exist, so false can also mean
                    // there was nothing to delete. A missing PrineRex key also ends up at false.
                    GW.DeleteSubKeyTree("WolfCore");
                }
                else
                {
                    GW.DeleteSubKeyTree("GarreLio20XX");
                }

                return true;
            }
            catch { }
            return false;
        }
        /// <summary>
        /// Removes every value of the subsystem key but leaves its subkeys. Because GetKey creates
        /// a missing key, an absent subsystem ends as an empty key and returns true.
        /// </summary>
        public bool DeleteAllEntries()
        {
            try
            {
                using (RegistryKey key = GetKey())
                if (key != null)
                {
                    String[] subItemNames = key.GetValueNames();
                    if (subItemNames != null)
                    {
                        foreach (String name in subItemNames)
                        {
                            // Passing false means a name that is already gone does not throw.
                            key.DeleteValue(name, false);
                        }
                        return true;
                    }

                }
            }
            catch
            {
            }
            return false;
        }
        /// <summary>
        /// Returns true even when the name did not exist. It returns false only when the key can't
        /// be opened or the delete throws.
        /// </summary>
        public Boolean DeleteEntry(String name)
        {
            try
            {
                using (RegistryKey key = GetKey())
                if (key != null)
                {
                    key.DeleteValue(name, false);
                    return true;
                }
            }
            catch
            {
            }
            return false;
        }
        /// <summary>
        /// Checks only the GarreLio20XX tree and ignores OverrideKey. Unlike GetKey, it creates
        /// nothing.
        /// </summary>
        public Boolean TestForKey()
        {
            try
            {
                // If SOFTWARE or PrineRex is missing, OpenSubKey returns null and the next call
                // throws; the catch turns that into false.
                RegistryKey SOFTWARE = Registry.CurrentUser.OpenSubKey("SOFTWARE", true);
                RegistryKey GW = SOFTWARE.OpenSubKey("PrineRex", true);
                RegistryKey key = GW.OpenSubKey("GarreLio20XX", true);
                
                if (key == null)
                    return false;
                RegistryKey SUB = key.OpenSubKey(_subsystem, true);
                if (SUB == null)
                    return false;

                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Appends one Sub element named after the subsystem, holding one Item per collection key
        /// with its text as the value. For example, a Logger entry gives Sub name="Logger" with
        /// Item name="LocationName". The document must already have a root element; otherwise the
        /// exception is swallowed and nothing is added.
        /// </summary>
        protected void Save(XmlDocument doc, NameValueCollection nvc)
        {
            try
            {
                XmlElement subsystem = doc.CreateElement("Sub");
                XmlAttribute nameatt = doc.CreateAttribute("name");
                nameatt.Value = _subsystem;
                subsystem.Attributes.Append(nameatt);
                foreach (String name in nvc.AllKeys)
                {
                    XmlElement item = doc.CreateElement("Item");
                    XmlAttribute itemname = doc.CreateAttribute("name");
                    itemname.Value = name;
                    item.Attributes.Append(itemname);
                    item.InnerText = nvc[name];
                    subsystem.AppendChild(item);
                }

                doc.DocumentElement.AppendChild(subsystem);
            }
            catch
            {
            }
        }
        /// <summary>
        /// Merges the Items of every Sub whose name matches the subsystem, ignoring case. If the
        /// same name appears twice, Add keeps both values, and the indexer later returns them
        /// joined by a comma, which then fails int.Parse or bool.Parse. A child node without a name
        /// attribute throws, and the method returns null. When no Sub matches, the result is an
        /// empty collection.
        /// </summary>
        protected NameValueCollection Load(XmlDocument doc)
        {
            try
            {
                NameValueCollection nvc = new NameValueCollection();
                foreach (XmlNode node in doc.DocumentElement.ChildNodes)
                {
                    if ((node.Attributes["name"].Value.ToLower().CompareTo(_subsystem.ToLower()) == 0))
                    {
                        foreach (XmlNode node2 in node)
                        {
                            String name = node2.Attributes["name"].Value;
                            String val = node2.InnerText;
                            nvc.Add(name, val);
                        }
                    }
                }
                return nvc;
            }
            catch
            {
            }
            return null;
        }
    }
    /// <summary>
    /// Settings for the Logger subsystem, except for instances built with the copy constructor,
    /// which use CurrentLogger.
    /// </summary>
    public class WolfLoggerSettings : WolfRegistry
    {
        public WolfLoggerSettings()
            : base(key_logger)
        { }

        /// <summary>
        /// The base constructor sets the CurrentLogger subsystem first, so each assignment reads a
        /// value from copy's subkey and writes it into CurrentLogger: a copy from one registry key
        /// to another. QuickFeedBack and BypassProbeSafetyCheck are not copied. The two in-memory
        /// fields start at their defaults. copy must not be null.
        /// </summary>
        public WolfLoggerSettings(WolfLoggerSettings copy)
            : base("CurrentLogger")
        {
            LocationName = copy.LocationName;
            RootSitePath = copy.RootSitePath;
            LogIntervalTrend_Secs = copy.LogIntervalTrend_Secs;
            LogAverageTrend = copy.LogAverageTrend;
            LogAverageAuto = copy.LogAverageAuto;
            DelaySnapShot_Secs = copy.DelaySnapShot_Secs;
            AverageSnapShot_Secs = copy.AverageSnapShot_Secs;
            AlwaysAppendSnapShot = copy.AlwaysAppendSnapShot;
            SnapShotKey = copy.SnapShotKey;
            IncludeSnapShotIcon = copy.IncludeSnapShotIcon;
        }
        public String LocationName
        {
            get
            {
                // A value stored as something other than a string makes this cast throw.
                return (String)GetRegistryItem("LocationName", "");
            }
            set
            {
                WriteRegistryItem("LocationName", value);
            }
        }
        /// <summary>
        /// Takes the directory of the current LocationName through DirectoryRelated.GetPath and
        /// appends the name and ".loc", with no separator added between them. For example, "Room"
        /// becomes that directory text followed by "Room.loc". A name that already ends in .loc
        /// gets the extension twice.
        /// </summary>
        public void SetLocationFromName(String name)
        {
            String path = DirectoryRelated.GetPath(LocationName);
            path += name;
            path += ".loc";
            LocationName = path;
        }
        /// <summary>
        /// Worked out from LocationName on each read; nothing is stored for it.
        /// </summary>
        public String CurrentSite
        {
            get
            {
                return DirectoryRelated.GetPath(LocationName);
            }
        }

        public String RootSitePath
        {
            get
            {
                // The first read stores TheRootSiteFolder as the value. An empty stored value
                // still returns that folder, but the registry value stays empty.
                String rs = MemoryManager.TheRootSiteFolder;
                String def = (String)GetRegistryItem("RootSite", rs);
                if (def == null || def.Length == 0)
                    return rs;
                return def;
            }
            set
            {
                WriteRegistryItem("RootSite", value);
            }
        }
        /// <summary>
        /// Kept only in memory; it is not in the registry, not in the XML, and not carried over by
        /// the copy constructor.
        /// </summary>
        private String _lastappendedlocationname = "";
        public String LastAppendedLocationName
        {
            get
            {
                return _lastappendedlocationname;
            }
            set
            {
                _lastappendedlocationname = value;
            }
        }
        /// <summary>
        /// Kept only in memory, like the field above; every new instance starts at false.
        /// </summary>
        private bool _AutoAppendTrendLog = false;
        public bool AutoAppendTrendLog
        {
            get
            {
                return _AutoAppendTrendLog;
            }
            set
            {
                _AutoAppendTrendLog = value;
            }
        }
        public int LogIntervalTrend_Secs
        {
            get
            {
                // Defaults to 60 seconds, which is written to the registry on the first read.
                return (int)GetRegistryItem("IntervalTrend", 60);
            }
            set
            {
                WriteRegistryItem("IntervalTrend", value);
            }
        }

        /// <summary>
        /// The seconds become a TimeSpan before formatting; for example, 90 becomes one minute and
        /// thirty seconds.
        /// </summary>
        public String LogIntervalTrend
        {
            get
            {
                return StringRelated.FormatSpan(new TimeSpan(0, 0, 0, LogIntervalTrend_Secs),false);
            }
        }

        /// <summary>
        /// Defaults to on (1). The setter converts the bool to 1 or 0 itself instead of calling the
        /// bool overload, and the result is the same.
        /// </summary>
        public bool LogAverageTrend
        {
            get
            {
                return ((int)GetRegistryItem("LogAverageTrend", 1) > 0);
            }
            set
            {
                int b = 0;
                if (value)
                    b = 1;
                WriteRegistryItem("LogAverageTrend", b);

            }
        }
        public bool LogAverageAuto
        {
            get
            {
                return ((int)GetRegistryItem("LogAverageAuto", 1) > 0);
            }
            set
            {
                int b = 0;
                if (value)
                    b = 1;
                WriteRegistryItem("LogAverageAuto", b);

            }
        }
        /// <summary>
        /// Defaults to 0 seconds, as does AverageSnapShot_Secs below.
        /// </summary>
        public int DelaySnapShot_Secs
        {
            get
            {
                return (int)GetRegistryItem("DelaySnapShot_Secs", 0);
            }
            set
            {
                WriteRegistryItem("DelaySnapShot_Secs", value);
            }
        }
        public int AverageSnapShot_Secs
        {
            get
            {
                return (int)GetRegistryItem("AverageSnapShot_Secs", 0);
            }
            set
            {
                WriteRegistryItem("AverageSnapShot_Secs", value);
            }
        }
        /// <summary>
        /// Defaults to off. This setting is not written by Save, not read by Load and not copied by
        /// the copy constructor.
        /// </summary>
        public Boolean QuickFeedBack
        {
            get
            {
                return ((int)GetRegistryItem("QuickFeedBack", 0) > 0);
            }
            set
            {
                int b = 0;
                if (value)
                    b = 1;
                WriteRegistryItem("QuickFeedBack", b);

            }
        }
        public Boolean AlwaysAppendSnapShot
        {
            get
            {
                return ((int)GetRegistryItem("AlwaysAppendSnapShot", 0) > 0);
            }
            set
            {
                int b = 0;
                if (value)
                    b = 1;
                WriteRegistryItem("AlwaysAppendSnapShot", b);

            }
        }
        /// <summary>
        /// Saved to and loaded from XML, but not copied by the copy constructor.
        /// </summary>
        public Boolean BypassProbeSafetyCheck
        {
            get
            {
                return ((int)GetRegistryItem("BypassProbeSafetyCheck", 0) > 0);
            }
            set
            {
                int b = 0;
                if (value)
                    b = 1;
                WriteRegistryItem("BypassProbeSafetyCheck", b);

            }
        }


        /// <summary>
        /// Stored as its integer value: Disabled 0, ActionKey 1, Spacebar 2, Enter 3.
        /// </summary>
        public enum SnapShotLogKey : int
        {
            Disabled, ActionKey, Spacebar, Enter
        }
        public SnapShotLogKey SnapShotKey
        {
            get
            {
                // No range check is made; a stored 7 becomes an undefined SnapShotLogKey value.
                return (SnapShotLogKey)(int)GetRegistryItem("SnapShotLogKey",0);
            }
            set
            {
                int val = (int)value;
                WriteRegistryItem("SnapShotLogKey", val);
            }
        }

        public Boolean IncludeSnapShotIcon
        {
            get
            {
                return ((int)GetRegistryItem("IncludeSnapShotIcon", 0) > 0);
            }
            set
            {
                int b = 0;
                if (value)
                    b = 1;
                WriteRegistryItem("IncludeSnapShotIcon", b);

            }
        }
        /// <summary>
        /// Booleans are written as "True" or "False", which bool.Parse reads back. RootSitePath and
        /// QuickFeedBack are not saved.
        /// </summary>
        public void Save(XmlDocument xml)
        {
            NameValueCollection nvc = new NameValueCollection();
            nvc.Add("LocationName", this.LocationName);
            nvc.Add("LogAverageTrend", this.LogAverageTrend.ToString());
            nvc.Add("LogAverageAuto", this.LogAverageAuto.ToString());
            nvc.Add("LogIntervalTrend_Secs", this.LogIntervalTrend_Secs.ToString());
            nvc.Add("DelaySnapShot_Secs", this.DelaySnapShot_Secs.ToString());
            nvc.Add("AverageSnapShot_Secs", this.AverageSnapShot_Secs.ToString());
            nvc.Add("AlwaysAppendSnapShot", this.AlwaysAppendSnapShot.ToString());
            nvc.Add("BypassProbeSafetyCheck", this.BypassProbeSafetyCheck.ToString());


            int val = (int)this.SnapShotKey;
            nvc.Add("SnapShotLogKey", val.ToString());
            nvc.Add("IncludeSnapShotIcon", this.IncludeSnapShotIcon.ToString());
            Save(xml, nvc);
        }
        /// <summary>
        /// Applies the entries in order and stops at the first one that is missing or unparsable,
        /// and that exception is swallowed. Settings already applied stay written to the registry.
        /// A null collection stops before anything changes.
        /// </summary>
        public new void Load(XmlDocument xml)
        {
            NameValueCollection nvc = base.Load(xml);
            try
            {
                // A missing entry gives null here; WriteRegistryItem swallows the SetValue
                // failure, and the following int.Parse(null) ends the load.
                this.LocationName = nvc["LocationName"];
                this.LogIntervalTrend_Secs = int.Parse(nvc["LogIntervalTrend_Secs"]);
                this.LogAverageTrend = bool.Parse(nvc["LogAverageTrend"]);
                this.LogAverageAuto = bool.Parse(nvc["LogAverageAuto"]);
                this.AverageSnapShot_Secs = int.Parse(nvc["AverageSnapShot_Secs"]);
                this.DelaySnapShot_Secs = int.Parse(nvc["DelaySnapShot_Secs"]);
                this.AlwaysAppendSnapShot = bool.Parse(nvc["AlwaysAppendSnapShot"]);
                this.BypassProbeSafetyCheck = bool.Parse(nvc["BypassProbeSafetyCheck"]);

                int n = int.Parse(nvc["SnapShotLogKey"]);
                this.SnapShotKey = (SnapShotLogKey)n;
                this.IncludeSnapShotIcon = bool.Parse(nvc["IncludeSnapShotIcon"]);
            }
            catch
            {
            }
        }

    }
    /// <summary>
    /// Settings for the Probe subsystem.
    /// </summary>
    public class WolfProbeSettings : WolfRegistry
    {
        public WolfProbeSettings()
            : base(key_probe)
        { }
        public int SearchExternalProbes
        {
            get
            {
                // The two probe search settings default to 0 and are stored as plain integers.
                return (int)GetRegistryItem("SearchExternalProbes", 0);
            }
            set
            {
                WriteRegistryItem("SearchExternalProbes", value);
            }
        }
        public Boolean ASRH2Enabled
        {
            get
            {
                return GetRegistryBool("ASRH2Enabled",false);
            }
            set
            {
                // A Boolean argument selects the bool overload, so the value is stored as 1 or 0,
                // which matches GetRegistryBool.
                WriteRegistryItem("ASRH2Enabled", value);
            }
        }
        public int SearchHCHOProbes
        {
            get
            {
                return (int)GetRegistryItem("SearchHCHOProbes", 0);
            }
            set
            {
                WriteRegistryItem("SearchHCHOProbes", value);
            }
        }
        public bool BarometricCompensationEnabled
        {
            get
            {
                // Defaults to true, so compensation is on until it is turned off.
                return GetRegistryBool("BarometricCompensationEnabled", true);
            }
            set
            {
                WriteRegistryItem("BarometricCompensationEnabled", value);
            }
        }

        public void Save(XmlDocument xml)
        {
            NameValueCollection nvc = new NameValueCollection();
            nvc.Add("SearchExternalProbes", this.SearchExternalProbes.ToString());
            nvc.Add("SearchHCHOProbes", this.SearchHCHOProbes.ToString());
            nvc.Add("ASRH2Enabled", this.ASRH2Enabled.ToString());
            nvc.Add("BarometricCompensationEnabled", this.BarometricCompensationEnabled.ToString());
            Save(xml, nvc);
        }
        /// <summary>
        /// Same in-order, stop-at-first-failure rule as the logger Load.
        /// </summary>
        public new void Load(XmlDocument xml)
        {
            NameValueCollection nvc = base.Load(xml);
            try
            {
                this.SearchExternalProbes = int.Parse(nvc["SearchExternalProbes"]);
                this.SearchHCHOProbes = int.Parse(nvc["SearchHCHOProbes"]);
                this.ASRH2Enabled = bool.Parse(nvc["ASRH2Enabled"]);
                this.BarometricCompensationEnabled = bool.Parse(nvc["BarometricCompensationEnabled"]);
            }
            catch
            {
            }
        }

    }

    /// <summary>
    /// Groups one logger settings object, one probe settings object and one location selection. The
    /// field initializers only set subsystem names; the constructor is the first code that touches
    /// the registry.
    /// </summary>
    public class WolfSettings
    {
        WolfLoggerSettings _loggersettings = new WolfLoggerSettings();
        WolfProbeSettings _probesettings = new WolfProbeSettings();
        LocationSelectionInfo _locationselectioninfo = new LocationSelectionInfo();

        public WolfLoggerSettings LoggerSettings
        {
            get { return _loggersettings; }
        }
        public WolfProbeSettings ProbeSettings
        {
            get { return _probesettings; }
        }
        public LocationSelectionInfo LocationSelectionInfo
        {
            get { return _locationselectioninfo; }
        }


        /// <summary>
        /// Empty means not yet fetched. The getter fills it from WolfPaths, and setting it back to
        /// "" makes the next read fetch the default again.
        /// </summary>
        String _defaultregistrybackupfile = "";
        public String DefaultRegistryBackupFile
        {
            get
            {
                if (_defaultregistrybackupfile.Length == 0)
                {
                    WolfPaths wp = new WolfPaths();
                    _defaultregistrybackupfile = wp.DefaultRegistryBackupFile;
                }
                return _defaultregistrybackupfile;
            }
            set
            {
                _defaultregistrybackupfile = value;
            }
        }
        /// <summary>
        /// Reading LocationName here creates the logger key and value if they are missing. The path
        /// is copied once, so later changes to LocationName do not reach the selection info.
        /// </summary>
        public WolfSettings()
        {
            if (_loggersettings != null && _locationselectioninfo != null)
                _locationselectioninfo.Path = _loggersettings.LocationName;

        }

      
        public void Save(String xmlfilename)
        {
            // An empty file name writes nothing; a null one throws.
            if (xmlfilename.Length > 0)
            {
                XmlDocument doc = new XmlDocument();
                XmlElement wolfregistry = doc.CreateElement("WolfRegistry");
                doc.AppendChild(wolfregistry);
                // Logger then probe, each adding its own Sub element under the WolfRegistry root;
                // doc.Save replaces any existing file.
                _loggersettings.Save(doc);
                _probesettings.Save(doc);
                doc.Save(xmlfilename);
            }
        }

        /// <summary>
        /// Any parse or file error is passed to the caller; if the probe load fails, the logger
        /// settings may already have been changed.
        /// </summary>
        public void Load(String xmlfilename)
        {
            try
            {
                XmlDocument doc = new XmlDocument();
                doc.Load(xmlfilename);
                

                // Both Load calls catch their own parse errors, so the exceptions rethrown below
                // come from reading or parsing the file; throw keeps their original stack trace.
                _loggersettings.Load(doc);
                _probesettings.Load(doc);
            }
            catch
            {
                throw;
            }
        }
        /// <summary>
        /// True only when both the Logger and Probe subkeys exist under GarreLio20XX; the check
        /// creates nothing.
        /// </summary>
        public Boolean TestRegistry()
        {
            if (_loggersettings.TestForKey() == false)
                return false;
            if (_probesettings.TestForKey() == false)
                return false;

            return true;
        }




    }
}
