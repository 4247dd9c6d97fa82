/*
 * Defines the shared string and integer constants the program keys on: XML attribute and element
 * names, probe, logging and value states, action and core command words, external probe IDs and
 * device codes. Around these constants sit a few helpers. PlatformCapabilities holds process-wide
 * static feature flags that start mostly enabled, and InitFromDeviceType narrows them for one
 * Platform value; for two platforms it also writes registry and settings defaults through SetForBE
 * or SetForZephyrIII. IsProEdition reads GarreLioPlatform.Platform instead of those flags.
 * LocationSelectionInfo classifies a path as a location, a site or nothing, and builds a site's
 * note file path.
 */
using System;
using System.Collections.Generic;

namespace com.PrineRex.Utilities
{
	/// <summary>
	/// String keys for XML attributes and related fields. XML names are case-sensitive, so the
	/// exact value matters, not the field name. Most values repeat their field name in lower case,
	/// but a few differ in case or wording. Check the value before matching on it.
	/// </summary>
	public class WolfXMLAttribues
	{

		/// <summary>
		/// Serial is one of the few values here that starts with a capital letter, so "serial" in
		/// lower case will not match it.
		/// </summary>
		public const string Serial = "Serial";
		public const string port = "port";
		public const string portdata = "portdata";
		public const string noexternals = "noexternals";
		public const string portcount = "portcount";
		public const string probecount = "probecount";
		public const string parameter = "parameter";
		public const string shortparameter = "shortparameter";
		public const string sensornum = "sensornum";
		public const string sensor = "sensor";
		public const string unit = "unit";
		public const string unitcode = "unitcode";
		public const string baseunit = "baseunit";
		public const string channel = "channel";
		public const string probeid = "probeid";
		public const string probename = "probename";
		public const string type = "type";
		public const string key = "key";
		public const string item = "item";
		public const string discovery = "discovery";
		public const string data = "data";
		public const string portshare = "portshare";
		public const string quick = "quick";
		public const string full = "full";
		public const string enabled = "enabled";
		public const string enable = "enable";

		public const string response = "response";
		public const string status = "status";
		public const string state = "state";
		public const string error = "error";

		//Logging
		public const string name = "name";
		public const string location = "location";
		public const string lastlog = "lastlog";
		public const string average = "average";
		public const string interval = "interval";
		public const string timedate = "timedate";
		public const string auto = "auto";
		public const string start = "start";
		public const string count = "count";
		public const string ready = "ready";
		public const string min = "min";
		public const string max = "max";
		public const string reviewlast = "reviewlast";

		//TVOC
		public const string zero = "zero";
		public const string lod = "lod";

		//Particle Counter
		public const string particlecountertype = "particlecountertype";

		//HOCHO
		public const string hchometertype = "hchometertype";
		public const string hchometerport = "hchometerport";

		//I2C
		public const string i2ctype = "i2ctype";

		//Alarms
		public const string warn = "warn";
		public const string alarm = "alarm";
		public const string index = "index";
		public const string filter = "filter";
		public const string factory = "factory";

		//probes
		public const string value = "value";
		public const string raw_value = "raw_value";
		public const string display_value = "display_value";
		public const string probe = "probe";
		public const string probes = "probes";
		public const string serialnum = "serialnum";
		/// <summary>
		/// The value is "probeserialnumber", not "serialnum_alt". Code that looks up only the
		/// serialnum key will not find data stored under this one.
		/// </summary>
		public const string serialnum_alt = "probeserialnumber";
		public const string mode = "mode";
		public const string nist = "nist";
		public const string callabnist = "callabnist";
		public const string callab = "callab";

		// calibration
		public const string user = "user";
		public const string calibrated = "calibrated";
		public const string date = "date";
		public const string setpoint = "setpoint";
		public const string errorpoint = "errorpoint";
		public const string temperature = "temperature";
		public const string stabtime = "stabtime";
		public const string factorycaldate = "factorycaldate";
		public const string probemodel = "probemodel";
		public const string setpoints = "setpoints";
		public const string high = "high";
		public const string low = "low";
		public const string lastcaldate = "lastcaldate";
		public const string parameters = "parameters";
		public const string calpoints = "calpoints";
		public const string history = "history";
		public const string adjust = "adjust";
		public const string calid = "calid";
		public const string offset = "offset";

		//probe reminders...
		public const string label = "label";
		public const string daysover = "daysover";
		public const string daysuntil = "daysuntil";
		public const string daysfromfactory = "daysfromfactory";
		public const string daysfromcal = "daysfromcal";

		//SETTINGS
		public const string version = "version";
		public const string battery = "battery";
		public const string batterystate = "batterystate";
		public const string batterypercent = "batterypercent";
		public const string batterystatus = "batterystatus";
		public const string batteryvoltage = "batteryvoltage";
		public const string batterylow = "batterylow";
		public const string batterycritical = "batterycritical";
		public const string batterychemistry = "batterychemistry";
		public const string batteryoffset = "batteryoffset";

		public const string probesimulated = "probesimulated";
		public const string ramfree = "ramfree";
		public const string memorypercentinuse = "memorypercentinuse";
		public const string memoryfree = "memoryfree";

