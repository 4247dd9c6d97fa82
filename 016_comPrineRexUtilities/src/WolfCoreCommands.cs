/*
 * Declares only constants: names in WolfCoreCommands, integer levels in EnvironmentalValues and
 * one parameter name in WolfCoreParameters. None of these types has behaviour. Each constant's
 * identifier is its value lower-cased, so the value keeps its own casing, e.g. getstatus is
 * "GetStatus".
 */
namespace com.PrineRex.Utilities
{
	/// <summary>
	/// Summary description for WolfCoreCommands.
	/// </summary>
	public class WolfCoreCommands
	{
 
		/// <summary>
		/// The first five values name areas rather than actions; the rest are verb-style names such
		/// as GetStatus.
		/// </summary>
		public const string logger = "Logger";
		public const string statistics = "Statistics";
		public const string probe = "Probe";   
		public const string system = "System";   
		public const string calibration = "Calibration";   
		/// <summary>
		/// Status, version, battery, registry, volume, serial number and version-setting names.
		/// </summary>
		public const string getstatus = @"GetStatus";
		public const string getversion = @"GetVersion";
		public const string setbatterydetails = @"SetBatteryDetails";
		public const string refreshbatteryinfo = @"RefreshBatteryInfo";
		public const string setregistryvalue = @"SetRegistryValue";
		public const string getregistryvalue = @"GetRegistryValue";
		public const string setvolumelevel = @"SetVolumeLevel";
		public const string setunitserialnumber = @"SetUnitSerialNumber";
		public const string setgarrelioversion = @"SetGarreLioVersion";
		/// <summary>
		/// Calibration names, including start and finish, store and write-to-probe, plus factory
		/// and OEM constant access.
		/// </summary>
		public const string getcurrentcalibration = @"GetCurrentCalibration";
		public const string getcalibrationsummary = @"GetCalibrationSummary";
		public const string getcalibrationreminders = @"GetCalibrationReminders";
		public const string storecalibration = @"StoreCalibration";
		public const string writecalibrationtoprobe = @"WriteCalibrationToProbe";
		public const string startcalibration = @"StartCalibration";
		public const string finishcalibration = @"FinishCalibration";
		public const string setcalibration = @"SetCalibration";
		public const string clearusercalibration = @"ClearUserCalibration";
		public const string getfactoryvalue = @"GetFactoryValue";
		public const string updateoemconstants = @"UpdateOEMConstants";
		public const string getoemconstants = @"GetOEMConstants";
		/// <summary>
		/// Logging names: user averages, timed log, snapshot and stop.
		/// </summary>
		public const string loguseraverages = @"LogUserAverages";
		public const string starttimedlog = @"StartTimedLog";
		public const string snapshotlog = @"SnapShotLog";
		public const string stoplog = @"StopLog";
		public const string checklocation = @"CheckLocation";
		public const string getreviewdata = @"GetReviewData";
		/// <summary>
		/// Memory and error names, then the probe-check, live-system and audio-queue switches.
		/// </summary>
		public const string testfreememory = @"TestFreeMemory";
		public const string getfreememory = @"GetFreeMemory";
		public const string clearerror = @"ClearError";
        public const string seterror = @"SetError";
		public const string enableprobechecks = @"EnableProbeChecks";
		public const string enableprinerexlive = @"EnablePrineRexLive";
        public const string setaudioqueue = @"SetAudioQueue";
		/// <summary>
		/// Average names: reset, automatic start and stop with a time setting, read, add, and a
		/// separate alarm-average pair.
		/// </summary>
		public const string resetaverages = @"ResetAverages";
		public const string startautoaverages = @"StartAutoAverages";
		public const string stopautoaverages = @"StopAutoAverages";
		public const string getaverages = @"GetAverages";
		public const string setautoaveragetime = @"SetAutoAverageTime";
		public const string addtoaverages = @"AddToAverages";
		public const string getalarmaverages = @"GetAlarmAverages";
		public const string resetalarmaverages = @"ResetAlarmAverages";
		/// <summary>
		/// Reading and unit names, from all possible readings down to a single value by sensor and
		/// unit.
		/// </summary>
		public const string getallpossiblereadings = @"GetAllPossibleReadings";
		public const string getvaluebysensorandunit = @"GetValueBySensorAndUnit";
		public const string getvalue = @"GetValue";
		public const string addsimulatedprobe = @"AddSimulatedProbe";
		public const string changeunit = @"ChangeUnit";
		public const string requestfullreadings = @"RequestFullReadings";
		public const string getavailableunits = @"GetAvailableUnits";
		/// <summary>
		/// Probe, channel and port management names.
		/// </summary>
		public const string lockprobes = @"LockProbes";
		public const string enablechannel = @"EnableChannel";
		public const string disablechannel = @"DisableChannel";
		public const string clearallprobes = @"ClearAllProbes";
		public const string clearallports = @"ClearAllPorts";
		public const string getfoundprobes = @"GetFoundProbes";
		public const string verbosereadings = @"VerboseReadings";
		public const string addderivedreading = @"AddDerivedReading";
		public const string addport = @"AddPort";
		public const string bypassstabilization = @"BypassStabilization";
		public const string autoaddports = @"AutoAddPorts";
		public const string enableprobepowering = @"EnableProbePowering";
		public const string prinerex = @"PrineRex";
        /// <summary>
        /// These three values are entirely lower case, unlike their neighbours, so a case-sensitive
        /// match must use exactly these strings.
        /// </summary>
        public const string enableexternalprobe = @"enableexternalprobe";
        public const string setupexternalmeters = @"setupexternalmeters";
		public const string shutdownprobes = @"shutdownprobes";
		public const string resetfavoriteprobes = @"ResetFavoriteProbes";
		public const string userreadings = @"UserReadings";
		public const string updateenvironmentvalue = @"UpdateEnvironmentValue";
		/// <summary>
		/// Alarm names: initialise, set point, clear all and report.
		/// </summary>
		public const string initializealarms = @"InitializeAlarms";
		public const string setalarmpoint = @"SetAlarmPoint";
		public const string clearallalarms = @"ClearAllAlarms";
		public const string getalarmreport = @"GetAlarmReport";
		public const string getchannelinfo = @"GetChannelInfo";

