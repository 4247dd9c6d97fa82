/*
 * Holds shared constants: device and desktop folder paths, subfolder names, executable and
 * configuration file names, broadcast message codes, bit flags for closing applications, and
 * version values. Folder constants end in a backslash, so a subfolder or file name can be added
 * with plain string joining. Device paths start at the root with no drive letter, while the
 * desktop program folders are fixed to drive C. Subfolder names have no leading backslash, so they
 * join cleanly onto a root.
 */
using System;

namespace com.PrineRex.SharedConstants
{
    public class PathsAndFiles
    {
        public const string wsregkeyname  = "GarreLio20XX";
        public const string wscoreregkeyname = "WolfCore";
        public const string systemeventfile = "systemevent.txt";

        /// <summary>
        /// These are the roots of the storage card, internal flash and CF card volumes; several of
        /// the full paths below start with one of them.
        /// </summary>
        public const string memorycard         = @"\SD Card\";
        public const string inhandflashdisk    = @"\Flash Disk\";
        public const string cfmemorycard       = @"\CF Card\";
        public const string ce_programfolder   = @"\Program Files\PrineRex\GarreLioCE\"; // Note- this might be obsolete, not sure()
        public const string ce_liveupdatetemppath_OLD  = @"\TEMP\PRINEREX\LIVEUPDATE\";
        public const string ce_liveupdatetemppath_NEW  = @"\MY DOCUMENTS\TEMP\LIVEUPDATE\";
        public const string ce_installfolder   = @"\Flash Disk\PrineRex\GarreLio\"; // Note- this might be obsolete, not sure()
        public const string ce_settingsfolder  = @"\Flash Disk\GarreLio Settings\";
        public const string ce_appfilesfolder  = @"\Flash Disk\GarreLio Application Files\";
        public const string ce_startupfolder   = @"\Flash Disk\StartUp\";
        public const string prinerexlivesyncfolder = @"\My Documents\GWLSync\";
        public const string prinerexlivecommandfolder = @"\My Documents\GWLCommand\";

        public const string winmobile_programfolder = @"\Program Files\PrineRex\GarreLio\";
        /// <summary>
        /// The same folder under the 64-bit and the 32-bit Program Files roots; which of the two
        /// exists depends on the machine.
        /// </summary>
        public const string lap_programfolder     = @"C:\Program Files\PrineRex Sensing Solutions\GarreLio20XX LAP\";
        public const string lap_programfolder86 = @"C:\Program Files (x86)\PrineRex Sensing Solutions\GarreLio20XX LAP\";


        /// <summary>
        /// ce_mydocs has the same value as memorycard, and the next constant differs from it only
        /// in letter case. Windows file system paths ignore case, so all three name the same
        /// folder.
        /// </summary>
        public const string ce_mydocs              = @"\SD Card\";
        public const string anders_sd_card          = @"\sd card\";
        public const string winmobile_mydocs          = @"\my documents\";

        /// <summary>
        /// For example, ce_mydocs + data_subfolder gives "\SD Card\GarreLio\".
        /// </summary>
        public const string sensortips_subfolder   = @"Sensor Tips\";
        public const string data_subfolder         = @"GarreLio\";
        public const string documents_subfolder    = @"GarreLio Documents\";
        public const string exampledata_subfolder  = @"Example Data\";
        public const string fieldforms_subfolder   = @"GarreLio Field Forms\";
        public const string help_subfolder         = @"Help\";
        public const string videohelp_subfolder    = @"GarreLio Video Help\";
        public const string wolfflow_subfolder     = @"WolfFlow Programs\";
        public const string experiment_subfolder     = @"Experiment Programs\";
        public const string themes_subfolder       = @"Themes\";
        public const string oem_subfolder          = @"OEM\";
        public const string modes_subfolder        = @"Modes\";
        public const string settings_subfolder     = @"GarreLio Settings\"; 

        /// <summary>
        /// This holds the same file name as garrelio_start.
        /// </summary>
        public const string garreliolap    = @"garrelio.exe";
        public const string garrelioce     = @"garrelioce.exe";
        public const string garreliomobile = @"garreliomb.exe";
        public const string wolfcorepc      = @"wolfcorepc.dll";
        public const string wolfcore        = @"wolfcore.dll";
        public const string garrelio_start = @"garrelio.exe";
        public const string USBKEYUpdatePath = @"\Hard Disk\Update\";
        public const string FactoryUpdatePath = @"\sd card\Update\";
        public const string registryfile    = @"registry.xml";
        /// <summary>
        /// These are bare file names with no folder; the caller joins them onto one of the folders
        /// above.
        /// </summary>
        public const string standardxmlconfig = "standard.sxm";
        public const string tilesconfig       = "tileboard.sxm";
        public const string autoprocessfile   = "autoprocess.sxm";
        public const string autoprocesslog    = "garrelio_auto_process.txt";
        public const string appconfigfile     = "appconfig.sxm";
        public const string tvoclist          = "tvoc.csv";
        public const string messages = "messages.sxm";
        /// <summary>
        /// Unlike the bare names, these are full absolute paths. They sit under the Factory and
        /// Default subfolders of ce_appfilesfolder.
        /// </summary>
        public const string working_av101calibration = @"\Flash Disk\GarreLio Application Files\Factory\AV101_Calibration.bin";
        public const string default_av101calibration = @"\Flash Disk\GarreLio Application Files\Default\AV101_Calibration.bin";

    }
    /// <summary>
    /// NOMESSAGE is 0, so a zero code means no message; all four codes are distinct.
    /// </summary>
    public class BroadcastMessages
    {
        public const int NOMESSAGE = 0;
        public const int POWERBUTTONSHUTDOWN = 9;
        public const int GARRELIOSHUTDOWN = 8;
        public const int APPSBUTTONPRESS = 5;
    }

    public class AppKiller
    {
        /// <summary>
        /// Each of GWLSYNC and GARRELIO sets a single bit, 16 and 32; ALLAPPS is 153, which sets
        /// neither bit.
        /// </summary>
        public const int ALLAPPS = 153;
        /// <summary>
        /// 16 and 32 are distinct single bits, so OR gives 48 for both and AND tests each one.
        /// </summary>
        public const int GWLSYNC = 16;
        public const int GARRELIO = 32;
    }

    public class GarreLioVersionInfo
    {
        /// <summary>
        /// This is stored as text, so it has to be parsed before it can be compared as a time.
        /// </summary>
        public const string cutofftime = "January 1, 2020 12:00PM";
        public const string garrelioversion = "2025.22";
        public const int garrelioversionbuild = 1522;
        /// <summary>
        /// This is the only version held as a number, so it can be compared directly; the others
        /// are strings.
        /// </summary>
        public const double minimumcommandsetversion = 2.0;//The minimum command set version we'll support.
        public const string FM801DownloadVersion = "1.20";
        public const string GWL_DownloadVersion = "2.03";//September 15th, 2023. Single end version of Dogs, GPS and AXR.
        public const string GWL_SyncVersion = "2.10";
        public const string LiveUpdate_Version = "1.15";//Oct 3 2025, updating 10GB file support for live comms. Downloads may be packaged into largerer ZIPs.
        public const string LiveUpdateUnpack_Version = "1.07";//May 13th- this has to do with a crash that happened upon unzip when pasing filename by reference
        public const string WifiConfi_Version = "1.07";
        public const string DocUpdater_Version = "1.00";
        public const string WolfCameraPC_Version = "1.02";
    }
}