		// System tab
		public const string lastlogstate = "lastlogstate";

		//Workflow
		public const string level = "level";
		public const string executeat = "executeat";
		public const string autoprocesses = "autoprocesses";
		public const string command = "command";
		public const string friendlyname = "friendlyname";
		public const string commandid = "commandid";
		public const string durationmins = "durationmins";
		public const string samplepercent = "samplepercent";
		public const string verb = "verb";
		/// <summary>
		/// The field name carries a trailing underscore because decimal is a C# keyword, while the
		/// value itself is plain "decimal".
		/// </summary>
		public const string decimal_ = "decimal";
		public const string delete = "delete";
		public const string optionalparameter = "optionalparameter";

		/// <summary>
		/// This is the only all-upper-case value in the class. A lower-case "stationid" attribute
		/// would not match it.
		/// </summary>
		public const string stationid = "STATIONID";
		public const string now = "now";

		public const string lastoff = "lastoff";
		public const string currentpoweron = "currentpoweron";
		public const string previouspoweron = "previouspoweron";
		/// <summary>
		/// The field is spelled powerOFFStatus but the value ends in lower-case "status", giving
		/// "powerOFFstatus". Matches must use the value's casing.
		/// </summary>
		public const string powerOFFStatus = "powerOFFstatus";
		public const string timeoff = "timeoff";
		public const string deadBattery= "deadBattery";
		public const string valid = "valid";

		public const string gwserialnum = "gwserialnum";

		public const string powerstatus = "powerstatus";
		public const string offseconds = "offseconds";

		public const string socket = "socket";

		public const string sensorcode = "sensorcode";
		public const string requiredwarmupseconds = "requiredwarmupseconds";
		public const string expirationdate = "expirationdate";


	}

	/// <summary>
	/// Probe state strings. The hcho_ entries are states kept beside the general ones. ok and error
	/// share their values with WolfXMLValues and WolfLoggingStates, so a bare "error" string cannot
	/// tell these classes apart.
	/// </summary>
	public class WolfProbeStates
	{
		public const string ok = "ok";
		public const string error = "error";
		public const string calwarning = "calwarning";
		public const string lowbattery = "lowbattery";
		public const string criticalbattery = "criticalbattery";
		public const string stabilizing = "stabilizing";
		public const string condensation = "condensation";
		public const string highhumidity = "highhumidity";

		public const string hcho_noco = "hcho_noco";
		public const string hcho_hico = "hcho_hico";
		public const string hcho_lorh = "hcho_lorh";


		/// <summary>
		/// Lower-cases the input before comparing, so the test ignores case. It returns true only
		/// for "ok" or "lowbattery", and false for every other state, such as "calwarning" or
		/// "stabilizing". A null input throws because ToLower is called on it.
		/// </summary>
		public static bool AreReadingsOK(string input)
		{
			// For example, "LowBattery" lowers to "lowbattery" and passes, but "criticalbattery"
			// fails. So readings count as usable on low battery but not on critical battery.
			return input.ToLower().CompareTo(WolfProbeStates.ok) == 0 || input.ToLower().CompareTo(WolfProbeStates.lowbattery) == 0;
		}

	}

	/// <summary>
	/// Value strings. ok and error repeat the values in WolfProbeStates, and ready repeats
	/// WolfXMLAttribues.ready.
	/// </summary>
	public class WolfXMLValues
	{
		public const string ok = "ok";
		public const string low = "low";
		public const string critical = "critical"; 
		public const string ready = "ready";
		public const string error = "error";

	}

	/// <summary>
	/// Logging state values. error has the same value as WolfProbeStates.error and
	/// WolfXMLValues.error.
	/// </summary>
	public class WolfLoggingStates
	{

		public const string logging = "logging";
		public const string idle = "idle";
		public const string error = "error";

	}

	/// <summary>
	/// Element names use upper-case values, unlike the lower-case attribute names in
	/// WolfXMLAttribues. A lookup of "channel" will not find an element named CHANNEL.
	/// </summary>
	public class WolfXMLNodeNames
	{

		public const string channel = "CHANNEL";
		public const string average = "AVERAGE";
		public const string reading = "READING";
		public const string min = "MIN";
		public const string max = "MAX";
		public const string statistics = "STATISTICS";
		public const string probes = "PROBES";
		public const string ports = "PORTS";

	}



