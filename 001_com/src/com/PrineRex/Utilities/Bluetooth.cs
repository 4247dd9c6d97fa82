/*
 * Holds the namespace's shared vocabulary as compile-time constants grouped into classes:
 * command-type and command names as strings, integer levels for picking the source of an
 * environmental value, a parameter key, tab names, external-probe names, descriptions, IDs, ports
 * and codes, and system defaults with device codes. No class has state or behavior, so nothing
 * needs creating or calling in any order, and callers read each constant by class name. Because
 * the values are const, they are copied into every assembly compiled against them, so changing one
 * means rebuilding those callers as well.
 */
using System;

namespace com.PrineRex.Utilities
{
    /// <summary>
    /// Holds five command-type names followed by the command names, which the comments sort under
    /// logger, calibration, statistics, system and probe; nothing in the class ties a command
    /// string to its type, since every entry is a plain string.
    /// </summary>
    [Serializable()]
    public class WolfCoreCommands
    {
        // command types
        public const string logger = "Logger";
        public const string statistics = "Statistics";
        public const string probe = "Probe";
        public const string system = "System";
        public const string calibration = "Calibration";
        // logger commands
        public const string getstatus = "GetStatus";
        public const string getversion = "GetVersion";
        public const string setbatterydetails = "SetBatteryDetails";
        public const string refreshbatteryinfo = "RefreshBatteryInfo";
        public const string setregistryvalue = "SetRegistryValue";
        public const string getregistryvalue = "GetRegistryValue";
        public const string setvolumelevel = "SetVolumeLevel";
        public const string setunitserialnumber = "SetUnitSerialNumber";
        public const string setgarrelioversion = "SetGarreLioVersion";
        // calibration commands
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
        // statistics commands
        public const string loguseraverages = "LogUserAverages";
        public const string starttimedlog = "StartTimedLog";
        public const string snapshotlog = "SnapShotLog";
        public const string stoplog = "StopLog";
        // system commands
        public const string checklocation = "CheckLocation";
        public const string getreviewdata = "GetReviewData";
        public const string testfreememory = "TestFreeMemory";
        public const string getfreememory = "GetFreeMemory";
        public const string clearerror = "ClearError";
        public const string seterror = "SetError";
        public const string enableprobechecks = "EnableProbeChecks";
        public const string enableprinerexlive = "EnablePrineRexLive";
        public const string setaudioqueue = "SetAudioQueue";
        // probe commands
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
        public const string getvalue = "GetValue";
        public const string addsimulatedprobe = "AddSimulatedProbe";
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
        public const string addsearchid = "AddSearchID";
        public const string addderivedreading = "AddDerivedReading";
        public const string addport = "AddPort";
        public const string bypassstabilization = "BypassStabilization";
        public const string autoaddports = "AutoAddPorts";
        public const string iterateports = "IteratePorts";
        public const string enableprobepowering = "EnableProbePowering";
        public const string prinerex = "PrineRex";
        /// <summary>
        /// Unlike the rest, these three values are all lowercase, so any case-sensitive comparison
        /// has to use exactly this spelling rather than the PascalCase form used by the other
        /// commands.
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
        public const string dsiicommand = "DSIICommand";
    }
    /// <summary>
    /// Ranks three sources for an environmental value by index, from the socket first to seed
    /// values last, and adds one sentinel outside that range.
    /// </summary>
    [Serializable()]
    public class EnvironmentalValues
    {
        public const int LEVEL1_Primary=0; // Primary is Socket
        public const int LEVEL2_Secondary=1; // Secondary is GW local
        public const int LEVEL3_SeedValues=2;
        /// <summary>
        /// At -1 it sits below the 0 to 2 level range, so it can never be mistaken for a real
        /// level, and code that treats a level as an index has to handle it separately.
        /// </summary>
        public const int BEST_MEASURED=-1; // use socket if available
    }
    /// <summary>
    /// Carries a single parameter key, "Mode", with nothing else grouped beside it.
    /// </summary>
    public class WolfCoreParameters
    {
        public const string mode = "Mode";
    }
    /// <summary>
    /// Names of the tabs as strings, where each value is its field name with a leading capital, for
    /// example minmaxavg gives "MinMaxAvg".
    /// </summary>
    [Serializable()]
    public class WolfTabNames
    {
        public const string live = "Live";
        public const string locations = "Locations";
        public const string minmaxavg = "MinMaxAvg";
        public const string documents = "Documents";
        public const string notes = "Notes";
        public const string review = "Review";
        public const string tips = "Tips";
        public const string apps = "Apps";
        public const string graph = "Graph";
    }
    /// <summary>
    /// Collects identifiers for add-on and external instruments: short name strings, display
    /// descriptions, numeric probe IDs, connector port numbers and a nested code enum.
    /// </summary>
    [Serializable()]
    public class WolfExternalProbes
    {
      public const string GW3016 = "GW3016"; //PrineRex 3016 Lighthouse Style Particle Counter
      public const string Zephyr = "Zephyr"; //TSI Differential Pressure - Zephyr
      public const string ThermoPDR = "ThermoPDR"; //Thermo Particulate pDR-1000
      /// <summary>
      /// These two values are hyphenated model numbers rather than the field names, so a lookup by
      /// value must use "PC-4000" and "PC-3500".
      /// </summary>
      public const string ParticlePlusBenchtop_PC4000 = "PC-4000"; //ParticlePlus|PTD GreyWolf PC4000
      public const string ParticlePlusHandheld_PC3500 = "PC-3500"; //ParticlePlus|PTD GreyWolf PC3500
      public const string GW3016_desc = "GW3016 Particle Counter"; //PrineRex 3016 Particle Counter Description
      public const string Zephyr_desc = "Zephyr Differential Pressure"; //TSI Zephyr Differential Pressure Description
      public const string ThermoPDR_desc = "Thermo pDR Particulates"; //Thermo pDR Particulates Description
      /// <summary>
      /// Only some descriptions have a matching short-name constant; ARTI, pDR-1500, FM-801,
      /// VOCTraq and PM-601 have a description here but no short name.
      /// </summary>
      public const string ARTI_desc = "ARTI Particle Counter";
      public const string ThermoPDR1500_desc = "pDR-1500 Particulates"; //Thermo pDR-1500 Particulates Description
      public const string FMMMD_desc = "FM-801 Formaldehyde Meter"; //FM Formaldehyde detector description
      public const string GWPC_PC4000_desc = "PC-4000 Particle Counter";
      public const string GWPC_PC3500_desc = "PC-3500 Particle Counter";
      public const string VOC_Traq_desc = "VOCTraq";
      public const string MetOne_desc = "PM-601 Particulate Meter";
      /// <summary>
      /// Probe IDs 9 to 12 sit above MaxPrineRexProbeID (8), so a check of id &lt;= 8 separates
      /// PrineRex probes from these add-on and external ones; note 11 and 12 are declared out of
      /// numeric order.
      /// </summary>
      public const int ASRH2ProbeID = 9;
      public const int FM801ProbeID = 10;
      public const int EXTERNALProbeID = 12;
      public const int AV101ProbeID = 11;
      public const int MaxPrineRexProbeID = 8;
      /// <summary>
      /// Port numbers share a range with probe IDs (ANDERS_BlueToothPort and MaxPrineRexProbeID are
      /// both 8), so a value must be read as a port or an ID from context.
      /// </summary>
      public const int FingerTip_TopLemoPort=5;
      public const int ANDERS_TopLemoPort=6;
      public const int ANDERS_BlueToothPort = 8;

/// <summary>
/// Numbers external instruments 1 to 10 with None as 0, so default(ExternalProbeCodes) is None;
/// because the type is nested it is written as WolfExternalProbes.ExternalProbeCodes, and its
/// values overlap the probe IDs above (8, 9 and 10 appear in both), so a raw int cannot be compared
/// across the two sets.
/// </summary>
[Serializable()]
      public enum ExternalProbeCodes
      { None = 0,
        GW3016 =1,
        Zephyr =2,
        ThermoPDR=3,
        Arti=4,
        pDR1500 =5,
        FMM_MD=6,
        GWPC_3500=7,
        GWPC_4000=8,
        VOC_TRAQ=9,
        METONE=10
      };
    }
    /// <summary>
    /// Holds system-wide defaults: an error-log file name, default location and site names, and
    /// codes for how a device is connected.
    /// </summary>
    public class WolfSystemConst
    {
       /// <summary>
       /// This is a bare file name with no directory part, so it carries no location of its own.
       /// </summary>
       public const String errormessagelog = "GarreLioErrorLog.txt";
       public const String defaultlocationname = "Location1";
       public const String defaultlocationsite = "Site1";
       /// <summary>
       /// Codes run 0x00 to 0x03 for null, USB serial, Bluetooth and COM, then jump to 0x09 for
       /// unknown, leaving 4 to 8 unused; since 0 is the default for int, an unset device code
       /// reads as DEVICECODE_NULL.
       /// </summary>
       public const int DEVICECODE_NULL = 0x00;
       public  const int DEVICECODE_USB_SERIAL = 0x01;
       public const int DEVICECODE_BT = 0x02;
       public  const int DEVICECODE_COM = 0x03;
       public  const int DEVICECODE_UNKNOWN = 0x09;

    }
}