		public const string setalarmoptions = @"SetAlarmOptions";
		/// <summary>
		/// Environment, barometric compensation, clamping, log path and probe discovery names.
		/// </summary>
		public const string getenvirovars = @"GetEnviroVars";
		public const string enablebarometriccompensation = @"EnableBarometricCompensation";
        public const string setbypassclamping = @"SetBypassClamping";
        public const string setalwayslogpath = @"SetAlwaysLogPath";
        public const string findprobes = @"FindProbes";
        public const string loadprobes = @"LoadProbes";
        public const string initializeprobes = @"InitializeProbes";
        public const string dsiicommand = @"DSIICommand";

        public WolfCoreCommands()
		{
		}
	}


	/// <summary>
	/// Summary description for EnvironmentalValues.
	/// </summary>
	public class EnvironmentalValues
	{
		/// <summary>
		/// Levels 0 to 2 run from primary through seed values. BEST_MEASURED is -1, outside that
		/// range, so it cannot be mistaken for a level index.
		/// </summary>
		public const int LEVEL1_Primary = 0;
		public const int LEVEL2_Secondary = 1;
		public const int LEVEL3_SeedValues = 2;
        public const int BEST_MEASURED = -1;
        public EnvironmentalValues()
		{
		}
	}



	/// <summary>
	/// One parameter name; its value keeps the capital M that the constant's identifier lacks.
	/// </summary>
	public class WolfCoreParameters
	{
		public const string mode = @"Mode";
		public WolfCoreParameters()
		{
		}
	}
}