	/// <summary>
	/// Static flags shared by the whole process. Every reader sees the latest values written by
	/// InitFromDeviceType. All start true except BarometricAllowed. Nothing in this class resets
	/// them, so changes from an earlier call stay in place.
	/// </summary>
	public class PlatformCapabilities
	{
		public static bool VOCCompoundsAllowed = true;
		public static bool CameraAllowed = true;
		public static bool VideoAllowed = true;
		public static bool RadioAllowed = true;
		public static bool AudioAllowed = true;
		public static bool WolfSafeAllowed = true;
		public static bool InspectorLightAllowed = true;
		public static bool WelcomeTipsAllowed = true;
		public static bool SensorTipsAllowed = true;
		public static bool AlarmsAllowed = true;
		public static bool FieldFormAllowed = true;
		public static bool ExternalProbesAllowed = true;
		public static bool AutoLogAllowed = true;
		public static bool LogOptionsAllowed = true;
		/// <summary>
		/// This is the only flag that starts false. InitFromDeviceType sets it to true only for
		/// AdvancedSense_BE and ZephyrIII.
		/// </summary>
		public static bool BarometricAllowed = false;
		/// <summary>
		/// Each if block compares the same single enum value, so at most one block runs per call.
		/// Platforms with no block, such as WolfPackII, keep whatever the flags already hold. The
		/// method returns false on every path, so callers cannot use the return value to tell
		/// whether anything changed.
		/// </summary>
		public static bool InitFromDeviceType(Platform platform)
		{

			//turn off capability based on platofrm
			if (platform == Platform.AdvancedSense_PRO)
			{
				// On the PRO platform, video comes from the Hardware registry value
				// VideoSupported. It falls back to false when that value is absent, so video is
				// off unless the registry turns it on.
				WolfRegistry wr = new WolfRegistry("Hardware");
				VideoAllowed = wr.GetRegistryBool("VideoSupported", false);
			}
			// These two platforms lose only camera and video. Every other flag keeps its default.
			if (platform == Platform.AdvancedSense_STND || platform == Platform.WolfPackI)
			{
				//no cam, no vid
				CameraAllowed = false;
				VideoAllowed = false;
			}
			// The BE profile turns off most features and turns barometric on. SensorTipsAllowed
			// and WelcomeTipsAllowed are left out of this list, but only SensorTipsAllowed is set
			// false. The flags are set before SetForBE runs, so they are already in place even if
			// that call throws.
			if (platform == Platform.AdvancedSense_BE)
			{
				//no cam, no video, no radio, no field form
				WolfSafeAllowed = false;
				CameraAllowed = false;
				VideoAllowed = false;
				RadioAllowed = false;
				InspectorLightAllowed = false;
				SensorTipsAllowed = false;
				ExternalProbesAllowed = false;
				AlarmsAllowed = false;
				FieldFormAllowed = false;
				AutoLogAllowed = false;
				LogOptionsAllowed = false;
				BarometricAllowed = true;

				VOCCompoundsAllowed = false;

				// SetForBE writes registry and settings values, so choosing BE here has effects
				// that last beyond the in-memory flags.
				SetForBE();

			}
			// Mostly the same as the BE profile, with two differences. SensorTipsAllowed is set to
			// true instead of false, and WelcomeTipsAllowed is turned off, which happens only on
			// this platform.
			if (platform == Platform.ZephyrIII)
			{
				//no cam, no video, no radio, no field form
				WolfSafeAllowed = false;
				CameraAllowed = false;
				VideoAllowed = false;
				RadioAllowed = false;
				InspectorLightAllowed = false;
				// Set explicitly rather than left alone, so it becomes true again even if an
				// earlier call for another platform cleared it.
				SensorTipsAllowed = true;
				ExternalProbesAllowed = false;
				AlarmsAllowed = false;
				FieldFormAllowed = false;
				AutoLogAllowed = false;
				LogOptionsAllowed = false;
				BarometricAllowed = true;

				VOCCompoundsAllowed = false;
				WelcomeTipsAllowed = false;
				SetForZephyrIII();
			}



			// Returned unconditionally, whatever platform was passed and whatever changed.
			return false;
		}
		/// <summary>
		/// The answer comes from GarreLioPlatform.Platform, not from any platform passed to
		/// InitFromDeviceType. The two can disagree if they are set differently.
		/// </summary>
		public static bool IsProEdition()
		{
			// Only AdvancedSense_PRO and WolfPackII count as pro. Any other value of
			// GarreLioPlatform.Platform gives false.
			if (GarreLioPlatform.Platform == Platform.AdvancedSense_PRO)
				return true;
			else if (GarreLioPlatform.Platform == Platform.WolfPackII)
				return true;

			return false;

		}
		/// <summary>
		/// Applies the BE defaults. It turns off the wifi card flag and three PrineRexLive enable
		/// switches in the registry, stops searching for external and HCHO probes, and sets logger
		/// averaging options. It then removes the sensor tips content and calls
		/// FlushUserRegistryKeys, which returns false and whose result is ignored.
		/// </summary>
		protected static void SetForBE()
		{
			//setup Network6
			WolfRegistry hardware = new WolfRegistry("Hardware");
			hardware.WriteRegistryItem("wificardinstalled", false);
			WolfRegistry wl = new WolfRegistry("PrineRexLive");
			wl.WriteRegistryItem("systemenabled", false);
			wl.WriteRegistryItem("gwlsystemenabled", false);
			wl.WriteRegistryItem("Enabled", false);
			// The probe search counts are set to 0 and AverageSnapShot_Secs to 0, alongside
			// LogAverageTrend true. These are the same four settings that SetForZephyrIII writes.
			WolfSettings settings = new WolfSettings();
			settings.ProbeSettings.SearchExternalProbes = 0;
			settings.ProbeSettings.SearchHCHOProbes = 0;
			settings.LoggerSettings.LogAverageTrend = true;
			settings.LoggerSettings.AverageSnapShot_Secs = 0;

			{
				WolfRegistry regUI = new WolfRegistry("UI");
				// BESetup acts as a run-once marker. Only the first time, while it is still false,
				// is barometric compensation turned off. Later calls skip this block and never
				// touch BarometricCompensationEnabled again.
				if (!regUI.GetRegistryBool("BESetup", false ))
				{
					regUI.WriteRegistryItem("BESetup", true);
					settings.ProbeSettings.BarometricCompensationEnabled = false;
				}

			}

			//no sense tips
			try
			{
				// Deleting the sensor tips folder and getting the temp folder sit inside a
				// catch-all. Any exception from either is swallowed, so the registry flush that
				// follows still runs.
				WolfPaths p = new WolfPaths();
				FileRelated.DestroyAll(p.SensorTipsFolder, true);
				DirectoryRelated.GetTempFolder(true, "SensorTipsLarger");
			}
			catch
			{

			}
			//flush the user registry
			FlushRegistry.FlushUserRegistryKeys();
		}
		/// <summary>
		/// Applies the ZephyrIII defaults. It makes the same wifi and PrineRexLive registry writes
		/// as SetForBE, sets a theme background and alignment, and enables only two probe scan
		/// types. It writes the same four probe and logger settings, marks the ZephyrIIISetup flag
		/// and calls FlushUserRegistryKeys. Unlike SetForBE, it does not delete sensor tips
		/// content, which fits SensorTipsAllowed staying true for this platform.
		/// </summary>
		protected static void SetForZephyrIII()
		{
			//setup Network6
			WolfRegistry hardware = new WolfRegistry("Hardware");
			hardware.WriteRegistryItem("wificardinstalled", false);
			WolfRegistry wl = new WolfRegistry("PrineRexLive");
			wl.WriteRegistryItem("systemenabled", false);
			wl.WriteRegistryItem("gwlsystemenabled", false);
			wl.WriteRegistryItem("Enabled", false);

			WolfRegistry themes = new WolfRegistry( "Themes");
			// The background path is a fixed registry string relative to the device file system.
			// alignment is written as the integer 1.
			themes.WriteRegistryItem("livebackground", "\\Application Data\\PrineRex\\GarreLio Application Files\\Themes\\Reverse_837b8c_Dark.bmp");
			themes.WriteRegistryItem("alignment", 1);

			WolfRegistry probereg = new WolfRegistry( "Probe");
			// Of the eight SCAN_ keys written, only SCAN_AV101 and SCAN_ASRH2 are set true. All
			// other listed scan types are turned off.
			probereg.WriteRegistryItem("SCAN_DS1", false);
			probereg.WriteRegistryItem("SCAN_DS2", false);
			probereg.WriteRegistryItem("SCAN_AV101", true);
			probereg.WriteRegistryItem("SCAN_FM801", false);
			probereg.WriteRegistryItem("SCAN_PC3016", false);
			probereg.WriteRegistryItem("SCAN_BLE", false);
			probereg.WriteRegistryItem("SCAN_PC4000", false);
			probereg.WriteRegistryItem("SCAN_ASRH2", true);

			WolfSettings settings = new WolfSettings();
			settings.ProbeSettings.SearchExternalProbes = 0;
			settings.ProbeSettings.SearchHCHOProbes = 0;
			settings.LoggerSettings.LogAverageTrend = true;
			settings.LoggerSettings.AverageSnapShot_Secs = 0;

			{
				WolfRegistry regUI = new WolfRegistry("UI");
				// The marker is set on first run, but nothing else depends on it here, unlike
				// BESetup, which also changes barometric compensation.
				if (!regUI.GetRegistryBool("ZephyrIIISetup", false))
				{
					regUI.WriteRegistryItem("ZephyrIIISetup", true);
				}

			}

			//flush the user registry
			FlushRegistry.FlushUserRegistryKeys();

		}
	}

