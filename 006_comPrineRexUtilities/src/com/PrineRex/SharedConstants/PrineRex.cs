/*
 * Holds compile-time constants shared across the applications: lengths and chunk type codes for
 * live data transfer, device folder paths and file names, broadcast message codes,
 * application-closing selector codes and version strings. There is no logic and no state; each
 * class only groups related values. Because these are const fields, other assemblies copy the
 * values into their own compiled code, so a change here takes effect there only after those
 * callers are rebuilt.
 */
using System.Security;
using System.Data.SqlClient;
using System.Windows.Forms;
using System.Resources;

namespace com.PrineRex.SharedConstants
{
    public class PrineRexLiveConstants
    {
        /// <summary>
        /// These lengths are only declared; nothing in this file checks any value against them.
        /// </summary>
        public const int FileGUIDLength = 28;
        public const int DeviceIDLength = 7;

        /// <summary>
        /// Chunk type codes 1, 2 and 16 (0x10), all typed as byte.
        /// </summary>
        public const byte DATACHUNKTYPE_INITIALIZE = 1;
        public const byte DATACHUNKTYPE_APPEND     = 2;
        public const byte DATACHUNKTYPE_COMPLETE   = 0x10;
        public const int MAXDATACHUNKSIZE        = 2048;

        public const string GWLLiveReadings = "live.rdg";
        public const string GWLCalFile = "cal.rdg";
    }

    /// <summary>
    /// Most absolute folders start with a backslash and have no drive letter; only the two lap
    /// program folders carry "C:". The *_subfolder values are relative, and every folder value ends
    /// with a backslash so that a subfolder or file name can be appended directly.
    /// </summary>
    public class PathsAndFiles
    {
        public const string wsregkeyname    = "GarreLio20XX";
        public const string wscoreregkeyname= "WolfCore";

        public const string systemeventfile = "systemevent.txt";

        public const string memorycard      = "\\SD Card\\";             // on the lap sd card is actually at the root.
        public const string inhandflashdisk = "\\Flash Disk\\";
        public const string cfmemorycard    = "\\CF Card\\";

        public const string ce_programfolder= "\\Program Files\\PrineRex\\GarreLioCE\\";
        public const string ce_liveupdatetemppath_OLD = "\\TEMP\\PRINEREX\\LIVEUPDATE\\";
        public const string ce_liveupdatetemppath_NEW = "\\MY DOCUMENTS\\TEMP\\LIVEUPDATE\\";

        public const string ce_installfolder = "\\Flash Disk\\PrineRex\\GarreLio\\";
        public const string ce_settingsfolder= "\\Flash Disk\\GarreLio Settings\\";
        public const string ce_appfilesfolder= "\\Flash Disk\\GarreLio Application Files\\";
        public const string ce_startupfolder = "\\Flash Disk\\StartUp\\";
        public const string prinerexlivesyncfolder = "\\SD Card\\GWLSync\\";
        public const string prinerexlivecommandfolder = "\\SD Card\\GWLCommand\\";
        public const string winmobile_programfolder = "\\Program Files\\PrineRex\\GarreLio\\";
        public const string lap_programfolder = "C:\\Program Files\\PrineRex Sensing Solutions\\GarreLio20XX LAP\\";
        /// <summary>
        /// Windows puts 32-bit programs on 64-bit systems under "Program Files (x86)", so both
        /// install locations are kept.
        /// </summary>
        public const string lap_programfolder86 = "C:\\Program Files (x86)\\PrineRex Sensing Solutions\\GarreLio20XX LAP\\";

        /// <summary>
        /// Same text as memorycard but a separate constant, so changing one leaves the other
        /// unchanged. anders_sd_card differs from it only in letter case.
        /// </summary>
        public const string ce_mydocs        = "\\SD Card\\";
        public const string anders_sd_card   = "\\sd card\\";

        public const string winmobile_mydocs = "\\my documents\\";