	/// <summary>
	/// Lower-case command words. Some values repeat constants with different case in
	/// WolfCoreCommands, for example "probe" here and "Probe" there, so case-sensitive comparisons
	/// treat them as different words.
	/// </summary>
	public class WolfActionCommands
	{
		public WolfActionCommands() { }

		public const string logger = "logger";
		public const string statistics = "statistics";
		public const string probe = "probe";
		public const string window = "window";
		public const string note = "note";
		public const string system = "system";

		public const string calibration = "calibration";

		public const string workflow = "workflow";

		//old hack for GWL
		//new commands are handled on probe side
		public const string prinerexlive = "prinerexlive";
		/// <summary>
		/// showui sits with prinerexlive under the comment about the old GWL handling.
		/// </summary>
		public const string showui ="showui";


		public const string checkandexecute = "checkandexecute";
		public const string execute = "execute";
		public const string feedbackonly = "feedbackonly";

		// from collection
		public const string options = "options";
		public const string starttrendlog = "starttrendlog";
		public const string snapshotlog = "snapshotlog";
		public const string snapshotlogkeypress = "snapshotlogkeypress";
		public const string stoplog = "stoplog";
		public const string startlog = "startlog";
		public const string loguseraverage = "loguseraverage";
		public const string setlocation = "setlocation";
		public const string actionfromprobe = "actionfromprobe";

		public const string logrecovery = "logrecovery";
		public const string createsitelocation = "createsitelocation";
		public const string setaverage = "setaverage";
		public const string setinterval = "setinterval";
		public const string autostart = "autostart";
		public const string relative = "relative";
		public const string full = "full";
		public const string setsnapshotkey = "setsnapshotkey";
		public const string loggerinfo = "loggerinfo";
		public const string waitwhilelogging = "waitwhilelogging";


		// From statistics...
		public const string displaycurrentreadings = "displaycurrentreadings";
		/// <summary>
		/// The constant name is spelled "inferface", but the value sent is "prinerexliveinterface".
		/// Match on the value.
		/// </summary>
		public const string prinerexliveinferface = "prinerexliveinterface";
		public const string alwayslog = "alwayslog";
		public const string locationtag = "locationtag";
		public const string clear = "clear";
		public const string startauto = "startauto";
		public const string stopauto = "stopauto";
		public const string setaverageinterval = "setaverageinterval";
		public const string advancedprobemenu = "advancedprobemenu";

		// From probe...
		public const string forcechangeunits = "forcechangeunits";
		public const string changeunits = "changeunits";
		public const string lockprobes = "lockprobes";
		public const string unlockprobes = "unlockprobes";
		public const string simulateprobe = "simulateprobe";
		public const string findprobesinfo = "findprobesinfo";
		public const string waitforreadyprobes = "waitforreadyprobes";
		public const string viewreadings = "viewreadings";
		public const string addvolumeflow = "addvolumeflow";
		public const string volumeflowcalc = "volumeflowcalc";

		public const string bypassstabilization = "bypassstabilization";
		public const string showsensortip = "showsensortip";
		public const string showtvoclist = "showtvoclist";
		public const string setupports = "setupports";
		public const string selectdevices = "selectdevices";
		public const string rescan = "rescan";
		public const string removeall = "removeall";
		public const string userreadings = "userreadings";
		public const string userenvironmentvalues = "userenvironmentvalues";
		public const string getalarmreport = "getalarmreport";
		public const string setalarm = "setalarm";
		public const string programalarm = "programalarm";
		public const string alarmoptions = "alarmoptions";
		public const string togglebackup = "togglebackup";
		public const string pitotconstant = "pitotconstant";
		public const string envirovars = "envirovars";
		public const string hidesimulation = "hidesimulation";
		public const string setleedconfig = "setleedconfig";
		public const string setwellconfig = "setwellconfig";

		//probepower
		public const string probepoweroptions = "probepoweroptions";

		//DSII Requests
		public const string dsiireport = "dsiireport";
		public const string smartsensordetails = "smartsensordetails";
		
		// From system...
		public const string camerasettings = "camerasettings";
		public const string forceapplicationexit = "forceapplicationexit";
		public const string applicationexit = "applicationexit";
		public const string applicationclose = "applicationclose";
		public const string toggletileboard = "toggletileboard";
		public const string backlightcontrol = "backlightcontrol";
		public const string powerdown = "powerdown";
		public const string standby = "standby";
		public const string about = "about";
		public const string getstatus = "getstatus";
		public const string reboot = "reboot";
		public const string boarddiagnostics = "boarddiagnostics";
		public const string diagnostics = "diagnostics";

		public const string batterycritical = "batterycritical";
		public const string memorycritical = "memorycritical";
		public const string nandcritical = "nandcritical";

		public const string eegg = "eegg";
		public const string keyboard = "keyboard";
		public const string systemvolume = "systemvolume";
		public const string audioqueues = "audioqueues";

		public const string servicemenu = "servicemenu";
		public const string development = "development";

		public const string exportdata = "exportdata";
		public const string liveupdate = "liveupdate";
		public const string emaildata = "emaildata";
		public const string emailsupport = "emailsupport";
		public const string pendingemail = "pendingemail";
		public const string resetlicensing = "resetlicensing";
		public const string oemmenu = "oemmenu";
		public const string setlanguage = "setlanguage";
		public const string settheme = "settheme";

		public const string togglewifi = "togglewifi";
		public const string configwifi = "configwifi";
		public const string radiopower = "radiopower";
		public const string led = "led";

		public const string getdocuments = "getdocuments";
		public const string getvideohelp = "getvideohelp";
		public const string aligntouch = "aligntouch";

		public const string changepassword = "changepassword";
		/// <summary>
		/// The field names OEM, OEMdata, LEED and WELL are upper case, but their values are lower
		/// case, for example "oem". Comparisons should use the value.
		/// </summary>
		public const string OEM = "oem";
		public const string OEMdata = "oemdata";
		public const string setupmenu = "setupmenu";

		public const string modeadmin = "modeadmin";

		public const string lockinterface = "lockinterface";
		public const string unlockinterface = "unlockinterface";

		public const string viewerrorlog = "viewerrorlog";

		public const string setlowpowermode = "setlowpowermode";
		public const string viewtime = "viewtime";

		public const string displayhelp = "displayhelp";
		public const string batteryinfo = "batteryinfo";
		public const string fancontrol = "fancontrol";
		public const string poweroptions = "poweroptions";