        public const string sensortips_subfolder  = "Sensor Tips\\";
        public const string data_subfolder        = "GarreLio\\";
        public const string documents_subfolder   = "GarreLio Documents\\";
        public const string exampledata_subfolder = "Example Data\\";
        public const string fieldforms_subfolder  = "GarreLio Field Forms\\";
        public const string help_subfolder        = "Help\\";
        public const string videohelp_subfolder   = "GarreLio Video Help\\";
        public const string wolfflow_subfolder    = "WolfFlow Programs\\";
        public const string experiment_subfolder  = "Experiment Programs\\";
        public const string themes_subfolder      = "Themes\\";
        public const string oem_subfolder         = "OEM\\";
        public const string modes_subfolder       = "Modes\\";
        public const string settings_subfolder    = "GarreLio Settings\\";

        public const string garreliolap    = "garrelio.exe";
        public const string garrelioce     = "garrelioce.exe";
        public const string garreliomobile = "garreliomb.exe";

        public const string wolfcorepc      = "wolfcorepc.dll";
        public const string wolfcore        = "wolfcore.dll";
        /// <summary>
        /// Derived from garreliolap, so changing that name changes the startup executable too.
        /// </summary>
        public const string garrelio_start = garreliolap;   // always == garrelio.exe

        public const string USBKEYUpdatePath    = "\\Hard Disk\\Update\\";
        public const string FactoryUpdatePath   = "\\sd card\\Update\\";

        public const string registryfile = "registry.xml";
        public const string standardxmlconfig = "standard.sxm";
        public const string tilesconfig = "tileboard.sxm";
        public const string autoprocessfile = "autoprocess.sxm";
        public const string autoprocesslog = "garrelio_auto_process.txt";
        public const string appconfigfile = "appconfig.sxm";
        public const string tvoclist = "tvoc.csv";
        public const string messages = "messages.sxm";

        /// <summary>
        /// Written out in full rather than built from ce_appfilesfolder, so moving that folder does
        /// not move these two files.
        /// </summary>
        public const string working_av101calibration = "\\Flash Disk\\GarreLio Application Files\\Factory\\AV101_Calibration.bin";
        public const string default_av101calibration = "\\Flash Disk\\GarreLio Application Files\\Default\\AV101_Calibration.bin";
    }
    public class BroadcastMessages
    {
        // hurricane is OS and user interaction initiated shutdowns
        public const int NOMESSAGE = 0;
        public const int POWERBUTTONSHUTDOWN = 9;   // system defined
        public const int GARRELIOSHUTDOWN   = 8;
        public const int APPSBUTTONPRESS     = 5;

    }

    public class AppKiller
    {
        /// <summary>
        /// Selector codes for which applications to close; ALLAPPS is a separate value, not GWLSYNC
        /// and GARRELIO combined.
        /// </summary>
        public const int ALLAPPS = 153;
        public const int GWLSYNC = 16;
        public const int GARRELIO = 32;
    }

    public class GarreLioVersionInfo
    {
        /// <summary>
        /// Kept as text; nothing in this file parses it.
        /// </summary>
        public const string cutofftime = "January 1, 2020 12:00PM";
        /// <summary>
        /// The version string and the build number are set separately, and neither is derived from
        /// the other.
        /// </summary>
        public const string garrelioversion = "2025.20";
        public const int garrelioversionbuild = 1520;
        /// <summary>
        /// Held as a double, unlike the other version values, which are strings.
        /// </summary>
        public const double minimumcommandsetversion = 2.0;
        public const string FM801DownloadVersion = "1.20";
        public const string GWL_DownloadVersion = "2.03";
        public const string GWL_SyncVersion = "2.10";
        public const string LiveUpdate_Version = "1.15";
        public const string LiveUpdateUnpack_Version = "1.07";
        public const string WifiConfi_Version = "1.07";
        public const string DocUpdater_Version = "1.00";
        public const string WolfCameraPC_Version = "1.02";
    }
}