		//notes
		public const string add = "add";
		/// <summary>
		/// delete has the same value as WolfXMLAttribues.delete, so the string alone cannot tell a
		/// note command from an attribute name.
		/// </summary>
		public const string delete = "delete";
		public const string edit = "edit";
		public const string show = "show";
		public const string manage = "manage";
		public const string annotate = "annotate";
		public const string attach = "attach";
		public const string refresh = "refresh";

		//review
		public const string reviewphotos = "reviewphotos";
		public const string reviewvideos = "reviewvideos";


		//user prefs
		public const string userprefs = "userprefs";
		public const string openfile = "openfile";
		public const string showwelcome = "showwelcome";
		public const string videohelp = "videohelp";

		//Calibration
		public const string viewactivecal = "viewactivecal";
		public const string docalibration = "docalibration";
		public const string prelogcalibration = "prelogcalibration";
		public const string postlogcalibration = "postlogcalibration";
		public const string showcalibrationreminders = "showcalibrationreminders";
		public const string setcalibrationreminders = "setcalibrationreminders";

		//calibration termnology
		public const string start = "start";
		public const string select = "select";
		public const string set = "set";


		//VentCal ;
		public const string ventcaltd = "ventcaltd";
		public const string ventcaleq = "ventcaleq";
		public const string ventcalar = "ventcalar";

		//old stuff...might still need for old batchs
		//new batches use probemode
		public const string ventcal = "ventcal";
		public const string hoodcal = "hoodcal";
		public const string ductcal = "ductcal";
		public const string LEED = "leed";

		public const string WELL = "well";
		public const string JobSurvey = "jobsurvey";
	}

	/// <summary>
	/// Core command names, mostly in PascalCase values such as "GetStatus". They differ by case
	/// from the lower-case words in WolfActionCommands.
	/// </summary>
	public class WolfCoreCommands
	{

		public const string logger = "Logger";
		public const string statistics = "Statistics";
		public const string probe = "Probe";
		public const string system = "System";
		public const string calibration = "Calibration";

		public const string getstatus = "GetStatus";
		public const string getversion = "GetVersion";

		public const string setbatterydetails = "SetBatteryDetails";
		public const string refreshbatteryinfo = "RefreshBatteryInfo";

		public const string setregistryvalue = "SetRegistryValue";
		public const string getregistryvalue = "GetRegistryValue";

		public const string setvolumelevel = "SetVolumeLevel";

		public const string setunitserialnumber = "SetUnitSerialNumber";
		public const string setgarrelioversion = "SetGarreLioVersion";

		//calibration and adjustment
		public const string getcurrentcalibration = "GetCurrentCalibration";
		public const string getcalibrationsummary = "GetCalibrationSummary";
		public const string getcalibrationreminders = "GetCalibrationReminders";
		public const string storecalibration = "StoreCalibration";
		public const string writecalibrationtoprobe = "WriteCalibrationToProbe";
		public const string startcalibration = "StartCalibration";
		public const string finishcalibration = "FinishCalibration";
		public const string setcalibration = "SetCalibration";
		public const string clearusercalibration = "ClearUserCalibration";


		public const string getfactoryvalue = "GetFactoryValue";
		public const string updateoemconstants = "UpdateOEMConstants";
		public const string getoemconstants = "GetOEMConstants";


		public const string loguseraverages = "LogUserAverages";
		public const string starttimedlog = "StartTimedLog";
		public const string snapshotlog = "SnapShotLog";
		public const string stoplog = "StopLog";

		public const string checklocation = "CheckLocation";

		public const string getreviewdata = "GetReviewData";

		public const string testfreememory = "TestFreeMemory";
		public const string getfreememory = "GetFreeMemory";

		public const string clearerror = "ClearError";
		public const string seterror = "SetError";

		public const string enableprobechecks = "EnableProbeChecks";

		//GWL
		public const string enableprinerexlive = "EnablePrineRexLive";

		//Audio Queue
		public const string setaudioqueue = "SetAudioQueue";



		// statistics
		public const string resetaverages = "ResetAverages";
		public const string startautoaverages = "StartAutoAverages";
		public const string stopautoaverages = "StopAutoAverages";
		public const string getaverages = "GetAverages";
		public const string setautoaveragetime = "SetAutoAverageTime";
		public const string addtoaverages = "AddToAverages";
		public const string getalarmaverages = "GetAlarmAverages";
		public const string resetalarmaverages = "ResetAlarmAverages";



		public const string getallpossiblereadings = "GetAllPossibleReadings";
		public const string getvaluebysensorandunit = "GetValueBySensorAndUnit";
		public const string getvalue= "GetValue";

		public const string addsimulatedprobe = "AddSimulatedProbe";

		// probes


		public const string changeunit = "ChangeUnit";
		public const string requestfullreadings = "RequestFullReadings";

		public const string getavailableunits = "GetAvailableUnits";

		public const string lockprobes = "LockProbes";


		public const string enablechannel = "EnableChannel";
		public const string disablechannel = "DisableChannel";
		public const string clearallprobes = "ClearAllProbes";
		public const string clearallports = "ClearAllPorts";
		public const string getfoundprobes = "GetFoundProbes";

		public const string verbosereadings = "VerboseReadings";
		public const string addderivedreading = "AddDerivedReading";

		public const string addport = "AddPort";

		public const string bypassstabilization = "BypassStabilization";

		public const string autoaddports = "AutoAddPorts";

		public const string enableprobepowering = "EnableProbePowering";

		public const string prinerex = "PrineRex";
		/// <summary>
		/// These three values are lower case, unlike the PascalCase values around them, so a match
		/// written in PascalCase would fail for them.
		/// </summary>
		public const string enableexternalprobe = "enableexternalprobe";
		public const string setupexternalmeters = "setupexternalmeters";
		public const string shutdownprobes = "shutdownprobes";

		public const string resetfavoriteprobes = "ResetFavoriteProbes";
		public const string userreadings = "UserReadings";
		public const string updateenvironmentvalue = "UpdateEnvironmentValue";
		public const string initializealarms = "InitializeAlarms";
		public const string setalarmpoint = "SetAlarmPoint";
		public const string clearallalarms = "ClearAllAlarms";
		public const string getalarmreport = "GetAlarmReport";
		public const string getchannelinfo = "GetChannelInfo";
		public const string setalarmoptions = "SetAlarmOptions";

		public const string getenvirovars = "GetEnviroVars";
		public const string enablebarometriccompensation = "EnableBarometricCompensation";
		public const string setbypassclamping = "SetBypassClamping";

		public const string setalwayslogpath = "SetAlwaysLogPath";

		public const string findprobes = "FindProbes";
		public const string loadprobes = "LoadProbes";
		public const string initializeprobes = "InitializeProbes";

		//DSII
		public const string dsiicommand = "DSIICommand";
	}

	/// <summary>
	/// Level constants numbered 0, 1 and 2 in the order of their names. BEST_MEASURED is -1, which
	/// lies outside that range.
	/// </summary>
	public class EnvironmentalValues
	{
		public const int LEVEL1_Primary = 0;
		public const int LEVEL2_Secondary = 1;
		public const int LEVEL3_SeedValues = 2;
		public const int BEST_MEASURED = -1;
	}

	public class WolfCoreParameters
	{
		public const string mode = "Mode";
	}


	public class WolfTabNames
	{
		public const string live = "Live";
		public const string locations = "Locations";  //wasJobSite
		public const string minmaxavg = "MinMaxAvg";
		public const string documents = "Documents";
		public const string notes = "Notes";
		public const string review = "Review";
		public const string tips = "Tips";
		public const string apps = "Apps";
		public const string graph = "Graph";
	}

	/// <summary>
	/// Names, display descriptions, numeric IDs and codes for external probes.
	/// </summary>
	public class WolfExternalProbes
	{
		public const string GW3016 = "GW3016";
		public const string Zephyr = "Zephyr";
		public const string ThermoPDR = "ThermoPDR";
		//10/2014 formerly ARTI
		public const string ParticlePlusBenchtop_PC4000 = "PC-4000";
		public const string ParticlePlusHandheld_PC3500 = "PC-3500";

		public const string GW3016_desc = "GW3016 Particle Counter";
		public const string Zephyr_desc = "Zephyr Differential Pressure";
		public const string ThermoPDR_desc = "Thermo pDR Particulates";
		public const string ARTI_desc = "ARTI Particle Counter";
		public const string ThermoPDR1500_desc = "pDR-1500 Particulates";
		public const string FMMMD_desc = "FM-801 Formaldehyde Meter";
		public const string GWPC_PC4000_desc = "PC-4000 Particle Counter";
		public const string GWPC_PC3500_desc = "PC-3500 Particle Counter";

		public const string VOC_Traq_desc = "VOCTraq";

		/// <summary>
		/// These probe IDs sit outside the built-in range MinPrineRexProbeID..MaxPrineRexProbeID
		/// (1..8), so an ID from 9 up marks a non-built-in source. The numbers are not in order:
		/// AV101 is 11 and EXTERNAL is 12.
		/// </summary>
		public const int ASRH2ProbeID = 9;
		public const int FM801ProbeID = 10;
		public const int EXTERNALProbeID = 12;
		public const int AV101ProbeID = 11;

		public const int MaxPrineRexProbeID = 8;
		public const int MinPrineRexProbeID = 1;

		/// <summary>
		/// The members have no explicit values, so they number from 0 in declaration order: None is
		/// 0 and the default, GW3016 is 1, and GWPC_4000 is 8. Inserting or reordering members
		/// changes the numbers of those after them.
		/// </summary>
		public enum ExternalProbeCodes
		{
			None,
			GW3016,
			Zephyr,
			ThermoPDR,
			Arti,
			pDR1500,
			FMM_MD,
			GWPC_3500,
			GWPC_4000
		}


		//99 is for MicroBoard version of Zephyr III
		public const int ZephyrIIIAirSpeedCode = 99;

		/// <summary>
		/// Port numbers are fixed integers. ANDERS_TopLemoPort and FingerTip_TopLemoPort differ by
		/// one, and ANDERS_BlueToothPort is separate at 8.
		/// </summary>
		public const int FingerTip_TopLemoPort = 5;
		public const int ANDERS_TopLemoPort = 6;
		public const int ANDERS_BlueToothPort = 8;

	}

	/// <summary>
	/// Holds the error log file name, the default location and site names, and device codes.
	/// </summary>
	public class WolfSystemConst
	{
		public const string errormessagelog = "GarreLioErrorLog.txt";
		public const string defaultlocationname = "Location1";
		public const string defaultlocationsite = "Site1";
		/// <summary>
		/// Device codes run 0 to 5, and DEVICECODE_UNKNOWN is 9, leaving 6 to 8 unused here.
		/// </summary>
		public const int DEVICECODE_NULL = 0;
		public const int DEVICECODE_USB_PRINEREX = 1;
		public const int DEVICECODE_USB_ADAPTER = 2;
		public const int DEVICECODE_BT = 3;
		public const int DEVICECODE_COM = 4;
		public const int DEVICECODE_BLE = 5;
		public const int DEVICECODE_UNKNOWN = 9;

	}

	public class ExperimentNames
	{
		public ExperimentNames() { }
		/// <summary>
		/// Maps an experiment type to a display name and starts from "None". Any value not listed
		/// in the switch, including other members of ExperimentTypes, returns "None".
		/// </summary>
		static public string GetName(ExperimentTypes et)
		{
			string ret = "None";
			switch (et)
			{
				case ExperimentTypes.DuctCal:
					ret = "DuctCal";
					break;
				case ExperimentTypes.HoodCal:
					ret = "HoodCal";
					break;
				case ExperimentTypes.VentCalTracerDecay:
				// The three VentCal variants fall through to one case, so all return the same
				// "VentCal" name and the caller cannot tell them apart from the result.
				case ExperimentTypes.VentCalEquilibrium:
				case ExperimentTypes.VentCalAirRatio:
					ret = "VentCal";
					break;
			}
			return ret;
		}
	}





	/// <summary>
	/// Each of the five static methods returns false and does nothing else. Callers such as
	/// SetForBE and SetForZephyrIII get no effect from calling them.
	/// </summary>
	public class FlushRegistry
	{
		public FlushRegistry() { }
		public static bool FlushUserRegistryKeys()
		{
			return false;
		}
		public static bool FlushLocalMachineRegistryKeys()
		{
			return false;
		}
		public static bool FlushUserKeyRegistryKeys()
		{
			return false;
		}
		public static bool FlushClassesRootRegistryKeys()
		{
			return false;
		}
		public static bool FlushALLRegistryKeys()
		{
			return false;

		}
	}





	//supports the selection of a .loc file OR a director containing to indicate
	//a location or a site
	//if the path names a .loc file, it is interpreted as a location
	//otherwise, it is interpreted as a site...
	public class LocationSelectionInfo
	{
		/// <summary>
		/// None is the last member here, so the enum's default value, 0, is Site, not None.
		/// </summary>
		public enum SelectionType { Site, Location, None }
		/// <summary>
		/// Starts as an empty string, so Type gives None until Path is set.
		/// </summary>
		private string _path = "";
		public LocationSelectionInfo()
		{ }

		public string Path
		{
			get { return _path; }
			// The setter accepts any value, including null. With a null path, Type and IsEqual
			// throw when they call ToLower.
			set { _path = value; }
		}
		
		//the type...based on whether the path names a .loc file
		public SelectionType Type
		{
			get
			{
				// The search ignores case and requires ".loc" after the first character.
				// "C:\\Jobs\\a.LOC" is a Location, but ".loc" on its own is not classed as one.
				// This test also matches ".loc" anywhere in the path, not only at the end.
				if (_path.ToLower().IndexOf(".loc") > 0)
					return SelectionType.Location;

				// Any other non-empty path counts as a site folder, for example "C:\\Jobs\\Site1".
				if (_path.Length > 0)
				{
					return SelectionType.Site;
				}

				return SelectionType.None;
			}
		}
		//until we merge the site/locations and make the locstruct contained
		//within the tag, this has to compare the path and the kind....
		public bool IsEqual(LocationSelectionInfo lsi)
		{
			// Equal only when both the type and the path match, ignoring case, so "C:\\A\\x.loc"
			// equals "c:\\a\\X.LOC". A null argument throws.
			if (this.Type == lsi.Type && Path.ToLower().CompareTo(lsi.Path.ToLower()) == 0)
				return true;
			else
				return false;
		}
		//this is used to generate the uncalled file name for a site
		//that will contain all the location source notes
		public string GetSiteNote()
		{

			// Only a Site gets a note path. A Location or None returns an empty string.
			if (this.Type == SelectionType.Site)
			{
				string ret = Path;
				if (!ret.EndsWith("\\"))
					ret += "\\";
				// "C:\\Jobs\\Site1" becomes "C:\\Jobs\\Site1\\site_note.loc". A trailing backslash
				// already on the path is not doubled. The result ends in ".loc", so a
				// LocationSelectionInfo built from it would classify as a Location.
				ret += "site_note.loc";
				return ret;
			}
			return "";
		}
	}

}
